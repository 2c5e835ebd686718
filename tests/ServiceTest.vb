''' <summary>
''' Each test gets its own folder (LocalLogs, Logs, ftp, the stand-in's data), the registry
''' settings pointing at it, station 10001 (TEST) in its data, and, when it asks, the SQL Server
''' stand-in on a free port and Debian's FTP server on port 21, as start.sh starts them.
''' </summary>
Public MustInherit Class ServiceTest
    Implements IDisposable
    Protected Const Config As String = "Software\Lordabex\AWS\Config"
    ''' <summary>
    ''' The folder name comes from a new hyphen-free GUID, so each test instance gets its own files,
    ''' and Dispose deletes the whole tree.
    ''' </summary>
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dcs-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Binding to port 0 lets the operating system pick an unused loopback port. The same number
    ''' goes into the connection string written to the registry and is passed to the database
    ''' process.
    ''' </summary>
    Protected ReadOnly Port As Integer = FreePort()
    Protected ReadOnly Db As New DataSet
    Protected ReadOnly CA As New clsConfigAccess
    ''' <summary>
    ''' Start adds each process it launches here, and Dispose kills and awaits them.
    ''' </summary>
    ReadOnly Servers As New List(Of Process)
    Dim Database As Process

    Sub New()
        Directory.CreateDirectory(Folder & "/ftp")
        CA.SetConfigItem(Config, "LocalLogs", Folder & "/LocalLogs\")
        CA.SetConfigItem(Config, "LoggingPath", Folder & "/Logs\")
        CA.SetConfigItem(Config, "OBSDBConnectionString", ConnectionString(Port))
        ' The schema defines the tables, and Rows.Add fills each row's values in that schema's
        ' column order.
        Db.ReadXmlSchema(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OBSDB.xml"))
        Db.Tables("tblStations").Rows.Add("10001", "Test", "TEST", "Lordabex")
    End Sub

    Shared Function ConnectionString(ByVal Port As Integer) As String
        Return "Data Source=127.0.0.1," & Port & ";Initial Catalog=OBSDB;User ID=dcs;Password=dcs;Connect Timeout=3"
    End Function

    Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ' The listener is stopped right after the port is read, so the number can be handed to
        ' another server.
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Protected Sub Transmission(ByVal ID As Integer, ByVal DataType As String, Optional ByVal Password As String = "dcs-ftp")
        Db.Tables("tblTransmission").Rows.Add(ID, "10001", DataType, "127.0.0.1", 21, "dcs", Password)
    End Sub

    ''' <summary>Temperature and Humidity are real sensors, DewPoint a virtual one.</summary>
    Protected Sub Samples(ByVal ParamArray Times() As String)
        ' Sensors are added only on the first call, so later calls add samplings without
        ' duplicating sensor rows.
        If Db.Tables("tblSensors").Rows.Count = 0 Then
            Db.Tables("tblSensors").Rows.Add(1, "10001", "Temperature", False)
            Db.Tables("tblSensors").Rows.Add(2, "10001", "Humidity", False)
            Db.Tables("tblSensors").Rows.Add(3, "10001", "DewPoint", True)
        End If
        For Each Time As String In Times
            For Sensor As Integer = 1 To 3
                ' The sensor number indexes the value array: sensor 1 gets 20.5, sensor 2 gets 40
                ' and sensor 3 gets 5.5. Two times therefore add six rows.
                Db.Tables("tblSamplings").Rows.Add("10001", Sensor, DateTime.Parse(Time, Globalization.CultureInfo.InvariantCulture), {20.5, 40, 5.5}(Sensor - 1))
            Next
        Next
    End Sub

    Protected Sub Report(ByVal Time As String, ByVal Content As String, ByVal ReportType As String)
        ' The ID is the row count plus one, so the first report gets 1 and the next 2. After
        ' StopDatabase reloads the data, numbering continues from the rows read back.
        Db.Tables("tblReports").Rows.Add(Db.Tables("tblReports").Rows.Count + 1, "10001", DateTime.Parse(Time, Globalization.CultureInfo.InvariantCulture), Content, ReportType)
    End Sub

    Protected Sub StartDatabase()
        ' The data is written with its schema so the database process can load both. Rows added
        ' after this reach it only through StopDatabase and another StartDatabase.
        Db.WriteXml(Folder & "/OBSDB.xml", XmlWriteMode.WriteSchema)
        Database = Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe") & """ " & Port & " """ & Folder & "/OBSDB.xml""", Port)
    End Sub

    ''' <summary>Stops the stand-in and reads back what it wrote, so rows can be added before it starts again.</summary>
    Protected Sub StopDatabase()
        ' Killing and then waiting ensures the process has exited before its file is read back.
        Database.Kill()
        Database.WaitForExit()
        ' Clear empties the rows but keeps the schema, which ReadXml then refills.
        Db.Clear()
        Db.ReadXml(Folder & "/OBSDB.xml")
        ' Pooled connections to the killed process are dropped, so the next connection opens a new
        ' one.
        SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Protected Sub StartFtp()
        ' The server is rooted at the ftp folder with write permission, and its login matches
        ' Transmission's default.
        Start("/usr/bin/python3", "-m pyftpdlib -p 21 -w -d """ & Folder & "/ftp"" -u dcs -P dcs-ftp", 21)
    End Sub

    Function Start(ByVal Program As String, ByVal Arguments As String, ByVal ListensOn As Integer) As Process
        Dim Server As Process = Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Output is read asynchronously so the redirected pipes are drained.
        Server.BeginOutputReadLine()
        Server.BeginErrorReadLine()
        Servers.Add(Server)
        ' Start polls up to 100 times, 100 ms apart (about 10 seconds), and returns on the first
        ' successful connect.
        For Attempt As Integer = 1 To 100
            Try
                Call New Net.Sockets.TcpClient("127.0.0.1", ListensOn).Close()
                Return Server
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException(Program & " " & Arguments)
    End Function

    ''' <summary>The service as mono-service starts it, its timers then stopped so that the test calls the handlers itself.</summary>
    Protected Function StartService() As TestService
        StartService = New TestService
        StartService.Start()
        ' Halt disables the five timers, so nothing runs until the test calls a handler.
        StartService.Halt()
    End Function

    ''' <summary>Starts the stand-in, the FTP server and the service, and runs one 10-minute pass.</summary>
    Protected Function ServiceAfterTenMinutePass() As TestService
        StartDatabase()
        StartFtp()
        ServiceAfterTenMinutePass = StartService()
        ServiceAfterTenMinutePass.tmrGenerateFile_Elapsed()
        ' Halt runs again after the handler, leaving every timer disabled.
        ServiceAfterTenMinutePass.Halt()
    End Function

    Protected Function Log() As String
        ' Every .txt file under Logs, including subfolders, is joined in the order GetFiles
        ' returns them.
        Return String.Concat(Directory.GetFiles(Folder & "/Logs", "*.txt", SearchOption.AllDirectories).Select(Function(F) File.ReadAllText(F)))
    End Function

    Protected Function LocalFile(ByVal Name As String) As String()
        Return File.ReadAllLines(Folder & "/LocalLogs/" & Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Server As Process In Servers
            ' Processes that have already exited are not killed, but all are awaited before the
            ' folder is deleted.
            If Not Server.HasExited Then Server.Kill()
            Server.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class TestService
    Inherits DCS_FTP_Service

    Public Sub Start()
        OnStart(Nothing)
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub

    Public Function Timer(ByVal Name As String) As Timers.Timer
        ' Reflection reads the base class's non-public instance property of that name.
        Return GetType(DCS_FTP_Service).GetProperty(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me)
    End Function

    Public Sub Halt()
        For Each Name As String In {"tmrGenerateFile", "tmrGenerateReportFile", "tmrGenerateFileDaily", "tmrFTPFile", "tmrFTPReportFile"}
            Timer(Name).Enabled = False
        Next
    End Sub
End Class
