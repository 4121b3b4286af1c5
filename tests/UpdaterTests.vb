' The updater's jobs, through Form1 as the program shows it, against the stand-ins in stubs/: the site
' serves stubs/site on a loopback port, and each test sets up a fresh engine install.
' Run them as the README says: HOME must be a temp folder, since the current user's registry lives below it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StandIns
    ''' <summary>
    ''' Each fixture gets its own random folder below the temp folder, which holds the registry
    ''' files and each test's engine install.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' On Mono the Personal folder follows HOME, and the current user's registry lives below
        ' HOME, so a HOME outside the temp folder would put the default voice that Setup writes
        ' into a real user's profile.
        If Not Environment.GetFolderPath(Environment.SpecialFolder.Personal).StartsWith(Path.GetTempPath()) Then
            Throw New InvalidOperationException("HOME must be a temp folder: run the tests as the README says.")
        End If
        ' This is set in the fixture's constructor, which xUnit runs before any test constructor
        ' calls EngineInstall.Setup, so every registry write in the test process lands below Root.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        ' Binding port 0 lets the system pick a free port, and the listener is stopped again so
        ' that Serve can bind the same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Serve never returns, so it runs on a background thread that does not keep the test
        ' process alive.
        Dim server As New Thread(Sub() Site.Serve(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site"), port))
        server.IsBackground = True
        server.Start()
        ' The server thread may not be listening yet, so connecting is retried every 100 ms, with
        ' no limit, until a connection succeeds.
        Do
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop
        ' Set only once the site answers, so the updater's requests never go to a dead proxy.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port & "/")
    End Sub
End Class

Public Class UpdaterTests
    Implements IClassFixture(Of StandIns), IDisposable

    Private Const NotInstalledMessage As String = "アップデート対象のドキュメントトーカがインストールされていません。"
    Private Const UpToDateMessage As String = "辞書は最新です。"
    Private ReadOnly siteFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site", "DownloadFiles", "DTalkerDict")
    ''' <summary>
    ''' The site keeps one DTtts5.dll per bitness, and an IntPtr of 4 bytes means a 32-bit process,
    ''' so the update must fetch the DLL from the folder that matches the process.
    ''' </summary>
    Private ReadOnly bitness As String = If(IntPtr.Size = 4, "x86", "x64")
    Private ReadOnly folder As String
    Private ReadOnly engine As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a new folder, and Setup
    ''' rewrites the voice tokens and default voice, undoing any deletions made by the test before.
    ''' </summary>
    Public Sub New(ByVal standIns As StandIns)
        folder = Path.Combine(standIns.Root, Path.GetRandomFileName())
        engine = EngineInstall.Setup(folder)
    End Sub

    ' Lets Mono send the closing of the test's windows to the X server, so that none stays on the display.
    Public Sub Dispose() Implements IDisposable.Dispose
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The tests read the form's controls straight after Show, with no wait.
    ''' </summary>
    Private Shared Function ShowForm() As Form1
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("DTtts5.dll")>
    <InlineData("vc1.dic")>
    Public Sub StartupCheckSaysNotInstalledWithoutTheEngineOrItsFiles(ByVal missingFile As String)
        ' An empty name stands for a missing engine: the whole Tokens key goes, which does not
        ' throw because Setup has just created it.
        If missingFile = "" Then
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Speech\Voices\Tokens")
        Else
            File.Delete(Path.Combine(engine, missingFile))
        End If
        Using form As Form1 = ShowForm()
            ' The message must be the whole text, followed by exactly one line break.
            Assert.Equal(NotInstalledMessage & vbCrLf, form.Controls("TextBox2").Text)
            Assert.False(form.Controls("Button1").Enabled)
            Assert.True(form.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StartupCheckShowsTheEngineWhenFilesAreOutOfDate()
        Using form As Form1 = ShowForm()
            Dim text As String = form.Controls("TextBox2").Text
            Assert.Contains("「ドキュメントトーカ日本語音声合成エンジン」が検出されました。", text)
            Assert.Contains(If(IntPtr.Size = 4, "32ビット版", "64ビット版"), text)
            Assert.Contains("アップデートフォルダー" & vbCrLf & engine & "\" & vbCrLf, text)
            Assert.DoesNotContain(UpToDateMessage, text)
            Assert.True(form.Controls("Button1").Enabled)
        End Using
    End Sub

    ' The index lines are dated 2026/11/20; the dictionaries are present, and the DLL is dated as given.
    <Theory>
    <InlineData(2026, 11, 20, True)>
    <InlineData(2027, 1, 1, True)>
    <InlineData(2026, 12, 1, True)>
    <InlineData(2026, 11, 19, False)>
    <InlineData(2026, 10, 25, False)>
    <InlineData(2025, 12, 31, False)>
    Public Sub StartupCheckComparesFileDatesWithTheIndex(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal upToDate As Boolean)
        File.WriteAllText(Path.Combine(engine, "dtalker.dic"), "")
        File.WriteAllText(Path.Combine(engine, "dtuser.dic"), "")
        File.SetLastWriteTime(Path.Combine(engine, "DTtts5.dll"), New DateTime(year, month, day, 12, 0, 0))
        Using form As Form1 = ShowForm()
            Assert.Equal(upToDate, form.Controls("TextBox2").Text.Contains(UpToDateMessage))
            Assert.Equal(Not upToDate, form.Controls("Button1").Enabled)
            Assert.Equal(If(upToDate, "終了", "キャンセル"), form.Controls("Button2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDownloadsTheNewerFilesAndSwitchesTheVoiceBack()
        ' The default voice is read before the update, so the test can check that the update
        ' switches the voice away and then restores the same token.
        Dim engineTokenId As String = New SpeechLib.SpObjectTokenCategory().Default
        Using form As Form1 = ShowForm()
            DirectCast(form.Controls("Button1"), Button).PerformClick()
            Dim text As String = form.Controls("TextBox2").Text
            Assert.Contains("システムの音声を「たかし」から「Microsoft Anna」にしました。", text)
            ' The downloaded files are listed in this order, each indented by three spaces.
            Assert.Contains("   dtalker.dic" & vbCrLf & "   dtuser.dic" & vbCrLf & "   DTtts5.dll" & vbCrLf, text)
            Assert.Contains("システムの音声を「たかし」に戻しました。", text)
            Assert.Contains("アップデートは完了しました。", text)
            Assert.Equal("終了", form.Controls("Button2").Text)
        End Using
        Assert.Equal(File.ReadAllText(Path.Combine(siteFolder, "dtalker.dic")), File.ReadAllText(Path.Combine(engine, "dtalker.dic")))
        Assert.Equal("user dictionary 2026-11" & vbLf, File.ReadAllText(Path.Combine(engine, "dtuser.dic")))
        Assert.Equal(File.ReadAllText(Path.Combine(siteFolder, bitness, "DTtts5.dll")), File.ReadAllText(Path.Combine(engine, "DTtts5.dll")))
        ' The site serves DownloadFiles/escape.dic, where the index line ..\escape.dic leads: nothing may land beside the engine folder.
        Assert.False(File.Exists(Path.Combine(folder, "escape.dic")))
        Assert.Equal(engineTokenId, New SpeechLib.SpObjectTokenCategory().Default)
        ' GetTempPath ends with a separator, so plain concatenation gives the path of the
        ' updater's work file, which must be gone once the update finishes.
        Assert.False(File.Exists(Path.GetTempPath() & "dt_dict_updt_work.txt"))
        ' A second startup check over the updated folder must find the dictionaries up to date.
        Using form As Form1 = ShowForm()
            Assert.Contains(UpToDateMessage, form.Controls("TextBox2").Text)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UpdateReportsAFailedDownloadOrCopy(ByVal siteLacksTheFile As Boolean)
        ' The site folder is shared by all tests, so the served file is moved away only for this
        ' case and put back in the Finally block.
        Dim served As String = Path.Combine(siteFolder, "dtalker.dic")
        If siteLacksTheFile Then
            File.Move(served, served & ".away")
        Else
            ' Mono copies a file into a folder standing at its destination, so a folder of the same name inside it blocks the copy.
            Directory.CreateDirectory(Path.Combine(engine, "dtalker.dic", "dtalker.dic"))
        End If
        Try
            Using form As Form1 = ShowForm()
                DirectCast(form.Controls("Button1"), Button).PerformClick()
                Dim text As String = form.Controls("TextBox2").Text
                Assert.Contains("アップデート中、エラーがありました。", text)
                Assert.DoesNotContain("アップデートは完了しました。", text)
            End Using
        Finally
            If siteLacksTheFile Then File.Move(served & ".away", served)
            ' A failed update may leave the work file behind, and another test asserts that the
            ' file is absent.
            File.Delete(Path.GetTempPath() & "dt_dict_updt_work.txt")
        End Try
    End Sub

    <Fact>
    Public Sub UpdateRunsWithoutAnEnglishVoice()
        ' Only the English voice is removed, so the engine is still detected and the update has no
        ' voice to switch to.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Speech\Voices\Tokens\MSAnna")
        Using form As Form1 = ShowForm()
            DirectCast(form.Controls("Button1"), Button).PerformClick()
            Assert.Contains("アップデートは完了しました。", form.Controls("TextBox2").Text)
            Assert.True(form.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ExitButtonEndsTheProgram()
        ' The program runs as a separate process with its own HOME and with a registry folder that
        ' nothing has filled, so it starts as it would on a machine without the engine.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DTalkerDictUpdate.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("HOME") = Path.Combine(folder, "home")
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "registry")
        Using program As Process = Process.Start(start)
            Dim button As String = ""
            ' The window is polled every 500 ms for up to 60 seconds; if it never shows, button
            ' stays empty, the click reaches no window and the exit assertion fails.
            Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
            Do While button = "" AndAlso DateTime.Now < deadline
                Thread.Sleep(500)
                button = FindWindow("キャンセル")
            Loop
            ' Each Mono control is an X window named after its text, so the button found by its
            ' caption is clicked at 5, 5 inside it.
            Run("xdotool", "mousemove --window " & button & " 5 5 click 1")
            Assert.True(program.WaitForExit(30000))
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    Private Shared Function FindWindow(ByVal name As String) As String
        ' The pattern "." matches every visible window that has a name, and each id comes on its
        ' own line; each name needs its own xdotool call and is trimmed of its newline, and the
        ' first match wins.
        For Each id As String In Run("xdotool", "search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Run("xdotool", "getwindowname " & id).Trim() = name Then Return id
        Next
        Return ""
    End Function

    Private Shared Function Run(ByVal command As String, ByVal arguments As String) As String
        ' The output is read as UTF-8 so that Japanese window names compare correctly, and it is
        ' read to the end before waiting, so that a full pipe cannot block the child.
        Dim start As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using process As Process = Process.Start(start)
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output
        End Using
    End Function
End Class
