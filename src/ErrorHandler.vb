Module ErrorHandler
    ''' <summary>
    ''' Appends a dated line with the module, procedure and message to ErrorLog.txt beside the exe.
    ''' It only logs: nothing is shown to the user.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal errorMessage As String, ByVal isSystemError As Boolean, ByVal moduleName As String, ByVal procedureName As String, ByVal showMessage As Boolean, ByVal extraInfo As String)
        Using writer As New StreamWriter(My.Application.Info.DirectoryPath & "\ErrorLog.txt", True)
            writer.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & moduleName & vbTab & procedureName & vbTab & errorMessage & " " & extraInfo)
        End Using
    End Sub
End Module
