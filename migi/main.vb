' Starts the program by preparing the form and joining the command-line arguments into one path.
' If that path is an existing ".rto" file and Form.AutoTou returns True, the program ends without
' showing the dialog; otherwise the form opens modally. The helpers below write or delete keys
' under HKEY_CLASSES_ROOT and show messages.
Option Compare Text

Module main

    Public Dt As String = Chr(34)
    '「グローバル変数」レジストリを探す対象
    Public RegString() As String
    Public Version As String = "右クリック登録 Ver1.0.0"

    <STAThread()>
    Public Sub Main(ByVal cmd() As String)

        Dim Form As Form1 = New Form1
        Call Form.Firstset
        ' Joining with spaces rebuilds a path that the shell split at its spaces.
        Dim CmdPath As String = Join(cmd, " ")

        If IO.File.Exists(CmdPath) Then
            ' Option Compare Text makes this comparison case-insensitive, so ".RTO" also matches.
            If IO.Path.GetExtension(CmdPath) = ".rto" Then
                If Form.AutoTou(CmdPath) Then Exit Sub
            End If
        End If

        Form.ShowDialog()

    End Sub

    Public Sub Touroku(ByVal RgKey As String, ByVal Tag As String, ByVal Taget As String)

        Try

            Dim regkey1 As Microsoft.Win32.RegistryKey
            ' Creates any missing keys in the chain, so "X" with Tag "Y" yields "X\Y\command"; the
            ' empty value name sets its default value.
            regkey1 = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(RgKey & "\" & Tag & "\" & "command")
            regkey1.SetValue("", Taget)
            'レジストリキーを閉じる
            regkey1.Close()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try


    End Sub

    Public Sub Massyou(ByVal RgKey As String)

        Try

            ' Removes the key with every subkey; any error, such as a missing key, is ignored.
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(RgKey)

        Catch ex As Exception

        End Try

    End Sub

    Public Function HowKeys(ByVal Keys As String, ByVal MuchStr As String) As Boolean

        'テスト用
        Dim Rkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Keys, False)
        ' The key is read from HKEY_CURRENT_USER, not ClassesRoot.
        If Rkey Is Nothing = True Then Return False

        Dim nama As String() = Rkey.GetSubKeyNames
        Rkey.Close()

        For I As Integer = 0 To nama.Length - 1
            MsgBox(nama(I))
        Next


    End Function

    Public Sub ErrMsg(ByVal MsgStr As String)
        MsgBox(MsgStr, MsgBoxStyle.Exclamation, "エラー")
    End Sub

    Public Sub IfoMsg(ByVal MsgStr As String)
        MsgBox(MsgStr, MsgBoxStyle.Information, "情報")
    End Sub

End Module
