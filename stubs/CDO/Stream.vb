' Stand-in for ADO's ADODB.Stream (there is no COM here), with only the members that
' Mail.AddAttachment calls: a binary stream loaded from a file and copied into another.
Namespace ADODB
    Public Class Stream
        Public Type As Integer
        Private ReadOnly data As New MemoryStream

        Public Sub Open()
        End Sub

        Public Sub LoadFromFile(ByVal fileName As String)
            data.SetLength(0)
            Dim bytes As Byte() = File.ReadAllBytes(fileName)
            data.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub CopyTo(ByVal destination As Stream)
            destination.data.Write(data.ToArray(), 0, CInt(data.Length))
        End Sub

        Public Function ToArray() As Byte()
            Return data.ToArray()
        End Function

        Public Sub Flush()
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
