Namespace FileTransferWSProxy

    ''' <summary>
    ''' The client proxy of the FileTransferWSProxy web reference: the FileTransferMgmtWS SOAP 1.1
    ''' service, document/literal wrapped, with only the calls that WebServices makes.
    ''' </summary>
    <WebServiceBinding(Name:="FileTransferMgmtWSSoap", [Namespace]:=FileTransferMgmtWS.Ns)>
    Public Class FileTransferMgmtWS
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Serves as the XML namespace of every request and response element and as the prefix of
        ''' each SOAPAction, so UploadFile is sent with the action
        ''' "urn:FileTransferMgmtWS/UploadFile".
        ''' </summary>
        Public Const Ns As String = "urn:FileTransferMgmtWS"

        <SoapDocumentMethod(Ns & "/UpdateCustomerSite", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function UpdateCustomerSite(ByVal req As UpdateCustomerSiteRequest) As UpdateCustomerSiteResponse
            ' Invoke returns the response's out values as an object array whose element 0 is the
            ' return value, converted here implicitly to the declared response type; a SOAP fault
            ' comes back as an exception from Invoke instead.
            Return Invoke("UpdateCustomerSite", New Object() {req})(0)
        End Function

        <SoapDocumentMethod(Ns & "/UploadFile", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function UploadFile(ByVal req As UploadFileRequest) As UploadFileResponse
            Return Invoke("UploadFile", New Object() {req})(0)
        End Function

        <SoapDocumentMethod(Ns & "/ReceiveCustomerFileList", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function ReceiveCustomerFileList(ByVal req As CustomerFileListRequest) As CustomerFileListResponse
            Return Invoke("ReceiveCustomerFileList", New Object() {req})(0)
        End Function

        <SoapDocumentMethod(Ns & "/GetFile", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function GetFile(ByVal req As DownLoadFilesRequest) As Byte()
            ' GetFile returns bare bytes with no Acknowledge or Message, so an exception from
            ' Invoke is its only failure signal.
            Return Invoke("GetFile", New Object() {req})(0)
        End Function

        <SoapDocumentMethod(Ns & "/DeleteCustomerFile", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Sub DeleteCustomerFile(ByVal req As DeleteCustomerFileRequest)
            Invoke("DeleteCustomerFile", New Object() {req})
        End Sub
    End Class

    Public Enum AcknowledgeType
        Success
        Failure
    End Enum

    ''' <summary>
    ''' ToSite and FromSite name the two folders of a site; the tests find uploads in ToSite and
    ''' drain downloads from FromSite.
    ''' </summary>
    Public Enum DestFolderType
        ToSite
        FromSite
    End Enum

    ''' <summary>The credentials that every request carries.</summary>
    Public Class RequestBase
        ''' <summary>
        ''' XmlSerializer writes these public fields as child elements, inherited ones ahead of a
        ''' subclass's own.
        ''' </summary>
        Public WarehouseCode As String
        Public WarehousePassword As String
        Public SiteCode As String
        Public SitePassword As String
    End Class

    Public Class UpdateCustomerSiteRequest
        Inherits RequestBase
    End Class

    Public Class UploadFileRequest
        Inherits RequestBase
        Public Filename As String
        ''' <summary>
        ''' XmlSerializer carries the bytes as base64 text, about a third larger than the file.
        ''' </summary>
        Public Content As Byte()
        Public DestFolder As DestFolderType
    End Class

    Public Class CustomerFileListRequest
        Inherits RequestBase
        Public DestFolder As DestFolderType
    End Class

    Public Class DownLoadFilesRequest
        Inherits RequestBase
        Public FileName As String
        Public DestFolder As DestFolderType
    End Class

    Public Class DeleteCustomerFileRequest
        Inherits RequestBase
        Public Filename As String
        Public DestFolder As DestFolderType
    End Class

    Public Class ResponseBase
        ''' <summary>
        ''' Enum values travel by member name, "Success" or "Failure".
        ''' </summary>
        Public Acknowledge As AcknowledgeType
        Public Message As String
    End Class

    Public Class UpdateCustomerSiteResponse
        Inherits ResponseBase
    End Class

    Public Class UploadFileResponse
        Inherits ResponseBase
    End Class

    Public Class CustomerFileListResponse
        Inherits ResponseBase
        ''' <summary>
        ''' Stays Nothing when the response holds no list element, as distinct from an empty array.
        ''' </summary>
        Public CustomerFileList As CustomerFile()
    End Class

    Public Class CustomerFile
        Public FileName As String
    End Class

End Namespace
