Namespace RemoteAccess.Extension

    Public Module ArrayMethods

        ''' <summary>
        ''' Returns the array followed by its own reverse, twice as long; for example {1,2,3} gives
        ''' {1,2,3,3,2,1}. An empty array or Nothing returns Nothing.
        ''' </summary>
        Public Function ConcatAndReverse(Of T As New)(source As T()) As T()
            Dim result() As T = Nothing

            If source IsNot Nothing AndAlso source.Length > 0 Then
                Dim input As T() = source
                Dim revInput As T()

                revInput = New T(input.Length - 1) {}
                result = New T(input.Length * 2 - 1) {}

                For i As Integer = input.Length - 1 To 0 Step -1
                    ' Maps index i to Length-1-i; for length 3, i=2 goes to 0 and i=0 goes to 2.
                    revInput((i - input.Length + 1) * -1) = input(i)
                Next i

                Array.Copy(input, result, input.Length)
                ' Writes the reversed half starting at offset Length, directly after the copied
                ' original.
                Array.Copy(revInput, 0, result, revInput.Length, revInput.Length)

            End If

            Return result
        End Function

    End Module
End Namespace
