' Reads the product name from the XML config, prepares the application properties and database
' connection, then drains a mail queue table on a timer. On each tick every queued row with a
' recipient is checked and, if it needs one, gets a PDF attachment. The attachment is either
' exported by an external report program or taken from a stored file path. Size, missing-file and
' empty-file checks run before MailSending is called. Failures are recorded through updateTable
' and the queue row is deleted. The tick reads the row's database name into a field that the
' export arguments depend on.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Public Class frmMailservice
    Private xd As New Xml.XmlDocument()
    Private nodlst As Xml.XmlNodeList
    ''' <summary>
    ''' Holds the database name of the row the timer is handling; getArgs reads it, so it must be
    ''' set before generateAttachment runs for that row.
    ''' </summary>
    Private databasename As String = ""

    Public Sub New()
        MyBase.New()
        Try
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\TACC_Config.XML") = True Then
                xd.Load(My.Application.Info.DirectoryPath & "\TACC_Config.XML")
                nodlst = xd.SelectNodes("/TACC/Product/name")
                ' Each child's text is assigned in turn, so the last child of the first
                ' /TACC/Product/name element wins.
                For Each xnode As Xml.XmlNode In nodlst.Item(0).ChildNodes
                    PRODUCT_NAME = xnode.InnerText
                Next
            Else
                ' A missing config is only logged; execution falls through and InitApplicationPrep
                ' runs with whatever PRODUCT_NAME already holds.
                WriteErrorLog("TACC_Config.XML file is missing in the application path binn folder. Operation terminated", True, "frmMailservice", "Sub new", True, "")
            End If
            InitApplicationPrep(PRODUCT_NAME)

            ' End stops the whole process when the connection cannot be set up, so the form never
            ' opens without a database.
            If Not initializeConnectionObject(PRODUCT_NAME) Then
                End
            End If
            dbname = getLocalData("DBName", "LOCAL")
            CON = New classConnection(dbname)
            Mail.getMailDetails()
            ' The form's controls are built only after data setup succeeds, and the timer is
            ' enabled last so the first tick already has CON and the mail details.
            Me.InitializeComponent()
            tmrMail.Enabled = True
        Catch ex As Exception
            ' Any startup exception is logged and the process ends.
            WriteErrorLog(ex.Message, True, "frmMain", "Sub new", False, "")
            End
        End Try
    End Sub

    Private Sub tmrMail_Tick(sender As Object, e As EventArgs) Handles tmrMail.Tick
        Dim his_id As Integer
        Dim dt As DataTable
        Dim MAILBody, MailSub, EmailAddress, Attachment As String
        Attachment = ""
        Try
            ' Every row of the queue table is read on each tick; rows whose recipient is null or
            ' empty are skipped.
            dt = CON.GetDataTable("select * from TA_Mail_Content_sts", Nothing)
            For i = 0 To dt.Rows.Count - 1
                If Not IsDBNull(dt.Rows(i)("TMCS_ToEmailID")) Then
                    If dt.Rows(i)("TMCS_ToEmailID") <> "" Then
                        ' The timer is stopped while a row is handled so a slow export cannot
                        ' overlap the next tick; Finally turns it back on, including after Exit
                        ' Sub.
                        tmrMail.Enabled = False
                        Attachment = ""
                        MailSub = dt.Rows(i)("TMCS_Subject")
                        MAILBody = dt.Rows(i)("TMCS_Content")
                        EmailAddress = dt.Rows(i)("TMCS_ToEmailID")
                        his_id = dt.Rows(i)("TMCS_HIS_ID")
                        databasename = dt.Rows(i)("tmcs_databasename")
                        ' There are two attachment modes: a report id means a fresh export, while
                        ' no report id plus a stored file name means an existing file.
                        If dt.Rows(i)("TMCS_is_attach") = 1 And Not IsDBNull(dt.Rows(i)("TMCS_ReportId")) Then
                            Attachment = generateAttachment(his_id, dt.Rows(i)("TMCS_ReportId"))
                            ' generateAttachment has already recorded the failure, so only the
                            ' queue row is removed; Exit Sub ends the tick, leaving the remaining
                            ' rows for a later tick.
                            If Attachment = "" Then
                                CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_his_id = " & his_id, True, Nothing, 30000)
                                Exit Sub
                            End If
                            If fileExceedsSizeLimit(Attachment, 10) Then
                                updateTable(his_id, "Failed", "Attachment size exceeded 10Mb")
                                CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_his_id = " & his_id, True, Nothing, 30000)
                                Exit Sub
                            End If
                            ' Stores the generated path with single quotes doubled so it fits
                            ' inside the SQL literal.
                            CON.ExecuteQry("update TA_Mail_Content_sts set TMCS_FileName = '" & Replace(Attachment, "'", "''") & "' where TMCS_HIS_ID =" & his_id, True, Nothing, 30000)
                        ElseIf dt.Rows(i)("TMCS_is_attach") = 1 And IsDBNull(dt.Rows(i)("TMCS_ReportId")) And Not IsDBNull(dt.Rows(i)("TMCS_FileName")) Then
                            Attachment = dt.Rows(i)("TMCS_FileName").ToString
                            If Not String.IsNullOrEmpty(Attachment) AndAlso File.Exists(Attachment) Then
                                If fileExceedsSizeLimit(Attachment, 10) Then
                                    updateTable(his_id, "Failed", "Attachment size exceeded 10Mb")
                                    CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_his_id = " & his_id, True, Nothing, 30000)
                                    Exit Sub
                                End If
                                CON.ExecuteQry("update TA_Mail_Content_sts set TMCS_FileName = '" & Replace(Attachment, "'", "''") & "' where TMCS_HIS_ID =" & his_id, True, Nothing, 30000)
                            Else
                                updateTable(his_id, "Failed", "Attachment missing")
                                CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_his_id = " & his_id, True, Nothing, 30000)
                                Exit Sub
                            End If
                        End If
                        ' Rows without an attachment keep Attachment as "", so File.Exists is
                        ' false and the zero-length check is skipped.
                        If File.Exists(Attachment) Then
                            Using fileStream As FileStream = File.OpenRead(Attachment)
                                If fileStream.Length = 0 Then
                                    updateTable(his_id, "Failed", "File is corrupt")
                                    CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_his_id = " & his_id, True, Nothing, 30000)
                                    Exit Sub
                                End If
                            End Using
                        End If
                        MailSending(his_id, MailSub, MAILBody, EmailAddress, Attachment, True, 0)
                    End If
                End If
            Next
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "tmrMail_Tick", False, "")
        Finally
            dt = Nothing
            tmrMail.Enabled = True
        End Try
    End Sub

    Public Function generateAttachment(ByVal id As Integer, ByVal reportID As String) As String
        Try
            If File.Exists(STR_MYAPP_PATH & "\Report_exporter.exe") Then
                Dim args As String
                Dim filename As String = STR_MYAPP_PATH & "\Mail_" & reportID & ".pdf"
                ' Deleting any earlier export first means the file existing after the exporter
                ' runs proves this run produced it.
                File.Delete(filename)
                args = getArgs(reportID, filename)
                Using writer As New StreamWriter(My.Application.Info.DirectoryPath & "\Report_called.txt", True)
                    ' The logged line records the output path, mode, report id and product, but
                    ' not the connection string that args carries.
                    writer.WriteLine(STR_MYAPP_PATH & "\Report_exporter.exe " & filename & ",To PDF," & reportID & "," & PRODUCT_NAME)
                    writer.Close()
                End Using
                Using proc As Process = Process.Start(STR_MYAPP_PATH & "\Report_exporter.exe", args)
                    ' Waits at most 300000 ms, which is five minutes.
                    Dim exited As Boolean = proc.WaitForExit(300000)
                    If proc.HasExited Then
                        ' If the exporter ends just after the wait times out, exited is False
                        ' while HasExited is True, and this is treated as a timeout.
                        If exited = False Then
                            updateTable(id, "Failed", "File size exceeded the limit")
                            Return ""
                        ElseIf exited = True AndAlso File.Exists(filename) = False Then
                            updateTable(id, "Failed", "No records available")
                            Return ""
                        ElseIf exited = True AndAlso File.Exists(filename) = True Then
                            Return filename
                        End If
                    Else
                        ' Still running after the wait: it is stopped and the row failed as above.
                        proc.Kill()
                        updateTable(id, "Failed", "File size exceeded the limit")
                        Return ""
                    End If
                End Using
            Else
                updateTable(id, "Failed", "Report Exporter is missing")
                Return ""
            End If
        Catch ex As Exception
            ' An exception is also recorded as a failure and returns "", so the caller deletes the
            ' queue row.
            updateTable(id, "Failed", ex.Message)
            Return ""
        Finally

        End Try
    End Function

    Public Function getArgs(ByVal reportID As String, ByVal attachment As String) As String
        ' For report id 12 this gives "<connection string>,<app path>\Mail_12.pdf,To
        ' PDF,12,<product>".
        Return getConnectionString(databasename, "VB", "") & "," & attachment & ",To PDF," & reportID & "," & PRODUCT_NAME
    End Function

    Public Function fileExceedsSizeLimit(ByVal fileName As String, Optional ByVal maxSizeInMB As Long = 10) As Boolean
        Dim fileInfo As FileInfo
        Try
            ' When the file is absent or an error occurs, the function falls through and returns
            ' the default False.
            If File.Exists(fileName) Then
                fileInfo = New FileInfo(fileName)
                ' CLng rounds the result: 10,400,000 bytes gives 10, which is not over a limit of
                ' 10, while 10,600,000 gives 11, which is over it.
                Dim sizeInMB As Long = CLng(fileInfo.Length / 1000000) ' Convert bytes to megabytes
                fileInfo = Nothing
                If sizeInMB > maxSizeInMB Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMailService", "fileExceedsSizeLimit", False, "")
        Finally
            fileInfo = Nothing
        End Try
    End Function
End Class
