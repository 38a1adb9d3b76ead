Public Class ConfigTests

    ' Config.xml beside the program's assembly, wherever the runner has copied it.
    Private ReadOnly ConfigFile As String = Path.Combine(Path.GetDirectoryName(GetType(Config).Assembly.Location), "Config.xml")

    <Fact>
    Public Sub WriteConfigThenReadConfigGivesBackWorkingFolderAndCustomers()
        Dim cfg As New Config
        cfg.WorkingFolder = "w"
        cfg.Customers.AddRange({"A", "B", "C"})
        cfg.WriteConfig()

        Dim read As New Config
        read.ReadConfig()
        Assert.Equal("w", read.WorkingFolder)
        ' Equal compares the sequences item by item, so ReadConfig must keep customers in file
        ' order.
        Assert.Equal({"A", "B", "C"}, read.Customers)
    End Sub

    <Fact>
    Public Sub ReadConfigWithoutWhitespaceReadsEveryField()
        File.WriteAllText(ConfigFile, "<Config><WorkingFolder>w</WorkingFolder><Customers><CustomerCode>A</CustomerCode><CustomerCode>B</CustomerCode>" &
            "<CustomerCode>C</CustomerCode></Customers><WarehouseCode>W1</WarehouseCode><Password>pw</Password><WSEndpoint>e</WSEndpoint>" &
            "<StaticFileName Enabled=""true"">s.xml</StaticFileName></Config>")

        Dim cfg As New Config
        cfg.ReadConfig()
        ' StaticFileNameEnabled is read from the Enabled attribute, not from element text.
        Assert.Equal({"w", "A", "B", "C", "W1", "pw", "e", "true", "s.xml"},
            {cfg.WorkingFolder, cfg.Customers(0), cfg.Customers(1), cfg.Customers(2), cfg.WarehouseCode, cfg.Password, cfg.WebServiceEndpoint, cfg.StaticFileNameEnabled, cfg.StaticFileName})
    End Sub

End Class

''' <summary>Runs WebServices and the service's pass against the stand-in server on 127.0.0.1.</summary>
Public Class TransferTests

    Private Shared ReadOnly Store As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly cfg As New Config

    Shared Sub New()
        ' A shared constructor runs once, before the first test of the class, so every test talks
        ' to the same listener on the fixed port 8081.
        Stub.Server.Start("http://127.0.0.1:8081/", Store, "W1", "secret")
    End Sub

    Public Sub New()
        cfg.WorkingFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        cfg.WarehouseCode = "W1"
        cfg.Password = "secret"
        cfg.WebServiceEndpoint = "http://127.0.0.1:8081/"
    End Sub

    ''' <summary>
    ''' With "" as FileName this gives the folder itself, as the Directory checks use it.
    ''' </summary>
    Private Function ServerFile(ByVal SiteCode As String, ByVal Folder As String, ByVal FileName As String) As String
        Return Path.Combine(Store, SiteCode, Folder, FileName)
    End Function

    <Fact>
    Public Sub UpdateSiteCreatesTheSiteAndAWrongPasswordThrowsTheServerMessage()
        WebServices.UpdateSite("U1", cfg)
        Assert.True(Directory.Exists(ServerFile("U1", "ToSite", "")))
        Assert.True(Directory.Exists(ServerFile("U1", "FromSite", "")))

        cfg.Password = "wrong"
        ' Throws(Of Exception) wants exactly Exception, not a subclass, so WebServices must
        ' rethrow the server's Failure Message as a plain Exception.
        Dim ex = Assert.Throws(Of Exception)(Sub() WebServices.UpdateSite("U1", cfg))
        Assert.Equal("Invalid warehouse code or password.", ex.Message)
    End Sub

    <Fact>
    Public Sub UploadFileSendsTheBareNameAndAMissingFileThrows()
        WebServices.UpdateSite("U2", cfg)
        Dim local As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        File.WriteAllText(local, "up")

        WebServices.UploadFile(local, "U2", cfg)
        Assert.Equal("up", File.ReadAllText(ServerFile("U2", "ToSite", Path.GetFileName(local))))

        Dim ex = Assert.Throws(Of Exception)(Sub() WebServices.UploadFile(local & ".none", "U2", cfg))
        Assert.Equal("File does not exist. ", ex.Message)
    End Sub

    <Fact>
    Public Sub GetFilesSavesEachFileIntoOrdersAndLeavesNoneOnTheServer()
        WebServices.UpdateSite("G1", cfg)
        File.WriteAllText(ServerFile("G1", "FromSite", "a.xml"), "a")
        File.WriteAllText(ServerFile("G1", "FromSite", "b.xml"), "b")
        Dim Orders As String = Path.Combine(cfg.WorkingFolder, "G1", "Orders")
        ' RunPass normally creates Orders before calling GetFiles; here the test makes it itself.
        Directory.CreateDirectory(Orders)

        Dim names As String() = WebServices.GetFiles("G1", cfg)
        ' Directory.GetFiles gives no fixed order on the server side, so the names are sorted
        ' before comparing.
        Array.Sort(names)
        Assert.Equal({"a.xml", "b.xml"}, names)
        Assert.Equal("a", File.ReadAllText(Path.Combine(Orders, "a.xml")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(Orders, "b.xml")))
        Assert.Empty(Directory.GetFiles(ServerFile("G1", "FromSite", "")))
    End Sub

    <Fact>
    Public Sub APassMovesFilesBothWaysAndAFailingSiteDoesNotStopTheOthers()
        ' BAD is a file where its site folder should be, so its pass throws.
        cfg.Customers.AddRange({"BAD", "P1", "P2"})
        Directory.CreateDirectory(cfg.WorkingFolder)
        File.WriteAllText(Path.Combine(cfg.WorkingFolder, "BAD"), "")
        For Each SiteCode As String In {"P1", "P2"}
            WebServices.UpdateSite(SiteCode, cfg)
            File.WriteAllText(ServerFile(SiteCode, "FromSite", "order.xml"), SiteCode)
            Directory.CreateDirectory(Path.Combine(cfg.WorkingFolder, SiteCode))
            File.WriteAllText(Path.Combine(cfg.WorkingFolder, SiteCode, "out.txt"), SiteCode)
        Next

        ' BAD is first in Customers, so P1 and P2 are reached only if RunPass catches and logs its
        ' failure.
        Call New FileTransferService().RunPass(cfg)

        For Each SiteCode As String In {"P1", "P2"}
            ' Each site's out.txt must reach ToSite and leave the local folder, and the server's
            ' order.xml must land in Orders.
            Assert.Equal(SiteCode, File.ReadAllText(ServerFile(SiteCode, "ToSite", "out.txt")))
            Assert.False(File.Exists(Path.Combine(cfg.WorkingFolder, SiteCode, "out.txt")))
            Assert.Equal(SiteCode, File.ReadAllText(Path.Combine(cfg.WorkingFolder, SiteCode, "Orders", "order.xml")))
        Next
    End Sub

End Class
