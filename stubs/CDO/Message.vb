' Stand-in for CDO's CDO.Message (there is no COM here), with only the members that Mail.sendMail
' and Mail.AddAttachment call. Send hands the message on to System.Net.Mail, with the server,
' port, SSL and credentials of its configuration fields.
Namespace CDO
    Public Class Message
        Private Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"
        Public Subject, From, [To], TextBody As String
        Public ReadOnly BodyPart As New BodyPart
        Public ReadOnly Attachments As New BodyParts
        Public ReadOnly Configuration As New Configuration

        Public Sub Send()
            Dim settings As Fields = Configuration.Fields
            Using client As New SmtpClient(settings(Schema & "smtpserver").Value, CInt(settings(Schema & "smtpserverport").Value)),
                  message As New MailMessage(From, [To], Subject, TextBody)
                client.EnableSsl = CBool(settings(Schema & "smtpusessl").Value)
                client.Timeout = CInt(settings(Schema & "smtpconnectiontimeout").Value) * 1000
                If CInt(settings(Schema & "smtpauthenticate").Value) = 1 Then
                    client.Credentials = New NetworkCredential(CStr(settings(Schema & "sendusername").Value), CStr(settings(Schema & "sendpassword").Value))
                End If
                ' sendMail's Charset is utf-8; Mono's own UTF-8 would put a byte order mark before the text.
                message.BodyEncoding = New Text.UTF8Encoding(False)
                For Each part As BodyPart In Attachments.Parts
                    ' ContentMediaType is "type; Name = ""file""": the type before the semicolon.
                    Dim attached As New Attachment(New MemoryStream(part.GetDecodedContentStream().ToArray()), part.FileName, part.ContentMediaType.Split(";"c)(0).Trim())
                    attached.ContentDisposition.FileName = part.FileName
                    message.Attachments.Add(attached)
                Next
                client.Send(message)
            End Using
        End Sub
    End Class

    Public Class BodyPart
        Public Charset, ContentMediaType, ContentTransferEncoding As String
        Public ReadOnly Fields As New Fields
        Private ReadOnly content As New ADODB.Stream

        Public Function GetDecodedContentStream() As ADODB.Stream
            Return content
        End Function

        ' The file name of ContentMediaType's Name parameter.
        Public ReadOnly Property FileName As String
            Get
                Return Text.RegularExpressions.Regex.Match(ContentMediaType, "Name\s*=\s*""([^""]*)""", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            End Get
        End Property
    End Class

    Public Class BodyParts
        Public ReadOnly Parts As New List(Of BodyPart)

        Public Function Add() As BodyPart
            Add = New BodyPart
            Parts.Add(Add)
        End Function
    End Class

    Public Class Configuration
        Public ReadOnly Fields As New Fields
    End Class

    ' Fields by name; setting an item sets its Value, as CDO's default property does.
    Public Class Fields
        Private ReadOnly items As New Dictionary(Of String, Field)

        Default Public Property Item(ByVal name As String) As Object
            Get
                If Not items.ContainsKey(name) Then items(name) = New Field
                Return items(name)
            End Get
            Set(ByVal value As Object)
                Item(name).Value = value
            End Set
        End Property

        Public Sub Update()
        End Sub
    End Class

    Public Class Field
        Public Value As Object
    End Class
End Namespace
