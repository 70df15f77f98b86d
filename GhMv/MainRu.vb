' Moves files listed on the clipboard into the directory named by the command line, skipping any
' whose content already exists there. Main builds record strings whose fields are joined by vbCr
' and tagged with "<Len>" size and "<Bcc>" hash fields. It passes them through Ssy and Step1,
' which plan a free "(n)" target name in the paste directory, and then through FilX, which
' recycles byte-identical duplicates within the clipboard. The remaining records are checked
' against files already in the paste directory by size, partial MD5 and a full byte comparison.
' Files with no identical twin are moved through MoveFls, MoveF and GetFileName, while clipboard
' files matching a destination file byte for byte go to the Recycle Bin, and the module counters
' feed the final report.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text

Module MainRu

	''' <summary>
	''' Set once in Main before Ssy runs; DirChange rebases every planned target name onto it.
	''' </summary>
	Private PtDir As String			'貼り付け先ディレクトリ
	''' <summary>
	''' The four counters are only incremented, by Main and FilX, and are read in Main's Finally
	''' block for the report.
	''' </summary>
	Private MvCnt As Integer = 0	'移動アイテムのカウンタ
	Private MvErCnt As Integer = 0	'移動アイテムのエラーカウンタ
	Private Gmi As Integer = 0		'ゴミ箱へ入れたアイテムの数
	Private GmiEr As Integer = 0	'ゴミ箱へ入れるのに失敗したアイテムの数
	''' <summary>
	''' Used by Hikaku, not by SyCode2: each comparison pass reads at most this many bytes from each
	''' file.
	''' </summary>
	Private Const Btl As Integer = 65535	'ハッシュを計算するときに読み込むファイルの容量
	Private Const Dbm As Boolean = False	'デバッグメッセージを表示せよ？
	''' <summary>
	''' Debug log placed next to the executable, written only when Dbm is True.
	''' </summary>
	Private DbFile As String = System.IO.Path.Combine(Application.StartupPath, "dbg.txt")	'デバッグファイルのファイル名
	''' <summary>
	''' Code page 932 is Shift_JIS, so the Japanese debug text is written in that encoding.
	''' </summary>
	Private enc As Text.Encoding = Text.Encoding.GetEncoding(932)

	''' <summary>
	''' Appends one line to the debug log; because Dbm is a False constant, every call does nothing.
	''' </summary>
	Private Sub Dba(ByVal DaStr As String)
		If Dbm = True Then File.AppendAllText(DbFile, DaStr & vbCrLf, enc)
	End Sub
	Private Sub DbS(ByVal DaStr As String())
		For Each DbL As String In DaStr
			Dba(DbL)
		Next
	End Sub

	''' <summary>
	''' The clipboard APIs used below require a single-threaded apartment.
	''' </summary>
	<STAThread()>
	Public Sub Main(ByVal cmd As String())
		'ペーストして欲しい先のディレクトリが第一引数にくるという前提あり

		Try

			'実行中の同系統プロセス数
			Dim c As Integer = UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName), 1)
			' UBound of the same-name process list is 0 when only this process runs, so any higher
			' value means another instance exists and the program ends at once.
			If c > 0 Then End

			'引数が無いなら終わり
			If cmd.Length = 0 Then Exit Sub

			' Arguments are rejoined with spaces so an unquoted path containing spaces becomes one
			' path again; a file path yields its parent directory as the paste target.
			Dim PtrPa As String = Join(cmd, " ")

			If File.Exists(PtrPa) = True Then	'ファイルがあるなら
				PtDir = Path.GetDirectoryName(PtrPa)
			ElseIf Directory.Exists(PtrPa) = True Then
				PtDir = PtrPa
			Else
				Exit Sub
			End If
			Dim LoopS As Integer	'ループ用カウンタ
			Dim ToPath() As String
			Dim FoL() As String

			Dba("ペースト先:" & PtrPa)
			' Only files directly in the paste directory are candidates for duplicate matching;
			' subfolders are ignored.
			ToPath = Directory.GetFiles(PtDir, "*.*", SearchOption.TopDirectoryOnly)	'貼り付け先のディレクトリを列挙

			If ToPath.Length = 0 Then
				Dba("コピー先ディレクトリ内にファイルはありません")
			Else
				Dba("コピー先ディレクトリ内のファイル数" & ToPath.Length.ToString)

				For LoopS = 0 To ToPath.Length - 1
					'処理の中断をチェックする
					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						Dba("処理が中断されました")
						Exit Sub
					End If

					' CheckSys is True for an existing file without the System attribute; any
					' other entry is overwritten with the marker and dropped by the FindAll below.
					If CheckSys(ToPath(LoopS)) = True Then
						Dba(ToPath(LoopS))
					Else
						Dba("システム・排除：" & ToPath(LoopS))
						' Entries are removed by overwriting them with "Not" and dropping the
						' entries equal to that text afterwards.
						ToPath(LoopS) = "Not"			'Not に変更
					End If
				Next
			End If


			'排除フィルタ後
			ToPath = Array.FindAll(ToPath, Function(F) F <> "Not")
			Dba("コピー先ディレクトリ内のファイル数(システム排除後) " & ToPath.Length.ToString)

			Dim ClipFiles As New ArrayList

			Dba("クリップボード内のデータ")
			'filedroplist()
			If Clipboard.ContainsFileDropList = True Then		'filedroplist()の場合
				Dim Scl As StringCollection
				Scl = Clipboard.GetFileDropList	'文字列コレクションでファイル名を取り出し

				If Scl.Count = 0 Then
					Dba("クリップボードにファイルが無いので終わります①")
					Exit Sub
				End If

				Dim ClipTemp As String
				Dim sEnum = Scl.GetEnumerator
				While sEnum.MoveNext	'filedroplist()の全行を検索

					ClipTemp = CStr(sEnum.Current)

					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						Dba("処理が中断されました")
						Exit Sub
					End If

					'ファイルのとき
					If File.Exists(ClipTemp) = True Then

						If CheckSys(ClipTemp) = False Then
							Dba("システム・排除:" & ClipTemp)
						Else
							ClipFiles.Add(ClipTemp)
							Dba(ClipTemp)
						End If
						'ディレクトリのとき
					ElseIf Directory.Exists(ClipTemp) = True Then
						Dba("フォルダ内検索:" & ClipTemp)

						FoL = Directory.GetFiles(ClipTemp, "*.*", SearchOption.TopDirectoryOnly)

						For LoopS = 0 To FoL.Length - 1
							If (Control.ModifierKeys And Keys.End) = Keys.End Then
								Dba("処理が中断されました")
								Exit Sub
							End If
							'===フォルダのみ=============================
							If CheckSys(FoL(LoopS)) = False Then
								Dba("システム・排除:" & ClipTemp)
							Else
								ClipFiles.Add(FoL(LoopS))
								Dba("フォルダ：" & FoL(LoopS))
							End If
						Next
					End If
				End While
			Else
				Dba("クリップボードにファイルが無いので終わります②")
				Exit Sub
			End If

			If ClipFiles.Count = 0 Then
				Dba("システムを取ったらクリップボードにファイルが無くなったので終わります")
				Exit Sub
			End If

			Dba("クリップボード内のデータ数（排除後）" & ClipFiles.Count.ToString)
			For LoopS = 0 To ClipFiles.Count - 1
				Dba(CStr(ClipFiles(LoopS)))
			Next

			'リネームすべきデータの検出
			Dim CfgSts As Boolean = False	'キャンセルされたかどうか
			' On success Ssy replaces ClipFiles with records of the form target vbCr source vbCr,
			' where target is the planned name in PtDir; on failure nothing is moved.
			If Ssy(PtDir, ClipFiles, CfgSts) = False Then
				If CfgSts = False Then
					Dba("リネーム候補検出失敗")
					Exit Sub
				Else
					Dba("強制終了されました")		'キャンセルされたなら（ + END + ）
					Exit Sub
				End If
			End If

			Dim newClpB() As String		'これがファイル長Hash付きのクリップボードデータ
			ReDim newClpB(ClipFiles.Count - 1)

			Dba("ファイル長換算（クリップボード）")
			''''''''''ファイルのサイズを換算する
			For LoopS = 0 To newClpB.Length - 1
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				Dim Fiar(), newClip As String
				newClip = ClipFiles(LoopS).ToString
				' Fiar(0) is the planned target and Fiar(1) the source path from Ssy's record.
				Fiar = newClip.Split(vbCr)

				Dim NFInfo As New FileInfo(Fiar(1))
				' Appends the source size, e.g. a 1200-byte file gives target vbCr source vbCr
				' <Len>1200 vbCr; the trailing vbCr lets later Filter calls match whole sizes, so
				' <Len>12 plus vbCr never matches <Len>120.
				newClpB(LoopS) = newClip & "<Len>" & NFInfo.Length.ToString & vbCr
				Dba(newClpB(LoopS))		'ファイルパス、ファイル名、ファイル長
			Next

			' FilX may recycle byte-identical clipboard duplicates, drops records whose source is
			' gone, and can leave some records already hashed, which PlsHash later detects.
			FilX(newClpB)			'クリップボード内の重複データを処理する

			' With no destination files there is nothing to compare, so every remaining record is
			' moved from its source (index 1) to its planned target (index 0).
			If ToPath.Length = 0 Then
				Dba("無条件移動")
				For LoopS = 0 To newClpB.Length - 1
					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						Dba("処理が中断されました")
						Exit Sub
					End If

					Dim Ffl() As String = newClpB(LoopS).Split(vbCr)
					If MoveFls(Ffl(0), Ffl(1)) = True Then
						MvCnt += 1
					Else
						MvErCnt += 1
					End If
				Next
				Dba("無条件移動で正常終了")
				Exit Sub
			End If

			Dim ToPath2() As String
			ReDim ToPath2(ToPath.Length - 1)

			Dba("ファイル長換算（移動先）")
			For LoopS = 0 To ToPath2.Length - 1
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If
				Dim NFInfo As New FileInfo(ToPath(LoopS))
				' Destination records are path vbCr <Len>size vbCr, so their size sits at index 1,
				' one position earlier than in the clipboard records.
				ToPath2(LoopS) = ToPath(LoopS) & vbCr & "<Len>" & NFInfo.Length.ToString & vbCr
				Dba(ToPath2(LoopS))		'ファイルパス、ファイル長
			Next

			'------------ファイル長の一致を見る---------
			Dim Ffl2() As String

			'===ファイル長の一致を見る====移動元重複削除====
			For LoopS = 0 To ToPath2.Length - 1
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				Ffl2 = ToPath2(LoopS).Split(vbCr)
				Dim rslt As String()
				' Destination files whose size matches no clipboard file cannot be duplicates and
				' are discarded before hashing.
				rslt = Filter(newClpB, Ffl2(1) & vbCr, True)
				If rslt.Length = 0 Then
					Dba("単独ファイルなので対象外：" & Ffl2(0))		'単独ファイルなら移動対象からおはずし
					ToPath2(LoopS) = "Not"			'Not に変更
				End If
			Next

			ToPath2 = Array.FindAll(ToPath2, Function(F) F <> "Not")			'ファイル長の一致したデータだけのToPath2に置き換える

			Dba("ファイル長比較（クリップボード）")
			Dba("ファイル長一致のデータ")
			DbS(ToPath2)

			'===ファイル長の一致を見る====クリップボード重複削除====
			For LoopS = 0 To newClpB.Length - 1

				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				Ffl2 = newClpB(LoopS).Split(vbCr)
				Dim rslt As String()
				' Clipboard files whose size matches no remaining destination file are moved at
				' once, skipping the hash step.
				rslt = Filter(ToPath2, Ffl2(2) & vbCr, True)
				If rslt.Length = 0 Then
					Dba("単独ファイルなので移動：" & Ffl2(0))	'移動先に同じファイルが無いので移動
					If MoveFls(Ffl2(0), Ffl2(1)) = True Then
						MvCnt += 1
					Else
						MvErCnt += 1
					End If
					newClpB(LoopS) = "Not"			'Not に変更
				End If
			Next

			newClpB = Array.FindAll(newClpB, Function(F) F <> "Not")
			Dba("単独ファイルの移動後")
			DbS(newClpB)

			If newClpB.Length = 0 Then
				Dba("ファイル長比較・移動でおしまい")
				Exit Sub
			End If

			Dba("ハッシュ計算（コピー先）:" & ToPath2.Length.ToString & " Items")
			For LoopS = 0 To ToPath2.Length - 1
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				' Pt True makes PlsHash hash index 0, the destination path, giving path,
				' <Len>size, <Bcc>hash.
				ToPath2(LoopS) = PlsHash(ToPath2(LoopS), True)
				Dba(ToPath2(LoopS))	'Path, FileLen, Hash
			Next
			Dba("ハッシュ計算（クリップボード）:" & newClpB.Length.ToString & " Items")

			'クリップボードの方にもハッシュを追加
			For LoopS = 0 To newClpB.Length - 1
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				' Index 1, the source, is hashed; records FilX already hashed come back unchanged.
				newClpB(LoopS) = PlsHash(newClpB(LoopS), False)
				Dba(newClpB(LoopS))
			Next

			Dba("ハッシュ計算終わり")
			Dba("")
			Dba("ハッシュ比較・照合")

			For LoopS = 0 To newClpB.Length - 1

				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				Ffl2 = newClpB(LoopS).Split(vbCr)
				Dim rslt As String()
				' The key joins the size and hash fields, e.g. <Len>1200 vbCr <Bcc> plus the hex
				' digest, so only destination files matching both are candidates.
				rslt = Filter(ToPath2, Ffl2(2) & vbCr & Ffl2(3), True)
				Dba("")
				Dba(Ffl2(1) & "の処理")

				If rslt.Length = 0 Then
					Dba(Ffl2(2) & "HASH 合致データ無し、移動します")
					If MoveFls(Ffl2(0), Ffl2(1)) = True Then
						MvCnt += 1
					Else
						MvErCnt += 1
					End If
					Continue For
				End If

				Dba(Ffl2(1) & "--->" & rslt.Length.ToString & " 個の合致データあり")

				For LoopV As Integer = 0 To rslt.Length - 1			'移動先に同じデータが存在する場合はそれの数だけループ
					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						Dba("処理が中断されました")
						Exit Sub
					End If
					Dim FflA() As String = rslt(LoopV).Split(vbCr)			'移動先にファイル名、ファイル長、ファイルHASHがある

					' A clipboard file lying in the paste directory itself shows up as its own
					' match; comparing it to itself would always succeed and recycle it.
					If Ffl2(1) = FflA(0) Then
						Dba(FflA(0) & "は同じファイルなので比較しません")
					Else
						Dba("比較" & Ffl2(1) & " ⇒ " & FflA(0))
						If Hikaku(Ffl2(1), FflA(0), CfgSts) = True Then
							' The clipboard source, not the destination copy, is sent to the
							' Recycle Bin, and the jump to NxtItm skips the move below.
							If ShuE(Ffl2(1)) = True Then		'一応フルパスで
								Dba("一致、ゴミ箱行へ送ります。" & Ffl2(0))
								Gmi += 1
								GoTo NxtItm
							Else
								Dba("削除失敗。" & Ffl2(0))
								GmiEr += 1
								GoTo NxtItm
							End If
						Else
							If CfgSts = True Then
								Dba("処理のキャンセル")
								Exit Sub			'キャンセル
							End If
							Dba(FflA(1) & "合致せず")
						End If
					End If
				Next
				' Reached when no candidate was byte-identical, or the only candidate was the file
				' itself, so the file is moved.
				Dba("合致データ無し、移動します")
				If MoveFls(Ffl2(0), Ffl2(1)) = True Then
					MvCnt += 1
				Else
					MvErCnt += 1
				End If
