Imports migi
Imports Microsoft.Win32

''' <summary>
''' migi's jobs, driven through Form1's own controls as main starts it, on keys of the tests' own
''' under HKEY_CLASSES_ROOT that are removed afterwards.
''' </summary>
Public Class MigiTests
    Implements IDisposable

    ''' <summary>
    ''' Every key these tests may create under HKEY_CLASSES_ROOT. Dispose deletes them all, ignoring
    ''' any that are absent.
    ''' </summary>
    Private ReadOnly Keys As String() = {".qzt", "QztTest.File", ".qzy", ".qzn", ".qzr", ".qzm", ".qzd"}
    ''' <summary>
    ''' Records whether AllFilesystemObjects existed before this instance, so Dispose deletes it
    ''' only when it was absent beforehand.
    ''' </summary>
    Private ReadOnly HadAll As Boolean = Registry.ClassesRoot.OpenSubKey("AllFilesystemObjects") IsNot Nothing
    Private ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "MigiTests" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly Window As New Form1

    Public Sub New()
        ' Firstset fills the form's controls (for example, ComboBox1's two modes) before Show and
        ' before any test touches them.
        Window.Firstset()
        Window.Show()
    End Sub

    ''' <summary>Makes a file under Root with the given text and returns its full path.</summary>
    Private Function Make(ByVal Name As String, Optional ByVal Content As String = "") As String
        Dim FullName As String = Path.Combine(Root, Name)
        ' Writes the text in code page 932, so the Japanese fields of definition files are stored
        ' in that encoding.
        File.WriteAllText(FullName, Content, Text.Encoding.GetEncoding(932))
        Return FullName
    End Function

    ''' <summary>Presses 変更, enters the extension and returns the dialogs that follow.</summary>
    Private Function Change(ByVal Extension As String, ByVal ParamArray Answers As String()) As String()
        ' The first answer is the extension typed into the input prompt. The rest answer the
        ' dialogs that follow. Skip(1) leaves out that prompt.
        Using Box As New Dialogs({Extension}.Concat(Answers).ToArray)
            Window.Button1.PerformClick()
            Return Box.Shown.Skip(1).ToArray
        End Using
    End Function

    Private Function Drop(ByVal Program As String, ByVal ParamArray Answers As String()) As List(Of String)
        Using Box As New Dialogs(Answers)
            Dim Data As New DataObject(DataFormats.FileDrop, New String() {Program})
            ' Calls OnDragDrop directly through IDropTarget, with a data object holding one file
            ' path, so no real mouse drag is needed.
            CType(Window.ListView1, IDropTarget).OnDragDrop(New DragEventArgs(Data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Return Box.Shown
        End Using
    End Function

    Private Function Listed() As String()
        ' Each row becomes "verb=command", for example "edit=e %1".
        Return Window.ListView1.Items.Cast(Of ListViewItem).Select(Function(I) I.Text & "=" & I.SubItems(1).Text).ToArray
    End Function

    Private Shared Function Command(ByVal Key As String) As String
        Using K = Registry.ClassesRoot.OpenSubKey(Key & "\command")
            ' Returns the default value of the verb's command key, or Nothing when that key does
            ' not exist.
            Return If(K Is Nothing, Nothing, K.GetValue(""))
        End Using
    End Function

    <Fact>
    Public Sub ListsTheVerbsWithACommandAndFollowsOpenWithProgids()
        Registry.ClassesRoot.CreateSubKey(".qzt\OpenWithProgids").SetValue("QztTest.File", "")
        ' Of the three verbs, only edit is expected in the list. open has the command "o", and
        ' Bare has no command key.
        Registry.ClassesRoot.CreateSubKey("QztTest.File\shell\open\command").SetValue("", "o")
        Registry.ClassesRoot.CreateSubKey("QztTest.File\shell\edit\command").SetValue("", "e %1")
        Registry.ClassesRoot.CreateSubKey("QztTest.File\shell\Bare")
        Assert.Equal({"拡張子指定", "ファイルとフォルダ"}, Window.ComboBox1.Items.Cast(Of String))

        Using Box As New Dialogs("Yes")
            ' Picking ファイルとフォルダ raises a dialog answered Yes. The label then points at
            ' AllFilesystemObjects, and 変更 (Button1) is disabled.
            Window.ComboBox1.SelectedIndex = 1
        End Using
        Assert.Equal("HKEY_CLASSES_ROOT\AllFilesystemObjects\shell", Window.Label2.Text)
        Assert.False(Window.Button1.Enabled)
        Window.ComboBox1.SelectedIndex = 0
        ' Switching back to 拡張子指定 clears the label. A drop with no key chosen then shows no dialog
        ' at all.
        Assert.Equal("", Window.Label2.Text)
        Assert.Empty(Drop(Make("tool.exe")))

        ' The upper-case extension QZT resolves to .qzt, whose OpenWithProgids entry leads the
        ' list to QztTest.File\shell.
        Assert.Empty(Change("QZT"))
        Assert.Equal("HKEY_CLASSES_ROOT\QztTest.File\shell", Window.Label2.Text)
        Assert.Equal({"edit=e %1"}, Listed())
    End Sub

    <Fact>
    Public Sub AMissingKeyIsCreatedOnYesAndStopsOnNo()
        ' A missing key prompts once. Yes creates .qzy\shell and shows it.
        Assert.Equal({"確認:このキーは現在存在しません" & vbLf & "キーを生成しますか？"}, Change("QZY", "Yes"))
        Assert.Equal("HKEY_CLASSES_ROOT\.qzy\shell", Window.Label2.Text)
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(".qzy\shell"))

        ' Answering No creates nothing and leaves no key selected, so a later drop does nothing.
        Change("QZN", "No")
        Assert.Equal("", Window.Label2.Text)
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".qzn"))
        Assert.Empty(Drop(Make("tool.exe")))
    End Sub

    <Fact>
    Public Sub RegistersADroppedOrChosenProgramUnderATag()
        Registry.ClassesRoot.CreateSubKey(".qzr\shell")
        Change("QZR")
        Dim Tool = Make("tool.exe"), Other = Make("other.exe")
        Drop(Tool, "tag1")
        ' A dropped program becomes a quoted command followed by "%1": "<path>" "%1".
        Assert.Equal("""" & Tool & """ ""%1""", Command(".qzr\shell\tag1"))

        ' From the menu, the first answer is the chosen program's path and the second is the tag.
        Using Box As New Dialogs(Other, "tag2")
            Window.登録ToolStripMenuItem.PerformClick()
        End Using
        ' Sorted because the list's row order is not part of what is checked.
        Assert.Equal({"tag1=""" & Tool & """ ""%1""", "tag2=""" & Other & """ ""%1"""}, Listed().OrderBy(Function(S) S))
    End Sub

    <Fact>
    Public Sub AnEmptyOrUsedTagRegistersNothing()
        Registry.ClassesRoot.CreateSubKey(".qzr\shell\tag1\command").SetValue("", "t")
        Change("QZR")
        Dim Tool = Make("tool.exe")
        ' An empty tag registers nothing and shows no error.
        Drop(Tool, "")
        ' " TAG1 " is rejected as already used by tag1, and no second key is created.
        Assert.Equal("エラー:このタグは既に使用されています", Drop(Tool, " TAG1 ", "OK").Last)
        Assert.Equal({"tag1=t"}, Listed())
        Assert.Equal({"tag1"}, Registry.ClassesRoot.OpenSubKey(".qzr\shell").GetSubKeyNames)
    End Sub

    <Fact>
    Public Sub RemovesTheSelectedVerbAfterYes()
        Registry.ClassesRoot.CreateSubKey(".qzm\shell\gone\command").SetValue("", "g")
        Change("QZM")
        ' Removal acts on the selected row. The row is selected again before each attempt.
        Window.ListView1.Items(0).Selected = True
        Using Box As New Dialogs("No")
            Window.抹消ToolStripMenuItem.PerformClick()
        End Using
        Assert.NotNull(Command(".qzm\shell\gone"))
        Window.ListView1.Items(0).Selected = True
        Using Box As New Dialogs("Yes")
            Window.抹消ToolStripMenuItem.PerformClick()
            ' The confirmation names the verb. Only after Yes are the key and its list row gone.
            Assert.Equal({"抹消の確認:goneの登録を抹消します" & vbLf & "よろしいですか？"}, Box.Shown)
        End Using
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".qzm\shell\gone"))
        Assert.Empty(Listed())
    End Sub

    <Fact>
    Public Sub ADefinitionRegistersThenOffersRemovalAndRejectsBadData()
        Make("tool.exe")
        ' A definition line holds four tab-separated fields. The program name is resolved against
        ' the definition file's folder, as the expected path under Root shows.
        Dim Definition = Make("def.rto", "登録テスト" & vbTab & "0" & vbTab & "qzd" & vbTab & "tool.exe")
        Using Box As New Dialogs("Yes", "OK")
            ' Runs the program as started with the definition file as its argument. The Yes and OK
            ' answers lead to the 登録しました message.
            main.Main({Definition})
            Assert.Equal("情報:登録しました", Box.Shown.Last)
        End Using
        Assert.Equal("""" & Path.Combine(Root, "tool.exe") & """ ""%1""", Command(".qzd\shell\登録テスト"))

        ' Dropping the same definition after it is registered offers removal. Yes deletes the
        ' verb.
        Drop(Definition, "Yes", "OK")
        Assert.Null(Registry.ClassesRoot.OpenSubKey(".qzd\shell\登録テスト"))

        Using Box As New Dialogs("OK")
            ' A line with only three fields is rejected: AutoTou returns False and shows the error
            ' dialog.
            Assert.False(Window.AutoTou(Make("bad.rto", "a" & vbTab & "0" & vbTab & "qzd")))
            Assert.Equal({"エラー:データが不正です"}, Box.Shown)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the form first, then removes the test keys (passing False so missing ones are
        ' skipped), the AllFilesystemObjects key only if it was absent before, and the temp
        ' folder.
        Window.Close()
        For Each Key In Keys
            Registry.ClassesRoot.DeleteSubKeyTree(Key, False)
        Next
        If Not HadAll Then Registry.ClassesRoot.DeleteSubKeyTree("AllFilesystemObjects", False)
        Directory.Delete(Root, True)
    End Sub

End Class
