' Loads and saves settings in a Config.xml file kept beside the executable. ReadConfig walks the
' XML and copies each known element's text into a backing field. WriteConfig writes the working
' folder and customer codes back under a Config root. WebServices reads credentials, the endpoint
' and the working folder through the properties. Those fields stay Nothing and the customer list
' stays empty until ReadConfig has run.
Imports System.IO
Imports System.Xml

Public Class Config
    ''' <summary>
    ''' Both reading and writing resolve Config.xml against this folder, not the current directory.
    ''' </summary>
    Private _ConfigPath As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' These element names are shared by ReadConfig and WriteConfig, so renaming one changes the
    ''' file format for both.
    ''' </summary>
    Private Const eConfig As String = "Config"
    Private Const eWorkingFolder As String = "WorkingFolder"
    Private Const eCustomers As String = "Customers"
    Private Const eCustomerCode As String = "CustomerCode"
    Private Const eWarehouseCode As String = "WarehouseCode"
    Private Const ePassword As String = "Password"
    Private Const eWebServiceEndpoint As String = "WSEndpoint"

    Private Const eStaticFileName As String = "StaticFileName"
    Private Const aStaticFileName As String = "Enabled"

    ''' <summary>
    ''' Unlike the other settings, the site password is fixed in code and never read from or written
    ''' to the file; every web request sends it as SitePassword.
    ''' </summary>
    Private Const _SitePassword As String = "SITE_PASSWORD_PLACEHOLDER"

    Private _WorkingFolder As String
    Private _Customers As New List(Of String)
    Private _WarehouseCode As String
    Private _Password As String
    Private _WebServiceEndpoint As String
    Private _StaticFileName As String
    Private _StaticFileNameEnabled As String

    Public ReadOnly Property SitePassword() As String
        Get
            Return _SitePassword
        End Get
    End Property

    Public Property WorkingFolder() As String
        Get
            Return _WorkingFolder
        End Get
        Set(ByVal value As String)
            _WorkingFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so callers that add to it change what WriteConfig later saves.
    ''' </summary>
    Public Property Customers() As List(Of String)
        Get
            Return _Customers
        End Get
        Set(ByVal value As List(Of String))
            _Customers = value
        End Set
    End Property

    Public Property WarehouseCode() As String
        Get
            Return _WarehouseCode
        End Get
        Set(ByVal value As String)
            _WarehouseCode = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property WebServiceEndpoint() As String
        Get
            Return _WebServiceEndpoint
        End Get
        Set(ByVal value As String)
            _WebServiceEndpoint = value
        End Set
    End Property

    Public Property StaticFileName() As String
        Get
            Return _StaticFileName
        End Get
        Set(ByVal value As String)
            _StaticFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the raw attribute text rather than a Boolean, so callers must interpret it themselves.
    ''' </summary>
    Public Property StaticFileNameEnabled() As String
        Get
            Return _StaticFileNameEnabled
        End Get
        Set(ByVal value As String)
            _StaticFileNameEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' Creates or overwrites Config.xml with only the working folder and each customer code as a
    ''' CustomerCode element inside Customers; the other properties are not part of the output.
    ''' </summary>
    Public Sub WriteConfig()
        Dim writer As XmlWriter = XmlWriter.Create(Path.Combine(_ConfigPath, "Config.xml"))
        Try
            writer.WriteStartElement(eConfig)
            writer.WriteElementString(eWorkingFolder, _WorkingFolder)

            writer.WriteStartElement(eCustomers)
            For Each cust As String In _Customers
                writer.WriteElementString(eCustomerCode, cust)
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()

            writer.Flush()
        Finally
            ' Closing in Finally releases the file handle even if a write throws.
            writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Throws if Config.xml is missing or malformed. Elements are matched by local name at any
    ''' depth, and each CustomerCode is appended without clearing the list, so a second call lists
    ''' every customer twice.
    ''' </summary>
    Public Sub ReadConfig()
        Dim reader As XmlReader = XmlReader.Create(Path.Combine(_ConfigPath, "Config.xml"))
        Try
            Dim eType As String
            While reader.Read()
                If reader.IsStartElement() Then
                    eType = reader.LocalName
                    If eType = eWorkingFolder Then
                        _WorkingFolder = reader.ReadString()

                    ElseIf eType = eCustomers Then
                    ElseIf eType = eCustomerCode Then
                        ' The Customers wrapper branch does nothing, so the loop simply moves on
                        ' into its CustomerCode children.
                        _Customers.Add(reader.ReadString())

                    ElseIf eType = eWarehouseCode Then
                        _WarehouseCode = reader.ReadString()

                    ElseIf eType = ePassword Then
                        _Password = reader.ReadString()

                    ElseIf eType = eWebServiceEndpoint Then
                        _WebServiceEndpoint = reader.ReadString()

                    ElseIf eType = eStaticFileName Then
                        ' The attribute must be read first because ReadString moves the reader
                        ' off the element. If Enabled is absent, this is Nothing.
                        _StaticFileNameEnabled = reader.GetAttribute(aStaticFileName)
                        _StaticFileName = reader.ReadString()

                    End If
                End If
            End While
        Finally
            reader.Close()
        End Try
    End Sub

End Class
