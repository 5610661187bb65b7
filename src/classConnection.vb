''' <summary>
''' Runs SQL on one database of the server that localdata.ini names, over System.Data.SqlClient.
''' Each call takes a pooled connection of its own.
''' </summary>
Public Class classConnection
    Private ReadOnly connectionString As String

    Public Sub New(ByVal dbName As String)
        connectionString = getConnectionString(dbName, "NET", PRODUCT_NAME)
    End Sub

    Public Function GetDataTable(ByVal sql As String, ByVal parameters As SqlClient.SqlParameter()) As DataTable
        Dim dt As New DataTable
        Using adapter As New SqlClient.SqlDataAdapter(sql, connectionString)
            If parameters IsNot Nothing Then adapter.SelectCommand.Parameters.AddRange(parameters)
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows (callers always say so with nonQuery True) and
    ''' returns the number of rows it touched. timeout is the command timeout in seconds.
    ''' </summary>
    Public Function ExecuteQry(ByVal sql As String, ByVal nonQuery As Boolean, ByVal parameters As SqlClient.SqlParameter(), ByVal timeout As Integer) As Integer
        Using conn As New SqlClient.SqlConnection(connectionString), cmd As New SqlClient.SqlCommand(sql, conn)
            cmd.CommandTimeout = timeout
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
            conn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Class

Module modConnection
    Private UserName As String

    ''' <summary>
    ''' Reads the server, the login and the password from localdata.ini and opens SQLCONN on the
    ''' database it names. A failure is logged and returns False.
    ''' </summary>
    Public Function initializeConnectionObject(ByVal productName As String) As Boolean
        Try
            Alert_INSTANCE = getLocalData("Server", "LOCAL")
            UserName = getLocalData("UserName", "LOCAL")
            Pwd = getLocalData("Password", "LOCAL")
            SQLCONN = New SqlClient.SqlConnection(getConnectionString(getLocalData("DBName", "LOCAL"), "NET", productName))
            SQLCONN.Open()
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "modConnection", "initializeConnectionObject", False, Alert_INSTANCE)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The connection string for dbName: the OLE DB form for kind "VB" (as Report_exporter.exe
    ''' takes it), else the SqlClient form. A non-empty applicationName is added to it.
    ''' </summary>
    Public Function getConnectionString(ByVal dbName As String, ByVal kind As String, ByVal applicationName As String) As String
        Dim connectionString As String = "Data Source=" & Alert_INSTANCE & ";Initial Catalog=" & dbName & ";User ID=" & UserName & ";Password=" & Pwd
        If kind = "VB" Then connectionString = "Provider=SQLOLEDB;" & connectionString
        If applicationName <> "" Then connectionString &= ";Application Name=" & applicationName
        Return connectionString
    End Function
End Module
