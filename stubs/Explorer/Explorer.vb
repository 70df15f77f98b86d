' A plain stand-in for Windows Explorer, the host that starts GhostMover; not Explorer itself.
' mono Explorer.exe <program.exe> <target folder> <file or folder>...
' As Explorer does after a copy and a right click on the target folder, it puts the full paths of
' the files on the clipboard as a file drop list and runs the program's entry point with the folder
' as its only argument. Mono keeps that list only inside one process, so the program runs in this one.
Module Explorer

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim Files As New System.Collections.Specialized.StringCollection
        For i As Integer = 2 To args.Length - 1
            Files.Add(IO.Path.GetFullPath(args(i)))
        Next
        Clipboard.SetFileDropList(Files)
        Dim Program As Reflection.Assembly = Reflection.Assembly.LoadFrom(args(0))
        Program.EntryPoint.Invoke(Nothing, New Object() {New String() {IO.Path.GetFullPath(args(1))}})
    End Sub

End Module
