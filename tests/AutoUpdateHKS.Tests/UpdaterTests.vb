Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' 像用户一样运行构建好的 AutoUpdateHKS.exe：程序在临时目录中，更新服务器是 127.0.0.1:18080 上的临时目录，消息框（系统提示）用 xdotool 回答。
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path. The app folder holds the
    ''' copied programs and the server folder holds the files served over HTTP. Dispose deletes the
    ''' whole tree.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly app As String = Path.Combine(root, "app")
    Private ReadOnly server As String = Path.Combine(root, "server")
    ''' <summary>
    ''' The Serve thread adds to this list under SyncLock, and the tests compare it with exact
    ''' arrays, so the order of requests is part of what they check.
    ''' </summary>
    Private ReadOnly requests As New List(Of String)
    ''' <summary>
    ''' This set holds the ids of windows already pressed. Press only acts on an id that HashSet.Add
    ''' accepts, so a dialog still closing, or an earlier one with the same title, is never pressed
    ''' twice.
    ''' </summary>
    Private ReadOnly answered As New HashSet(Of String)
    Private listener As HttpListener
    ''' <summary>
    ''' The event starts set, so Serve answers at once. A test that resets it makes Serve record a
    ''' request and then block before replying.
    ''' </summary>
    Private ReadOnly hold As New ManualResetEventSlim(True)
    Private updater As Process

    Public Sub New()
        Directory.CreateDirectory(app)
        Directory.CreateDirectory(server)
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        ' The pattern "AutoUpdateHKS.exe*" also picks up files beside the executable that share
        ' its name as a prefix, such as a config file.
        For Each f As String In Directory.GetFiles(built, "AutoUpdateHKS.exe*").Concat(Directory.GetFiles(built, "System.*.dll"))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(built, "ServerUrl.xml"), Path.Combine(app, "ServerUrl.xml"))
        File.Copy(Path.Combine(built, "JYHKS.exe"), Path.Combine(app, "JYHKS.exe"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If updater IsNot Nothing AndAlso Not updater.HasExited Then updater.Kill()
        ' pkill -f matches any command line containing the app path. This also ends the JYHKS.exe
        ' started by the updater, which otherwise sleeps forever.
        Process.Start("pkill", "-f " & app).WaitForExit()
        ' Closing the listener makes GetContext throw, which ends the Serve loop.
        If listener IsNot Nothing Then listener.Close()
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub AnsweringNoClosesWithoutDownloading()
        StartServer(Row("new.txt", "new", "1.0", ""))
        StartUpdater()
        ' Tab moves focus to the second button of the first prompt and Return presses it. The test
        ' then expects an exit with no HTTP request at all.
        Answer("Tab Return")
        AssertExited()
        Assert.Empty(requests)
        Assert.False(File.Exists(Path.Combine(app, "new.txt")))
    End Sub

    <Fact>
    Public Sub FullUpdateReplacesFilesAndStartsTheMainProgram()
        ' The local data.txt is dated 2020, before the row's 2026-01-01 00:00:00, so it counts as
        ' outdated. new.txt does not exist locally, so it is fetched as well.
        AppFile("data.txt", "old", New Date(2020, 1, 1))
        StartServer(Row("new.txt", "new", "1.0", ""), Row("data.txt", "data 2", "", "2026-01-01 00:00:00"))
        StartUpdater()
        Answer("Return")
        AssertExited()
        Assert.Equal("new", File.ReadAllText(Path.Combine(app, "new.txt")))
        Assert.Equal("data 2", File.ReadAllText(Path.Combine(app, "data.txt")))
        ' JYHKS.log is written only when JYHKS.exe starts, so its appearance within 10 s shows the
        ' main program was launched.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(Path.Combine(app, "JYHKS.log")), 10000), "JYHKS was not started")
    End Sub

    <Fact>
    Public Sub NothingToUpdateByVersionOrDateSaysSoAndCloses()
        Dim exe As Byte() = File.ReadAllBytes(Path.Combine(app, "JYHKS.exe"))
        AppFile("data.txt", "old", Date.Now)
        StartServer(Row("JYHKS.exe", "other", "1.0.0.0", ""), Row("data.txt", "data 2", "", "2026-01-01 00:00:00"))
        StartUpdater()
        ' The first Return confirms the update. The second dismisses the message saying there is
        ' nothing to update.
        Answer("Return")
        Answer("Return")
        AssertExited()
        Assert.Equal({"UpdateList.xml"}, requests)
        Assert.Equal(exe, File.ReadAllBytes(Path.Combine(app, "JYHKS.exe")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(app, "data.txt")))
    End Sub

    <Fact>
    Public Sub UnreachableServerIsReportedAndCloses()
        ' No server is started, so nothing listens on the port. The second Return dismisses the
        ' connection error.
        StartUpdater()
        Answer("Return")
        Answer("Return")
        AssertExited()
    End Sub

    <Fact>
    Public Sub CancelStopsTheUpdateAndCloses()
        AppFile("data.txt", "old", New Date(2020, 1, 1))
        ' With the event reset before the server starts, the request for UpdateList.xml is
        ' recorded and then held. The updater stays mid-update until the cancel button is clicked
        ' and the event is set.
        hold.Reset()
        StartServer(Row("data.txt", "data 2", "", "2026-01-01 00:00:00"))
        StartUpdater()
        Answer("Return")
        Assert.True(SpinWait.SpinUntil(Function() requests.Contains("UpdateList.xml"), 30000), "the update did not start")
        ' The cancel button is its own X window titled with its caption. Clicking at (5,5) inside
        ' it presses it.
        Press("取消(&Q)", "mousemove --window {0} 5 5 click 1")
        Answer("Return")
        ' Releasing the held response lets the updater finish closing. Nothing else is requested.
        hold.Set()
        AssertExited()
        Assert.Equal({"UpdateList.xml"}, requests)
        Assert.Equal("old", File.ReadAllText(Path.Combine(app, "data.txt")))
        Assert.False(File.Exists(Path.Combine(app, "JYHKS.log")))
    End Sub

    <Fact>
    Public Sub HigherVersionUpdatesLowerDoesNotAndMissingStartupAppIsReported()
        Dim exe As Byte() = File.ReadAllBytes(Path.Combine(app, "JYHKS.exe"))
        File.WriteAllBytes(Path.Combine(app, "Old.exe"), exe)
        File.WriteAllBytes(Path.Combine(app, "New.exe"), exe)
        ' Every row names Missing.exe as its startup program, which is absent from the app folder.
        ' The second Return dismisses the report about it.
        StartServer(Row("JYHKS.exe", "v2", "1.0.0.1", "", "Missing.exe"), Row("Old.exe", "v0", "0.9.0.0", "", "Missing.exe"), Row("New.exe", "v1.1", "1.1", "", "Missing.exe"))
        StartUpdater()
        Answer("Return")
        Answer("Return")
        AssertExited()
        Assert.Equal({"UpdateList.xml", "JYHKS.exe", "New.exe"}, requests)
        Assert.Equal("v2", File.ReadAllText(Path.Combine(app, "JYHKS.exe")))
        Assert.Equal("v1.1", File.ReadAllText(Path.Combine(app, "New.exe")))
        Assert.Equal(exe, File.ReadAllBytes(Path.Combine(app, "Old.exe")))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsReportedAndKeepsTheInstalledFile()
        AppFile("data.txt", "old", New Date(2020, 1, 1))
        StartServer(Row("data.txt", "data 2", "", "2026-01-01 00:00:00"))
        ' Deleting the served file makes Serve answer 404 for data.txt, so the download fails.
        File.Delete(Path.Combine(server, "data.txt"))
        StartUpdater()
        Answer("Return")
        Answer("Return")
        Press("取消(&Q)", "mousemove --window {0} 5 5 click 1")
        Answer("Return")
        AssertExited()
        Assert.Equal("old", File.ReadAllText(Path.Combine(app, "data.txt")))
        Assert.False(File.Exists(Path.Combine(app, "JYHKS.log")))
    End Sub

    <Fact>
    Public Sub FailedCopyIsReportedAndDoesNotStartTheMainProgram()
        StartServer(Row("docs\new.txt", "new", "", "", filename:="new.txt"))
        Directory.CreateDirectory(Path.Combine(server, "docs"))
        ' The file is moved so that the request for docs/new.txt finds it. The download therefore
        ' succeeds, and the expected failure comes later, at the copy into the program folder.
        File.Move(Path.Combine(server, "new.txt"), Path.Combine(server, "docs", "new.txt"))
        StartUpdater()
        Answer("Return")
        Answer("Return")
        Answer("Return")
        Press("取消(&Q)", "mousemove --window {0} 5 5 click 1")
        Answer("Return")
        AssertExited()
        Assert.Equal({"UpdateList.xml", "docs/new.txt"}, requests)
        Assert.False(File.Exists(Path.Combine(app, "JYHKS.log")))
    End Sub

    <Fact>
    Public Sub TargetOutsideTheProgramFolderIsRefused()
        ' The target ..\outside.txt points at root, one level above the app folder. Only the list
        ' may be requested, and root must stay without outside.txt.
        StartServer(Row("..\outside.txt", "outside", "", "2026-01-01 00:00:00", filename:="outside.txt"))
        StartUpdater()
        Answer("Return")
        Answer("Return")
        Press("取消(&Q)", "mousemove --window {0} 5 5 click 1")
        Answer("Return")
        AssertExited()
        Assert.Equal({"UpdateList.xml"}, requests)
        Assert.False(File.Exists(Path.Combine(root, "outside.txt")))
    End Sub

    ''' <summary>在服务器目录写入一行要更新的文件，返回 UpdateList.xml 中的该行</summary>
    Private Function Row(ByVal target As String, ByVal content As String, ByVal version As String, ByVal lastmodifydate As String, Optional ByVal startupApp As String = "JYHKS.exe", Optional ByVal filename As String = Nothing) As XElement
        ' The filename defaults to the target. A target containing a backslash needs an explicit
        ' filename, because on Linux Path.Combine would otherwise create a file whose name
        ' contains the backslash.
        filename = If(filename, target)
        File.WriteAllText(Path.Combine(server, filename), content)
        ' filelength counts characters. It equals the byte count written by WriteAllText only
        ' because all contents are ASCII: "data 2" gives 6.
        Return <file>
                   <filename><%= filename %></filename>
                   <target><%= target %></target>
                   <version><%= version %></version>
                   <filelength><%= content.Length %></filelength>
                   <lastmodifydate><%= lastmodifydate %></lastmodifydate>
                   <startupApp><%= startupApp %></startupApp>
               </file>
    End Function

    Private Sub AppFile(ByVal name As String, ByVal content As String, ByVal lastWrite As Date)
        File.WriteAllText(Path.Combine(app, name), content)
        ' Setting the write time explicitly fixes the result of the date comparison against
        ' lastmodifydate.
        File.SetLastWriteTime(Path.Combine(app, name), lastWrite)
    End Sub

    ''' <summary>在 127.0.0.1:18080 上提供服务器目录中的文件，并记下请求的文件名</summary>
    Private Sub StartServer(ByVal ParamArray rows() As XElement)
        ' The list is saved into the server folder, so it is served like any other file.
        Call <UpdateList><%= rows %></UpdateList>.Save(Path.Combine(server, "UpdateList.xml"))
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:18080/")
        listener.Start()
        ' A background thread does not keep the test host alive after the tests end.
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                ' The path "/docs/new.txt" becomes "docs/new.txt", which maps to
                ' server/docs/new.txt. It is recorded before hold.Wait, so a held request is
                ' already visible to SpinUntil.
                Dim name As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart("/"c))
                SyncLock requests
                    requests.Add(name)
                End SyncLock
                hold.Wait()
                If File.Exists(Path.Combine(server, name)) Then
                    Dim data As Byte() = File.ReadAllBytes(Path.Combine(server, name))
                    context.Response.OutputStream.Write(data, 0, data.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            Loop
        Catch ex As Exception
            '服务器已关闭
        End Try
    End Sub

    ''' <summary>
    ''' 启动程序，只用一个 CPU：程序在下载线程中直接更新窗体（CheckForIllegalCrossThreadCalls = False），
    ''' Mono 的 libgdiplus 在两个线程同时绘制时偶尔会出错甚至崩溃，只用一个 CPU 时就很少发生。
    ''' </summary>
    Private Sub StartUpdater()
        updater = Process.Start(New ProcessStartInfo("taskset", "-c 0 mono AutoUpdateHKS.exe") With {.WorkingDirectory = app, .UseShellExecute = False})
    End Sub

    Private Sub AssertExited()
        Assert.True(updater.WaitForExit(30000), "the updater did not close")
        ' The updater's temp folder must be gone after every outcome, including cancel and
        ' failures.
        Assert.False(Directory.Exists(Path.Combine(app, "temp")), "temp was left behind")
    End Sub

    ''' <summary>等一个新的消息框（系统提示）出现，并按下 keys</summary>
    Private Sub Answer(ByVal keys As String)
        Press("系统提示", "key " & keys)
    End Sub

    ''' <summary>
    ''' 等标题为 title 的新窗口出现，对它执行 xdotool 命令 command（{0} 是窗口号）。
    ''' xdotool 之后再留 2 秒：在 Mono 下，程序遍历进程时若有进程正好退出，ProcessName 会出错。
    ''' </summary>
    Private Sub Press(ByVal title As String, ByVal command As String)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do While Date.Now < deadline
            ' xwininfo prints lines such as `0x3a00004 "title": (...)`, and the regex captures the
            ' id and title. Unnamed windows print no quoted title and never match.
            For Each window As Match In Regex.Matches(Run("xwininfo", "-root -tree"), "(0x[0-9a-f]+) ""(.*)"":")
                Dim id As String = window.Groups(1).Value
                If window.Groups(2).Value = title AndAlso answered.Add(id) Then
                    Thread.Sleep(500)
                    ' Answer's command has no {0}, so "key Return" passes unchanged and xdotool
                    ' sends the key to the focused window. The click command gets the window id
                    ' substituted.
                    Run("xdotool", String.Format(command, id) & " sleep 2")
                    Return
                End If
            Next
            Thread.Sleep(300)
        Loop
        ' This fails the test, naming the title, once 30 s pass without a new matching window.
        Assert.True(False, "no window " & title)
    End Sub

    Private Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The output is read to the end before WaitForExit, so a full pipe cannot block the child
        ' process.
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

End Class
