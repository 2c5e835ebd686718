''' <summary>
''' Builds the SQL Server connection string that clsDataBase uses: a SQL login when a user is
''' given, else integrated security.
''' </summary>
Public Class clsConnection
    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property ServerName As String
    Public Sub New(ByVal ConnectionString As String)
        Me.ConnectionString = ConnectionString
        ServerName = New SqlClient.SqlConnectionStringBuilder(ConnectionString).DataSource
    End Sub
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, Optional ByVal TimeOut As Integer = 15)
        Me.New(New SqlClient.SqlConnectionStringBuilder With {.DataSource = ServerName, .InitialCatalog = DataSource, .UserID = USERID, .Password = Password, .ConnectTimeout = TimeOut}.ConnectionString)
    End Sub
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        Me.New(New SqlClient.SqlConnectionStringBuilder With {.DataSource = ServerName, .InitialCatalog = DataSource, .IntegratedSecurity = True, .ConnectTimeout = TimeOut}.ConnectionString)
    End Sub
End Class
