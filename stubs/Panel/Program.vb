' The panel stand-in's console entry: Panel.exe port [security level 0-2]. See PanelStandIn.vb.
Imports System.Threading

Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Panel.exe port [security level 0-2]")
            Return 2
        End If
        Dim level As SECURITY_LEVEL = If(args.Length > 1, CType(CInt(args(1)), SECURITY_LEVEL), SECURITY_LEVEL.LEVEL0_UNENCRYPTED_PLAINTEXT)
        Dim panel As New PanelStandIn
        AddHandler panel.Log, Sub(text) Console.WriteLine(text)
        If Not panel.Start(CInt(args(0)), level) Then
            Console.WriteLine("panel stand-in: cannot listen on port " & args(0))
            Return 1
        End If
        Console.WriteLine("panel stand-in listening on port " & args(0) & ", security level " & CInt(level) & " (end with Ctrl+C)")
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
