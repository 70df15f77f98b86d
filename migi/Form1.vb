' Lists and edits the shell verbs registered under HKEY_CLASSES_ROOT, either for a typed file
' extension or for the fixed key picked in ComboBox1. MakeKeyStr turns the current choice into a
' key name. RegGet resolves that name to a shell key, shows the full path in Label2 and fills
' ListView1 with each verb and its command. Registration (Tou, Tou2) and removal (the menu handler
' and Del2) get the key back by stripping KeyBase from Label2, so they depend on an earlier
' RegGet. Each change ends with LvDrow then RegGet to redraw the list. Option Compare Text makes
' the string equality checks below case-insensitive, so ".EXE" matches ".exe" and "Open" matches
' "open".
Option Compare Text

Public Class Form1

    ''' <summary>
    ''' Label2 shows this prefix in front of the key, and the handlers below cut off its first 18
    ''' characters to get a path relative to ClassesRoot.
    ''' </summary>
    Const KeyBase As String = "HKEY_CLASSES_ROOT\"

    ''' <summary>
    ''' Clear removes the columns as well as the items, so both columns are added again here; this
    ''' must run before RegGet, which adds each row as a name plus one subitem.
    ''' </summary>
    Private Sub LvDrow()

        With ListView1
            .Clear()
            .View = View.Details
            .FullRowSelect = True
            .GridLines = True
            With .Columns
                .Add("説明")
                .Add("ターゲット")
            End With
        End With

    End Sub

    Private Sub RegGet()
        Try
            Dim i As Integer
            Dim Nam As String
            Dim Na() As String
            Dim Reg As Microsoft.Win32.RegistryKey
            Dim SystemRegKeys() As String =
                   {"open", "print", "printto"}
            Dim RegV As Microsoft.Win32.RegistryKey
            Dim C As Microsoft.Win32.RegistryKey
            Dim Tgt As String
            Dim RegKey As String
            RegKey = MakeKeyStr()
            ' With extension mode and no extension typed there is no key to read, and the empty
            ' Label2 then makes the registration and removal handlers exit early.
            If ComboBox1.SelectedIndex = 0 And Trim(Label3.Text) = "" Then
                Label2.Text = ""
                Exit Sub
            End If
            Reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKey, False)
            If Reg Is Nothing Then
                ' A missing key is offered for creation together with its shell subkey; declining
                ' clears Label2 so nothing can be registered against it.
                If MsgBox("このキーは現在存在しません" & vbLf & "キーを生成しますか？",
                          MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "確認") = MsgBoxResult.Yes Then
                    C = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(RegKey & "\shell")
                    C.Close()
                Else
                    Label2.Text = ""
                    Exit Sub
                End If
            Else
                Reg.Close()
            End If
            ' When OpenWithProgids exists, RegKey is replaced by the name of its last value, so
            ' verbs are read from that ProgID instead; for example, values A then B on .txt lead
            ' to B\shell.
            RegV = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKey & "\OpenWithProgids")
            If RegV IsNot Nothing Then
                Na = RegV.GetValueNames
                For Each Nam In Na
                    RegKey = Nam
                Next
                RegV.Close()
            End If
            RegKey &= "\shell"
            Label2.Text = KeyBase & RegKey
            Reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKey, False)

            If Reg Is Nothing Then
                Exit Sub
            End If
            Na = Reg.GetSubKeyNames
            For Each Nam In Na
                ' The open, print and printto verbs are skipped, and the comparison ignores case.
                For i = 0 To SystemRegKeys.Length - 1
                    If Trim(Nam) = Trim(SystemRegKeys(i)) Then
                        GoTo Conti
                    End If
                Next
                RegV = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKey & "\" & Nam & "\command")
                If RegV IsNot Nothing Then
                    ' The command key's default value is shown in the target column.
                    Tgt = RegV.GetValue("")
                    With ListView1
                        With .Items.Add(Nam)
                            .SubItems.Add(Tgt)
                        End With
                    End With
                    RegV.Close()
                End If
