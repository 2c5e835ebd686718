''' <summary>
''' The observation database of the SQL Server stand-in: a DataSet read from a DataSet XML file
''' with its schema and written back after each change, and the stored procedures that the
''' service calls, each answered from its tables.
''' </summary>
Module Procedures
    Dim DataFile As String
    ReadOnly Data As New DataSet

    Sub Load(ByVal FileName As String)
        DataFile = FileName
        Data.ReadXml(FileName, XmlReadMode.ReadSchema)
    End Sub

    ''' <summary>A procedure's result set, or Nothing for a procedure that only writes.</summary>
    Function Run(ByVal Name As String, ByVal P As Dictionary(Of String, Object)) As DataTable
        SyncLock Data
            Select Case Name.ToLowerInvariant()
                Case "usp_getstationinfo_load_dcs"
                    Return Answer("tblStations", Function(R) True, "", "WMOCode", "StationName", "IKAOCode", "VendorName")
                Case "usp_tbltransmissionselect_all"
                    Return Answer("tblTransmission", Function(R) Matches(R, P, "WMOCode"), "TransmissionID", "TransmissionID", "DataType", "IP", "Port", "FTPUsername", "FTPPassword")
                Case "usp_synch_logs_with_pivot_onlyrealsensor"
                    Return Pivot(P)
                Case "usp_get_tblgeneratedfile"
                    Return Answer("tblGeneratedFile", Function(R) Matches(R, P, "WMOCode", "TransmissionID"), "GeneratedFileDateTime DESC")
                Case "usp_insert_or_update_tblgeneratedfile"
                    Return Save("tblGeneratedFile", "GeneratedFile", P, "WMOCode", "TransmissionID", "FileOfDay")
                Case "usp_get_tblgeneratedfile_ftp"
                    Return Answer("tblGeneratedFile", Function(R) Matches(R, P, "WMOCode", "TransmissionID") AndAlso Not R("IsSent"), "GeneratedFileID", "GeneratedFileID", "GeneratedFileName")
                Case "usp_update_tblgeneratedfile_sent"
                    Return MarkSent("tblGeneratedFile", "GeneratedFileID", P)
                Case "usp_tblreports_selectsendingreports_synop"
                    Return Reports("SYNOP", P)
                Case "usp_tblreports_selectsendingreports_metar"
                    Return Reports("METAR", P)
                Case "usp_get_tblgeneratedreportfile"
                    Return Answer("tblGeneratedReportFile", Function(R) Matches(R, P, "WMOCode", "TransmissionID", "ReportType"), "GeneratedReportFileDateTime DESC")
                Case "usp_insert_or_update_tblgeneratedreportfile"
                    Return Save("tblGeneratedReportFile", "GeneratedReportFile", P, "WMOCode", "TransmissionID", "FileOfDay", "ReportType")
                Case "usp_get_tblgeneratedreportfile_ftp"
                    Return Answer("tblGeneratedReportFile", Function(R) Matches(R, P, "WMOCode", "TransmissionID") AndAlso Not R("IsSent"), "GeneratedReportFileID", "GeneratedReportFileID", "GeneratedReportFileName")
                Case "usp_update_tblgeneratedreportfile_sent"
                    Return MarkSent("tblGeneratedReportFile", "GeneratedReportFileID", P)
            End Select
        End SyncLock
        Throw New ArgumentException("Could not find stored procedure '" & Name & "'.")
    End Function

    ''' <summary>The rows of a table that Where keeps, in the order Sort gives, with the named columns (all when none is named).</summary>
    Function Answer(ByVal Table As String, ByVal Where As Func(Of DataRow, Boolean), ByVal Sort As String, ByVal ParamArray Columns() As String) As DataTable
        Dim Found As DataTable = Data.Tables(Table).Clone()
        For Each Row As DataRow In Data.Tables(Table).Rows
            If Where(Row) Then Found.ImportRow(Row)
        Next
        Return New DataView(Found, "", Sort, DataViewRowState.CurrentRows).ToTable(False, Columns)
    End Function

    ''' <summary>True when each named column holds the text of the parameter of the same name.</summary>
    Function Matches(ByVal Row As DataRow, ByVal P As Dictionary(Of String, Object), ByVal ParamArray Keys() As String) As Boolean
        Return Keys.All(Function(Key) CStr(Row(Key)) = CStr(P("@" & Key)))
    End Function

    ''' <summary>The window of @StartDateTime and @EndDateTime, which arrive as text such as "2021/06/01 00:02:00"; both bounds count.</summary>
    Function Window(ByVal P As Dictionary(Of String, Object)) As Func(Of DateTime, Boolean)
        Dim First As DateTime = DateTime.Parse(P("@StartDateTime"), Globalization.CultureInfo.InvariantCulture)
        Dim Last As DateTime = DateTime.Parse(P("@EndDateTime"), Globalization.CultureInfo.InvariantCulture)
        Return Function(Time) Time >= First AndAlso Time <= Last
    End Function

    ''' <summary>The station's reports of one type inside the window, oldest first.</summary>
    Function Reports(ByVal ReportType As String, ByVal P As Dictionary(Of String, Object)) As DataTable
        Dim Within As Func(Of DateTime, Boolean) = Window(P)
        Return Answer("tblReports", Function(R) Matches(R, P, "WMOCode") AndAlso R("ReportType") = ReportType AndAlso Within(R("ReportDateTime")), "ReportDateTime", "ReportID", "WMOCode", "ReportDateTime", "ReportContent")
    End Function

    ''' <summary>
    ''' One row per sample time of the station inside the window, oldest first: DateTimes, then a
    ''' column per real (not virtual) sensor, named after it, with its value at that time.
    ''' </summary>
    Function Pivot(ByVal P As Dictionary(Of String, Object)) As DataTable
        Dim Result As New DataTable
        Result.PrimaryKey = {Result.Columns.Add("DateTimes", GetType(DateTime))}
        Dim Names As New Dictionary(Of String, String)
        Dim Within As Func(Of DateTime, Boolean) = Window(P)
        For Each Sensor As DataRow In Answer("tblSensors", Function(R) Matches(R, P, "WMOCode") AndAlso Not R("IsVirtual"), "SensorID").Rows
            Names(CStr(Sensor("SensorID"))) = Sensor("SensorName")
            Result.Columns.Add(Sensor("SensorName"), Data.Tables("tblSamplings").Columns("Value").DataType)
        Next
        For Each Sample As DataRow In Data.Tables("tblSamplings").Rows
            If Matches(Sample, P, "WMOCode") AndAlso Names.ContainsKey(CStr(Sample("SensorID"))) AndAlso Within(Sample("SampleDateTime")) Then
                Dim Row As DataRow = Result.Rows.Find(Sample("SampleDateTime"))
                If Row Is Nothing Then Row = Result.Rows.Add(Sample("SampleDateTime"))
                Row(Names(CStr(Sample("SensorID")))) = Sample("Value")
            End If
        Next
        Return New DataView(Result, "", "DateTimes", DataViewRowState.CurrentRows).ToTable()
    End Function

    ''' <summary>
    ''' One record per key: inserted, or its file name and time updated; either way marked not
    ''' sent, since the file has new rows.
    ''' </summary>
    Function Save(ByVal Table As String, ByVal Prefix As String, ByVal P As Dictionary(Of String, Object), ByVal ParamArray Keys() As String) As DataTable
        Dim Record As DataRow = Data.Tables(Table).Rows.Cast(Of DataRow).FirstOrDefault(Function(R) Matches(R, P, Keys))
        If Record Is Nothing Then
            Record = Data.Tables(Table).NewRow()
            For Each Key As String In Keys
                Record(Key) = P("@" & Key)
            Next
            Data.Tables(Table).Rows.Add(Record)
        End If
        Record(Prefix & "Name") = P("@Filename")
        Record(Prefix & "DateTime") = P("@fileDateTime")
        Record("IsSent") = False
        Return Keep()
    End Function

    Function MarkSent(ByVal Table As String, ByVal IdColumn As String, ByVal P As Dictionary(Of String, Object)) As DataTable
        For Each Row As DataRow In Data.Tables(Table).Rows
            If CStr(Row(IdColumn)) = CStr(P("@GeneratedFileID")) Then Row("IsSent") = True
        Next
        Return Keep()
    End Function

    ''' <summary>Writes the data back, so that it lasts as a database's does.</summary>
    Function Keep() As DataTable
        Data.WriteXml(DataFile, XmlWriteMode.WriteSchema)
        Return Nothing
    End Function
End Module
