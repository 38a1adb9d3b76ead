''' <summary>
''' The Windows service. OnStart reads Config.xml, then runs a pass at once and every minute after.
''' </summary>
Public Class FileTransferService
    Inherits ServiceBase

    Private _Timer As Timer

    Public Shared Sub Main()
        ServiceBase.Run(New FileTransferService)
    End Sub

    Public Sub New()
        ServiceName = "svcFileTransfer"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim cfg As New Config
        cfg.ReadConfig()
        _Timer = New Timer(Sub(state) RunPass(cfg), Nothing, 0, 60000)
    End Sub

    Protected Overrides Sub OnStop()
        _Timer.Dispose()
    End Sub

    ''' <summary>
    ''' For each customer site: updates it, sends and then deletes each file directly in
    ''' WorkingFolder\SiteCode, and downloads the site's files into its Orders folder. An exception
    ''' ends that site's pass only and is written to the EventLog.
    ''' </summary>
    Public Sub RunPass(ByVal cfg As Config)
        For Each SiteCode As String In cfg.Customers
            Try
                WebServices.UpdateSite(SiteCode, cfg)
                Dim SiteFolder As String = Path.Combine(cfg.WorkingFolder, SiteCode)
                Directory.CreateDirectory(Path.Combine(SiteFolder, "Orders"))

                For Each FileName As String In Directory.GetFiles(SiteFolder)
                    WebServices.UploadFile(FileName, SiteCode, cfg)
                    File.Delete(FileName)
                Next

                WebServices.GetFiles(SiteCode, cfg)
            Catch ex As Exception
                EventLog.WriteEntry(SiteCode & ": " & ex.Message, EventLogEntryType.Error)
            End Try
        Next
    End Sub

End Class
