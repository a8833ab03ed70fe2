' Stand-in for HomeSeer 2: the start of the host program. It starts the plug-in, then reads the
' typed commands until quit (or the end of its input).

Module Program
    Sub Main(args As String())
        Dim host As New Host
        host.Start(args)
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then line = "quit"
            If Not host.Command(line) Then Exit Do
        Loop
        Environment.Exit(0)
    End Sub
End Module
