Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class NOXclass
    Implements INOXClass
    Implements IDisposable

#Region "Conversions of AreaList and many other helper functions"

    Public Function ConvertAreaListToEncodedString(ByVal areaList As String) As String

        Dim bites() As Byte
        Dim myarray() As String
        Dim maxID As Int32
        maxID = GetMaxValueFromValueList(areaList)

        Dim myBits As New BitArray(maxID + 1)
        myarray = Split(areaList)
        For i As Int32 = 0 To UBound(myarray)
            If Len(myarray(i)) > 0 Then
                myBits(CType(Val(myarray(i)), Int32)) = True
            End If
        Next
        bites = GetBytes(myBits)
        Return Convert.ToBase64String(bites)
    End Function


    Public Function ConvertEncodedAreaListToAreaListString(ByVal encString As String) As String

        If IsNothing(encString) Then
            Return ""
        End If

        If encString.StartsWith("-") Then

            encString = Mid(encString, 2)
            'Diese Procedure setzt einen kompakt codierten AreaList-String wieder zurück in den eigentlichen Text 
            Dim b() As Byte = Convert.FromBase64String(encString)
            Dim ba As BitArray = New BitArray(b)
            Dim sb As New StringBuilder

            For i As Int32 = 0 To ba.Length - 1
                If ba(i) Then
                    sb.Append(CStr(i) & " ")
                End If
            Next


            ConvertEncodedAreaListToAreaListString = sb.ToString
            If Len(ConvertEncodedAreaListToAreaListString) > 0 Then
                ConvertEncodedAreaListToAreaListString = Left(ConvertEncodedAreaListToAreaListString, Len(ConvertEncodedAreaListToAreaListString) - 1)
            End If
        Else
            Return encString
        End If
    End Function

    Public Function GetMaxValueFromValueList(ByVal inputString As String) As Int32
        Dim myarray() As String
        Dim maxID As Int32
        myarray = Split(inputString)
        For i As Int32 = 0 To UBound(myarray)
            If Len(myarray(i)) > 0 Then
                If Val(myarray(i)) > maxID Then
                    maxID = CInt(Val(myarray(i)))
                End If
            End If
        Next
        Return maxID
    End Function

    Private Shared Function GetBytes(ByVal mybit As BitArray) As Byte()
        Dim ret() As Byte
        Dim s As Int32
        s = CInt(Int((mybit.Length - 1) / 8))
        ReDim ret(s)
        For i As Int32 = 0 To mybit.Length - 1
            Dim p As Int32
            p = CInt(Int(i / 8))
            If mybit(i) Then
                ret(p) = CType(ret(p) + (2 ^ (i Mod 8)), Byte)
            End If
        Next
        Return ret
    End Function
#End Region

    'if you search GetVal here, it is just a wrapper
    Public Function GetVal(ByVal valueString As String) As Single
        Return CType(Val(Replace(valueString, ",", ".")), Single)
    End Function


#Region "IDisposeable implementation"

    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return myMDisposed
        End Get
    End Property

    ' Public implementation of Dispose pattern callable by consumers.
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If myMDisposed Then Exit Sub
        StopSystemTickCounter()

        ' Set flag so Dispose only occurs once.
        myMDisposed = True
    End Sub

#End Region

End Class
