''' <summary>One test a job, through the service's own OnStart, OnStop and timer handlers.</summary>
Public Class JobTests
    Inherits ServiceTest

    ''' <summary>Fields padded to 25 characters, as the 10-minute files write them.</summary>
    Shared Function Columns(ByVal ParamArray Fields() As String) As String
        ' PadRight only adds spaces and never cuts, so "10001" becomes 5 characters plus 20
        ' spaces, while a field of 25 characters or more stays whole.
        Return String.Concat(Fields.Select(Function(F) F.PadRight(25)))
    End Function

    <Fact>
    Public Sub StartRecordsVersionLogsAndArmsTimersAndStopLogs()
        ' Emptying the recorded version first means the later match proves that Start wrote it.
        CA.SetConfigItem(Config & "\Versions", "DCS_FTP_Service.exe", "")
        Dim Service As New TestService
        Service.Start()
        Assert.Equal({True, True}, {Service.Timer("tmrGenerateFile").Enabled, Service.Timer("tmrGenerateReportFile").Enabled})
        ' Intervals are in milliseconds: 60 s between log-file passes and 70 s between report-file
        ' passes.
        Assert.Equal({60000.0, 70000.0}, {Service.Timer("tmrGenerateFile").Interval, Service.Timer("tmrGenerateReportFile").Interval})
        Service.Halt()
        ' The recorded value must be the version, a bar, then a path ending in a backslash.
        Assert.Matches("^21\.0720\.02\|.+\\$", CA.GetConfigItem(Config & "\Versions", "DCS_FTP_Service.exe"))
        Assert.Contains("Start DCS_FTP_Service in Ver:21.0720.02", Log())
        Assert.Contains("LocalLogs:" & Folder & "/LocalLogs\", Log())
        Assert.Equal(ConnectionString(Port), Service.DatabaseLayer.ConnectionString)
        Service.StopService()
        Assert.Contains("DCS_FTP_Service has been stopped.", Log())
    End Sub

    <Fact>
    Public Sub TenMinuteFilesHoldRealSensorsAndAppendOnlyNewerRows()
        Transmission(1, "Logs")
        Samples("2021-06-01 06:00", "2021-06-01 06:10", "2021-06-02 06:00")
        StartDatabase()
        Dim Service As TestService = StartService()
        Service.tmrGenerateFile_Elapsed()
        ' A pass that wrote files turns on the upload timer with a 1-second interval.
        Assert.Equal({True, 1000.0}, {Service.Timer("tmrFTPFile").Enabled, Service.Timer("tmrFTPFile").Interval})
        Service.Halt()
        Dim Header As String = Columns("WMOCode", "DateTimes", "Temperature", "Humidity")
        ' The 06:00 and 06:10 samples share the 2021-06-01 file, while 2021-06-02 06:00 gets its
        ' own file named by station and date.
        Dim Day1() As String = {Header, Columns("10001", "2021/06/01 06:00:00", "20.5", "40"), Columns("10001", "2021/06/01 06:10:00", "20.5", "40")}
        Assert.Equal(Day1, LocalFile("10001_10Minute_20210601.txt"))
        Assert.Equal({Header, Columns("10001", "2021/06/02 06:00:00", "20.5", "40")}, LocalFile("10001_10Minute_20210602.txt"))
        Assert.DoesNotContain("Password", Log())
        ' Rows are added only between StopDatabase and StartDatabase, the order these tests use
        ' whenever they change data under a running service.
        StopDatabase()
        Samples("2021-06-02 06:10")
        ' A second station with no generated-file record yet starts from the first default time.
        Db.Tables("tblStations").Rows.Add("10002", "Second", "SECO", "Lordabex")
        Db.Tables("tblTransmission").Rows.Add(3, "10002", "Logs", "127.0.0.1", 21, "dcs", "dcs-ftp")
        Db.Tables("tblSensors").Rows.Add(4, "10002", "Temperature", False)
        Db.Tables("tblSamplings").Rows.Add("10002", 4, New DateTime(2021, 6, 1, 6, 0, 0), 21.5)
        StartDatabase()
        Service.tmrGenerateFile_Elapsed()
        Service.Halt()
        ' The day-one file is unchanged, so only samples newer than the last generated time are
        ' appended and no row repeats.
        Assert.Equal(Day1, LocalFile("10001_10Minute_20210601.txt"))
        ' Day two keeps its 06:00 row and gains only the 06:10 row.
        Assert.Equal({Header, Columns("10001", "2021/06/02 06:00:00", "20.5", "40"), Columns("10001", "2021/06/02 06:10:00", "20.5", "40")}, LocalFile("10001_10Minute_20210602.txt"))
        Assert.Equal({Columns("WMOCode", "DateTimes", "Temperature"), Columns("10002", "2021/06/01 06:00:00", "21.5")}, LocalFile("10002_10Minute_20210601.txt"))
    End Sub

    <Fact>
    Public Sub TenMinuteFieldsLongerThan25CharactersAreWrittenUnpadded()
        Transmission(1, "Logs")
        Db.Tables("tblSensors").Rows.Add(1, "10001", "SoilTemperatureAt50cmDepth", False)
        Db.Tables("tblSamplings").Rows.Add("10001", 1, New DateTime(2021, 6, 1, 6, 0, 0), 12.5)
        ServiceAfterTenMinutePass()
        ' The 26-character sensor name is written whole with no trailing space, and its value
        ' below is still padded to 25.
        Assert.Equal({Columns("WMOCode", "DateTimes") & "SoilTemperatureAt50cmDepth", Columns("10001", "2021/06/01 06:00:00", "12.5")}, LocalFile("10001_10Minute_20210601.txt"))
    End Sub

    <Fact>
    Public Sub SynopFilesOnePerHourWrittenOnce()
        Transmission(2, "Reports")
        Report("2021-06-01 06:00", "AAXX 01061", "SYNOP")
        Report("2021-06-01 06:30", "AAXX 01062", "SYNOP")
        ' 06:00 and 06:30 fall in hour 06 and share one file, while 09:00 and the next day's 00:00
        ' each get their own hourly file.
        Report("2021-06-01 09:00", "AAXX 01091", "SYNOP")
        Report("2021-06-02 00:00", "AAXX 02001", "SYNOP")
        StartDatabase()
        Dim Service As TestService = StartService()
        Service.tmrGenerateReportFile_Elapsed()
        Assert.Equal({True, 1000.0}, {Service.Timer("tmrFTPReportFile").Enabled, Service.Timer("tmrFTPReportFile").Interval})
        ' A second pass over the same reports must not append them again, so each file holds each
        ' report exactly once.
        Service.tmrGenerateReportFile_Elapsed()
        Service.Halt()
        Assert.Equal({"AAXX 01061", "AAXX 01062"}, LocalFile("SYNOP_10001_TEST_2021060106.SYN"))
        Assert.Equal({"AAXX 01091"}, LocalFile("SYNOP_10001_TEST_2021060109.SYN"))
        Assert.Equal({"AAXX 02001"}, LocalFile("SYNOP_10001_TEST_2021060200.SYN"))
    End Sub

    <Fact>
    Public Sub MetarFilesOnePerDayFollowTheirOwnLastTimestamp()
        Transmission(2, "Reports")
        ' This SYNOP is later than every METAR. If METAR used the SYNOP's last time, the METAR
        ' added later at 2021-06-02 06:30 would be skipped.
        Report("2021-06-02 09:00", "AAXX 02091", "SYNOP")
        Report("2021-06-01 06:00", "METAR TEST 010600Z", "METAR")
        Report("2021-06-01 06:30", "METAR TEST 010630Z", "METAR")
        Report("2021-06-02 06:00", "METAR TEST 020600Z", "METAR")
        StartDatabase()
        Dim Service As TestService = StartService()
        Service.tmrGenerateReportFile_Elapsed()
        Service.Halt()
        StopDatabase()
        Report("2021-06-02 06:30", "METAR TEST 020630Z", "METAR")
        StartDatabase()
        Service.tmrGenerateReportFile_Elapsed()
        Service.Halt()
        Assert.Equal({"METAR TEST 010600Z", "METAR TEST 010630Z"}, LocalFile("METAR_10001_TEST_20210601.MET"))
        ' The day-two METAR file gains the 06:30 report even though SYNOP output already reached
        ' 09:00 that day.
        Assert.Equal({"METAR TEST 020600Z", "METAR TEST 020630Z"}, LocalFile("METAR_10001_TEST_20210602.MET"))
        Assert.Equal({"AAXX 02091"}, LocalFile("SYNOP_10001_TEST_2021060209.SYN"))
    End Sub

    <Fact>
    Public Sub LogUploadSendsUnsentFilesAndAFileAgainAfterNewRows()
        Transmission(1, "Logs")
        Samples("2021-06-01 06:00")
        Dim Service As TestService = ServiceAfterTenMinutePass()
        Service.tmrFTPFile_Elapsed()
        ' The uploaded copy matches the local file line for line, and the FTP query then returns 0
        ' unsent files.
        Assert.Equal(LocalFile("10001_10Minute_20210601.txt"), File.ReadAllLines(Folder & "/ftp/10001_10Minute_20210601.txt"))
        Assert.Equal(0, Service.DatabaseLayer.usp_Get_tblGeneratedFile_FTP(New DataTable, "10001", "1"))
        StopDatabase()
        Samples("2021-06-01 06:10")
        StartDatabase()
        Service.tmrGenerateFile_Elapsed()
        Service.Halt()
        ' New rows appended to an already sent file mark it unsent again.
        Assert.Equal(1, Service.DatabaseLayer.usp_Get_tblGeneratedFile_FTP(New DataTable, "10001", "1"))
        Service.tmrFTPFile_Elapsed()
        ' Three lines (header plus both rows) show the whole file is sent again, not just the new
        ' row.
        Assert.Equal(3, File.ReadAllLines(Folder & "/ftp/10001_10Minute_20210601.txt").Length)
        Assert.Equal(0, Service.DatabaseLayer.usp_Get_tblGeneratedFile_FTP(New DataTable, "10001", "1"))
    End Sub

    <Fact>
    Public Sub LogUploadTickDuringARunningPassUploadsNoFileTwice()
        Transmission(1, "Logs")
        ' Samples on nine days give nine day files, so nine uploads are expected.
        Samples(Enumerable.Range(1, 9).Select(Function(Day) "2021-06-0" & Day & " 06:00").ToArray())
        Dim Service As TestService = ServiceAfterTenMinutePass()
        ' Two upload ticks run at once on separate threads. Exactly 9 upload log lines, not 18,
        ' shows each file went up once.
        Dim Passes() As Threading.Thread = {New Threading.Thread(AddressOf Service.tmrFTPFile_Elapsed), New Threading.Thread(AddressOf Service.tmrFTPFile_Elapsed)}
        Array.ForEach(Passes, Sub(Pass) Pass.Start())
        Array.ForEach(Passes, Sub(Pass) Pass.Join())
        Assert.Equal(9, Text.RegularExpressions.Regex.Matches(Log(), "has been upload into").Count)
    End Sub

    <Fact>
    Public Sub ReportUploadSendsSynopAndMetarFilesAndMarksThemSent()
        Transmission(2, "Reports")
        Report("2021-06-01 06:00", "AAXX 01061", "SYNOP")
        Report("2021-06-01 06:00", "METAR TEST 010600Z", "METAR")
        StartDatabase()
        StartFtp()
        Dim Service As TestService = StartService()
        Service.tmrGenerateReportFile_Elapsed()
        Service.Halt()
        ' Two unsent report files are expected, one SYNOP and one METAR, both for transmission 2.
        Assert.Equal(2, Service.DatabaseLayer.usp_Get_tblGeneratedReportFile_FTP(New DataTable, "10001", "2"))
        Service.tmrFTPReportFile_Elapsed()
        Assert.Equal({"AAXX 01061"}, File.ReadAllLines(Folder & "/ftp/SYNOP_10001_TEST_2021060106.SYN"))
        Assert.Equal({"METAR TEST 010600Z"}, File.ReadAllLines(Folder & "/ftp/METAR_10001_TEST_20210601.MET"))
        Assert.Equal(0, Service.DatabaseLayer.usp_Get_tblGeneratedReportFile_FTP(New DataTable, "10001", "2"))
    End Sub

    <Fact>
    Public Sub InstallerHoldsNetworkServiceProcessInstallerAndServiceInstaller()
        Dim Installers As Configuration.Install.InstallerCollection = New Installer1().Installers
        ' There are exactly two installers, in this order: the process installer running as
        ' NetworkService, then the service installer.
        Assert.Equal(2, Installers.Count)
        Assert.Equal(ServiceProcess.ServiceAccount.NetworkService, CType(Installers(0), ServiceProcess.ServiceProcessInstaller).Account)
        Assert.IsType(Of ServiceProcess.ServiceInstaller)(Installers(1))
    End Sub
End Class
