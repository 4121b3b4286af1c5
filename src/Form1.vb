Imports SpeechLib
Imports Microsoft.Win32
Imports Microsoft.Win32.RegistryKey
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.IO.Path
Imports System.Net
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Main window of an updater that detects an installed speech engine and refreshes its dictionary
''' and DLL files from a remote index. Form load runs a check-only pass. The Start button runs a
''' download pass that may swap the system default voice while files are replaced.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Engine install directory taken from the registry, ending in a backslash so file names can be
    ''' appended directly. It stays empty if detection fails.
    ''' </summary>
    Dim dictPath As String
    Dim Voice1 As SpVoice
    Dim voiceCategory As SpObjectTokenCategory
    ''' <summary>
    ''' The original default voice's name and vendor. They are captured before the voice is switched
    ''' and used again to restore it after the update.
    ''' </summary>
    Dim ttsName As String = ""
    Dim vendor As String = ""
    ''' <summary>
    ''' Fixed temp file holding "name:vendor" of the original voice. Because it is deleted only on a
    ''' successful update, it can survive a failed run and be read back by a later one.
    ''' </summary>
    Dim szTempFileTTS As String = Path.GetTempPath() & "dt_dict_updt_work.txt"

    ''' <summary>
    ''' Detection succeeds only if a matching voice token exists, the registry VoiceData path has a
    ''' directory part, and both DTtts5.dll and vc1.dic exist there. After that, both indexes are
    ''' checked without downloading anything.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = "ドキュメントトーカ日本語音声合成エンジン辞書アップデート"
        Label1.Text = "オンラインで辞書更新の有無をチェックします。インターネット接続を有効にしておいてください。"
        Label2.Text = "問題が発生するのを避けるために起動中のプログラムをすべて終了させておいてください。"
        Voice1 = New SpVoice
        Dim found As Integer = 0
        TextBox2.Text = ""
        dictPath = ""
        Try
            ' found becomes 1 if any enumerated voice matches one of the listed names. The file
            ' checks below can only reset it to 0.
            For Each voice As ISpeechObjectToken In Voice1.GetVoices("", "")
                If voice.MatchesAttributes("Name=たかし") Or voice.MatchesAttributes("Name=けいこ") Or voice.MatchesAttributes("Name=小太郎") Or voice.MatchesAttributes("Name=花ちゃん") Or voice.MatchesAttributes("Name=ロボ太郎") Or voice.MatchesAttributes("Name=ロボ子") Then
                    found = 1
                End If
            Next

            Voice1 = Nothing

            ' Any exception in this block, such as a missing key or value, lands in the Catch and
            ' marks the engine as not found.
            Dim regkey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Speech\Voices\Tokens\DTalker_Takashi", False)
            Dim str = CType(regkey.GetValue("VoiceData", ""), String)
            regkey.Close()
            ' Keeps everything up to and including the last backslash. For example,
            ' "C:\Eng\data\voice.dat" gives "C:\Eng\data\".
            Dim pos As Integer = InStrRev(str, "\")
            If pos <> 0 Then
                dictPath = Mid(str, 1, pos)
            Else
                found = 0
            End If

            str = dictPath & "DTtts5.dll"
            If Not File.Exists(str) Then
                found = 0
            End If

            str = dictPath & "vc1.dic"
            If Not File.Exists(str) Then
                found = 0
            End If

        Catch ex As Exception
            found = 0
        End Try
        ' With no engine, only Button2 (quit) stays usable.
        If found = 0 Then
            Button1.Enabled = False
            Button2.Enabled = True
            TextBox2.Text = "アップデート対象のドキュメントトーカがインストールされていません。" & vbCrLf
            Return
        End If
        Button1.Enabled = True
        Button2.Enabled = True
        TextBox2.Text = "「ドキュメントトーカ日本語音声合成エンジン」が検出されました。" & vbCrLf & vbCrLf
        TextBox2.Text = TextBox2.Text & "「開始」ボタンを押すと言語辞書のアップデートを開始します。" & vbCrLf & vbCrLf
        ' A pointer size of 4 bytes means a 32-bit process. This choice decides which DLL index
        ' and server subfolder are used.
        If IntPtr.Size = 4 Then
            TextBox2.Text = TextBox2.Text & "32ビット版" & vbCrLf & vbCrLf
        Else
            TextBox2.Text = TextBox2.Text & "64ビット版" & vbCrLf & vbCrLf
        End If
        TextBox2.Text = TextBox2.Text & "アップデートフォルダー" & vbCrLf & dictPath & vbCrLf
        TextBox2.SelectionStart = TextBox2.Text.Length
        TextBox2.ScrollToCaret()
        ' Check mode (check=1) returns 1 at the first outdated entry. Either an outdated entry or
        ' an empty index returns early, leaving Start enabled.
        Dim dictIndexStr As String = downLoadDictIndexData()
        If dictIndexStr = "" OrElse 0 <> downloadAndCheck(dictIndexStr, 1, "") Then
            Return
        End If

        Dim dllIndexStr As String
        Dim rc As Integer
        If IntPtr.Size = 4 Then
            dllIndexStr = downLoadDllIndexData(True)
            rc = downloadAndCheck(dllIndexStr, 1, "x86")
        Else
            dllIndexStr = downLoadDllIndexData(False)
            rc = downloadAndCheck(dllIndexStr, 1, "x64")
        End If
        If dllIndexStr = "" OrElse 0 <> rc Then
            Return
        End If
        Cursor.Current = Cursors.Default
        ' s1 and s2 bracket the appended message so it can be highlighted.
        Dim s1 As Integer = TextBox2.Text.Length
        TextBox2.Text = TextBox2.Text & vbCrLf & "辞書は最新です。更新の必要はありません。" & vbCrLf & vbCrLf
        Dim s2 As Integer = TextBox2.Text.Length
        TextBox2.SelectionStart = s1
        ' Subtracting 4 leaves the two trailing vbCrLf pairs (4 characters) out of the highlight.
        TextBox2.SelectionLength = s2 - s1 - 4
        Button1.Enabled = False
        Button2.Text = "終了"
        Button2.Enabled = True
        Return
    End Sub
    ''' <summary>
    ''' End stops the whole application at once, with no further form events.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        End
    End Sub
    ''' <summary>
    ''' Both index files are fetched again, so the download pass works on the current index rather
    ''' than the one checked at load time.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Button2.Enabled = False
        Cursor.Current = Cursors.WaitCursor
        Dim x86 As Boolean
        ' If the pointer size were neither 4 nor 8, x86 would stay False and the x64 files would
        ' be used.
        If IntPtr.Size = 4 Then
            x86 = True
        ElseIf IntPtr.Size = 8 Then
            x86 = False
        End If
        Dim dll_IndexStr As String
        Dim dict_IndexStr As String
        dict_IndexStr = downLoadDictIndexData()
        dll_IndexStr = downLoadDllIndexData(x86)

        Dim rc1 As Integer
        Dim rc2 As Integer = 0

        Voice1 = New SpVoice
        ' Takes the first installed voice, which is then treated as the current one whose name and
        ' vendor get saved.
        Voice1.Voice = Voice1.GetVoices("", "").Item(0)
        ttsName = Voice1.Voice.GetAttribute("Name")
        vendor = Voice1.Voice.GetAttribute("Vendor")
        ' 409 is the hex language ID for US English. Clearing vendor here means no switch happens
        ' now and no restore happens later.
        If vendor = "Create System Development Co, Ltd." AndAlso Voice1.GetVoices("language=409", "").Count = 0 Then vendor = "" '英語の音声がなければ切り替えない
        If vendor = "Create System Development Co, Ltd." Then
            Voice1.Voice = Voice1.GetVoices("language=409", "").Item(0)
            Dim szEng As String = Voice1.Voice.GetAttribute("Name")
            Voice1.Speak("Change " & szEng, SpeechVoiceSpeakFlags.SVSFDefault)
            voiceCategory = Voice1.Voice.Category
            ' Assigning the category's Default changes the system-wide default voice to the
            ' English one. The original is written to szTempFileTTS just below.
            voiceCategory.Default = Voice1.Voice.Id
            Voice1 = Nothing
            voiceCategory = Nothing
            TextBox2.Text = TextBox2.Text & "システムの音声を「" & ttsName & "」から「" & szEng & "」にしました。" & vbCrLf & vbCrLf
            Dim sw As StreamWriter = New StreamWriter(szTempFileTTS, False, Encoding.Default)
            sw.Write(ttsName & ":" & vendor)
            sw.Close()
        End If
        TextBox2.SelectionStart = TextBox2.Text.Length
        TextBox2.ScrollToCaret()

        ' Download mode (check=0) returns the error count. The dictionary files go to the root
        ' folder and the DLL files to the x86 or x64 subfolder.
        rc1 = downloadAndCheck(dict_IndexStr, 0, "")
        If x86 Then
            rc2 = downloadAndCheck(dll_IndexStr, 0, "x86")
        Else
            rc2 = downloadAndCheck(dll_IndexStr, 0, "x64")
        End If

        Cursor.Current = Cursors.Default
        ' An empty index string also counts as failure, since nothing could have been updated from
        ' it. On this path the temp voice file is kept.
        If rc1 > 0 Or rc2 > 0 Or dict_IndexStr = "" Or dll_IndexStr = "" Then
            Dim s1 As Integer = TextBox2.Text.Length
            TextBox2.Text = TextBox2.Text & "アップデート中、エラーがありました。" & vbCrLf & vbCrLf
            TextBox2.Text = TextBox2.Text & "もう一度終了してからやり直してください。" & vbCrLf & vbCrLf
            Dim s2 As Integer = TextBox2.Text.Length
            TextBox2.SelectionStart = s1
            TextBox2.SelectionLength = s2 - s1 - 4
            TextBox2.ScrollToCaret()
        Else
            ' Values saved in the file override the ones captured in this session. A file with no
            ' colon makes work(1) throw, which the empty Catch swallows after ttsName is set.
            If File.Exists(szTempFileTTS) Then
                Try
                    Dim sr As StreamReader = New StreamReader(szTempFileTTS, System.Text.Encoding.Default)
                    Dim s As String = sr.ReadToEnd()
                    sr.Close()
                    Dim work() As String = s.Split(":")
                    If work(0).Length > 0 Then
                        ttsName = work(0)
                    End If
                    If work(1).Length > 0 Then
                        vendor = work(1)
                    End If
                Catch ex As Exception
                End Try
                File.Delete(szTempFileTTS)
            End If

            If vendor = "Create System Development Co, Ltd." Then
                Voice1 = New SpVoice
                ' Looks the saved voice up by name and makes it the system default again.
                Voice1.Voice = Voice1.GetVoices("Name=" & ttsName, "").Item(0)
                voiceCategory = Voice1.Voice.Category
                voiceCategory.Default = Voice1.Voice.Id
                TextBox2.Text = TextBox2.Text & vbCrLf & "システムの音声を「" & ttsName & "」に戻しました。" & vbCrLf & vbCrLf
                Voice1 = Nothing
            End If

            Dim s3 As Integer = TextBox2.Text.Length
            TextBox2.Text = TextBox2.Text & "アップデートは完了しました。" & vbCrLf & vbCrLf
            Dim s4 As Integer = TextBox2.Text.Length
            TextBox2.SelectionStart = s3
            TextBox2.SelectionLength = s4 - s3 - 4
            TextBox2.ScrollToCaret()

        End If
        Button2.Text = "終了"
        Button2.Enabled = True
        Return

    End Sub
    ''' <summary>
    ''' Downloads the dictionary index to a uniquely named temp file, reads it with the system ANSI
    ''' encoding, and deletes it. On a download error it shows the exception and returns "", which
    ''' callers treat as failure.
    ''' </summary>
    Private Function downLoadDictIndexData() As String
        Dim wc As New WebClient
        Dim indexFile As String
        Try
            ' GetRandomFileName gives a unique name, so concurrent or leftover files do not
            ' collide.
            indexFile = Path.GetTempPath() & Path.GetFileNameWithoutExtension(Path.GetRandomFileName()) & ".txt"
            wc.DownloadFile("http://www.ttsdict.example/DownloadFiles/DTalkerDict/dtalkerdict.txt", indexFile)
        Catch ex As Exception
            wc = Nothing
            Cursor.Current = Cursors.Default
            MsgBox(ex.ToString())
            Return ""
        End Try
        Dim sr As StreamReader = New StreamReader(indexFile, System.Text.Encoding.Default)
        Dim s As String = sr.ReadToEnd()
        sr.Close()
        File.Delete(indexFile)
        wc = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Same as downLoadDictIndexData, but picks the 32-bit or 64-bit DLL index by the x86 flag.
    ''' </summary>
    Private Function downLoadDllIndexData(ByVal x86 As Boolean) As String
        Dim wc As New WebClient
        Dim indexFile As String
        Try
            indexFile = Path.GetTempPath() & Path.GetFileNameWithoutExtension(Path.GetRandomFileName()) & ".txt"
            If x86 Then
                wc.DownloadFile("http://www.ttsdict.example/DownloadFiles/DTalkerDict/x86/dtalkerdllx86.txt", indexFile)
            Else
                wc.DownloadFile("http://www.ttsdict.example/DownloadFiles/DTalkerDict/x64/dtalkerdllx64.txt", indexFile)
            End If
        Catch ex As Exception
            wc = Nothing
            Cursor.Current = Cursors.Default
            MsgBox(ex.ToString())
            Return ""
        End Try
        Dim sr As StreamReader = New StreamReader(indexFile, System.Text.Encoding.Default)
        Dim s As String = sr.ReadToEnd()
        sr.Close()
        File.Delete(indexFile)
        wc = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Each index line is "name,date,size". Lines starting with ";" and lines with fewer than three
    ''' fields are skipped. An entry is outdated if the local file is missing or its last-write date
    ''' is earlier than the index date. With check nonzero it only reports whether something is
    ''' outdated; with check zero it downloads, installs and counts failures.
    ''' </summary>
    Private Function downloadAndCheck(ByVal indexStr As String, ByVal check As Integer, ByVal folder As String) As Integer
        ' Lines split on LF alone can keep a trailing CR. The Trim calls below remove it from the
        ' name and date fields.
        Dim work() As String = indexStr.Split(vbLf)
        Dim recordCount As Integer = work.Length
        Dim updtCnt As Integer = 0
        Dim errCnt As Integer = 0
        For i As Integer = 0 To recordCount - 1
            If work(i).StartsWith(";") = False Then
                Dim partWork() As String = work(i).Split(",")
                If partWork.Length > 2 Then
                    Dim dictName As String = partWork(0).Trim()
                    ' The name must resolve strictly inside both the install folder and the temp
                    ' folder. For example, "..\x.dic" escapes the folder and the entry is ignored.
                    If Not isInsideFolder(dictPath, dictName) OrElse Not isInsideFolder(System.IO.Path.GetTempPath(), dictName) Then
                        Continue For
                    End If
                    Dim dictDate As String = partWork(1).Trim()
                    Dim dictSize As String = partWork(2).Trim()
                    Dim tmpStr As String = dictPath & dictName
                    ' 0 means up to date. A missing local file forces a download.
                    Dim update As Integer = 0 'まだなければ強制的にダウンロード対象

                    If False = File.Exists(tmpStr) Then
                        update = 1
                    Else
                        ' Only the calendar date is compared, year, then month, then day. With the
                        ' same year and month, index day 3 against file day 1 triggers an update.
                        ' Time of day is ignored.
                        Dim fd As DateTime = File.GetLastWriteTime(tmpStr)
                        Dim yy As Integer = DatePart(DateInterval.Year, fd)
                        Dim mm As Integer = DatePart(DateInterval.Month, fd)
                        Dim dd As Integer = DatePart(DateInterval.Day, fd)
                        Dim dateWork() As String = dictDate.Split("/")
                        Dim ydm As Integer = Val(dateWork(0))
                        Dim mdm As Integer = Val(dateWork(1))
                        Dim ddm As Integer = Val(dateWork(2))
                        If ydm > yy Then
                            update = 1
                        ElseIf ydm = yy Then
                            If mdm > mm Then
                                update = 1
                            ElseIf mdm = mm Then
                                If ddm > dd Then
                                    update = 1
                                End If
                            End If
                        End If
                    End If
                    If update = 1 Then '更新対象のとき
                        If 0 = check Then
                            Dim rc As Integer
                            Dim tmpName As String = dictName
                            Dim tmpPath As String = System.IO.Path.GetTempPath()
                            rc = downLoadDictionary(tmpName, tmpPath, folder)
                            ' A failed plain download is retried as name & ".zip", unless the name
                            ' already ends in .zip.
                            If rc < 0 Then
                                If False = dictName.EndsWith(".zip") Then
                                    tmpName = tmpName & ".zip"
                                    rc = downLoadDictionary(tmpName, tmpPath, folder)
                                End If
                            End If
                            If 0 = rc Then '成功したとき
                                ' The archive is extracted into the temp folder and must contain a
                                ' file named exactly dictName. That file is then copied over the
                                ' installed one.
                                If tmpName.EndsWith(".zip") Then
                                    Dim zipFile = tmpPath & tmpName
                                    Dim srcFile = tmpPath & dictName
                                    Dim distFile = dictPath & dictName
                                    Try
                                        unzipFile(zipFile, tmpPath)
                                        File.Delete(zipFile)
                                        File.Copy(srcFile, distFile, True)
                                        File.Delete(srcFile)
                                        TextBox2.Text = TextBox2.Text & "   " & dictName & vbCrLf
                                        updtCnt = updtCnt + 1
                                    Catch ex As Exception
                                        TextBox2.Text = TextBox2.Text & ex.Message & vbCrLf & vbCrLf
                                        errCnt = errCnt + 1
                                        ' Setting rc to 1 keeps the copy failure from also
                                        ' producing the download-failure message below, which
                                        ' fires only for rc < 0.
                                        rc = 1
                                    End Try
                                Else
                                    Try
                                        File.Copy(tmpPath & dictName, dictPath & dictName, True)
                                        File.Delete(tmpPath & dictName)
                                        TextBox2.Text = TextBox2.Text & "   " & dictName & vbCrLf
                                        updtCnt = updtCnt + 1
                                    Catch ex As Exception
                                        TextBox2.Text = TextBox2.Text & ex.Message & vbCrLf & vbCrLf
                                        errCnt = errCnt + 1
                                        rc = 1
                                    End Try
                                End If
                            End If
                            If rc < 0 Then
                                TextBox2.Text = TextBox2.Text & "コピーに失敗しました。：" & dictName & vbCrLf
                                errCnt = errCnt + 1
                            End If
                            TextBox2.SelectionStart = TextBox2.Text.Length
                            TextBox2.ScrollToCaret()
                        Else
                            ' In check mode the first outdated entry ends the scan with 1.
                            Return 1
                        End If
                    End If
                End If
            End If
        Next
        ' Reaching here in check mode means nothing was outdated.
        If 0 <> check Then
            Return 0
        End If
        Return errCnt
    End Function

    ''' <summary>
    ''' Downloads fileName from the server root, or from its folder subpath when folder is
    ''' non-empty, into dest_Path. Returns 0 on success and -1 on any exception.
    ''' </summary>
    Private Function downLoadDictionary(ByVal fileName As String, ByVal dest_Path As String, ByVal folder As String) As Integer
        Dim wc As New WebClient
        Try
            Dim tmpStr As String = "http://www.ttsdict.example/DownloadFiles/DTalkerDict/"
            Dim srcUrl As String
            If 0 = folder.Length Then
                srcUrl = tmpStr & fileName
            Else
                srcUrl = tmpStr & folder & "/" & fileName
            End If
            Dim distFile As String = dest_Path & fileName
            wc.DownloadFile(srcUrl, distFile)
            wc = Nothing
            Return 0
        Catch ex As Exception
            wc = Nothing
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and requires the target to start with the base plus a
    ''' separator, compared case-insensitively. An empty name gives a path no longer than the base
    ''' and is rejected. Paths that cannot be resolved return False.
    ''' </summary>
    Private Function isInsideFolder(ByVal baseDir As String, ByVal name As String) As Boolean
        Try
            Dim basePath As String = System.IO.Path.GetFullPath(baseDir)
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                basePath = basePath & System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = System.IO.Path.GetFullPath(baseDir & name)
            Return fullPath.Length > basePath.Length AndAlso fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extracts every entry of the archive into destDir, overwriting as FastZip allows. It keeps
    ''' stored attributes and timestamps and creates empty directories. Exceptions propagate to the
    ''' caller's Try.
    ''' </summary>
    Private Sub unzipFile(ByVal zipFile As String, ByVal destDir As String)
        Dim fileFilter As String = ""
        Dim fastZip As New FastZip
        fastZip.RestoreAttributesOnExtract = True
        fastZip.RestoreDateTimeOnExtract = True
        fastZip.CreateEmptyDirectories = True
        ' The empty filter string applies no name filter, so all entries are extracted.
        fastZip.ExtractZip(zipFile, destDir, fileFilter)
    End Sub

End Class
