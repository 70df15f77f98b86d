Imports GhMv

''' <summary>
''' GhMv's jobs, each run as Explorer starts it: the files on the clipboard, the target folder as the
''' argument, and its report box answered with OK.
''' </summary>
Public Class GhMvTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temp folder,
    ''' which Dispose deletes with everything in it.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "GhMvTests" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Shared by all tests in the process. It holds the four counts from the last report so Run can
    ''' turn the running totals into per-call numbers. It starts at zero for each count.
    ''' </summary>
    Private Shared Last As Integer() = {0, 0, 0, 0}

    ''' <summary>Makes a file under Root with the given text and returns its full path.</summary>
    Private Function Make(ByVal Name As String, ByVal Content As String) As String
        Dim FullName As String = Path.Combine(Root, Name)
        ' Creating the parent folder first lets names such as "src/b.txt" make their subfolder on
        ' demand.
        Directory.CreateDirectory(Path.GetDirectoryName(FullName))
        File.WriteAllText(FullName, Content)
        Return FullName
    End Function

    ''' <summary>
    ''' Lists only the top-level file names of a folder under Root, sorted ordinally. '(' sorts
    ''' before '.', so "a(0).txt" comes before "a.txt". Capitals sort before lowercase, so
    ''' "Note.txt" comes before "keep.txt".
    ''' </summary>
    Private Function Names(ByVal Folder As String) As String()
        Return Directory.GetFiles(Path.Combine(Root, Folder)).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F, StringComparer.Ordinal).ToArray
    End Function

    ''' <summary>
    ''' Runs MainRu.Main and returns the report's four counts (moved, failed, recycled, failed to
    ''' recycle) less those of the report before: the counts add up within one process.
    ''' </summary>
    Private Shared Function Run(ByVal Cmd As String(), ByVal ParamArray Files As String()) As Integer()
        Dim Clip As New Specialized.StringCollection
        Clip.AddRange(Files)
        ' The files go on the clipboard as a file drop list, which is where Main reads its
        ' sources.
        Clipboard.SetFileDropList(Clip)
        Using Box As New Dialogs("OK")
            MainRu.Main(Cmd)
            ' Single also checks that exactly one dialog, the report, was shown during the run.
            Assert.StartsWith("GhostMover 終了レポート:", Box.Shown.Single)
            ' Reads every ":<n> Items" number in the report, in order: moved, failed, recycled,
            ' failed to recycle.
            Dim Counts = Text.RegularExpressions.Regex.Matches(Box.Shown(0), ":(\d+) Items").Cast(Of Text.RegularExpressions.Match).Select(Function(M) CInt(M.Groups(1).Value)).ToArray
            ' Example: if Last is {2,0,0,0} and this report reads {5,0,1,0}, the result is
            ' {3,0,1,0}.
            Dim Delta = Counts.Select(Function(C, i) C - Last(i)).ToArray
            Last = Counts
            Return Delta
        End Using
    End Function

    <Fact>
    Public Sub MovesTheClipboardFilesAndReportsTheCounts()
        Make("dst/old.txt", "o")
        Dim A = Make("src/a.txt", "aaa"), B = Make("src/b.txt", "bbbb")
        Assert.Equal({2, 0, 0, 0}, Run({Path.Combine(Root, "dst")}, A, B))
        Assert.Equal({"a.txt", "b.txt", "old.txt"}, Names("dst"))
        Assert.Empty(Names("src"))
    End Sub

    <Fact>
    Public Sub NamesEachSourceFoldersGroupByTheFirstFreeIndex()
        Make("dst/a.txt", "old")
        ' The name a.txt is taken in dst, so the src files all get index 0, including b.txt, which
        ' had no clash. The "(3)" on c's name from src2 is dropped.
        Dim A = Make("src/a.txt", "new a"), B = Make("src/b.txt", "new b"), C = Make("src2/c(3).txt", "c")
        Assert.Equal({3, 0, 0, 0}, Run({Path.Combine(Root, "dst")}, A, B, C))
        Assert.Equal({"a(0).txt", "a.txt", "b(0).txt", "c.txt"}, Names("dst"))
    End Sub

    <Fact>
    Public Sub RecyclesAFileThatIsInTheFolderAndMovesALookalike()
        ' A 70000-character common prefix makes the two big.bin files differ only in their last
        ' character.
        Dim Head As New String("x"c, 70000)
        Make("dst/keep.txt", "same")
        Make("dst/big.bin", Head & "1")
        Dim Dup = Make("src/dup.txt", "same"), Big = Make("src/big.bin", Head & "2")
        ' dup.txt has the same content as keep.txt under another name and is recycled. big.bin
        ' differs from its namesake and is moved under the name big(0).bin.
        Assert.Equal({1, 0, 1, 0}, Run({Path.Combine(Root, "dst")}, Dup, Big))
        Assert.Equal({"big(0).bin", "big.bin", "keep.txt"}, Names("dst"))
        Assert.Equal(Head & "2", File.ReadAllText(Path.Combine(Root, "dst/big(0).bin")))
        Assert.Empty(Names("src"))
    End Sub

    <Fact>
    Public Sub KeepsOneOfTheIdenticalClipboardFilesInAnEmptyFolder()
        Directory.CreateDirectory(Path.Combine(Root, "dst"))
        Dim A = Make("src/a.txt", "aaa"), B = Make("src/b.txt", "aaa"), C = Make("src/c.txt", "cccc")
        ' a.txt and b.txt are identical, so one is moved and the other recycled, even though the
        ' folder started empty.
        Assert.Equal({2, 0, 1, 0}, Run({Path.Combine(Root, "dst")}, A, B, C))
        Assert.Equal({"a.txt", "c.txt"}, Names("dst"))
        Assert.Empty(Names("src"))
    End Sub

    <Fact>
    Public Sub TakesAFoldersTopFilesAndTheFolderOfAFileArgument()
        Dim Here = Make("dst/here.txt", "h")
        Make("src/top.txt", "top")
        Make("src/sub/deep.txt", "deep")
        ' A file argument selects its containing folder, dst. A folder on the clipboard gives only
        ' its top-level files, so sub/deep.txt stays.
        Assert.Equal({1, 0, 0, 0}, Run({Here}, Path.Combine(Root, "src")))
        Assert.Equal({"here.txt", "top.txt"}, Names("dst"))
        Assert.Equal({"deep.txt"}, Names("src/sub"))

        Dim Stay = Make("stay/s.txt", "s")
        ' With no argument, or with a path that does not exist, nothing moves, but the report
        ' still appears once.
        Assert.Equal({0, 0, 0, 0}, Run({}, Stay))
        Assert.Equal({0, 0, 0, 0}, Run({Path.Combine(Root, "none")}, Stay))
        Assert.True(File.Exists(Stay))
    End Sub

    <Fact>
    Public Sub PathsThatContainNotAreMovedAndCompared()
        Make("Notes/keep.txt", "same")
        Dim Dup = Make("src/dup.txt", "same"), Note = Make("src/Note.txt", "n")
        ' A folder and a file whose names contain "Not" are still moved into and compared like any
        ' others.
        Assert.Equal({1, 0, 1, 0}, Run({Path.Combine(Root, "Notes")}, Dup, Note))
        Assert.Equal({"Note.txt", "keep.txt"}, Names("Notes"))
        Assert.Empty(Names("src"))
    End Sub

    <Fact>
    Public Sub NamesDropOrReplaceANumericIndexAndFindAFreeOne()
        Dim ID As Integer
        ' NoKak strips a trailing numeric "(n)" and returns n through ID. A non-numeric index
        ' leaves the name as it is and sets ID to -1.
        Assert.Equal("b.txt", MainRu.NoKak("b(2).txt", ID))
        Assert.Equal(2, ID)
        Assert.Equal("b(x).txt", MainRu.NoKak("b(x).txt", ID))
        Assert.Equal(-1, ID)

        Dim Taken = Make("a(3).txt", "3")
        ' ReKak puts the given index on the name. -9 removes the index altogether, and -1 returns
        ' the path unchanged.
        Assert.Equal(Path.Combine(Root, "a(1).txt"), MainRu.ReKak(Taken, 1))
        Assert.Equal(Path.Combine(Root, "a.txt"), MainRu.ReKak(Taken, -9))
        Assert.Equal(Taken, MainRu.ReKak(Taken, -1))

        Make("a(1).txt", "1")
        Dim Name As String = Taken
        ' With a(1) and a(3) present, GetFileName returns True and rewrites the ByRef path to
        ' a(2).txt.
        Assert.True(MainRu.GetFileName(Name))
        Assert.Equal(Path.Combine(Root, "a(2).txt"), Name)
    End Sub

    <Fact>
    Public Sub EmptyFilesHashAndCompareAsEqualAndMissingOnesDoNot()
        Dim E1 = Make("e1", ""), E2 = Make("e2", "")
        ' SyCode2 returns the 32-hex-digit hash string, the same for any empty file.
        Assert.Equal("d41d8cd98f00b204e9800998ecf8427e", MainRu.SyCode2(E1))
        Assert.True(MainRu.Hikaku(E1, E2, False))
        ' A missing file yields an empty hash, yet Hikaku still reports it unequal to an empty
        ' file.
        Assert.Equal("", MainRu.SyCode2(Path.Combine(Root, "none")))
        Assert.False(MainRu.Hikaku(E1, Path.Combine(Root, "none"), False))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class
