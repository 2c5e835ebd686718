' Runs stored procedures on a SQL Server database for station sensors, logger modules, samplings,
' reports and generated files, and writes its own text log. Each data method builds a fresh
' SqlConnection from the string held by m_Connection, so the calls share no open connection;
' m_CONN is touched only by Connection_Open and Connection_Close. Readers fill a new DataSet
' through a SqlDataAdapter and hand the table back through a ByRef argument, while writers open a
' connection, call ExecuteNonQuery and return a numeric status. Most failures become a WriteLogs
' line and a status code rather than an exception. Option Compare Text makes = and <> on strings
' case-insensitive throughout.
Option Compare Text

Public Class clsDataBase
    ''' <summary>
    ''' Report kinds. The members take the implicit values 0 to 13 in declaration order, so SYNOP is
    ''' 0 and SYNOP_BUFR is 7, and each plain kind sits seven places before its _BUFR counterpart.
    ''' Inserting or reordering members changes these numbers for any code that stores or compares
    ''' them as integers.
    ''' </summary>
    Public Enum REP_TYPE
        SYNOP
        METAR
        METARHALFHOUR
        SPECI
        BOUY
        CLIMAT
        MINMAX
        SYNOP_BUFR
        METAR_BUFR
        METARHALFHOUR_BUFR
        SPECI_BUFR
        BOUY_BUFR
        CLIMAT_BUFR
        MINMAX_BUFR
    End Enum
    ''' <summary>
    ''' Set while WriteLogs is writing a file and cleared when it finishes. Other WriteLogs calls on
    ''' this instance wait on LogLock meanwhile.
    ''' </summary>
    Public busy_logfile As Boolean = False
    ''' <summary>
    ''' Private to each instance, so it serialises WriteLogs calls only among callers that share
    ''' this clsDataBase object; separate instances lock separate objects.
    ''' </summary>
    Private ReadOnly LogLock As New Object
    Dim CA As New clsConfigAccess
    ''' <summary>
    ''' Key path given as the first argument to every GetConfigItem call in this class, both for
    ''' LoggingPath in WriteLogs and for EVENTLOGSENDER in usp_tblLogs_Insert.
    ''' </summary>
    Const RegPath As String = "Software\Lordabex\AWS\Config"
    ''' <summary>
    ''' Set once by whichever constructor runs. Every data method copies its ConnectionString into a
    ''' new SqlConnection, and the ConnectionString and ServerName properties read from it.
    ''' </summary>
    Private m_Connection As clsConnection
    ''' <summary>
    ''' Opened and closed only through Connection_Open and Connection_Close; none of the
    ''' stored-procedure methods below use this object.
    ''' </summary>
    Dim m_CONN As New SqlClient.SqlConnection
    ''' <summary>
    ''' Takes a complete connection string. m_CONN receives the string that m_Connection exposes
    ''' after construction, so both hold the same value.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        '************************************************************************
        'Purpose    :   'Establishes a new ADO connection
        '************************************************************************
        m_Connection = New clsConnection(ConnectionString)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    ''' <summary>
    ''' Builds the connection from server, data source and login values. TimeOut defaults to 15 and
    ''' is passed to clsConnection unchanged.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, Optional ByVal TimeOut As Integer = 15)
        m_Connection = New clsConnection(ServerName, DataSource, USERID, Password, TimeOut)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    ''' <summary>
    ''' Same as the overload above but without user name and password; the resulting login is
    ''' decided inside clsConnection.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        m_Connection = New clsConnection(ServerName, DataSource, TimeOut)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    Public Sub Connection_Open()
        ' SqlConnection.Open throws when the connection is already open, so closing first lets a
        ' second call reopen instead of failing.
        If m_CONN.State = ConnectionState.Open Then
            m_CONN.Close()
        End If
        m_CONN.Open()
    End Sub
    Public Sub Connection_Close()
        m_CONN.Close()
    End Sub
    ''' <summary>
    ''' Marks daily data as sent by running usp_tblDaily_Update_IsSent with DT as its only
    ''' parameter. Returns 0 on success, 1 when the procedure call fails and 2 when the connection
    ''' cannot be opened. The Finally closes the connection on every path, including the early
    ''' Return 1.
    ''' </summary>
    Public Function Daily_Update_Sent(ByVal DT As DateTime) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnt As New SqlClient.SqlConnection
        cnt.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnt
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnt.Open()
            Try
                cmd.CommandText = "usp_tblDaily_Update_IsSent"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@DateTimeMilady", DT)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->Reports_Update_Sent:1:" & ex.Message, "Debug")
                ' Closing here and again in the outer Finally does no harm, because Close on an
                ' already closed SqlConnection does nothing.
                cnt.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->Daily_Update_Sent:2:" & ex.Message, "Debug")
            Return 2
        Finally
            cnt.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the transmission rows of one station code into tbltransmission. Returns 0 on success
    ''' and -1 on any failure, including failures while building the command. Because the ByRef
    ''' assignment comes after Fill, the caller's table is left as it was when anything fails.
    ''' </summary>
    Public Function tbltransmissionSelect_All(ByRef tbltransmission As DataTable, ByVal wmocode As String) As Long
        Try
            Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
            Dim DatasetStudy As New DataSet
            Dim cmd As New SqlClient.SqlCommand
            Dim cnn As New SqlClient.SqlConnection
            cnn.ConnectionString = m_Connection.ConnectionString
            cmd.Connection = cnn
            cmd.CommandType = CommandType.StoredProcedure
            SqlDataAdapter1.SelectCommand = cmd
            cmd.CommandText = "usp_tbltransmissionSelect_All"
            cmd.Parameters.AddWithValue("@wmocode", wmocode)
            Try
                ' A newly created DataSet has no table of this name, so the lookup yields Nothing
                ' and the empty Catch absorbs the exception from Clear; the same guard recurs in
                ' the other readers.
                DatasetStudy.Tables("usp_tbltransmissionSelect_All").Clear()
            Catch ex As Exception
            End Try
            ' Fill opens the closed connection itself and closes it again when done, which is why
            ' the readers contain no Open or Close.
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tbltransmissionSelect_All")
            tbltransmission = DatasetStudy.Tables("usp_tbltransmissionSelect_All")
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->usp_tbltransmissionSelect_All(2):: " & ex.Message, "Error_Log")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills tblSensors with every row of usp_tblSensorTypes_SelectAll. Nothing is returned, so a
    ''' failure shows only as a log line and an unchanged tblSensors.
    ''' </summary>
    Public Sub GetSensorTypeList(ByRef tblSensors As DataTable, ByVal ISLogedError As Boolean, ByVal LogNumber As Long)
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblSensorTypes_SelectAll"
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblSensorTypes_SelectAll")
            tblSensors = DatasetStudy.Tables("usp_tblSensorTypes_SelectAll")
        Catch ex As Exception
            WriteLogs("DB error->usp_tblSensorTypes_SelectAll:" & ex.Message, "Debug")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the sensors of one station and times the Fill. Returns a boxed 0 on success or 2 on
    ''' failure; response_time is written only on success.
    ''' </summary>
    Public Function GetSensors_Of_Station(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByRef response_time As Long) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_GetSensorsOfStation"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            Try
                DatasetStudy.Tables("usp_GetSensorsOfStation").Clear()
            Catch ex As Exception
            End Try
            Dim t1, t2 As Long
            ' Now.Ticks counts 100-nanosecond units. The span covers the whole Fill, including the
            ' connection being opened inside it.
            t1 = Now.Ticks
            SqlDataAdapter1.Fill(DatasetStudy, "usp_GetSensorsOfStation")
            t2 = Now.Ticks
            tblSensors = DatasetStudy.Tables("usp_GetSensorsOfStation")
            ' Dividing ticks by 10^4 gives milliseconds: a difference of 2,500,000 ticks becomes
            ' 250. The ^ operator yields a Double, which is rounded when stored into the Long.
            response_time = (t2 - t1) / 10 ^ 4
        Catch ex As Exception
            WriteLogs("DB error->usp_GetSensorsOfStation:" & ex.Message, "Debug")
            Return 2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Fills tblModules with the logger modules of the named station. Like GetSensorTypeList it
    ''' returns nothing, so a failure leaves tblModules unchanged and is reported only through the
    ''' log.
    ''' </summary>
    Public Sub GetLoggerModules_Of_Staion(ByRef tblModules As DataTable, ByVal StationName As String)
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_GetLoggerModulesByStationName"
            cmd.Parameters.AddWithValue("@StationName", StationName)
            Try
                DatasetStudy.Tables("usp_GetLoggerModulesByStationName").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_GetLoggerModulesByStationName")
            tblModules = DatasetStudy.Tables("usp_GetLoggerModulesByStationName")
        Catch ex As Exception
            WriteLogs("DB error->usp_GetLoggerModulesByStationName:" & ex.Message, "Debug")
        End Try
    End Sub


    ''' <summary>
    ''' Returns the number of generated-file rows that match the station and transmission. The
    ''' result is 0 when none match and -1 on failure, so callers can tell an empty result from an
    ''' error. TransmissionID is a String, so it is sent as a text parameter.
    ''' </summary>
    Public Function usp_Get_tblGeneratedFile_FTP(ByRef tblReports As DataTable, ByVal WMOCode As String, ByVal TransmissionID As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_Get_tblGeneratedFile_FTP"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
            Try
                DatasetStudy.Tables("usp_Get_tblGeneratedFile_FTP").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_Get_tblGeneratedFile_FTP")
            tblReports = DatasetStudy.Tables("usp_Get_tblGeneratedFile_FTP")
            ' The row count serves as the success value, so 0 means an empty result rather than a
            ' failure.
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_Get_tblGeneratedFile_FTP:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same contract as usp_Get_tblGeneratedFile_FTP, run against the report-file procedure: the
    ''' row count, 0 when nothing matches, -1 on failure.
    ''' </summary>
    Public Function usp_Get_tblGeneratedReportFile_FTP(ByRef tblReports As DataTable, ByVal WMOCode As String, ByVal TransmissionID As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_Get_tblGeneratedReportFile_FTP"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
            Try
                DatasetStudy.Tables("usp_Get_tblGeneratedReportFile_FTP").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_Get_tblGeneratedReportFile_FTP")
            tblReports = DatasetStudy.Tables("usp_Get_tblGeneratedReportFile_FTP")
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_Get_tblGeneratedReportFile_FTP:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of the _FTP reader without the FTP suffix, with the same two filters and the
    ''' same count-or-minus-one return.
    ''' </summary>
    Public Function usp_Get_tblGeneratedFile(ByRef tblReports As DataTable, ByVal wmocode As String, ByVal Transmissionid As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_Get_tblGeneratedFile"
            cmd.Parameters.AddWithValue("@wmocode", wmocode)
            cmd.Parameters.AddWithValue("@TransmissionID", Transmissionid)
            Try
                DatasetStudy.Tables("usp_Get_tblGeneratedFile").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_Get_tblGeneratedFile")
            tblReports = DatasetStudy.Tables("usp_Get_tblGeneratedFile")
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_Get_tblGeneratedFile:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Selects the METAR reports to send for one station within a time window. StartDateTime and
    ''' EndDateTime are Strings, so AddWithValue sends them as text and any conversion is left to
    ''' the stored procedure. Returns the row count or -1.
    ''' </summary>
    Public Function usp_tblReports_SelectSendingReports_Metar(ByRef tblReports As DataTable, ByVal wmocode As String, ByVal StartDateTime As String, ByVal EndDateTime As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblReports_SelectSendingReports_Metar"
            cmd.Parameters.AddWithValue("@wmocode", wmocode)
            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            Try
                DatasetStudy.Tables("usp_tblReports_SelectSendingReports_Metar").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblReports_SelectSendingReports_Metar")
            tblReports = DatasetStudy.Tables("usp_tblReports_SelectSendingReports_Metar")
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_tblReports_SelectSendingReports_Metar:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' SYNOP counterpart of the METAR reader: the same three parameters and the same
    ''' count-or-minus-one return.
    ''' </summary>
    Public Function usp_tblReports_SelectSendingReports_Synop(ByRef tblReports As DataTable, ByVal wmocode As String, ByVal StartDateTime As String, ByVal EndDateTime As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblReports_SelectSendingReports_Synop"
            cmd.Parameters.AddWithValue("@wmocode", wmocode)
            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            Try
                DatasetStudy.Tables("usp_tblReports_SelectSendingReports_Synop").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblReports_SelectSendingReports_Synop")
            tblReports = DatasetStudy.Tables("usp_tblReports_SelectSendingReports_Synop")
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_tblReports_SelectSendingReports_Synop:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds ReportType to the station and transmission filters. Returns the row count, 0 when
    ''' nothing matches, or -1 on failure.
    ''' </summary>
    Public Function usp_Get_tblGeneratedReportFile(ByRef tblReports As DataTable, ByVal wmocode As String, ByVal Transmissionid As String, ByVal ReportType As String) As Long
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_Get_tblGeneratedReportFile"
            cmd.Parameters.AddWithValue("@wmocode", wmocode)
            cmd.Parameters.AddWithValue("@TransmissionID", Transmissionid)
            cmd.Parameters.AddWithValue("@ReportType", ReportType)
            Try
                DatasetStudy.Tables("usp_Get_tblGeneratedReportFile").Clear()
            Catch ex As Exception

            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_Get_tblGeneratedReportFile")
            tblReports = DatasetStudy.Tables("usp_Get_tblGeneratedReportFile")
            Return tblReports.Rows.Count
        Catch ex As Exception
            WriteLogs("DB error->usp_Get_tblGeneratedReportFile:" & ex.Message, "Debug")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes each row of tblModules to the station through usp_LoggerModuleDefenition, one call
    ''' per row. Each row needs the columns LoggerModuleID, LoggerModuleName, LoggerModuleModel,
    ''' VendorName, SerialNumber, HardwareVersion, SoftwareVersion and ChannelNumber. Returns 0 when
    ''' all rows succeed, 1 at the first failing row and 2 on other errors inside the Try. An empty
    ''' table returns 0 without any call.
    ''' </summary>
    Public Function DefineLoggerModules_For_Staion(ByRef tblModules As DataTable, ByVal StationName As String) As Object
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        ' Open sits outside the Try, so a connection failure goes to the caller as an exception
        ' instead of becoming a status code.
        cnn.Open()
        Try
            cmd.CommandText = "usp_LoggerModuleDefenition"
            Dim i As Long
            For i = 0 To tblModules.Rows.Count - 1
                ' The same command is reused for every row. Clearing first stops it from carrying
                ' the previous row's parameters as well.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@StationName", StationName)
                cmd.Parameters.AddWithValue("@LoggerModuleID", tblModules.Rows(i)("LoggerModuleID"))
                cmd.Parameters.AddWithValue("@LoggerModuleName", tblModules.Rows(i)("LoggerModuleName"))
                cmd.Parameters.AddWithValue("@LoggerModuleModel", tblModules.Rows(i)("LoggerModuleModel"))
                cmd.Parameters.AddWithValue("@VendorName", tblModules.Rows(i)("VendorName"))
                cmd.Parameters.AddWithValue("@SerialNumber", tblModules.Rows(i)("SerialNumber"))
                cmd.Parameters.AddWithValue("@HardwareVersion", tblModules.Rows(i)("HardwareVersion"))
                cmd.Parameters.AddWithValue("@SoftwareVersion", tblModules.Rows(i)("SoftwareVersion"))
                cmd.Parameters.AddWithValue("@ChannelNumber", tblModules.Rows(i)("ChannelNumber"))
                Try
                    ' No transaction wraps the loop, so rows written before a failing row stay in
                    ' the database when 1 is returned.
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    cnn.Close()
                    Return 1
                End Try
            Next
            Return 0
        Catch ex As Exception
            ' This Catch has no Return. Assigning to the function name sets the value that is
            ' returned once the Finally has closed the connection.
            DefineLoggerModules_For_Staion = 2
            WriteLogs("DB error->usp_LoggerModuleDefenition:" & ex.Message, "Debug")
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the known sensors of one station. Returns a boxed 0, or 2 after logging a failure;
    ''' tblSensors is replaced only on success.
    ''' </summary>
    Public Function GetKnownSensors_Of_Station(ByRef tblSensors As DataTable, ByVal WMOCode As String) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_GetKnownSensorsOfStation"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            Try
                DatasetStudy.Tables("usp_GetKnownSensorsOfStation").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_GetKnownSensorsOfStation")
            tblSensors = DatasetStudy.Tables("usp_GetKnownSensorsOfStation")
        Catch ex As Exception
            WriteLogs("DB error->2-GetKnownSensors_Of_Station:" & ex.Message, "Debug")
            Return 2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Same as GetKnownSensors_Of_Station but runs usp_GetKnownSensorsOfStation_WithoutVirtual,
    ''' with the same 0 or 2 return.
    ''' </summary>
    Public Function GetKnownSensors_Of_Station_WithoutVirtual(ByRef tblSensors As DataTable, ByVal WMOCode As String) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_GetKnownSensorsOfStation_WithoutVirtual"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            Try
                DatasetStudy.Tables("usp_GetKnownSensorsOfStation_WithoutVirtual").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_GetKnownSensorsOfStation_WithoutVirtual")
            tblSensors = DatasetStudy.Tables("usp_GetKnownSensorsOfStation_WithoutVirtual")
        Catch ex As Exception
            WriteLogs("DB error->2-GetKnownSensors_Of_Station_WithoutVirtual:" & ex.Message, "Debug")
            Return 2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Inserts one sampling per sensor row for the station, reading JoinSensorType_LoggerModuleID,
    ''' SensorValue and LastValueUpdatedDateTime from each row. Returns 0 when every eligible row is
    ''' written, 1 at the first failed row and 2 when the connection cannot be opened. Rows inserted
    ''' before a failure stay in the database.
    ''' </summary>
    Public Function InsertAWSLogsIntoSampling(ByVal tblSensors As DataTable, ByVal WMOCode As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            For i As Integer = 0 To tblSensors.Rows.Count - 1
                Dim dr As DataRow = tblSensors.Rows(i)
                Try
                    ' Rows whose SensorAliasName equals NA are skipped. Under Option Compare Text
                    ' this test also matches na or Na.
                    If tblSensors.Rows(i)("SensorAliasName") <> "NA" Then
                        cmd.Parameters.Clear()
                        cmd.CommandText = "usp_tblSamplings_Insert_For_Station"
                        cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
                        cmd.Parameters.AddWithValue("@Fk_JoinSensorType_LoggerModuleID", dr("JoinSensorType_LoggerModuleID"))
                        cmd.Parameters.AddWithValue("@Value", dr("SensorValue"))
                        cmd.Parameters.AddWithValue("@SampleDateTime", dr("LastValueUpdatedDateTime"))
                        cmd.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    WriteLogs("DB error->usp_tblSamplings_Insert_For_Station:" & ex.Message, "Debug")
                    cnn.Close()
                    Return 1
                End Try
                dr = Nothing
            Next
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->usp_tblSamplings_Insert_For_Station 2:" & ex.Message, "Debug")
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Fetches mean values for the station between the two times, with Senaliasname as a further
    ''' parameter. Returns a boxed 0 or 3. Senaliasname is passed ByRef but is only read here.
    ''' </summary>
    Public Function usp_tblMeanValues_BySensors(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByRef Senaliasname As String) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        ' CommandTimeout is in seconds, so 60000 allows about 16.7 hours before the command is
        ' abandoned.
        cmd.CommandTimeout = 60000
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_tblMeanValues_BySensors"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            cmd.Parameters.AddWithValue("@Senaliasname", Senaliasname)
            Try
                DatasetStudy.Tables("usp_tblMeanValues_BySensors").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblMeanValues_BySensors")
            tblSensors = DatasetStudy.Tables("usp_tblMeanValues_BySensors")
        Catch ex As Exception
            WriteLogs("DB error->-usp_tblMeanValues_BySensors:" & ex.Message, "Debug")
            Return 3
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Loads the output of usp_Synch_Logs_with_Pivot_OnlyRealSensor for the station between the two
    ''' times. Response_delay receives the Fill time in milliseconds, worked out as in
    ''' GetSensors_Of_Station, and is set only on success. Returns a boxed 0 or 3.
    ''' </summary>
    Public Function Report_By_Sensor_with_Pivot_OnlyRealSensor(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByRef Response_delay As Long) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        ' The same 60000-second limit as usp_tblMeanValues_BySensors.
        cmd.CommandTimeout = 60000
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_Synch_Logs_with_Pivot_OnlyRealSensor"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            Try
                DatasetStudy.Tables("usp_Synch_Logs_with_Pivot_OnlyRealSensor").Clear()
            Catch ex As Exception
            End Try
            Dim t1, t2 As Long
            t1 = Now.Ticks
            SqlDataAdapter1.Fill(DatasetStudy, "usp_Synch_Logs_with_Pivot_OnlyRealSensor")
            t2 = Now.Ticks
            tblSensors = DatasetStudy.Tables("usp_Synch_Logs_with_Pivot_OnlyRealSensor")
            Response_delay = (t2 - t1) / 10 ^ 4
        Catch ex As Exception
            WriteLogs("DB error->3-Report_By_Sensor_with_Pivot_OnlyRealSensor:" & ex.Message, "Debug")
            Return 3
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Loads daily rows for the station through usp_tblDaily_DateTime. Returns a boxed 0 or 3; on
    ''' failure tblDaily is left unchanged.
    ''' </summary>
    Public Function GetDailyParamByDate(ByRef tblDaily As DataTable, ByVal WMOCode As String, ByVal StartDateTime As String, ByVal EndDateTime As String) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd

        Try
            cmd.CommandText = "usp_tblDaily_DateTime"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            ' IS_SENT is fixed at False, so this method cannot request rows already marked as
            ' sent.
            cmd.Parameters.AddWithValue("@IS_SENT", False)
            Try
                DatasetStudy.Tables("usp_tblDaily_DateTime").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblDaily_DateTime")
            tblDaily = DatasetStudy.Tables("usp_tblDaily_DateTime")

        Catch ex As Exception
            WriteLogs("DB error->3-usp_tblDaily_DateTime:" & ex.Message, "Debug")
            Return 3
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Runs usp_ClearLoggerModulesByStationName for the station. Returns 0 on success and 2 on any
    ''' failure, whether it happens while opening or while executing.
    ''' </summary>
    Public Function ClearAllModulesByStation(ByVal StationName As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            cmd.Parameters.AddWithValue("@StationName", StationName)
            cmd.CommandText = "usp_ClearLoggerModulesByStationName"
            cmd.ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->usp_ClearLoggerModulesByStationName :" & ex.Message, "Debug")
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    Public Function GetSampling_For_Synch(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal LastReadOut_SampleID As Decimal) As Object
        Dim SqlDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim DatasetStudy As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        SqlDataAdapter1.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblSamplings_Synch_With_DCS"
            cmd.Parameters.AddWithValue("@SampleID", LastReadOut_SampleID)
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            Try
                DatasetStudy.Tables("usp_tblSamplings_Synch_With_DCS").Clear()
            Catch ex As Exception
            End Try
            SqlDataAdapter1.Fill(DatasetStudy, "usp_tblSamplings_Synch_With_DCS")
            tblSensors = DatasetStudy.Tables("usp_tblSamplings_Synch_With_DCS")
        Catch ex As Exception
            WriteLogs("DB error->GetSampling_For_Synch_2:" & ex.Message, "Debug")
            Return 2
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Records a generated file for the station and transmission: the full file name, the
    ''' generation time and FileOfDay. Returns 0, or 1 when the procedure fails, which is logged, or
    ''' 2 when Open fails, which is returned without a log line.
    ''' </summary>
    Public Function usp_Insert_or_update_tblGeneratedFile(ByVal FullFileName As String, ByVal GenDatetime As DateTime, ByVal FileOfDay As String, ByVal wmocode As String, ByVal TransmissionID As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Insert_or_update_tblGeneratedFile"
                cmd.Parameters.AddWithValue("@wmocode", wmocode)
                cmd.Parameters.AddWithValue("@Filename", FullFileName)
                cmd.Parameters.AddWithValue("@fileDateTime", GenDatetime)
                cmd.Parameters.AddWithValue("@FileOfDay", FileOfDay)
                cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Insert_or_update_tblGeneratedFile:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Report-file counterpart of usp_Insert_or_update_tblGeneratedFile that also sends ReportType.
    ''' Both failure paths are logged, with 1 for the procedure call and 2 for Open.
    ''' </summary>
    Public Function usp_Insert_or_Update_tblGeneratedReportFile(ByVal FullFileName As String, ByVal GenDatetime As DateTime, ByVal FileOfDay As String, ByVal wmocode As String, ByVal TransmissionID As String, ByVal ReportType As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Insert_or_Update_tblGeneratedReportFile"
                cmd.Parameters.AddWithValue("@wmocode", wmocode)
                cmd.Parameters.AddWithValue("@Filename", FullFileName)
                cmd.Parameters.AddWithValue("@fileDateTime", GenDatetime)
                cmd.Parameters.AddWithValue("@FileOfDay", FileOfDay)
                cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
                cmd.Parameters.AddWithValue("@ReportType", ReportType)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Insert_tblGeneratedReportFile:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->*usp_Insert_or_Update_tblGeneratedReportFile:" & ex.Message, "Debug")
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the generated-file row chosen by GeneratedFileID with a new file name and time.
    ''' GeneratedFileID is a String and is sent as text. Returns 0, 1 or 2, and both failures are
    ''' logged.
    ''' </summary>
    Public Function usp_Update_tblGeneratedFile(ByVal FullFileName As String, ByVal GenDatetime As DateTime, ByVal GeneratedFileID As String, ByVal wmocode As String, ByVal TransmissionID As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Update_tblGeneratedFile"
                cmd.Parameters.AddWithValue("@wmocode", wmocode)
                cmd.Parameters.AddWithValue("@Filename", FullFileName)
                cmd.Parameters.AddWithValue("@fileDateTime", GenDatetime)
                cmd.Parameters.AddWithValue("@GeneratedFileID", GeneratedFileID)
                cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Update_tblGeneratedFile:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->usp_Update_tblGeneratedFile:**" & ex.Message, "Debug")
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Report-file counterpart of usp_Update_tblGeneratedFile; unlike the insert, it sends no
    ''' ReportType. An Open failure returns 2 without a log line.
    ''' </summary>
    Public Function usp_Update_tblGeneratedReportFile(ByVal FullFileName As String, ByVal GenDatetime As DateTime, ByVal GeneratedFileID As String, ByVal wmocode As String, ByVal TransmissionID As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Update_tblGeneratedReportFile"
                cmd.Parameters.AddWithValue("@wmocode", wmocode)
                cmd.Parameters.AddWithValue("@Filename", FullFileName)
                cmd.Parameters.AddWithValue("@fileDateTime", GenDatetime)
                cmd.Parameters.AddWithValue("@GeneratedFileID", GeneratedFileID)
                cmd.Parameters.AddWithValue("@TransmissionID", TransmissionID)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Update_tblGeneratedReportFile:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Flags one generated file as sent by its ID. Returns 0, or 1 after logging a procedure
    ''' failure, or 2 without logging when Open fails.
    ''' </summary>
    Public Function usp_Update_tblGeneratedFile_sent(ByVal GeneratedFileID As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Update_tblGeneratedFile_sent"
                cmd.Parameters.AddWithValue("@GeneratedFileID", GeneratedFileID)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Update_tblGeneratedFile_sent:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Report-file counterpart of usp_Update_tblGeneratedFile_sent, with the same 0, 1 and 2 codes
    ''' and the same unlogged Open failure.
    ''' </summary>
    Public Function usp_Update_tblGeneratedReportFile_sent(ByVal GeneratedFileID As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            Try
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_Update_tblGeneratedReportFile_sent"
                cmd.Parameters.AddWithValue("@GeneratedFileID", GeneratedFileID)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogs("DB error->usp_Update_tblGeneratedReportFile_sent:" & ex.Message, "Debug")
                cnn.Close()
                Return 1
            End Try
            Return 0
        Catch ex As Exception
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Flags each report in tblReports as sent using its ReportID column, one procedure call per
    ''' row. Stops at the first failure and returns 1, leaving the rows before it flagged. Returns 2
    ''' when Open fails. An empty table opens the connection and returns 0.
    ''' </summary>
    Public Function Reports_Update_Sent(ByVal tblReports As DataTable) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cnn.Open()
            For i As Integer = 0 To tblReports.Rows.Count - 1
                Try
                    cmd.CommandText = "usp_tblReports_Sent_Update"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@RepID", tblReports.Rows(i)("ReportID"))
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogs("DB error->Reports_Update_Sent:1:" & ex.Message, "Debug")
                    cnn.Close()
                    Return 1
                End Try
            Next
            Return 0
        Catch ex As Exception
            WriteLogs("DB error->Reports_Update_Sent:2:" & ex.Message, "Debug")
            Return 2
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Declared without a type, so it is Object. The getter returns the string that m_Connection
    ''' built in the constructor.
    ''' </summary>
    Public Property ConnectionString()
        Get
            Return m_Connection.ConnectionString
        End Get
        Set(ByVal Value)
        End Set
    End Property

    ''' <summary>
    ''' Untyped read-only property that returns the server name held by m_Connection.
    ''' </summary>
    Public ReadOnly Property ServerName()
        Get
            Return m_Connection.ServerName
        End Get
    End Property


    ''' <summary>
    ''' Callers on this instance wait here while another one writes. The Finally below releases
    ''' the lock so the next caller can proceed.
    ''' </summary>
    Public Sub WriteLogs(ByVal log As String, ByVal LOGTYPENAME As String)
        Dim DayFolder As String = ""
        ' Enter runs before the Try. Once the Try has started, the Finally releases the lock
        ' whatever happens inside.
        Threading.Monitor.Enter(LogLock)
        busy_logfile = True
        ' The day folder is named with eight digits and no separators, while the file name below
        ' uses yyyy_MM_dd, so the two stamps differ only by the underscores.
        DayFolder = Format(Now, "yyyyMMdd")
        Try
            ' LoggingPath is joined to the folder name with no separator, so the configured value
            ' must end with a backslash for the folder to sit inside it. CreateDirectory is
            ' reached only when the folder is missing.
            If IO.Directory.Exists(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder) = False Then IO.Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder)

            ' Append mode (True) keeps the earlier lines of the same day. The Using block closes
            ' the file before the lock is released, so the next caller can open it.
            Using sw As New IO.StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder & "\DCS_FTP_Service_DB_" & Format(Now, "yyyy_MM_dd") & ".txt", True)
                sw.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            End Using
        Catch ex As Exception
            ' If the folder or the main log file cannot be written, the exception text goes to a
            ' separate _Error_ file. Any failure there is dropped so that logging never throws to
            ' the caller.
            Try
                ' Writes to the same day folder as the main log. If creating that folder was what
                ' failed, this write fails too and the empty Catch below absorbs it.
                Using sw As New IO.StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder & "\DCS_FTP_Service_DB_Error_" & Format(Now, "yyyy_MM_dd") & ".txt", True)
                    sw.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & "AWS_Main_Service:" & ex.Message, "Debug")
                End Using
            Catch ex2 As Exception

            End Try
        Finally
            ' Cleared before Exit, so a caller that takes the lock next never sees the flag left
            ' set from the previous write.
            busy_logfile = False
            Threading.Monitor.Exit(LogLock)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the station information from usp_GetStationInfo_Load_Dcs, which takes no parameters.
    ''' On failure tblStation is left unchanged and the error is logged.
    ''' </summary>
    Public Sub GetStationInfo_Load(ByRef tblStation As DataTable)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
        Dim cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection()
        Dim dAdaptr1 As New SqlClient.SqlDataAdapter

        Dim DataSt As New DataSet
        cnn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = cnn

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_GetStationInfo_Load_Dcs"
        dAdaptr1.SelectCommand = cmd
        Try
            Try
                DataSt.Tables("usp_GetStationInfo_Load_Dcs").Clear()
            Catch ex As Exception
            End Try
            dAdaptr1.Fill(DataSt, "usp_GetStationInfo_Load_Dcs")
            tblStation = DataSt.Tables("usp_GetStationInfo_Load_Dcs")
        Catch ex As Exception
            WriteLogs("DB Error->usp_GetStationInfo_Load_Dcs:" & ex.Message, "Error_Log")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an event-log row only when the EVENTLOGSENDER setting compares equal to True. All
    ''' six values are sent as given, and strDateTime stays text. Insert errors go to the file log,
    ''' and errors from reading the setting are absorbed by the outer empty Catch, so this method
    ''' does not throw to its caller.
    ''' </summary>
    Public Sub usp_tblLogs_Insert(ByVal WMOcode As String, ByVal ComponentName As String, ByVal LogSubjectName As String, ByVal strDateTime As String, ByVal LogTypeName As String, ByVal Description As String)
        Try
            If CA.GetConfigItem(RegPath, "EVENTLOGSENDER") = True Then
                Dim cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection()
                Try
                    Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
                    cnn.ConnectionString = m_Connection.ConnectionString
                    cmd.Connection = cnn
                    cmd.CommandType = CommandType.StoredProcedure
                    ' A CommandTimeout of 0 makes the command wait with no time limit.
                    cmd.CommandTimeout = 0

                    cnn.Open()
                    cmd.CommandText = "usp_tblLogs_Insert"
                    cmd.Parameters.AddWithValue("@WMOCode", WMOcode)
                    cmd.Parameters.AddWithValue("@DateTime", strDateTime)
                    cmd.Parameters.AddWithValue("@ComponentName", ComponentName)
                    cmd.Parameters.AddWithValue("@LogSubjectName", LogSubjectName)
                    cmd.Parameters.AddWithValue("@LogTypeName", LogTypeName)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.ExecuteNonQuery()
                    ' Closed here and again in the Finally; the second Close does nothing on a
                    ' connection that is already closed.
                    cnn.Close()
                Catch ex As Exception
                    WriteLogs("DB error->usp_tblLogs_Insert:" & ex.Message, "Debug")
                Finally
                    cnn.Close()
                End Try
            Else


            End If



        Catch ex As Exception

        End Try
    End Sub
End Class
