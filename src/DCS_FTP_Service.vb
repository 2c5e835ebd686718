' Runs as a Windows service that writes database rows to local text files and uploads them by FTP.
' Each generation pass loads stations and transmission rows, queries data newer than the last
' recorded file timestamp, appends one line per row to a dated file and stores that row's
' timestamp as the next starting point. A pass disables its own timer while it runs, then arms the
' matching FTP timer for one second and re-enables itself. The FTP handler uploads every file
' listed as unsent and marks it sent. Option Compare Text makes string equality tests ignore case.
Option Compare Text
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Threading
Imports System.IO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class DCS_FTP_Service
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Stored with the install directory in the Versions entry at start, and written to the
    ''' start-up log line.
    ''' </summary>
    Public ManualVer As String = "21.0720.02"
    ''' <summary>
    ''' Root path passed with each configuration read and write in this class; the Versions entry
    ''' lives under it.
    ''' </summary>
    Private Const RegPath As String = "Software\Lordabex\AWS\Config"
    Public CA As New clsConfigAccess
    ''' <summary>
    ''' Sensor file pass. It first fires 60 s after start and is disabled while each pass runs. It
    ''' is re-enabled at the end, so the next pass starts 60 s after the previous one finishes.
    ''' </summary>
    Private WithEvents tmrGenerateFile As New Timers.Timer
    Private WithEvents tmrGenerateReportFile As New Timers.Timer
    Private WithEvents tmrGenerateFileDaily As New Timers.Timer
    ''' <summary>
    ''' Armed for one tick at the end of each sensor pass. Its handler disables it at once, so it
    ''' fires again only after the next pass re-arms it.
    ''' </summary>
    Private WithEvents tmrFTPFile As New Timers.Timer
    ''' <summary>
    ''' Report counterpart of tmrFTPFile, armed only at the end of a report pass.
    ''' </summary>
    Private WithEvents tmrFTPReportFile As New Timers.Timer
    ''' <summary>
    ''' Set while WriteLogs holds LogLock and cleared in its Finally, so it is false again even
    ''' after a failed write.
    ''' </summary>
    Public busy_logfile As Boolean = False
    ''' <summary>
    ''' Serializes WriteLogs, which is called from several timer threads that may run at the same
    ''' time and append to the same daily file.
    ''' </summary>
    Private ReadOnly LogLock As New Object
    Public tblSensors_Main_Ref As DataTable
    Public tblREPORTs_Ref As DataTable
    Public log_count As Long = 0
    Public send_count As Long = 0
    Public tick_count As Long = 0
    ''' <summary>
    ''' Stays Nothing if OnStart fails before it is created. Each generation pass then fails inside
    ''' its Try blocks and is still re-armed.
    ''' </summary>
    Public DatabaseLayer As clsDataBase
    Dim inx_Online, inx_Logs, inx_Synop, inx_Metar, inx_Climat As Long
    Private ServerIP As String
    Private ServerPort As String
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Only sets ServiceName through InitializeComponent; the timers and the database layer are set
    ''' up in OnStart.
    ''' </summary>
    Sub New()
        MyBase.New()
        '   This call is required by the Windows Form Designer.
        InitializeComponent()

        '   Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The culture assignments come first because the date-to-string conversions in the passes
    ''' depend on them. Any failure in this block is logged, and the timers below are started
    ''' anyway.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Add code here to start your service. This method is called
        ' when the service is started.
        Try
            CI.DateTimeFormat = DTI
            Application.CurrentCulture = CI
            System.Threading.Thread.CurrentThread.CurrentCulture = CI
            ' Stores ManualVer and the application directory, joined by '|' and ending in a
            ' backslash, under the Versions entry named after the executable.
            CA.SetConfigItem(RegPath & "\Versions", "DCS_FTP_Service.exe", ManualVer & "|" & My.Application.Info.DirectoryPath & "\")
            WriteLogs("Start DCS_FTP_Service in Ver:" & ManualVer, "Info")
            WriteLogs("LocalLogs:" & CA.GetConfigItem(RegPath, "LocalLogs"), "Info")
            ' The connection string is read only once here, so a changed value takes effect only
            ' after a restart.
            DatabaseLayer = New clsDataBase(CA.GetConfigItem(RegPath, "OBSDBConnectionString"))
        Catch ex As Exception
            WriteLogs("start err: " & ex.Message, "Debug")
        End Try
        '-----main section routine
        tmrGenerateReportFile.Interval = 70000
        ' The report pass first fires ten seconds after the sensor pass (70 s against 60 s after
        ' start). Later both intervals count from the end of each pass, because each pass
        ' re-enables its own timer.
        tmrGenerateReportFile.Enabled = True
        tmrGenerateFile.Interval = 60000
        tmrGenerateFile.Enabled = True
    End Sub

    ''' <summary>
    ''' Only writes a log line; the timers are left as they are.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WriteLogs("DCS_FTP_Service has been stopped.",
                         "Warning")
    End Sub
    'step (2) reading DB
    Sub tmrGenerateFile_Elapsed() Handles tmrGenerateFile.Elapsed
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, which does not carry the
        ' culture set in OnStart. So the culture is applied again before any date is formatted or
        ' parsed in this pass.
        Try
            CI.DateTimeFormat = DTI
            Application.CurrentCulture = CI
            System.Threading.Thread.CurrentThread.CurrentCulture = CI
        Catch ex As Exception
            WriteLogs("Error in Culture settings:" & ex.Message, "Debug")
        End Try
        ' Disabled for the whole pass so that a pass longer than the interval is not re-entered by
        ' the next tick. Every exit path below re-enables it.
        tmrGenerateFile.Enabled = False
        Try
            ' Opens and closes a connection as a check. A failure, including DatabaseLayer being
            ' Nothing, skips the pass without arming the FTP timer and retries after the next
            ' interval.
            WriteLogs("Opening DB Connection for test..." & DatabaseLayer.ServerName, "Debug")
            Me.DatabaseLayer.Connection_Open()
            WriteLogs("DB Connection has been opend.", "Debug")
        Catch ex As Exception
            WriteLogs("DatabaseLayer.Connection_Open():" & ex.Message, "Debug")
            tmrGenerateFile.Enabled = True
            Exit Sub
        End Try
        Try
            Me.DatabaseLayer.Connection_Close()
            WriteLogs("DB Connection has been closed.", "Debug")
        Catch ex As Exception
            WriteLogs("DatabaseLayer.Connection_close():" & ex.Message, "Debug")
        End Try
        ' Declared outside the loops and overwritten for each row. They carry the current row's
        ' file path, timestamp text and name into the tblGeneratedFile update.
        Dim TableFileFullPath As String = ""
        Dim DateTimesFile As String = ""
        Dim GeneratedFileName As String = ""
        Dim tblstation As New DataTable
        Try
            ' Outer loop over stations, inner loop over that station's transmission rows. Only
            ' rows whose DataType is Logs produce files here, and each keeps its own last-file
            ' timestamp keyed by station and TransmissionID.
            Me.DatabaseLayer.GetStationInfo_Load(tblstation)
            For jInx As Int32 = 0 To tblstation.Rows.Count - 1
                WriteLogs("----------------------------------------------------------------------", "debug")
                WriteLogs("WMOCode:" & tblstation.Rows(jInx)("WMOCode"), "Info")
                WriteLogs("Station Name:" & tblstation.Rows(jInx)("StationName"), "Info")
                WriteLogs("IKAOID:" & tblstation.Rows(jInx)("IKAOCode"), "Info")
                WriteLogs("VENDOR:" & tblstation.Rows(jInx)("VendorName"), "Info")
                Dim tblTrans As New DataTable
                Me.DatabaseLayer.tbltransmissionSelect_All(tblTrans, tblstation.Rows(jInx)("WMOCode"))
                For ijnx As Int32 = 0 To tblTrans.Rows.Count - 1
                    If tblTrans.Rows(ijnx)("DataType") = "Logs" Then
                        ' Default start point, used when no file has been recorded yet for this
                        ' station and transmission. The string is parsed under the culture set
                        ' above.
                        Dim LastDateTime As DateTime = "2021/06/01 00:00:00"
                        Dim dtblGeneratedFile As New DataTable
                        Me.DatabaseLayer.usp_Get_tblGeneratedFile(dtblGeneratedFile, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"))
                        If dtblGeneratedFile.Rows.Count > 0 Then
                            ' Only the first returned row is read.
                            LastDateTime = dtblGeneratedFile.Rows(0)("GeneratedFileDateTime")
                        End If
                        WriteLogs("Last datetime in file:" & LastDateTime, "Info")
                        Dim tblsample As New DataTable
                        ' Starts two minutes after the last written row so that row is not read
                        ' again. A last row at 10:00 gives a window from 10:02 up to Now.
                        Me.DatabaseLayer.Report_By_Sensor_with_Pivot_OnlyRealSensor(tblsample, tblstation.Rows(jInx)("WMOCode"), LastDateTime.AddMinutes(2), Now, 10000)
                        Try
                            If tblsample.Rows.Count > 0 Then
                                WriteLogs("tblsample.Rows.Count:" & tblsample.Rows.Count, "Info")
                                '--- GENERATE FILE DATA IN TXT
                                For kInx As Int32 = 0 To tblsample.Rows.Count - 1
                                    ' Keeps the first ten characters of the row time as text. A
                                    ' value rendered as yyyy/MM/dd HH:mm:ss becomes yyyyMMdd, so
                                    ' all rows of one day append to one file per station. This
                                    ' relies on the current culture rendering the year first with
                                    ' two-character month and day.
                                    Dim FileDateTime As String = Replace(Mid(CStr(tblsample.Rows(kInx)("DateTimes")), 1, 10), "/", "")
                                    ' The full timestamp text becomes the stored mark for the next
                                    ' pass.
                                    DateTimesFile = tblsample.Rows(kInx)("DateTimes").ToString()
                                    FileDateTime = FileDateTime.Replace(" ", "")
                                    FileDateTime = FileDateTime.Replace(":", "")
                                    GeneratedFileName = tblstation.Rows(jInx)("WMOCode") & FileDateTime
                                    ' LocalLogs is joined without a separator, so it must end with
                                    ' a backslash for this path to match the Path.Combine name
                                    ' used in the existence check. The file is named
                                    ' WMOCode_10Minute_yyyyMMdd.txt.
                                    TableFileFullPath = CA.GetConfigItem(RegPath, "LocalLogs") & tblstation.Rows(jInx)("WMOCode") & "_10Minute_" & FileDateTime & ".txt"
                                    Dim HeaderLine As String = ""
                                    Dim Fl As StreamWriter
                                    ' Created on demand so the first write does not fail when the
                                    ' folder is missing.
                                    If Not Directory.Exists(CA.GetConfigItem(RegPath, "LocalLogs")) Then
                                        Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LocalLogs"))
                                        WriteLogs("CreateDirectory:" & CA.GetConfigItem(RegPath, "LocalLogs"), "Info")
                                    End If
                                    Dim TargetFolder As String = CA.GetConfigItem(RegPath, "LocalLogs")
                                    Dim FileNameOnly As String = Path.GetFileName(TableFileFullPath)
                                    Dim TargetFileName As String = Path.Combine(TargetFolder, FileNameOnly)
                                    ' A header is built only when the day's file does not exist
                                    ' yet, so it is written once, above that file's first row.
                                    If Not File.Exists(TargetFileName) Then
                                        'build header
                                        Dim LFields As String = ""
                                        ' Column 0 is left out here and in the body; the station
                                        ' code and timestamp are written as the first two fields
                                        ' instead. Every field is padded to 25 characters; a name
                                        ' or value longer than that is written whole, unpadded.
                                        For LInx As Int32 = 1 To tblsample.Columns.Count - 1
                                            LFields = LFields & tblsample.Columns(LInx).ColumnName & Space(Math.Max(0, 25 - Len(tblsample.Columns(LInx).ColumnName)))
                                        Next
                                        ' WMOCode plus 18 spaces, and DateTimes plus 16 spaces,
                                        ' are each 25 characters wide, matching the padded width
                                        ' of the fields that follow.
                                        HeaderLine = "WMOCode" & Space(18) & "DateTimes" & Space(16) & LFields
                                    End If
                                    ' Opened in append mode for every row, so each row adds one
                                    ' line to the day's file.
                                    Fl = New StreamWriter(TableFileFullPath, True)
                                    Try
                                        If HeaderLine <> "" Then
                                            Fl.WriteLine(HeaderLine)
                                        End If
                                    Catch ex As Exception
                                        WriteLogs("An error" & ex.Message, "Error")
                                    End Try
                                    Dim BodyLine As String = ""
                                    For KInx2 As Int32 = 1 To tblsample.Columns.Count - 1
                                        ' Padding is computed from the trimmed value, while the
                                        ' value itself is written as is.
                                        BodyLine = BodyLine & tblsample.Rows(kInx)(KInx2).ToString() & Space(Math.Max(0, 25 - Len(Trim(tblsample.Rows(kInx)(KInx2).ToString()))))
                                    Next
                                    Try
                                        ' The station code gets 20 spaces, so it lines up with the
                                        ' 25-wide header column only when it is 5 characters long.
                                        ' The timestamp pattern yields 19 characters, padded by 6
                                        ' to 25. Its '/' is the culture's date separator.
                                        Fl.WriteLine(tblstation.Rows(jInx)("WMOCode") & Space(20) & Format(tblsample.Rows(kInx)("DateTimes"), "yyyy/MM/dd HH:mm:ss") & Space(25 - Len(Trim(Format(tblsample.Rows(kInx)("DateTimes"), "yyyy/MM/dd HH:mm:ss")))) & BodyLine)
                                    Catch ex As Exception
                                        WriteLogs("An error*" & ex.Message, "Error")
                                    End Try
                                    ' Always reached, because both writes catch their own errors.
                                    ' The line is therefore on disk before the timestamp is
                                    ' recorded.
                                    Fl.Close()
                                    'update generated file informations for next LastDateTime of new file generation
                                    'step (3)
                                    Try
                                        ' Step (3): the timestamp of this row becomes the next
                                        ' pass's LastDateTime. If this call throws, the error is
                                        ' logged and the stored timestamp stays where it was.
                                        Dim ReturnCode As Int64 = Me.DatabaseLayer.usp_Insert_or_update_tblGeneratedFile(TableFileFullPath, DateTimesFile, GeneratedFileName, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"))
                                        ' A non-zero return code is only logged; the loop goes on
                                        ' with the next row either way.
                                        If ReturnCode <> 0 Then
                                            WriteLogs("DatabaseLayer.usp_Insert_or_update_tblGeneratedFile():" & ReturnCode, "Info")
                                        End If
                                    Catch ex As Exception
                                        WriteLogs("An error occured" & ex.Message, "Error")
                                    End Try
                                Next
                            End If
                        Catch ex As Exception
                            ' An exception escaping the row loop abandons the remaining rows of
                            ' this transmission. Rows already recorded are not read again on the
                            ' next pass.
                            WriteLogs("An error occured" & ex.Message, "Error")
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            WriteLogs("An error occured in operation timer" & ex.Message, "Error")
        End Try
        ' Armed after every pass that got past the connection test, whether or not any file was
        ' written. The handler uploads whatever the database lists as unsent.
        tmrFTPFile.Interval = 1000
        tmrFTPFile.Enabled = True
        ' Re-enabling restarts the 60 s count, so the next pass begins a minute after this one
        ' ends.
        tmrGenerateFile.Enabled = True
    End Sub
    'step (2) reading DB
    Sub tmrGenerateReportFile_Elapsed() Handles tmrGenerateReportFile.Elapsed
        ' Same per-thread culture setup as in the sensor pass.
        Try
            CI.DateTimeFormat = DTI
            Application.CurrentCulture = CI
            System.Threading.Thread.CurrentThread.CurrentCulture = CI
        Catch ex As Exception
            WriteLogs("Error in Culture settings:" & ex.Message, "Debug")
        End Try
        ' Disabled for the pass, like the sensor timer. No connection test comes first here, so a
        ' database failure is caught by the section Try blocks and the timer is still re-enabled
        ' at the end.
        tmrGenerateReportFile.Enabled = False
        Dim TableFileFullPath As String = ""
        Dim DateTimesFile As String = ""
        Dim GeneratedFileName As String = ""
        Dim tblstation As New DataTable
        'syn report
        Try
            ' SYNOP section. It uses the same station and transmission loops as the sensor pass,
            ' but for rows whose DataType is Reports, and the last-file timestamp is also keyed by
            ' report type.
            Me.DatabaseLayer.GetStationInfo_Load(tblstation)
            For jInx As Int32 = 0 To tblstation.Rows.Count - 1
                WriteLogs("------------------------------Report-synop---------------------------------------", "debug")
                WriteLogs("WMOCode:" & tblstation.Rows(jInx)("WMOCode") & "Station Name:" & tblstation.Rows(jInx)("StationName"), "Info")
                Dim tblTrans As New DataTable
                Me.DatabaseLayer.tbltransmissionSelect_All(tblTrans, tblstation.Rows(jInx)("WMOCode"))
                For ijnx As Int32 = 0 To tblTrans.Rows.Count - 1
                    If tblTrans.Rows(ijnx)("DataType") = "Reports" Then
                        Dim LastDateTime As DateTime = "2021/06/01 00:00:00"
                        Dim dtblGeneratedReportFile As New DataTable
                        ' The mark is fetched with SYNOP as the type, so SYNOP and METAR keep
                        ' separate marks on the same Reports transmission.
                        Me.DatabaseLayer.usp_Get_tblGeneratedReportFile(dtblGeneratedReportFile, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"), "SYNOP")
                        If dtblGeneratedReportFile.Rows.Count > 0 Then
                            LastDateTime = dtblGeneratedReportFile.Rows(0)("GeneratedReportFileDateTime")
                        End If
                        WriteLogs("Last datetime in report file:" & LastDateTime, "Info")
                        Dim tblreport As New DataTable
                        ' execute this line to get the data
                        'make sure  IkaoCode is added to out_synopmessage
                        Me.DatabaseLayer.usp_tblReports_SelectSendingReports_Synop(tblreport, tblstation.Rows(jInx)("WMOCode"), LastDateTime.AddMinutes(2), Now)
                        Try
                            If tblreport.Rows.Count > 0 Then
                                WriteLogs("tblreport.Rows.Count:" & tblreport.Rows.Count, "Info")

                                '--- GENERATE FILE DATA IN TXT
                                For kInx As Int32 = 0 To tblreport.Rows.Count - 1
                                    ' Keeps 13 characters, date plus hour, so SYNOP reports go to
                                    ' one file per hour. "yyyy/MM/dd HH" becomes 10 digits.
                                    Dim FileDateTime As String = Replace(Mid(Format(tblreport.Rows(kInx)("ReportDateTime"), "yyyy/MM/dd HH:mm:ss"), 1, 13), "/", "")
                                    DateTimesFile = tblreport.Rows(kInx)("ReportDateTime").ToString()
                                    ' In a .NET format pattern '/' stands for the culture's date
                                    ' separator, so this removes a '-' when the culture uses one.
                                    ' Either way, 10 digits remain.
                                    FileDateTime = FileDateTime.Replace("-", "")
                                    FileDateTime = FileDateTime.Replace(" ", "")
                                    FileDateTime = FileDateTime.Replace(":", "")
                                    GeneratedFileName = tblstation.Rows(jInx)("WMOCode") & FileDateTime
                                    ' Hourly file named SYNOP_WMOCode_IKAOCode_yyyyMMddHH.SYN in
                                    ' LocalLogs, which again must end with a separator.
                                    TableFileFullPath = CA.GetConfigItem(RegPath, "LocalLogs") & "SYNOP_" & tblstation.Rows(jInx)("WMOCode") & "_" & tblstation.Rows(jInx)("IKAOCode") & "_" & FileDateTime & ".SYN"
                                    If Not Directory.Exists(CA.GetConfigItem(RegPath, "LocalLogs")) Then
                                        Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LocalLogs"))
                                        WriteLogs("CreateDirectory:" & CA.GetConfigItem(RegPath, "LocalLogs"), "Info")
                                    End If
                                    ' Appended to with one line per report; report files get no
                                    ' header.
                                    Dim Fl As New StreamWriter(TableFileFullPath, True)
                                    Dim LineBuff As String = ""
                                    ' Scans from the third column on and keeps only ReportContent.
                                    ' If no such column exists at index two or later, an empty
                                    ' line is written.
                                    For KInx2 As Int32 = 2 To tblreport.Columns.Count - 1
                                        If tblreport.Columns(KInx2).ColumnName = "ReportContent" Then
                                            LineBuff = LineBuff & (tblreport.Rows(kInx)(KInx2).ToString())
                                        End If
                                    Next
                                    Fl.WriteLine(LineBuff)
                                    Fl.Close()
                                    Try
                                        ' Records the file and report time under the SYNOP type,
                                        ' moving that type's mark to this report.
                                        Dim ReturnCode As Int64 = Me.DatabaseLayer.usp_Insert_or_Update_tblGeneratedReportFile(TableFileFullPath, DateTimesFile, GeneratedFileName, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"), "SYNOP")
                                        If ReturnCode <> 0 Then
                                            WriteLogs("DatabaseLayer.InsertGeneratedFile():" & ReturnCode, "Info")
                                        End If
                                    Catch ex As Exception
                                        WriteLogs("An error occured" & ex.Message, "Error")
                                    End Try
                                Next
                                'End Inner loop
                            End If
                        Catch ex As Exception
                            WriteLogs("An error occured" & ex.Message, "Error")
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            WriteLogs("An error occured in operation timer" & ex.Message, "Error")
        End Try
        'metar
        Try
            ' METAR section. It runs in its own Try, so a SYNOP failure does not stop it, and it
            ' repeats the SYNOP steps with METAR as the type.
            Me.DatabaseLayer.GetStationInfo_Load(tblstation)
            For jInx As Int32 = 0 To tblstation.Rows.Count - 1
                WriteLogs("------------------------------Report metar----------------------------------------", "debug")
                WriteLogs("WMOCode:" & tblstation.Rows(jInx)("WMOCode") & "Station Name:" & tblstation.Rows(jInx)("StationName"), "Info")
                Dim tblTrans As New DataTable
                Me.DatabaseLayer.tbltransmissionSelect_All(tblTrans, tblstation.Rows(jInx)("WMOCode"))
                For ijnx As Int32 = 0 To tblTrans.Rows.Count - 1
                    If tblTrans.Rows(ijnx)("DataType") = "Reports" Then
                        Dim LastDateTime As DateTime = "2021/06/01 00:00:00"
                        Dim dtblGeneratedReportFile As New DataTable
                        Me.DatabaseLayer.usp_Get_tblGeneratedReportFile(dtblGeneratedReportFile, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"), "METAR")
                        If dtblGeneratedReportFile.Rows.Count > 0 Then
                            LastDateTime = dtblGeneratedReportFile.Rows(0)("GeneratedReportFileDateTime")
                        End If
                        WriteLogs("Last datetime in report file:" & LastDateTime, "Info")
                        Dim tblreportmet As New DataTable
                        ' execute this line to get the data
                        'make sure  IkaoCode is added to out_metarmessage
                        Me.DatabaseLayer.usp_tblReports_SelectSendingReports_Metar(tblreportmet, tblstation.Rows(jInx)("WMOCode"), LastDateTime.AddMinutes(2), Now)
                        Try
                            If tblreportmet.Rows.Count > 0 Then
                                WriteLogs("tblreportMet.Rows.Count:" & tblreportmet.Rows.Count, "Info")

                                '--- GENERATE FILE DATA IN TXT
                                For kInx As Int32 = 0 To tblreportmet.Rows.Count - 1
                                    ' Unlike SYNOP, the METAR name keeps only the date. It takes
                                    ' CStr of the time, keeps the first ten characters and removes
                                    ' separators, so a day's reports share one file per station.
                                    Dim FileDateTime As String = Replace(Mid(CStr(tblreportmet.Rows(kInx)("ReportDateTime")), 1, 10), "/", "")
                                    DateTimesFile = tblreportmet.Rows(kInx)("ReportDateTime").ToString()
                                    FileDateTime = FileDateTime.Replace("-", "")
                                    FileDateTime = FileDateTime.Replace(" ", "")
                                    FileDateTime = FileDateTime.Replace(":", "")
                                    GeneratedFileName = tblstation.Rows(jInx)("WMOCode") & FileDateTime
                                    ' Named METAR_WMOCode_IKAOCode_yyyyMMdd.MET.
                                    TableFileFullPath = CA.GetConfigItem(RegPath, "LocalLogs") & "METAR_" & tblstation.Rows(jInx)("WMOCode") & "_" & tblstation.Rows(jInx)("IKAOCode") & "_" & FileDateTime & ".MET"
                                    If Not Directory.Exists(CA.GetConfigItem(RegPath, "LocalLogs")) Then
                                        Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LocalLogs"))
                                        WriteLogs("CreateDirectory:" & CA.GetConfigItem(RegPath, "LocalLogs"), "Info")
                                    End If
                                    Dim Fl As New StreamWriter(TableFileFullPath, True)
                                    Dim LineBuff As String = ""
                                    For KInx2 As Int32 = 2 To tblreportmet.Columns.Count - 1
                                        If tblreportmet.Columns(KInx2).ColumnName = "ReportContent" Then
                                            LineBuff = LineBuff & (tblreportmet.Rows(kInx)(KInx2).ToString())
                                        End If
                                    Next
                                    Fl.WriteLine(LineBuff)
                                    Fl.Close()
                                    Try
                                        Dim ReturnCode As Int64 = Me.DatabaseLayer.usp_Insert_or_Update_tblGeneratedReportFile(TableFileFullPath, DateTimesFile, GeneratedFileName, tblstation.Rows(jInx)("WMOCode"), tblTrans.Rows(ijnx)("TransmissionID"), "METAR")
                                        If ReturnCode <> 0 Then
                                            WriteLogs("DatabaseLayer.InsertGeneratedFile():" & ReturnCode, "Info")
                                        End If
                                    Catch ex As Exception
                                        WriteLogs("An error occured" & ex.Message, "Error")
                                    End Try
                                Next
                                'End Inner loop
                            End If
                        Catch ex As Exception
                            WriteLogs("An error occured" & ex.Message, "Error")
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            WriteLogs("An error occured in operation timer" & ex.Message, "Error")
        End Try
        ' Arms the report upload for one tick, then restarts the 70 s count from the end of this
        ' pass.
        tmrFTPReportFile.Interval = 1000
        tmrFTPReportFile.Enabled = True
        tmrGenerateReportFile.Enabled = True
    End Sub

    Sub tmrGenerateFileDaily_Elapsed() Handles tmrFTPFile.Elapsed
        tmrGenerateFileDaily.Enabled = False
        tmrGenerateFileDaily.Enabled = True
    End Sub
    ''' <summary>
    ''' Runs once per arming; only the sensor generation pass enables it again. A tick while a pass
    ''' is still running returns at once and leaves the timer on, so the pass runs after it ends.
    ''' </summary>
    Sub tmrFTPFile_Elapsed() Handles tmrFTPFile.Elapsed
        'reading flag from transmission table
        If Not Monitor.TryEnter(tmrFTPFile) Then Exit Sub
        tmrFTPFile.Enabled = False
        Dim tblstation As New DataTable
        Try
            WriteLogs("------------------------------------------FTP-logs---------------------------", "debug")
            ' Walks the stations and their Logs transmissions. Each transmission row supplies the
            ' FTP host, user name and password.
            Me.DatabaseLayer.GetStationInfo_Load(tblstation)
            For iInx As Int32 = 0 To tblstation.Rows.Count - 1
                Dim tblTrans As New DataTable
                WriteLogs("WMOCode:" & tblstation.Rows(iInx)("WMOCode") & " Station Name:" & tblstation.Rows(iInx)("StationName"), "Info")
                Me.DatabaseLayer.tbltransmissionSelect_All(tblTrans, tblstation.Rows(iInx)("WMOCode"))
                For jInx As Int32 = 0 To tblTrans.Rows.Count - 1
                    If tblTrans.Rows(jInx)("DataType") = "Logs" Then
                        Try
                            ' Wrapped so that a failure while logging the host details does not
                            ' stop the upload. Port is only logged; the upload URL is built from
                            ' IP alone.
                            WriteLogs("IP:" & tblTrans.Rows(jInx)("IP") & " Port:" & tblTrans.Rows(jInx)("Port"), "Info")
                        Catch ex As Exception
                        End Try
                        Dim dtblGeneratedFile As New DataTable

                        'Get the generated files which are not sent yet
                        Me.DatabaseLayer.usp_Get_tblGeneratedFile_FTP(dtblGeneratedFile, tblstation.Rows(iInx)("WMOCode"), tblTrans.Rows(jInx)("TransmissionID"))
                        Try
                            If dtblGeneratedFile.Rows.Count > 0 Then
                                'If there is any Logs message that must be send
                                For kInx As Int32 = 0 To dtblGeneratedFile.Rows.Count - 1
                                    Dim SplitFilePath As String()
                                    SplitFilePath = Split(dtblGeneratedFile.Rows(kInx)("GeneratedFileName"), "\")
                                    ' The upload that follows passes showUI False and a 100000 ms
                                    ' connection timeout, so an unanswering host can hold the pass
                                    ' for up to 100 s per file.
                                    WriteLogs(dtblGeneratedFile.Rows(kInx)("GeneratedFileName") & " try upload into " & tblTrans.Rows(jInx)("IP") & "/" & " " & tblTrans.Rows(jInx)("FTPUsername").ToString(), "Info")
                                    'upload files
                                    My.Computer.Network.UploadFile(dtblGeneratedFile.Rows(kInx)("GeneratedFileName"), "ftp://" & tblTrans.Rows(jInx)("IP") & "/" & SplitFilePath(SplitFilePath.Count - 1), tblTrans.Rows(jInx)("FTPUsername").ToString(), tblTrans.Rows(jInx)("FTPPassword").ToString(), False, 100000)
                                    WriteLogs(dtblGeneratedFile.Rows(kInx)("GeneratedFileName") & " has been upload into " & tblTrans.Rows(jInx)("IP") & "/" & " " & tblTrans.Rows(jInx)("FTPUsername").ToString(), "Info")
                                    'upoad file
                                    Dim ReturnCode As Int64 = Me.DatabaseLayer.usp_Update_tblGeneratedFile_sent(dtblGeneratedFile.Rows(kInx)("GeneratedFileID"))
                                    WriteLogs("DatabaseLayer.usp_Update_tblGeneratedFile:" & dtblGeneratedFile.Rows(kInx)("GeneratedFileID") & " " & ReturnCode, "Info")
                                Next
                                'End inner loop until Array
                            End If
                        Catch ex As Exception
                            ' One catch per transmission. A failure ends that transmission's list
                            ' for this pass, but the loops go on to the next transmission and
                            ' station.
                            WriteLogs("FTP has error:" & ex.Message, "Error")
                        End Try
                    End If
                Next
                'End loop until all logs data are uploaded into FTP
            Next
        Catch ex As Exception
            WriteLogs("An error occured in operation timer" & ex.Message, "Error")
        Finally
            ' Released in Finally so that a failing pass does not leave later ticks returning at
            ' TryEnter.
            Monitor.Exit(tmrFTPFile)
        End Try
        'End FTP for this WMOCode
    End Sub
    ''' <summary>
    ''' Like the log upload, this runs once per arming, is enabled again only by the report
    ''' generation pass and does not overlap a running pass.
    ''' </summary>
    Sub tmrFTPReportFile_Elapsed() Handles tmrFTPReportFile.Elapsed
        If Not Monitor.TryEnter(tmrFTPReportFile) Then Exit Sub
        tmrFTPReportFile.Enabled = False
        Dim tblstation As New DataTable
        Try
            WriteLogs("------------------------------------------FTP-reports---------------------------", "debug")
            Me.DatabaseLayer.GetStationInfo_Load(tblstation)
            For iInx As Int32 = 0 To tblstation.Rows.Count - 1
                Dim tblTrans As New DataTable
                WriteLogs("WMOCode:" & tblstation.Rows(iInx)("WMOCode") & " Station Name:" & tblstation.Rows(iInx)("StationName"), "Info")
                Me.DatabaseLayer.tbltransmissionSelect_All(tblTrans, tblstation.Rows(iInx)("WMOCode"))
                For jInx As Int32 = 0 To tblTrans.Rows.Count - 1
                    If tblTrans.Rows(jInx)("DataType") = "Reports" Then
                        ' This logging line is not wrapped, unlike in the log upload. An error
                        ' building it is caught by the outer block and ends the rest of this pass.
                        WriteLogs("IP:" & tblTrans.Rows(jInx)("IP") & " Port:" & tblTrans.Rows(jInx)("Port"), "Info")
                        Dim dtblGeneratedReportFile As New DataTable
                        ' No report type is passed here, unlike the generation calls.
                        Me.DatabaseLayer.usp_Get_tblGeneratedReportFile_FTP(dtblGeneratedReportFile, tblstation.Rows(iInx)("WMOCode"), tblTrans.Rows(jInx)("TransmissionID"))
                        Try
                            If dtblGeneratedReportFile.Rows.Count > 0 Then
                                For kInx As Int32 = 0 To dtblGeneratedReportFile.Rows.Count - 1
                                    Dim SplitFilePath As String()
                                    SplitFilePath = Split(dtblGeneratedReportFile.Rows(kInx)("GeneratedReportFileName"), "\")
                                    'upload files
                                    My.Computer.Network.UploadFile(dtblGeneratedReportFile.Rows(kInx)("GeneratedReportFileName"), "ftp://" & tblTrans.Rows(jInx)("IP") & "/" & SplitFilePath(SplitFilePath.Count - 1), tblTrans.Rows(jInx)("FTPUsername").ToString(), tblTrans.Rows(jInx)("FTPPassword").ToString(), False, 100000)
                                    WriteLogs(dtblGeneratedReportFile.Rows(kInx)("GeneratedReportFileName") & " has been upload into " & tblTrans.Rows(jInx)("IP") & "/" & " " & tblTrans.Rows(jInx)("FTPUsername").ToString(), "Info")
                                    'upoad file
                                    Dim ReturnCode As Int64 = Me.DatabaseLayer.usp_Update_tblGeneratedReportFile_sent(dtblGeneratedReportFile.Rows(kInx)("GeneratedReportFileID"))
                                    WriteLogs("DatabaseLayer.usp_Update_tblGeneratedFile_sent:" & dtblGeneratedReportFile.Rows(kInx)("GeneratedReportFileID") & " " & ReturnCode, "Info")
                                Next
                                'End loop until array
                            End If
                        Catch ex As Exception
                            WriteLogs("FTP has error:" & ex.Message, "Error")
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            WriteLogs("An error occured in operation timer" & ex.Message, "Error")
        Finally
            Monitor.Exit(tmrFTPReportFile)
        End Try

        'End FTP Report files
    End Sub


#Region "Helpers"


    ''' <summary>
    ''' Busy-waits for ms milliseconds. A tick is 100 ns, so 1 ms is 10^4 ticks and 250 ms waits for
    ''' 2,500,000 ticks. DoEvents runs on each turn of the loop.
    ''' </summary>
    Sub delay_ms(ByVal ms As Long)
        '... In ms
        Dim T1 As Long = Now().Ticks
        Do Until Now().Ticks - T1 >= ms * 10 ^ 4
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
    ''' <summary>
    ''' Keeps a '|'-separated list of AppName:version entries in the UpdateCheckListReg item. Any
    ''' entry containing AppName is replaced with AppName:ver, matched by substring, so 'Svc' also
    ''' replaces 'SvcX:1'. Empty entries are dropped and the list is written back; an AppName not
    ''' found is not added. With no list yet, the item starts as AppName:ver. Any error is ignored.
    ''' </summary>
    Sub UpdateCheckListReg(ByVal AppName As String, ByVal ver As String)
        Try
            Dim CheckList As String = ""
            Dim Entries() As String
            Dim NewList As String = ""
            CheckList = CA.GetConfigItem(RegPath, "UpdateCheckListReg")
            If CheckList <> "" Then
                Entries = Split(CheckList, "|")
                For Fx As Int32 = 0 To Entries.Count - 1
                    If Entries(Fx) <> "" Then
                        If Entries(Fx).Contains(AppName) Then
                            Entries(Fx) = AppName & ":" & ver
                        End If
                        If Fx = 0 Then
                            NewList = NewList & Entries(Fx)
                        Else
                            NewList = NewList & "|" & Entries(Fx)
                        End If
                    End If
                Next

                SetRegKey(RegPath, "UpdateCheckListReg", NewList)
            Else
                'First Time added to reg
                SetRegKey(RegPath, "UpdateCheckListReg", AppName & ":" & ver)

            End If
        Catch ex As Exception


        End Try

    End Sub
    ''' <summary>
    ''' Opens or creates KeyAddress under HKEY_LOCAL_MACHINE and sets DataName to Value, so it needs
    ''' write access to that hive. Any failure is ignored silently.
    ''' </summary>
    Sub SetRegKey(ByVal KeyAddress As String, ByVal DataName As String, ByVal Value As Object)

        Try
            Dim AWSReg As RegistryKey = _
                 Registry.LocalMachine
            Dim AWSBase As RegistryKey = _
                AWSReg.CreateSubKey(KeyAddress)
            AWSBase.SetValue(DataName, Value)
            AWSBase.Close()
            AWSReg.Close()
        Catch ex As Exception

        End Try

    End Sub
    'for Thread Safe WriteLogs
    Public Sub WriteLogs(ByVal log As String, ByVal LOGTYPENAME As String)
        Dim DayFolder As String = ""
        ' Waits while another caller writes. The Finally below releases it so a failed write does
        ' not block later calls.
        Monitor.Enter(LogLock)
        busy_logfile = True
        ' The daily folder is yyyyMMdd under LoggingPath, which must end with a separator. The
        ' file inside it is DCS_FTP_Service_yyyy_MM_dd.txt.
        DayFolder = Format(Now, "yyyyMMdd")
        Try
            Try
                If Not Directory.Exists(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder) Then
                    Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder)
                End If
                Using F1 As New StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder & "\DCS_FTP_Service_" & Format(Now, "yyyy_MM_dd") & ".txt", True)
                    ' Each line is the time as yyyy/MM/dd HH:mm:ss, a colon and the message. The
                    ' Using block closes the file after every line so the next call can reopen it.
                    F1.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
                End Using
            Catch ex As Exception
                ' If the log folder or file cannot be written, the error goes to a separate file in
                ' the same daily folder; a failure there is dropped.
                Try
                    Using F1 As New StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & DayFolder & "\DCS_FTP_Service_Log_Error_" & Format(Now, "yyyy_MM_dd") & ".txt", True)
                        F1.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & "DCS_FTP_Service:" & ex.Message)
                    End Using
                Catch ex2 As Exception

                End Try
            End Try
        Finally
            busy_logfile = False
            Monitor.Exit(LogLock)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the value as an Object, or an empty string when the key or value is missing or any
    ''' error occurs. The key is opened writable, so a caller with read access alone also gets an
    ''' empty string.
    ''' </summary>
    Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String)
        Dim tmp As Object
        Try
            Dim AWSReg As RegistryKey = _
                Registry.LocalMachine
            Dim AWSBase As RegistryKey = _
                AWSReg.OpenSubKey(KeyAddress, True)
            tmp = AWSBase.GetValue(DataName)
            If tmp Is Nothing Then tmp = ""

            AWSBase.Close()
            AWSReg.Close()
        Catch ex As Exception
            tmp = ""
        End Try
        Return tmp

    End Function
#End Region

    ''' <summary>
    ''' Disposes the component container created in InitializeComponent before the base class
    ''' disposes the service.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point. ServiceBase.Run hands the single service instance to the Service Control
    ''' Manager and blocks until it stops; the manager then calls OnStart and OnStop.
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DCS_FTP_Service}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "DCS_FTP_Service"
    End Sub

End Class
