' Stand-in for the maker's LZW text codec lorvitor.Compression.Text (not to be had): LZW over the
' text's single-byte (Encoding.Default) characters, codes packed most significant bit first,
' 12-bit (Compress/Expand) or 14-bit (Compress14/Expand14); when the table is full it stays as it is.
Imports System.Text

Namespace Global.lorvitor.Compression
    Public Class Text
        Public Shared Function Compress(ByVal text As String) As Byte()
            Return Encode(text, 12)
        End Function
        Public Shared Function Compress14(ByVal text As String) As Byte()
            Return Encode(text, 14)
        End Function
        Public Shared Function Expand(ByVal data As Byte(), ByVal maxLength As Integer) As String
            Return Decode(data, maxLength, 12)
        End Function
        Public Shared Function Expand14(ByVal data As Byte(), ByVal maxLength As Integer) As String
            Return Decode(data, maxLength, 14)
        End Function

        Private Shared Function Encode(ByVal text As String, ByVal bits As Integer) As Byte()
            Dim input As Byte() = Encoding.Default.GetBytes(If(text, ""))
            Dim output As New List(Of Byte)
            If input.Length = 0 Then Return output.ToArray()
            Dim table As New Dictionary(Of Integer, Integer)
            Dim nextCode As Integer = 256
            Dim acc As Integer = 0, accBits As Integer = 0
            Dim w As Integer = input(0)
            For i As Integer = 1 To input.Length - 1
                Dim key As Integer = (w << 8) Or input(i)
                Dim code As Integer
                If table.TryGetValue(key, code) Then
                    w = code
                Else
                    PutCode(output, w, bits, acc, accBits)
                    If nextCode < (1 << bits) Then
                        table(key) = nextCode
                        nextCode += 1
                    End If
                    w = input(i)
                End If
            Next
            PutCode(output, w, bits, acc, accBits)
            If accBits > 0 Then output.Add(CByte((acc << (8 - accBits)) And &HFF))
            Return output.ToArray()
        End Function

        Private Shared Sub PutCode(ByVal output As List(Of Byte), ByVal code As Integer, ByVal bits As Integer, ByRef acc As Integer, ByRef accBits As Integer)
            acc = (acc << bits) Or code
            accBits += bits
            While accBits >= 8
                accBits -= 8
                output.Add(CByte((acc >> accBits) And &HFF))
            End While
            acc = acc And ((1 << accBits) - 1)
        End Sub

        Private Shared Function Decode(ByVal data As Byte(), ByVal maxLength As Integer, ByVal bits As Integer) As String
            Dim output As New List(Of Byte)
            Dim table As New List(Of Byte())
            For c As Integer = 0 To 255
                table.Add(New Byte() {CByte(c)})
            Next
            Dim previous As Byte() = Nothing
            Dim acc As Integer = 0, accBits As Integer = 0
            For Each b As Byte In If(data, New Byte() {})
                acc = (acc << 8) Or b
                accBits += 8
                If accBits < bits Then Continue For
                accBits -= bits
                Dim code As Integer = (acc >> accBits) And ((1 << bits) - 1)
                acc = acc And ((1 << accBits) - 1)
                Dim entry As Byte()
                If code < table.Count Then
                    entry = table(code)
                ElseIf code = table.Count AndAlso previous IsNot Nothing Then
                    entry = Append(previous, previous(0))
                Else
                    Exit For
                End If
                If previous IsNot Nothing AndAlso table.Count < (1 << bits) Then table.Add(Append(previous, entry(0)))
                output.AddRange(entry)
                previous = entry
                If output.Count >= maxLength Then Exit For
            Next
            If output.Count > maxLength Then output.RemoveRange(maxLength, output.Count - maxLength)
            Return Encoding.Default.GetString(output.ToArray())
        End Function

        Private Shared Function Append(ByVal head As Byte(), ByVal last As Byte) As Byte()
            Dim r(head.Length) As Byte
            Array.Copy(head, r, head.Length)
            r(head.Length) = last
            Return r
        End Function
    End Class
End Namespace
