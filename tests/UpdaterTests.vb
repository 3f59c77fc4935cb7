<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts the built updater as its users do: from a scratch copy of the game folder, under Mono and
' MONO_IOMAP=all, against a copy of the update-server stand-in; xdotool finds its windows by name and clicks.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Walks up from the test binaries to the first folder that holds stubs/updateserver.
    ''' </summary>
    Private Shared ReadOnly repo As String = FindRepo(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own game folder.
    ''' </summary>
    Private ReadOnly gameDir As String = Path.Combine(Path.GetTempPath(), "updatertest-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly updaterDir As String = Path.Combine(gameDir, "updater")
    ''' <summary>
    ''' This path starts with gameDir, so the pkill in Dispose also stops the http.server that was
    ''' started with --directory serverDir.
    ''' </summary>
    Private ReadOnly serverDir As String = gameDir & "-server"
    Private ReadOnly gameLog As String = Path.Combine(gameDir, "game.log")
    Private ReadOnly systemIni As String = Path.Combine(updaterDir, "system.ini")
    ''' <summary>
    ''' Holds every process started through Start, so Dispose can kill any that are still running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)
    Private serverURL As String

    Public Sub New()
        Directory.CreateDirectory(gameDir)
        Start("cp", "-r game/updater game/game.exe " & gameDir, repo).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started
            If Not p.HasExited Then p.Kill()
        Next
        ' Kills processes not started from here, such as the game or a restarted updater, whose
        ' command lines contain gameDir.
        Start("pkill", "-f " & gameDir, repo).WaitForExit()
        Directory.Delete(gameDir, True)
        If Directory.Exists(serverDir) Then Directory.Delete(serverDir, True)
    End Sub

    Private Shared Function FindRepo(ByVal folder As String) As String
        If Directory.Exists(Path.Combine(folder, "stubs", "updateserver")) Then Return folder
        Return FindRepo(Path.GetDirectoryName(folder.TrimEnd("/"c)))
    End Function

    Private Function Start(ByVal file As String, ByVal args As String, ByVal folder As String) As Process
        ' Stdout is always redirected so Xdotool can read it. Stderr is redirected only for mono,
        ' where the jar part of the first test looks for java's message. MONO_IOMAP=all makes Mono
        ' match paths in any case.
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .WorkingDirectory = folder, .RedirectStandardOutput = True, .RedirectStandardError = (file = "mono")}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As Process = Process.Start(info)
        started.Add(p)
        Return p
    End Function

    Private Shared Sub Wait(ByVal condition As Func(Of Boolean), ByVal what As String)
        ' The condition is polled every 200 ms. If it is still false after 60 seconds, the test
        ' fails through Assert.True with the message.
        Dim deadline As Date = Now.AddSeconds(60)
        Do Until condition()
            Assert.True(Now < deadline, "timed out waiting for " & what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Function Xdotool(ByVal args As String) As String
        Dim p As Process = Start("xdotool", args, gameDir)
        ' Reading to the end before WaitForExit keeps a full output pipe from blocking xdotool.
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    ' Waits for a window whose name fits the pattern and gives its id.
    Private Function WaitWindow(ByVal pattern As String) As String
        Dim ids As String = ""
        Wait(Function()
                 ids = Xdotool("search --name """ & pattern & """")
                 Return ids <> ""
             End Function, "window " & pattern)
        ' search prints one window id per line, and only the first one is used.
        Return ids.Split(ControlChars.Lf)(0)
    End Function

    Private Sub Answer(ByVal title As String)
        ' Return triggers the default button of the dialog with that title.
        Xdotool("key --window " & WaitWindow(title) & " Return")
    End Sub

    ' Play stands at 689,521 of the 784x562 form, which Mono may scale.
    Private Sub ClickPlay()
        Dim id As String = WaitWindow("Telmevan Updater")
        Dim size As Match = Regex.Match(Xdotool("getwindowgeometry " & id), "Geometry: (\d+)x(\d+)")
        ' Coordinates scale with the actual size, using integer division. For example, a 980x702
        ' window gives 689*980\784 = 861 and 521*702\562 = 650.
        Xdotool("mousemove --window " & id & " " & size.Groups(1).Value * 689 \ 784 & " " & size.Groups(2).Value * 521 \ 562 & " click 1")
    End Sub

    ' Serves a copy of stubs/updateserver at that version, without the archives named.
    Private Sub Serve(ByVal version As Integer, ByVal ParamArray missing() As String)
        Start("cp", "-r stubs/updateserver " & serverDir, repo).WaitForExit()
        File.WriteAllText(Path.Combine(serverDir, "update.ini"), "[SYSTEM]" & vbLf & "version=" & version & vbLf)
        For Each name As String In missing
            File.Delete(Path.Combine(serverDir, "archive", name))
        Next
        Dim port As Integer = FreePort()
        Start("python3", "-m http.server " & port & " --bind 127.0.0.1 --directory " & serverDir, repo)
        serverURL = "http://127.0.0.1:" & port & "/"
        ' http.server is ready once a TCP connection succeeds.
        Wait(Function()
                 Try
                     Using New Net.Sockets.TcpClient("127.0.0.1", port)
                     End Using
                     Return True
                 Catch ex As Net.Sockets.SocketException
                     Return False
                 End Try
             End Function, "the update server")
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding port 0 lets the system pick a free port, which is released again for http.server
        ' to take.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Function StartUpdater(ByVal version As Integer, Optional ByVal updateURL As String = Nothing, Optional ByVal launch As String = "game.exe") As Process
        ' By default the updater points at the server from the last Serve call. The trailing ""
        ' gives the file a final newline.
        updateURL = If(updateURL, serverURL)
        File.WriteAllText(systemIni, String.Join(vbLf, "[SYSTEM]", "name=Test", "launch=" & launch, "updateURL=" & updateURL,
                                                 "newsURL=" & updateURL & "news.html", "version=" & version, ""))
        Return Start("mono", "updater.exe", updaterDir)
    End Function

    Private Sub AssertSystemIni(ByVal version As Integer)
        Dim ini As String = File.ReadAllText(systemIni)
        ' A second [SYSTEM] header in any case would fail this check. That catches a save that
        ' adds a section instead of updating the one already there.
        Assert.Single(Regex.Matches(ini, "^\[SYSTEM\]", RegexOptions.IgnoreCase Or RegexOptions.Multiline))
        Assert.Matches("(?m)^version=" & version & "$", ini)
        Assert.Matches("(?m)^launch=game.exe$", ini)
        Assert.Matches("(?m)^updateURL=" & serverURL & "$", ini)
        Assert.Matches("(?m)^name=Test$", ini)
    End Sub

    <Fact>
    Public Sub StartsUpToDateInItsThemedWindowAndPlayStartsTheGame()
        ' The server and the updater report the same version, so nothing is downloaded and no
        ' update.ini is left behind.
        Serve(4)
        Dim updater As Process = StartUpdater(4)
        WaitWindow("^Test - Telmevan Updater v")
        WaitWindow("^up to date$")
        Assert.False(File.Exists(Path.Combine(updaterDir, "update.ini")))
        ClickPlay()
        Assert.True(updater.WaitForExit(30000))
        Wait(Function() File.Exists(gameLog), "game.log")
        AssertSystemIni(4)
        ' a .jar, a space in its name, goes to java in the game's folder; java that finds this one calls it corrupt
        File.WriteAllText(Path.Combine(gameDir, "my game.jar"), "not a jar")
        updater = StartUpdater(4, launch:="my game.jar")
        WaitWindow("^up to date$")
        ClickPlay()
        Assert.True(updater.WaitForExit(30000))
        Assert.Contains("Invalid or corrupt jarfile my game.jar", updater.StandardError.ReadToEnd())
    End Sub

    <Fact>
    Public Sub UpdateURLWithoutAServerShowsCode2AndEnds()
        ' Nothing listens on the free port, so the connection is refused.
        Dim updater As Process = StartUpdater(1, "http://127.0.0.1:" & FreePort() & "/")
        Answer("^ERROR$")
        Assert.True(updater.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub PlayWithoutTheLaunchFileShowsCode4()
        Serve(4)
        ' The updater is up to date, so the missing launch file is only noticed when Play is
        ' clicked.
        Dim updater As Process = StartUpdater(4, launch:="missing.exe")
        WaitWindow("^up to date$")
        ClickPlay()
        Answer("^ERROR$")
        Assert.True(updater.WaitForExit(30000))
        Assert.False(File.Exists(gameLog))
    End Sub

    <Fact>
    Public Sub InstallsEachUpdateAppliesRunIniAndSavesTheVersion()
        ' Starting from version 1, the updater installs each archive up to 3. One of them runs an
        ' execute item, which is why a RUN EXECUTE dialog appears and game.log ends with two
        ' lines, the second from Play.
        Serve(3)
        File.WriteAllText(Path.Combine(gameDir, "old.txt"), "old")
        Dim updater As Process = StartUpdater(1)
        Answer("^RUN EXECUTE$")
        WaitWindow("^up to date$")
        ClickPlay()
        Assert.True(updater.WaitForExit(30000))
        AssertSystemIni(3)
        Assert.False(File.Exists(Path.Combine(gameDir, "old.txt")))
        Assert.Equal("Version 2", File.ReadAllText(Path.Combine(gameDir, "readme.txt")).Trim())
        Assert.False(File.Exists(Path.Combine(gameDir, "readme.new")))
        Assert.True(File.Exists(Path.Combine(gameDir, "data", "level3.txt")))
        Assert.False(File.Exists(Path.Combine(updaterDir, "run.ini")))
        Assert.Empty(Directory.GetFiles(updaterDir, "*.rar"))
        Wait(Function() File.ReadAllLines(gameLog).Length = 2, "the execute item and Play in game.log")
    End Sub

    <Fact>
    Public Sub MissingArchiveShowsCode3AndKeepsTheLastInstalledVersion()
        ' update2.rar still installs, so system.ini must end at version 2.
        Serve(3, "update3.rar")
        Dim updater As Process = StartUpdater(1)
        Answer("^RUN EXECUTE$")
        Answer("^ERROR$")
        Assert.True(updater.WaitForExit(30000))
        AssertSystemIni(2)
    End Sub

    <Fact>
    Public Sub NewThemeImageHandsOverToToolupdaterAndComesBackUpToDate()
        Serve(4)
        ' The first updater exits by itself while the toolupdater replaces the theme image. The
        ' window checked afterwards belongs to the restarted updater.
        Dim updater As Process = StartUpdater(3)
        Assert.True(updater.WaitForExit(30000))
        WaitWindow("^up to date$")
        AssertSystemIni(4)
        Assert.False(File.Exists(Path.Combine(updaterDir, "theme", "newbutton_normal.png")))
        Assert.NotEqual(File.ReadAllBytes(Path.Combine(repo, "src", "theme", "button_normal.png")),
                        File.ReadAllBytes(Path.Combine(updaterDir, "theme", "button_normal.png")))
        ClickPlay()
        Wait(Function() File.Exists(gameLog), "game.log")
    End Sub

    <Fact>
    Public Sub IniFileLoadReplacesNamesMatchInAnyCaseAndSaveKeepsWhatWasSet()
        Dim first As String = Path.Combine(gameDir, "first.ini")
        Dim second As String = Path.Combine(gameDir, "second.ini")
        File.WriteAllText(first, "[SYSTEM]" & vbLf & "name=Game" & vbLf & "version=1" & vbLf)
        File.WriteAllText(second, "[RUN]" & vbLf & "items=3" & vbLf)
        Dim ini As New IniFile
        ini.Load(first, False)
        ' Load with False drops SYSTEM, so name comes back empty.
        ini.Load(second, False)
        Assert.Equal("", ini.GetKeyValue("SYSTEM", "name"))
        Assert.Equal("3", ini.GetKeyValue("run", "ITEMS"))
        ini.Load(first, False)
        ' The integer 3 is converted to the string "3". The Load before it dropped RUN again, so
        ' Save writes SYSTEM and NEW only.
        ini.SetKeyValue("System", "Version", 3)
        ini.SetKeyValue("NEW", "key", "value")
        ini.Save(second)
        ini = New IniFile
        ini.Load(second, False)
        Assert.Equal("3", ini.GetKeyValue("SYSTEM", "version"))
        Assert.Equal("Game", ini.GetKeyValue("SYSTEM", "name"))
        Assert.Equal("value", ini.GetKeyValue("new", "KEY"))
        Assert.Equal("", ini.GetKeyValue("RUN", "items"))
        Assert.Single(Regex.Matches(File.ReadAllText(second), "^\[SYSTEM\]", RegexOptions.IgnoreCase Or RegexOptions.Multiline))
    End Sub

    <Fact>
    Public Sub WebFileDownloaderReportsSizeThenProgressThenCompleteAndThrowsOnFailure()
        Serve(4)
        ' 100000 bytes from a seeded Random are larger than one 8192-byte read, so several
        ' progress events are needed.
        Dim served(99999) As Byte
        Call New Random(1).NextBytes(served)
        File.WriteAllBytes(Path.Combine(serverDir, "big.bin"), served)
        Dim events As New List(Of String)
        Dim amounts As New List(Of Long)
        Dim downloader As New WebFileDownloader()
        AddHandler downloader.FileDownloadSizeObtained, Sub(size) events.Add("size " & size)
        AddHandler downloader.AmountDownloadedChanged, Sub(amount) amounts.Add(amount)
        AddHandler downloader.FileDownloadComplete, Sub() events.Add("complete " & amounts.Count)
        AddHandler downloader.FileDownloadFailed, Sub(ex) events.Add("failed")
        Dim target As String = Path.Combine(gameDir, "big.bin")
        downloader.DownloadFileWithProgress(serverURL & "big.bin", target)
        Assert.Equal(served, File.ReadAllBytes(target))
        ' "complete N" shows that complete came after all N progress events.
        Assert.Equal({"size 100000", "complete " & amounts.Count}, events)
        Assert.True(amounts.Count > 1)
        ' Sorting plus Distinct equals the list only if each total is strictly greater than the
        ' one before.
        Assert.Equal(amounts.OrderBy(Function(a) a).Distinct(), amounts)
        Assert.Equal(100000, amounts.Last())
        events.Clear()
        ' http.server answers 404 for the missing file, and WebRequest turns that into a
        ' WebException.
        Assert.Throws(Of Net.WebException)(Sub() downloader.DownloadFileWithProgress(serverURL & "missing.bin", target))
        Assert.Equal({"failed"}, events)
        Assert.Throws(Of Net.WebException)(Sub() downloader.DownloadFile(serverURL & "missing.bin", target))
    End Sub

End Class
