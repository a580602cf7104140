''' <summary>
''' A host for Wrapper: Example [port] [uri] [id] [thumbprint]. Prints the client's connects and
''' disconnects, runs until standard input ends, then closes all.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim Arg = Function(i As Integer) If(args.Length > i, args(i), "")
        Dim Bridge As New Wrapper(CInt(Val(Arg(0))), Arg(1), Arg(2), Arg(3))
        AddHandler Bridge.ClientConnected, Sub(URL) Console.WriteLine("ClientConnected " & URL)
        AddHandler Bridge.ClientDisconnected, Sub() Console.WriteLine("ClientDisconnected")
        Console.WriteLine("Running; end standard input to stop.")
        While Console.ReadLine() IsNot Nothing
        End While
        Bridge.CloseAll()
    End Sub
End Module