Conti:
            Next
            Reg.Close()
        Catch ex As Exception
            ErrMsg(ex.ToString)
        Finally
            With ListView1
                For i = 0 To .Columns.Count - 1
                    ' A width of -2 sizes each column to fit its header and contents; doing this
                    ' in Finally means the early exits above also run it.
                    .Columns(i).Width = -2
                Next
            End With
        End Try

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Firstset()

    End Sub

    Public Sub Firstset()

        Me.MinimumSize = New Size(510, 300)
        Me.Text = Version
        With ComboBox1
            .Items.Clear()

            With .Items
                .Add("拡張子指定")
                .Add("ファイルとフォルダ")
            End With

            ' Setting the index can raise SelectedIndexChanged before RegString is filled; index 0
            ' never reads RegString, so that refresh still works.
            .SelectedIndex = 0

        End With

        ' The indexes match ComboBox1's items; slot 0 stays empty because MakeKeyStr builds the
        ' key for index 0 from Label3 instead.
        ReDim RegString(1)
        RegString(0) = ""
        RegString(1) = "AllFilesystemObjects"
        LvDrow()
        RegGet()

    End Sub

    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged

        ' Keeps a fixed 130-pixel vertical and 30-pixel horizontal margin around the list.
        ListView1.Height = Me.Height - 130
        ListView1.Width = Me.Width - 30

    End Sub

    Private Sub ListView1_DragDrop(sender As Object, e As DragEventArgs) Handles ListView1.DragDrop

        Dim D1 As Object = e.Data.GetData(DataFormats.FileDrop)
        ' Only the first dropped path is used; folders fail File.Exists and are ignored.
        Dim file As String = D1(0)
        If System.IO.File.Exists(file) = False Then
            Exit Sub
        End If
        Dim FileExt As String
        FileExt = System.IO.Path.GetExtension(file)

        If FileExt = ".exe" Then
            If Trim(Label2.Text = "") Then
                Exit Sub
            End If
            Tou(file)
        ElseIf FileExt = ".rto" Then
            AutoTou(file)
        End If

    End Sub

    Private Sub Tou(ByVal Tgt As String)
        Dim i As Integer
        i = Len(Label2.Text)
        Dim j As Integer = Len(KeyBase)
        Dim RegKeyForExe As String
        ' With Label2 set to HKEY_CLASSES_ROOT\.txt\shell, i is 28 and j is 18, so Mid takes 10
        ' characters from position 19, giving .txt\shell.
        RegKeyForExe = Mid(Label2.Text, j + 1, i - j)
        Dim Reg As Microsoft.Win32.RegistryKey
        Reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKeyForExe, False)
        If Reg Is Nothing Then
            Exit Sub
        End If
        Reg.Close()
        Dim Command As String
        Dim NewTag As String
        If System.IO.Path.GetExtension(Tgt) = ".exe" Then
            ' The command string and the user's tag are handed to Touroku under the shell key,
            ' after the tag has been checked against the rows now shown.
            Command = Dt & Tgt & Dt & " " & Dt & "%1" & Dt
            NewTag = InputBox("タグを入力してください", "タグの入力")
            If Trim(NewTag) = "" Then
                Exit Sub
            End If
            With ListView1
                For i = 0 To .Items.Count - 1
                    With .Items(i)
                        If Trim(.Text) = Trim(NewTag) Then
                            ErrMsg("このタグは既に使用されています")
                            Exit Sub
                        End If
                    End With
                Next
            End With
            Touroku(RegKeyForExe, NewTag, Command)
            LvDrow()
            RegGet()
        End If
    End Sub

    Private Sub ListView1_DragEnter(sender As Object, e As DragEventArgs) Handles ListView1.DragEnter
        ' Without this the effect stays None and the list refuses the drop.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub 抹消ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 抹消ToolStripMenuItem.Click

        If Trim(Label2.Text = "") Then
            Exit Sub
        End If
        Dim i As Integer
        i = Len(Label2.Text)
        Dim j As Integer = Len(KeyBase)
        Dim RegKeyForExe As String
        RegKeyForExe = Mid(Label2.Text, j + 1, i - j)
        Dim Reg As Microsoft.Win32.RegistryKey
        Reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKeyForExe, False)
        If Reg Is Nothing Then
            Exit Sub
        End If
        Reg.Close()
        With ListView1
            ' Only the first selected row is removed, using the path shell key\tag.
            If .SelectedItems.Count = 0 Then
                Exit Sub
            End If
            If MsgBox(.SelectedItems(0).Text & "の登録を抹消します" & vbLf & "よろしいですか？",
                      MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "抹消の確認") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            Massyou(RegKeyForExe & "\" & .SelectedItems(0).Text)
        End With
        LvDrow()
        RegGet()

    End Sub

    Private Sub 登録ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 登録ToolStripMenuItem.Click

        With OpenFileDialog1
            .Title = "アプリケーションの指定"
            .Multiselect = False
            .DefaultExt = ".exe"
            .InitialDirectory = Application.StartupPath
            .Filter = "アプリケーション(exe)|*.exe" &
                "|登録定義(rto)|*.rto"
            If .ShowDialog <> DialogResult.OK Then
                Exit Sub
            End If
            If System.IO.File.Exists(.FileName) = False Then
                Exit Sub
            End If
            Dim FileName As String = .FileName
            Dim FileExt As String
            FileExt = System.IO.Path.GetExtension(FileName)
            If FileExt = ".exe" Then
                If Trim(Label2.Text = "") Then
                    Exit Sub
                End If
                Tou(FileName)
            ElseIf FileExt = ".rto" Then
                AutoTou(FileName)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Extension mode normalizes 3- or 4-character input: "TXT" becomes ".txt" and ".Txt" loses its
    ''' dot and becomes ".txt". Longer or shorter text is returned as typed, so ".jpeg" stays
    ''' ".jpeg" and "ab" stays "ab".
    ''' </summary>
    Private Function MakeKeyStr() As String

        Dim KeyStr As String
        KeyStr = Trim(Label3.Text)
        Select Case ComboBox1.SelectedIndex
            Case 0
                If KeyStr <> "" Then
                    If Len(KeyStr) < 5 And Len(KeyStr) > 2 Then
                        KeyStr = Replace(KeyStr, ".", "")
                        KeyStr = "." & StrConv(KeyStr, VbStrConv.Lowercase)
                    End If
                    Return KeyStr
                Else
                    Return ""
                End If
            Case Else
                Return RegString(ComboBox1.SelectedIndex)
        End Select

    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim KeyStr As String
        ' The prompt opens with the current extension; cancel or blank input leaves the view
        ' unchanged.
        KeyStr = InputBox("拡張子を入力してください", "拡張子の指定", Label3.Text)
        If Trim(KeyStr) = "" Then
            Exit Sub
        End If
        Label3.Text = KeyStr
        LvDrow()
        RegGet()

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged

        ' The extension controls are only used in extension mode.
        If ComboBox1.SelectedIndex = 0 Then
            Label1.Enabled = True
            Label3.Enabled = True
            Button1.Enabled = True
        Else
            Label1.Enabled = False
            Label3.Enabled = False
            Button1.Enabled = False
        End If

        LvDrow()
        RegGet()

    End Sub

    Public Function AutoTou(ByVal DataX As String) As Boolean

        Try
            ' An .rto file is read as Shift-JIS and must split on tabs into exactly four fields:
            ' tag, ComboBox1 index, extension text, and an executable path resolved against the
            ' .rto file's own folder.
            Dim TouData As String = System.IO.File.ReadAllText(DataX, System.Text.Encoding.GetEncoding("Shift-Jis"))
            Dim DataDir As String = System.IO.Path.GetDirectoryName(DataX)
            Dim ExpStr() As String
            ExpStr = TouData.Split(vbTab)
            If ExpStr.Length <> 4 Then
                ErrMsg("データが不正です")
                Return False
            End If
            TouData = System.IO.Path.Combine(DataDir, ExpStr(3))
            ' Changing the index can already trigger a refresh. The extension is set afterwards,
            ' so the explicit refresh is needed for Label2 to point at the right key before Tou2
            ' reads it.
            ComboBox1.SelectedIndex = CInt(Val(ExpStr(1)))
            Label3.Text = ExpStr(2)
            LvDrow()
            RegGet()
            If Tou2(TouData, ExpStr(0)) = False Then
            End If
            ' Refreshes again so the list shows whatever Tou2 registered or removed.
            LvDrow()
            RegGet()
            AutoTou = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            AutoTou = False
        End Try
    End Function

    ''' <summary>
    ''' If the tag is already listed and the second Dt-separated piece of its command equals Tgt,
    ''' the entry is offered for removal instead, so loading the same .rto twice toggles it. A
    ''' matching tag with any other command is refused, and False is returned on both paths.
    ''' </summary>
    Private Function Tou2(ByVal Tgt As String, ByVal Tag As String) As Boolean
        If Trim(Label2.Text) = "" Then
            Return False
        End If
        Dim i As Integer
        i = Len(Label2.Text)
        Dim j As Integer = Len(KeyBase)
        Dim RegKeyForExe As String
        RegKeyForExe = Mid(Label2.Text, j + 1, i - j)
        Dim Reg As Microsoft.Win32.RegistryKey
        Reg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(RegKeyForExe, False)
        If Reg Is Nothing Then
            Return False
        End If
        Reg.Close()
        Dim Command As String
        Dim ComSpl() As String
        With ListView1
            For i = 0 To .Items.Count - 1
                With .Items(i)
                    If Trim(.Text) = Trim(Tag) Then
                        ComSpl = Split(.SubItems(1).Text, Dt)
                        If ComSpl.Length > 1 Then
                            If Trim(Tgt) = Trim(ComSpl(1)) Then
                                If Del2(RegKeyForExe & "\" & Tag) = False Then
                                    ErrMsg("削除しませんでした")
                                Else
                                    IfoMsg(Tag & "を削除しました")
                                End If
                                Return False
                            Else
                                ErrMsg("このタグは既に使用されています。")
                                Return False
                            End If
                        Else
                            ErrMsg("このタグは既に使用されています。")
                            Return False
                        End If
                    End If
                End With
            Next
        End With
        ' Only .exe targets get a command; anything else returns False without registering.
        If System.IO.Path.GetExtension(Tgt) = ".exe" Then
            Command = Dt & Tgt & Dt & " " & Dt & "%1" & Dt
        Else
            Return False
        End If
        Touroku(RegKeyForExe, Tag, Command)
        IfoMsg("登録しました")
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the user confirms and Massyou returns without an exception; any
    ''' exception gives False.
    ''' </summary>
    Private Function Del2(ByVal Delkey As String) As Boolean
        Try
            If MsgBox(Delkey & "の登録を抹消します" & vbLf & "よろしいですか？",
                      MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "抹消の確認") <> MsgBoxResult.Yes Then
                Return False
            End If
            Massyou(Delkey)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
