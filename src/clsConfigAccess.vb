''' <summary>
''' Reads and writes the service's settings under HKEY_LOCAL_MACHINE. A missing key or value, or
''' any failure to read it, gives ""; SetConfigItem creates the key and ignores any failure.
''' </summary>
Public Class clsConfigAccess
    Const Root As String = "HKEY_LOCAL_MACHINE\"
    Public Function GetConfigItem(ByVal KeyPath As String, ByVal Name As String) As String
        Try
            Return CStr(Microsoft.Win32.Registry.GetValue(Root & KeyPath, Name, ""))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Sub SetConfigItem(ByVal KeyPath As String, ByVal Name As String, ByVal Value As Object)
        Try
            Microsoft.Win32.Registry.SetValue(Root & KeyPath, Name, Value)
        Catch ex As Exception
        End Try
    End Sub
End Class
