''' <summary>The error paths that the jobs rest on.</summary>
Public Class ErrorPathTests
    Inherits ServiceTest

    <Fact>
    Public Sub PassesWithTheDatabaseDownLogItWriteNothingAndRunAgainNextTick()
        ' StartDatabase is not called until after the failing ticks, so these first ticks run with
        ' the database down.
        Transmission(1, "Logs")
        Samples("2021-06-01 06:00")
        Dim Service As TestService = StartService()
        Service.tmrGenerateFile_Elapsed()
        ' After the failed pass the generate timer is armed again and the upload timer stays off.
        ' The failure neither stops the job nor queues an upload.
        Assert.Equal({True, False}, {Service.Timer("tmrGenerateFile").Enabled, Service.Timer("tmrFTPFile").Enabled})
        Service.Halt()
        Service.tmrGenerateReportFile_Elapsed()
        Service.Halt()
        Assert.Contains("DatabaseLayer.Connection_Open():", Log())
        Assert.Contains("DB Error->usp_GetStationInfo_Load_Dcs:", Log())
        ' The missing local folder shows the failed pass wrote no file.
        Assert.False(Directory.Exists(Folder & "/LocalLogs"))
        ' SqlClient's pool holds a failed connect's error for some seconds; the next tick comes 60 s later.
        SqlClient.SqlConnection.ClearAllPools()
        ' The same service object, ticked once the database is up, writes the day's file, so the
        ' earlier failure left nothing blocking the next pass.
        StartDatabase()
        Service.tmrGenerateFile_Elapsed()
        Service.Halt()
        Assert.True(File.Exists(Folder & "/LocalLogs/10001_10Minute_20210601.txt"))
    End Sub

    <Fact>
    Public Sub RefusedFtpLoginLeavesTheFileUnsentForTheNextPass()
        Transmission(1, "Logs", Password:="wrong")
        Samples("2021-06-01 06:00")
        Dim Service As TestService = ServiceAfterTenMinutePass()
        Service.tmrFTPFile_Elapsed()
        Assert.Contains("FTP has error:", Log())
        Assert.Empty(Directory.GetFiles(Folder & "/ftp"))
        ' The FTP query still returns 1, where a successful upload leaves 0 in the other tests, so
        ' the file stays listed for the next pass.
        Assert.Equal(1, Service.DatabaseLayer.usp_Get_tblGeneratedFile_FTP(New DataTable, "10001", "1"))
    End Sub

    <Fact>
    Public Sub DataLayerReturnCodesWithTheServerDown()
        ' Nothing is started on Port, so every call below meets a server that does not answer.
        Dim DataLayer As New clsDataBase(ConnectionString(Port))
        ' -1 from the read and 2 from the insert-or-update are the codes these data-layer calls
        ' return on a database error.
        Assert.Equal(-1, DataLayer.usp_Get_tblGeneratedFile(New DataTable, "10001", "1"))
        Assert.Equal(2, DataLayer.usp_Insert_or_update_tblGeneratedFile(Folder & "/f.txt", Now, "1000120210601", "10001", "1"))
        Assert.Contains("DB error->usp_Get_tblGeneratedFile:", Log())
        ' A logging folder that can't be made costs the log line only, on every call.
        CA.SetConfigItem(Config, "LoggingPath", UnwritableFolder())
        Assert.Equal(-1, DataLayer.usp_Get_tblGeneratedFile(New DataTable, "10001", "1"))
        Assert.Equal(-1, DataLayer.usp_Get_tblGeneratedFile(New DataTable, "10001", "1"))
    End Sub

    Function UnwritableFolder() As String
        File.WriteAllText(Folder & "/file", "")
        ' A folder path under an existing plain file can never be created, whatever permissions
        ' the test runs with.
        Return Folder & "/file/Logs\"
    End Function

    <Fact>
    Public Sub ServiceStartsAndWritesFilesWhenItsLogFolderCannotBeMade()
        Transmission(1, "Logs")
        Samples("2021-06-01 06:00")
        CA.SetConfigItem(Config, "LoggingPath", UnwritableFolder())
        ' The 60-second limit turns a hang during start into a failed assertion rather than a
        ' stuck test run.
        Assert.True(Task.Run(AddressOf ServiceAfterTenMinutePass).Wait(60000))
        Assert.True(File.Exists(Folder & "/LocalLogs/10001_10Minute_20210601.txt"))
    End Sub
End Class
