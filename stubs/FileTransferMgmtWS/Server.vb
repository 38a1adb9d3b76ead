''' <summary>
''' Stand-in for the FileTransferMgmtWS SOAP server, which can't be had here. It answers the
''' proxy's five calls over SOAP 1.1 on System.Net.HttpListener and keeps each site's files in
''' &lt;store&gt;/&lt;SiteCode&gt;/&lt;ToSite|FromSite&gt;.
''' Run: FileTransferMgmtWS.exe &lt;prefix&gt; &lt;store&gt; &lt;warehouse code&gt; &lt;warehouse password&gt;
''' </summary>
Public Module Server

    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private _Store, _WarehouseCode, _WarehousePassword As String

    Public Sub Main(ByVal args() As String)
        Start(args(0), args(1), args(2), args(3))
        Console.WriteLine("Listening on " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal Prefix As String, ByVal Store As String, ByVal WarehouseCode As String, ByVal WarehousePassword As String)
        _Store = Store
        _WarehouseCode = WarehouseCode
        _WarehousePassword = WarehousePassword
        Dim listener As New HttpListener
        listener.Prefixes.Add(Prefix)
        listener.Start()
        Dim t As New Thread(Sub() Serve(listener))
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Serve(ByVal listener As HttpListener)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim doc As New XmlDocument
            doc.Load(ctx.Request.InputStream)
            ' Envelope, its last child Body, and the operation element holding one parameter.
            Dim op As XmlNode = doc.DocumentElement.LastChild.FirstChild
            Dim method = GetType(FileTransferMgmtWS).GetMethod(op.LocalName)
            Dim req As RequestBase = Serializer(method.GetParameters()(0).ParameterType, op.FirstChild.LocalName).Deserialize(New XmlNodeReader(op.FirstChild))
            Dim result As Object = Nothing
            Dim fault As String = Nothing
            Try
                If req.WarehouseCode <> _WarehouseCode OrElse req.WarehousePassword <> _WarehousePassword Then
                    Throw New Exception("Invalid warehouse code or password.")
                End If
                result = CallByName(New Operations, op.LocalName, CallType.Method, req)
            Catch ex As Exception
                If ex.InnerException IsNot Nothing Then ex = ex.InnerException
                If GetType(ResponseBase).IsAssignableFrom(method.ReturnType) Then
                    result = Activator.CreateInstance(method.ReturnType)
                    result.Acknowledge = AcknowledgeType.Failure
                    result.Message = ex.Message
                Else
                    fault = ex.Message
                End If
            End Try

            ctx.Response.ContentType = "text/xml; charset=utf-8"
            If fault IsNot Nothing Then ctx.Response.StatusCode = 500
            Using w As XmlWriter = XmlWriter.Create(ctx.Response.OutputStream)
                w.WriteStartElement("soap", "Envelope", SoapNs)
                w.WriteStartElement("Body", SoapNs)
                If fault IsNot Nothing Then
                    w.WriteStartElement("Fault", SoapNs)
                    w.WriteElementString("faultcode", "soap:Server")
                    w.WriteElementString("faultstring", fault)
                Else
                    w.WriteStartElement(op.LocalName & "Response", FileTransferMgmtWS.Ns)
                    If result IsNot Nothing Then Serializer(method.ReturnType, op.LocalName & "Result").Serialize(w, result)
                End If
                w.WriteEndDocument()
            End Using
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>Reads or writes one element in the service's namespace, as the proxy does.</summary>
    Private Function Serializer(ByVal Type As Type, ByVal ElementName As String) As XmlSerializer
        Return New XmlSerializer(Type, Nothing, Nothing, New XmlRootAttribute(ElementName), FileTransferMgmtWS.Ns)
    End Function

    Private Function SiteFolder(ByVal req As RequestBase, ByVal DestFolder As DestFolderType) As String
        Return Path.Combine(_Store, req.SiteCode, DestFolder.ToString())
    End Function

    ''' <summary>The five calls, named as the proxy names them.</summary>
    Public Class Operations
        Public Function UpdateCustomerSite(ByVal req As UpdateCustomerSiteRequest) As UpdateCustomerSiteResponse
            Directory.CreateDirectory(SiteFolder(req, DestFolderType.ToSite))
            Directory.CreateDirectory(SiteFolder(req, DestFolderType.FromSite))
            Return New UpdateCustomerSiteResponse
        End Function

        Public Function UploadFile(ByVal req As UploadFileRequest) As UploadFileResponse
            File.WriteAllBytes(Path.Combine(SiteFolder(req, req.DestFolder), req.Filename), req.Content)
            Return New UploadFileResponse
        End Function

        Public Function ReceiveCustomerFileList(ByVal req As CustomerFileListRequest) As CustomerFileListResponse
            Dim resp As New CustomerFileListResponse
            resp.CustomerFileList = Directory.GetFiles(SiteFolder(req, req.DestFolder)).Select(Function(f) New CustomerFile With {.FileName = Path.GetFileName(f)}).ToArray()
            Return resp
        End Function

        Public Function GetFile(ByVal req As DownLoadFilesRequest) As Byte()
            Return File.ReadAllBytes(Path.Combine(SiteFolder(req, req.DestFolder), req.FileName))
        End Function

        Public Sub DeleteCustomerFile(ByVal req As DeleteCustomerFileRequest)
            File.Delete(Path.Combine(SiteFolder(req, req.DestFolder), req.Filename))
        End Sub
    End Class

End Module
