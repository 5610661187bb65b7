' A product folder of its own under /tmp for each test: a copy of the built product/binn, a
' database made from src/schema.sql and src/sample.sql, the SQL Server stand-in and an SMTP
' server (Debian's aiosmtpd) on free ports of 127.0.0.1, then the program itself.
Public Class Product
    Implements IDisposable
    ''' <summary>
    ''' The test assembly's folder is three levels below Root, and src/, stubs/ and product/ are all
    ''' found from Root.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../.."))
    ''' <summary>
    ''' A fresh GUID per Product gives each test its own database, maildir and log, so tests share
    ''' no files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mailservice-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Binn As String = Path.Combine(Folder, "binn")
    Public ReadOnly Maildir As String = Path.Combine(Folder, "maildir")
    ''' <summary>
    ''' Both ports are picked when the Product is built, before any server starts. SqlPort goes into
    ''' localdata.ini and SmtpPort into the mail settings row.
    ''' </summary>
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly SmtpPort As Integer = FreePort()
    Public Program As Process
    Private ReadOnly servers As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Binn)
        For Each file As String In Directory.GetFiles(Path.Combine(Root, "product/binn"))
            IO.File.Copy(file, Path.Combine(Binn, Path.GetFileName(file)))
        Next
        ' A log copied from product/binn would make Log show errors from an earlier run, so after
        ' this delete Log holds only this test's entries.
        IO.File.Delete(Path.Combine(Binn, "ErrorLog.txt")) ' left by a run of the built program
        Directory.CreateDirectory(Path.Combine(Folder, "data"))
        ' tmp, new and cur are the three folders of a Maildir, the layout aiosmtpd's Mailbox
        ' handler writes received mails into.
        For Each box As String In {"tmp", "new", "cur"}
            Directory.CreateDirectory(Path.Combine(Maildir, box))
        Next
        Execute(IO.File.ReadAllText(Path.Combine(Root, "src/schema.sql")) & IO.File.ReadAllText(Path.Combine(Root, "src/sample.sql")))
        ' The sample domain settings are pointed at this test's SMTP port, so the program delivers
        ' to the aiosmtpd started below.
        Execute("update TA_MAIL_Domain_SETTINGS set TMDS_SMTPPort = @p0", SmtpPort)
        WriteLocalData(Folder, SqlPort)
        servers.Add(Start("mono", Path.Combine(Root, "stubs/SqlServer/bin/SqlServer.exe") & " " & SqlPort & " " & Path.Combine(Folder, "data")))
        servers.Add(Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " -c aiosmtpd.handlers.Mailbox " & Maildir))
        ' This polls both ports every 250 ms through Listens, for at most 20 seconds.
        WaitUntil(Function() Listens(SqlPort) AndAlso Listens(SmtpPort), 20)
    End Sub

    Public Shared Sub WriteLocalData(ByVal productFolder As String, ByVal port As Integer)
        IO.File.WriteAllText(Path.Combine(productFolder, "localdata.ini"), "[LOCAL]" & vbLf & "DBName=MailDB" & vbLf & "Server=127.0.0.1," & port & vbLf & "UserName=sa" & vbLf & "pwassword=MailService1" & vbLf)
    End Sub

    Public Sub StartProgram()
        Program = Start("mono", Path.Combine(Binn, "MailService.exe"))
    End Sub

    Public ReadOnly Property Log As String
        Get
            ' WriteErrorLog appends to ErrorLog.txt in the exe's folder, so this reads what the
            ' program in Binn logged, or "" if it logged nothing. Tests pass it as the assertion
            ' message.
            Dim file As String = Path.Combine(Binn, "ErrorLog.txt")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    ' Queues a mail as the program's users do: a history row and a content row with its id.
    Public Sub Queue(ByVal id As Integer, ByVal toAddress As String, Optional ByVal fileName As String = Nothing, Optional ByVal reportId As String = Nothing)
        Execute("insert into TA_Mail_Sent_History (TMSH_id, TMSH_status) values (@p0, 'Pending');" &
                "insert into TA_Mail_Content_sts values (@p0, @p1, @p2, @p3, 'MailDB', @p4, @p5, @p6)",
                id, toAddress, "Subject " & id, "Body " & id, If(fileName Is Nothing AndAlso reportId Is Nothing, 0, 1), reportId, fileName)
    End Sub

    Public Function History(ByVal id As Integer) As String
        ' Status and description are joined by a space and trimmed. A null description gives just
        ' "Success", and a failure gives, for example, "Failed No records available".
        Return Scalar("select TMSH_status || ' ' || ifnull(TMSH_error_desc, '') from TA_Mail_Sent_History where TMSH_id = @p0", id).Trim()
    End Function

    Public Function Queued() As Long
        ' The count of rows still queued. Tests poll it down to zero to know the program has
        ' handled every queued mail.
        Return Scalar("select count(*) from TA_Mail_Content_sts")
    End Function

    ' The mails the SMTP server stored, as text.
    Public Function Mails() As String()
        Return Directory.GetFiles(Path.Combine(Maildir, "new")).Select(Function(f) IO.File.ReadAllText(f)).ToArray()
    End Function

    ' The decoded content of the attachment with this file name in a stored mail, or Nothing.
    Public Shared Function Attachment(ByVal mail As String, ByVal fileName As String) As Byte()
        ' This captures the base64 lines after the attachment's filename header and a blank line,
        ' so it only finds attachments whose filename parameter is the last header line.
        Dim found As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(mail, "filename=""?" & Text.RegularExpressions.Regex.Escape(fileName) & """?\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)")
        Return If(found.Success, Convert.FromBase64String(found.Groups(1).Value), Nothing)
    End Function

    ' Points the program's code in this test process at this product's server, as
    ' frmMailservice.New does; localdata.ini goes into bin/, the product folder of these tests.
    Public Sub Connect()
        ' Order matters: initializeConnectionObject sets the server, user and password that
        ' getConnectionString reads, so classConnection must be built after it succeeds.
        WriteLocalData(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."), SqlPort)
        Assert.True(initializeConnectionObject("RPOS7"))
        CON = New classConnection(getLocalData("DBName", "LOCAL"))
        Mail.getMailDetails()
    End Sub

    Public Sub Execute(ByVal sql As String, ByVal ParamArray values As Object())
        ' Execute is Scalar with its result discarded.
        Scalar(sql, values)
    End Sub

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "data/MailDB.db") & ";Default Timeout=10"), cmd As New SqliteCommand(sql, db)
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named @p0, @p1 and so on by position, so the SQL text must use
                ' those names in that order.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            db.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Start(ByVal fileName As String, ByVal arguments As String) As Process
        ' The output is redirected and read asynchronously, which keeps a chatty child from
        ' blocking on a full pipe. MONO_IOMAP=all lets Mono map Windows-style paths such as
        ' backslashes.
        Dim info As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim started As Process = Process.Start(info)
        started.BeginOutputReadLine()
        started.BeginErrorReadLine()
        Return started
    End Function

    ''' <summary>
    ''' The condition is tried before the first sleep, so a condition already true returns at once.
    ''' The result is False only after the time has passed.
    ''' </summary>
    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick a free port, which is read back and released for a server to
        ' bind.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Listens(ByVal port As Integer) As Boolean
        Try
            ' A completed connect means something listens on the port, and a refused one throws
            ' SocketException.
            Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Program is Nothing when StartProgram was never called, so it is filtered out. Processes
        ' are killed before Folder is deleted so nothing holds its files.
        For Each running As Process In servers.Concat({Program}).Where(Function(p) p IsNot Nothing)
            If Not running.HasExited Then running.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
