' Calls a remote file-transfer web service on behalf of one site, using the warehouse code,
' passwords and endpoint from a Config. Each operation sends the same four credentials, points the
' proxy at cfg.WebServiceEndpoint and raises an Exception with the server's message on a Failure
' acknowledgement. GetFiles lists the files waiting from the site and passes each one to
' DownloadFile. DownloadFile saves it under the per-site Orders folder and then asks the server to
' delete it.
Imports System.IO

Public Class WebServices

    ''' <summary>
    ''' Sends only credentials and the site code; success is signalled by returning normally.
    ''' </summary>
    Public Shared Sub UpdateSite(ByVal SiteCode As String, ByVal cfg As Config)
        Dim ws As New FileTransferWSProxy.FileTransferMgmtWS
        Dim req As New FileTransferWSProxy.UpdateCustomerSiteRequest
        Dim resp As New FileTransferWSProxy.UpdateCustomerSiteResponse

        req.WarehouseCode = cfg.WarehouseCode
        req.WarehousePassword = cfg.Password
        req.SiteCode = SiteCode
        req.SitePassword = cfg.SitePassword

        ws.Url = cfg.WebServiceEndpoint

        resp = ws.UpdateCustomerSite(req)

        If resp.Acknowledge = FileTransferWSProxy.AcknowledgeType.Failure Then
            Throw New Exception(resp.Message)
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory and sends it in one request, with only the bare name:
    ''' C:\Out\orders.csv is uploaded as orders.csv.
    ''' </summary>
    Public Shared Sub UploadFile(ByVal FileName As String, ByVal SiteCode As String, ByVal cfg As Config)
        Dim fs As FileStream = Nothing

        Try
            If Not File.Exists(FileName) Then
                Throw New Exception("File does not exist. ")
            End If

            Dim fi = New FileInfo(FileName)

            'read file into memory
            fs = File.Open(FileName, FileMode.Open, FileAccess.Read)
            Dim Len As Long = fs.Length
            Dim Content As Byte() = New Byte(Len - 1) {}
            fs.Read(Content, 0, Len)

            'set up web service
            Dim ws As New FileTransferWSProxy.FileTransferMgmtWS
            Dim req As New FileTransferWSProxy.UploadFileRequest
            Dim resp As New FileTransferWSProxy.UploadFileResponse

            'set up request
            req.WarehouseCode = cfg.WarehouseCode
            req.WarehousePassword = cfg.Password
            req.SiteCode = SiteCode
            req.SitePassword = cfg.SitePassword

            req.Filename = fi.Name
            req.Content = Content
            ' ToSite marks an upload, the opposite direction from the FromSite folder used when
            ' downloading.
            req.DestFolder = FileTransferWSProxy.DestFolderType.ToSite 'upload

            ws.Url = cfg.WebServiceEndpoint

            'upload file
            resp = ws.UploadFile(req)

            If resp Is Nothing Then
                Throw New Exception("Did not receive a response.  Check your internet connection and login information.")
            End If

            'if failed, throw exception
            If resp.Acknowledge = FileTransferWSProxy.AcknowledgeType.Failure Then
                Throw New Exception(resp.Message)
            End If


        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Names are returned only after every download succeeds; if one throws, no array comes back
    ''' and the earlier files are already deleted from the server.
    ''' </summary>
    Public Shared Function GetFiles(ByVal SiteCode As String, ByVal cfg As Config) As String()
        Dim ws As New FileTransferWSProxy.FileTransferMgmtWS
        Dim req As New FileTransferWSProxy.CustomerFileListRequest
        Dim resp As New FileTransferWSProxy.CustomerFileListResponse

        req.WarehouseCode = cfg.WarehouseCode
        req.WarehousePassword = cfg.Password
        req.SiteCode = SiteCode
        req.SitePassword = cfg.SitePassword
        req.DestFolder = FileTransferWSProxy.DestFolderType.FromSite

        ws.Url = cfg.WebServiceEndpoint

        resp = ws.ReceiveCustomerFileList(req)

        'throw exception if failure
        If resp.Acknowledge = FileTransferWSProxy.AcknowledgeType.Failure Then
            Throw New Exception(resp.Message)
        End If

        ' Sized from the server's list, so an empty list yields a zero-length array.
        Dim Files As String() = Array.CreateInstance(GetType(String), resp.CustomerFileList.Length)

        'loop through file list
        For j As Integer = 0 To resp.CustomerFileList.Length - 1
            'download file
            DownloadFile(SiteCode, resp.CustomerFileList(j).FileName, cfg)

            'add item to array
            Files(j) = resp.CustomerFileList(j).FileName
        Next

        Return Files
    End Function

    Public Shared Function DownloadFile(ByVal SiteCode As String, ByVal FileName As String, ByVal cfg As Config) As Boolean
        Dim ws As New FileTransferWSProxy.FileTransferMgmtWS
        Dim req As New FileTransferWSProxy.DownLoadFilesRequest
        Dim RetVal As Boolean = False

        req.WarehouseCode = cfg.WarehouseCode
        req.WarehousePassword = cfg.Password
        req.SiteCode = SiteCode
        req.SitePassword = cfg.SitePassword
        req.FileName = FileName

        ' Example: WorkingFolder C:\Work and SiteCode S1 save server file a.txt as
        ' C:\Work\S1\Orders\a.txt. The folder is not created here, so if it is missing SaveFile
        ' fails.
        Dim OrdersFolder As String = Path.Combine(cfg.WorkingFolder, Path.Combine(SiteCode, "Orders"))
        FileName = Path.Combine(OrdersFolder, req.FileName)

        req.DestFolder = FileTransferWSProxy.DestFolderType.FromSite

        Try
            ' The server-supplied name is checked before writing, so ..\x.txt, which resolves to
            ' C:\Work\S1\x.txt, is rejected.
            If Not IsInsideFolder(OrdersFolder, FileName) Then
                Throw New Exception("Invalid file name: " & req.FileName)
            End If

            ws = New FileTransferWSProxy.FileTransferMgmtWS
            ws.Url = cfg.WebServiceEndpoint

            'save file
            If SaveFile(FileName, ws.GetFile(req)) Then
                RetVal = True

                'delete file from server
                Dim delReq = New FileTransferWSProxy.DeleteCustomerFileRequest

                ' Deletion runs only after the local write succeeded, so a failed save leaves the
                ' file on the server to be listed again.
                delReq.Filename = req.FileName
                delReq.DestFolder = req.DestFolder
                delReq.SiteCode = req.SiteCode
                delReq.SitePassword = req.SitePassword
                delReq.WarehouseCode = req.WarehouseCode
                delReq.WarehousePassword = req.WarehousePassword

                'performs deletion
                ws.DeleteCustomerFile(delReq)
            Else
                Throw New Exception("Failed to save downloaded file")
            End If
        Finally
            ws.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Both paths are made absolute first. The trailing separator keeps C:\Work\S1\Orders2\x from
    ''' matching C:\Work\S1\Orders, case is ignored, and the length test means the folder itself
    ''' never counts as inside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal Folder As String, ByVal FilePath As String) As Boolean
        Dim fullFolder As String = Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullFile As String = Path.GetFullPath(FilePath)
        Return fullFile.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase) AndAlso fullFile.Length > fullFolder.Length
    End Function

    ''' <summary>
    ''' Creates or overwrites Name and turns any exception into False instead of rethrowing it.
    ''' </summary>
    Private Shared Function SaveFile(ByVal Name As String, ByVal Content As Byte()) As Boolean
        Dim fs As FileStream = Nothing

        Try
            'write file out to disk
            fs = File.Open(Name, FileMode.Create, FileAccess.Write)
            fs.Write(Content, 0, Content.Length)
            fs.Flush()

            Return True
        Catch ex As Exception
            Return False
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

End Class
