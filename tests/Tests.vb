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
        Assert.Equal({"A", "B", "C"}, read.Customers)
    End Sub

    <Fact>
    Public Sub ReadConfigWithoutWhitespaceReadsEveryField()
        File.WriteAllText(ConfigFile, "<Config><WorkingFolder>w</WorkingFolder><Customers><CustomerCode>A</CustomerCode><CustomerCode>B</CustomerCode>" &
            "<CustomerCode>C</CustomerCode></Customers><WarehouseCode>W1</WarehouseCode><Password>pw</Password><WSEndpoint>e</WSEndpoint>" &
            "<StaticFileName Enabled=""true"">s.xml</StaticFileName></Config>")

        Dim cfg As New Config
        cfg.ReadConfig()
        Assert.Equal({"w", "A", "B", "C", "W1", "pw", "e", "true", "s.xml"},
            {cfg.WorkingFolder, cfg.Customers(0), cfg.Customers(1), cfg.Customers(2), cfg.WarehouseCode, cfg.Password, cfg.WebServiceEndpoint, cfg.StaticFileNameEnabled, cfg.StaticFileName})
    End Sub

End Class
