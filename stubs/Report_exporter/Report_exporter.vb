' Stand-in for the outside report exporter (Report_exporter.exe): no report engine. It takes
' "connection string,output file,To PDF,report id,product name" and writes a one-page PDF at the
' output file that names the report id, the product and the database.
Module Report_exporter
    Sub Main(ByVal args As String())
        ' Mono splits the argument string at spaces: join it again. The connection string may
        ' hold commas itself, so the other four values are taken from the end.
        Dim parts As String() = String.Join(" ", args).Split(","c)
        Dim n As Integer = parts.Length
        Dim connection As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = String.Join(",", parts, 0, n - 4)}
        Dim output As String = parts(n - 4)
        ' Mono also drops the backslash between the program's folder and the file name.
        ' The folder is taken from the path this exe was started by, which may end in a backslash.
        Dim exe As String = Environment.GetCommandLineArgs()(0)
        Dim folder As String = exe.Substring(0, exe.LastIndexOfAny({"/"c, "\"c}))
        If output.StartsWith(folder) AndAlso Not output.Substring(folder.Length).StartsWith("/") Then
            output = folder & "/" & output.Substring(folder.Length)
        End If
        WritePdf(output, "Report " & parts(n - 2) & " - " & parts(n - 1) & " - " & connection("Initial Catalog"))
    End Sub

    Private Sub WritePdf(ByVal file As String, ByVal line As String)
        Dim content As String = "BT /F1 14 Tf 72 770 Td (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj ET"
        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream"}
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim xref As New Text.StringBuilder("xref" & vbLf & "0 " & objects.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
        For i As Integer = 0 To objects.Length - 1
            xref.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
            pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim start As Integer = pdf.Length
        pdf.Append(xref).Append("trailer" & vbLf & "<< /Size " & objects.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & start & vbLf & "%%EOF" & vbLf)
        IO.File.WriteAllText(file, pdf.ToString(), Text.Encoding.ASCII)
    End Sub
End Module