NxtItm:
			Next

		Catch ex As Exception
			'キャッチしたけど何もしないￃ(๑ㅇдㅇ๑)ﾆｶｯ☆
		Finally
			' Finally runs on every Exit Sub after the instance check, including an empty command
			' line, so the report dialog appears even when nothing was done; exceptions are
			' swallowed by the empty Catch first.
			Dim CFin As String			'完了ダイヤログの文字列を作る
			CFin = "移動成功:" & MvCnt.ToString & " Items" & vbLf
			CFin = CFin & "移動失敗:" & MvErCnt.ToString & " Items" & vbLf
			CFin = CFin & "ゴミ箱へ入れたアイテム:" & Gmi.ToString & " Items" & vbLf
			CFin = CFin & "ゴミ箱へ送るのに失敗したアイテム:" & GmiEr.ToString & " Items"

			MsgBox(CFin, MsgBoxStyle.Information, "GhostMover 終了レポート")

			Dba("移動成功:" & MvCnt.ToString & " Items")
			Dba("移動失敗:" & MvErCnt.ToString & " Items")
			Dba("ゴミ箱へ入れたアイテム:" & Gmi.ToString & " Items")
			Dba("ゴミ箱へ送るのに失敗したアイテム:" & GmiEr.ToString & " Items")
			Dba("")
			Dba("おしまい")
		End Try
	End Sub

	''' <summary>
	''' Returns a lowercase hex MD5 of only the leading bytes of the file, or an empty string when
	''' the file is missing or reading fails; equal digests do not prove equal files, which is why
	''' Hikaku compares all bytes afterwards.
	''' </summary>
	Public Function SyCode2(ByVal FileA As String) As String
		Try
			Dim Digest As Byte
			Dim Sb As New System.Text.StringBuilder
			Dim bytes As Byte()

			If File.Exists(FileA) = False Then
				Return ""
			End If

			''''''ファイルを開く
			Dim objMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider()

			Dim fl As New FileStream(FileA, FileMode.Open, FileAccess.Read)

			With fl

				' The upper bound &H1000 gives at most 4097 bytes; a shorter file is read whole,
				' and an empty one gives an empty array.
				ReDim bytes(IIf(.Length < &H1000, .Length - 1, &H1000))
				.Read(bytes, 0, bytes.Length)
				.Close()

				bytes = objMD5.ComputeHash(bytes)
			End With

			For Each Digest In bytes
				Sb.Append(Digest.ToString("x2"))
			Next
			Return Sb.ToString

		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Takes the target first and the source second, the reverse of MoveF; identical paths count as
	''' success without touching the file.
	''' </summary>
	Private Function MoveFls(ByVal ToFiles As String, ByVal MvFile As String) As Boolean
		If MvFile = ToFiles Then	'同じファイルなら移動はしない
			Dba(MvFile & " 同じファイルなので移動しません。")
			Dba("")
			Return True
		End If

		If MoveF(MvFile, ToFiles) = True Then
			Dba("ファイル移動成功 " & MvFile & " ⇒ " & ToFiles)
			Return True
		Else
			Return False
		End If
	End Function

	Public Function MoveF(ByVal FileA As String, ByVal FileB As String) As Boolean
		Try
			If FileA = FileB Then
				Return True
			End If
			' GetFileName takes FileB ByRef and may rewrite it to the first free (n) variant, so
			' the file can land under a different name than planned.
			If GetFileName(FileB) = False Then Return False
			File.Move(FileA, FileB)
			Return True
		Catch ex As Exception
			Dba("ファイル移動失敗,原因↓")
			Dba(ex.ToString)
			Return False
		End Try
	End Function

	''' <summary>
	''' Sends the file to the Recycle Bin, showing only error dialogs; any failure or user cancel
	''' becomes False.
	''' </summary>
	Public Function ShuE(ByVal FileA As String) As Boolean
		Try
			My.Computer.FileSystem.DeleteFile(FileA, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Compares two files byte by byte in chunks of at most Btl bytes and returns True only when
	''' every byte of FileA matches; both callers pass files already known to have equal size.
	''' </summary>
	Public Function Hikaku(ByVal FileA As String, ByVal FileB As String, ByVal Cfg As Boolean) As Boolean
		Cfg = False		'取り消しならTrue
		Dim fl1 As FileStream = Nothing

		'ファイルが同じかどうかチェック
		Try

			If File.Exists(FileA) = False Then
				Dba(FileA & " ファイルがありません")
				Return False
			End If
			If File.Exists(FileB) = False Then
				Dba(FileB & " ファイルがありません")
				Return False
			End If

			fl1 = New FileStream(FileA, FileMode.Open, FileAccess.Read)
			Dim fl2 As New FileStream(FileB, FileMode.Open, FileAccess.Read)

			Dim BytesA(), BytesB() As Byte, FBuf As Long

			Do
				With fl1
					FBuf = .Length - .Position
					' For 100000 bytes, the first pass reads 65535 and the second the remaining
					' 34465; sizing to FBuf-1 fits the last chunk exactly, and an empty file gives
					' an empty array.
					ReDim BytesA(IIf(FBuf < Btl, FBuf - 1, Btl - 1))	'あとどれだけファイルが残っているか計算（メモリー消費をいくぶんかましに）
					.Read(BytesA, 0, BytesA.Length)
				End With

				With fl2
					FBuf = .Length - .Position
					ReDim BytesB(IIf(FBuf < Btl, FBuf - 1, Btl - 1))	'同上
					.Read(BytesB, 0, BytesA.Length)
				End With

				For LoopCnt As Long = 0 To BytesA.Length - 1
					If BytesA(LoopCnt) <> BytesB(LoopCnt) Then
						fl1.Close()
						fl2.Close()
						Return False
					End If
				Next
				' The loop ends when FileA is fully read; FileB's remaining bytes are not checked,
				' which is why equal sizes matter.
				If fl1.Position = fl1.Length Then Exit Do

				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Cfg = True
					Return False
				End If

			Loop
			fl1.Close()
			fl2.Close()
			Return True
		Catch ex As Exception
			'二つ目のファイルが開けなかったときなど、一つ目のファイルを閉じる
			If fl1 IsNot Nothing Then fl1.Close()
			Return False
		End Try

	End Function

	''' <summary>
	''' True only for an existing file without the System attribute; a missing file returns Nothing,
	''' which as a Boolean is False, and any error also gives False.
	''' </summary>
	Public Function CheckSys(ByVal FileN As String) As Boolean		'このファイル名はシステムに関わるものようかどうか

		Try
			If File.Exists(FileN) = False Then Return Nothing

			Dim RSt As Boolean
			Dim info As New System.IO.FileInfo(FileN)

			Dim attributes1 As Integer = CInt(info.Attributes)			'窓の恵んでくれたファイルの属性値の数値表現を代入

			Dim result As Integer = attributes1 And FileAttributes.System

			If result = 0 Then
				RSt = True
			Else
				RSt = False
			End If
			Return RSt
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Leaves FullPass unchanged and returns True when no file has that name; otherwise rewrites it
	''' to name(1), name(2) and so on until a free name is found, giving up with False at 30000.
	''' </summary>
	Public Function GetFileName(ByRef FullPass As String) As Boolean	'Full pass で出力、いわずもがな拡張子は最後につけねばならぬ、GUIから呼び出す

		Dim CD As Integer
		Try
			CD = 1	'Kakuchoshi index
			If File.Exists(FullPass) = False Then Return True

RST:		'////////////////////////////////
			' ReKak strips any existing numeric suffix first, so a taken a(3).txt is retried as
			' a(1).txt, a(2).txt, never a(3)(1).txt.
			FullPass = ReKak(FullPass, CD)
			If File.Exists(FullPass) = False Then
				Return True
			Else
				CD = CD + 1
			End If
			If CD = 30000 Then
				Return False
			Else
				GoTo RST
			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Rebuilds a path with a numeric suffix: -1 returns it unchanged, -9 removes any (n) suffix,
	''' and any other index replaces it, e.g. C:\d\r(2).txt with 5 gives C:\d\r(5).txt and with -9
	''' gives C:\d\r.txt.
	''' </summary>
	Public Function ReKak(ByVal DataS As String, ByVal FsIndex As Integer) As String
		'Data string、違うのは拡張子を最後につけてくれること、または拡張子を除いてFsIndexが-9のとき
		'FsIndex = -1   not kakuchoshi,	fsindex = -9には拡張子つけてくれる

		If FsIndex = -1 Then Return DataS		'Kakuchoshi Shinai
		Dim PD, FD, ED As String	'fname, ext
		PD = Path.GetDirectoryName(DataS)
		FD = Path.GetFileNameWithoutExtension(DataS)
		FD = NoKak(FD)				'拡張子を消す,failced return No change
		ED = Path.GetExtension(DataS)

		If FsIndex = -9 Then
			Return Path.Combine(PD, FD & ED)	'Return No kakuchoshi File path
		Else
			Return Path.Combine(PD, FD & "(" & FsIndex.ToString & ")" & ED)	'Return Kakuchoshi file path
		End If
	End Function

	''' <summary>
	''' Strips a trailing (number) from the base name and reports the number through ID, or -1 when
	''' there is none; when a suffix is stripped the result is built from the file name alone, so
	''' any directory in Data is dropped.
	''' </summary>
	Public Function NoKak(ByVal Data As String, Optional ByRef ID As Integer = -1) As String 'Data String 拡張子取り除いた文字列を出力 IDKakuchoshi Bangou

		Dim KakuM() As String
		Dim Ext As String = Path.GetExtension(Data)			'Extention
		Dim TempK As String = Path.GetFileNameWithoutExtension(Data)
		Dim Return1 As String

		KakuM = TempK.Split("("c)	'()を除いたファイル名
		If KakuM.Length <> 1 Then	'(ID)があったとき
			Dim ConvertID As String = Replace(KakuM(KakuM.Length - 1), ")", "")			'ConvertID = IDの部分
			If IsNumeric(ConvertID) = True Then
				' For x(1)(2) the pieces are x, 1), 2); dropping the last and rejoining with (
				' gives x(1) and ID 2. A non-numeric tail such as a(b) leaves Data unchanged.
				ReDim Preserve KakuM(KakuM.Length - 2)		''(ID)あるの2！！
				ID = CInt(Val(ConvertID))
				ConvertID = Join(KakuM, "(")

				Return1 = ConvertID & Ext
			Else
				ID = -1
				Return1 = Data
			End If
		Else
			ID = -1	'no kakuchoshi
			Return1 = Data
		End If

		Return Return1
	End Function

	''' <summary>
	''' Plans target names for the clipboard files: it tags each with its directory, groups files by
	''' source directory, lets Step1 pick free indexes per group, then rebuilds Fls from Step1's
	''' target vbCr source records. Returns False if Step1 fails.
	''' </summary>
	Private Function Ssy(ByVal ToDir As String, ByRef Fls As ArrayList, ByVal CFg As Boolean) As Boolean

		'貼り付けするディレクトリ,ファイルのボリュームを出す
		'ファイル名に(Som letter)☆(letter)がありそのリネームされてない元名が無い場合の項目を消してやる
		'(もしくは上側の[]ボリューム >=  下側の()ボリュームを捨てる)

		Try
			CFg = False		'キャンセルさせたらTrue

			Dim NFls() As String

			NFls = Fls.ToArray(GetType(String))
			Array.Sort(NFls)

			Dba("ソート後")
			DbS(NFls)
			Dba("リネーム候補検出開始")
			Dba("ディレクトリフィルタ")

			'=======ディレクトリ名を継ぎ足す
			For LoopC As Integer = 0 To Fls.Count - 1
				' The leading tab and trailing vbCr bracket the directory so the Filter below
				' matches only records from exactly that directory, not from one whose name merely
				' starts the same.
				NFls(LoopC) = vbTab & Path.GetDirectoryName(NFls(LoopC)) & vbCr & NFls(LoopC) & vbTab
				Dba(NFls(LoopC))

				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					CFg = True
					Return False
				End If
			Next

			'=========ルールに付き静止するディレクトリ名で検索する============
			'=========ディレクトリ名はファイル名で重複する事は無いものとする
			'=========重複リネームするファイル名はすでにディレクトリ名付き=(時間が無いので)

			Fls = New ArrayList

			Dim Fiar(), RwF() As String
			Do Until NFls.Length = 0
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					CFg = True
					Return False
				End If
				Fiar = NFls(0).Split(vbCr)
				' Filter with True and then False splits NFls into this directory's group and the
				' rest, so each pass shrinks NFls and the loop ends.
				RwF = Filter(NFls, Fiar(0) & vbCr, True)
				NFls = Filter(NFls, Fiar(0) & vbCr, False)

				Dba("ディレクトリ" & Fiar(0) & "と同じもの")
				DbS(RwF)

				' Step1 takes RwF ByRef and replaces it with target vbCr source records.
				If Step1(RwF, CFg) = False Then Return False		'INDEXだけある候補を検索

				For LoopC As Integer = 0 To RwF.Length - 1
					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						CFg = True
						Return False
					End If

					Fls.Add(RwF(LoopC))
					Dba(CStr(Fls(LoopC)))
				Next
			Loop

			Dba("リネーム候補検出成功")
			Return True
		Catch ex As Exception
			Dba("リネーム中にエラーが発生しました")
			Dba(ex.ToString)
			Return False
		End Try
	End Function

	''' <summary>
	''' Within one source directory, groups files by their existing (n) index and gives each group
	''' the lowest suffix for which none of its names exists in PtDir, trying the unsuffixed name
	''' first. The counter carries over, so later groups start above the index just used, and a
	''' group with no free index below 1000 makes it return False.
	''' </summary>
	Private Function Step1(ByRef DataS As String(), ByRef Cfg As Boolean) As Boolean
		'文字列格納配列変数、パラメーター, それはpathを含む(拡張子なしファイル名comma(拡張子なしファイル名（ kakuchoshi未対応)comma
		'キャンセルならCfg = True

		Try
			Dim NKID As Integer = -9	'No KAKUCHO INDEX
			Dim Loop2, ID As Integer	'ID KAKUCHO INDEX
			Dim OLD As New ArrayList
			Dim DatC(DataS.Length - 1), TmpS() As String	'DATA copy	'tempo string


			Dba("インデックスフィルタ")
			Dba("インデックス格納")

			For Loop2 = 0 To DataS.Length - 1	'この For は kakuchoshi string 削除された文字列とそのカクチョシインデックスをセット
				Dim FnT, TmN, TpS As String	'FNAME, TPFNAME (no kakuchoshi)
				TpS = DataS(Loop2)
				TmpS = TpS.Split(CChar(vbCr))
				FnT = TmpS(1)
				FnT = Replace(FnT, vbTab, "")		'カクチョーの文字列を消す
				TmN = NoKak(FnT, ID)				'NoKak = No kakuchoshi, ID kakuchoshi index
				' Each entry becomes path vbCr index vbTab, e.g. C:\s\a(2).txt vbCr 2 vbTab, or -1
				' when there is no suffix.
				DatC(Loop2) = FnT & vbCr & ID.ToString & vbTab
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Cfg = True
					Return False
				End If

			Next

			DbS(DatC)

			Do Until DatC.Length = 0			'全てのファイルが検索ずみになったら抜け
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Cfg = True
					Return False
				End If

				TmpS = (DatC(0)).Split(CChar(vbCr))
				' Matching vbCr index vbTab keeps indexes apart, so the key for 1 never matches an
				' entry with -1 or 11.
				Dim LikF() As String = Filter(DatC, vbCr & TmpS(1), True)		'内部で同じファイルをリネームされたファイル名検索
				DatC = Filter(DatC, vbCr & TmpS(1), False)
				Dim OKF As Boolean = False
				Dba(TmpS(0) & "と同じインデックス,残り" & DatC.Length.ToString)
				DbS(LikF)
				Do
					OKF = False			'インデックスに置き換えた
					For Loop3 As Integer = 0 To LikF.Length - 1
						Dim FnT, TFs As String
						FnT = (LikF(Loop3)).Split(CChar(vbCr))(0)
						TFs = DirChange(FnT)			'フォルダを貼り付け先に
						' NKID starts at -9, the unsuffixed name; if that is taken it steps to -8
						' and is clamped to 0, so the next tries are (0), (1) and so on.
						TFs = ReKak(TFs, NKID)		'get rekak
						If File.Exists(TFs) = True Then
							OKF = True
							Exit For
						End If
						If (Control.ModifierKeys And Keys.End) = Keys.End Then
							Cfg = True
							Return False
						End If
					Next
					If OKF = False Then
						Exit Do
					Else
						NKID += 1
						If NKID < 0 Then NKID = 0
					End If
				Loop While NKID <> 1000
				' OKF still True means even index 999 was taken for some file in the group.
				If OKF = True Then Return False		'空きインデックスが見つからない


				Dba("検出ＯＫ,ＩＮＤ" & NKID.ToString)
				For Loop3 As Integer = 0 To LikF.Length - 1
					Dim FnT, TFs As String
					FnT = (LikF(Loop3)).Split(CChar(vbCr))(0)
					TFs = DirChange(FnT)			'フォルダを貼り付け先に
					TFs = ReKak(TFs, NKID)		'get rekak
					' Records are planned target vbCr original source vbCr, the layout Main later
					' splits.
					OLD.Add(TFs & vbCr & FnT & vbCr)		'ファイル名,カクチョーされたファイル名
					If (Control.ModifierKeys And Keys.End) = Keys.End Then
						Cfg = True
						Return False
					End If
				Next
				' Advancing keeps the next index group from reusing this suffix.
				NKID += 1					'next kakuchou へ
				If NKID < 0 Then NKID = 0
				Dba("検出結果")
				TmpS = OLD.ToArray(GetType(String))
				DbS(TmpS)		'INDEXCHECK
			Loop

			Dba("全ての検出が終わりました " & OLD.Count.ToString)

			DataS = OLD.ToArray(GetType(String))
			Array.Sort(DataS)
			Dba("リネーム検索結果 " & DataS.Length.ToString & " Items")
			DbS(DataS)

			Dba("----------------------------------")
			Return True

		Catch ex As Exception
			Dba(ex.ToString)
			Return False
		End Try
	End Function

	''' <summary>
	''' Keeps only the file name and places it in PtDir, which must already be set.
	''' </summary>
	Private Function DirChange(ByVal DataS As String) As String
		'ファイルパスをクリップボード内のファイルまたはフォルダの物にディレクトリ変更
		'現在のファイル名はPtDirに

		Dim tmp As String = Path.GetFileName(DataS)
		Return Path.Combine(PtDir, tmp)
	End Function

	''' <summary>
	''' Appends &lt;Bcc&gt;, the SyCode2 digest of one path in the record and a vbCr; Pt True hashes
	''' index 0 of destination records, False hashes index 1 of clipboard records.
	''' </summary>
	Public Function PlsHash(ByVal Dat As String, Optional ByVal Pt As Boolean = False) As String
		''テキトウにHashを計算
		Dim Tpr As Integer
		Tpr = IIf(Pt = False, 1, 0)		''TruE ならPt=0（移動先）　FAlse なら pt=1 （クリップボード）
		'HasH = 0， pt = 0
		'ClipB = 1, pt = 1

		If InStr(1, Dat, "<Bcc>") <> 0 Then
			' A record that already carries a hash is returned as is, so FilX and Main never hash
			' the same record twice.
			Return Dat
		End If

		Dim Fiar() As String = Dat.Split(CChar(vbCr))
		Return Dat & "<Bcc>" & SyCode2(Fiar(Tpr)) & vbCr
	End Function

	Function QI(ByVal Dta As String(), ByVal MatchStr As String) As Integer

		Dim LoopC As Integer
		For LoopC = 0 To Dta.Length - 1
			' This returns the first element that contains MatchStr, not one equal to it. A hashed
			' entry still contains its unhashed text, so it is found as well.
			If InStr(1, Dta(LoopC), MatchStr) <> 0 Then Return LoopC
		Next

		Return -1
	End Function

	''' <summary>
	''' Removes byte-identical duplicates among the clipboard records: it hashes every record of the
	''' same size as the current one, compares those with equal size and hash byte by byte, and
	''' recycles the other file of each identical pair. Marked records and records whose source no
	''' longer exists are then dropped.
	''' </summary>
	Private Sub FilX(ByRef Dta As String())
		'クリップボード内の重複データを除去する
		Try
			Dim Ffl2(), Ttl(), LLF() As String
			Dba("")
			Dba("****クリップボード内重複ファイルの検索****")

			Dba(Dta.Length.ToString & " Files")
			For LoopC = 0 To Dta.Length - 1
				Dba("Items" & LoopC.ToString & ":" & Dta(LoopC))
				If (Control.ModifierKeys And Keys.End) = Keys.End Then
					Dba("処理が中断されました")
					Exit Sub
				End If

				If Dta(LoopC) = "Not" Then Continue For

				Ffl2 = Dta(LoopC).Split(vbCr)		''一番上の段
				Dba("ファイル長比較：基準 " & Dta(LoopC))
				' The record always matches its own size, so this list is never empty for a record
				' that is not marked.
				LLF = Filter(Dta, Ffl2(2) & vbCr, True)

				If LLF.Length <> 0 Then			'ファイル長合致データあり
					Dba("一致データあり")
					DbS(LLF)
					Dta(LoopC) = PlsHash(Dta(LoopC), False)	'clipboard

					For LoopS = 0 To LLF.Length - 1
						Dim ind As Integer = QI(Dta, LLF(LoopS))
						If ind = -1 Then
							Dba("あれ？" & LLF(LoopS) & "???")
						Else
							' QI locates the record by its contents, and PlsHash leaves already
							' hashed records unchanged.
							Dta(ind) = PlsHash(LLF(LoopS), False)
						End If
					Next

					Ttl = Dta(LoopC).Split(vbCr)		''比較元のみ出力


					' Ttl(2) and Ttl(3) are the size and hash fields; the trailing vbCr makes the
					' key match the whole hash field.
					LLF = Filter(Dta, Ttl(2) & vbCr & Ttl(3) & vbCr, True)

					If LLF.Length <> 0 Then
						For LoopS = 0 To LLF.Length - 1			'0 = top ~ 部分一致数すべて、2 = FileLen, それ以外は小文字のHASh値
							Dim LtF() As String = LLF(LoopS).Split(vbCr)

							If Ttl(1) = LtF(1) Then
								Dba(LtF(1) & "は同じファイルなので比較しません")
								Continue For
							End If

							Dba("比較" & Ttl(1) & " ⇒ " & LtF(1))

							Dim CfgSts As Boolean

							If Hikaku(Ttl(1), LtF(1), CfgSts) = True Then
								' The other record's source is recycled and that record marked, so
								' the current file survives and later iterations skip the removed
								' one.
								If ShuE(LtF(1)) = True Then
									Dba("一致、ゴミ箱行へ送ります。" & LtF(0))
									Dim IDsec As Integer = QI(Dta, LLF(LoopS))
									Dba("インデックス:" & IDsec.ToString)
									Dba(LLF(LoopS) & " = " & Dta(IDsec))
									If IDsec = -1 Then
										Dba("インデックス取得失敗" & LLF(LoopS))
									Else
										Dta(IDsec) = "Not"
									End If
									Gmi += 1
									Continue For
								Else
									Dba("削除失敗。" & LtF(0))
									GmiEr += 1
									Continue For				'ファイルを消ていただけない場合とか
								End If
							Else
								If CfgSts = True Then
									Dba("処理のキャンセル")
									Exit Sub			'キャンセル
								End If
								Dba(Ttl(1) & "合致せず")
							End If
						Next
					End If
				End If
			Next

			Dta = Array.FindAll(Dta, Function(F) F <> "Not")

			For LoopC = 0 To Dta.Length - 1
				Ffl2 = Dta(LoopC).Split(vbCr)
				' Records whose source was recycled or vanished are dropped so Main never tries to
				' move a missing file.
				If Not File.Exists(Ffl2(1)) Then
					Dta(LoopC) = "Not"				'ファイルが存在しなければ、それ行を消す
				End If
			Next

			Dta = Array.FindAll(Dta, Function(F) F <> "Not")

			Dba("クリップボード内重複排除後のデータ")
			DbS(Dta)
			Dba("")

		Catch ex As Exception
			Dba(ex.ToString)
			Dba("")
		End Try
	End Sub
End Module
