Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Each test lays a fresh updater folder (EvvaTec.exe and the main program's stand-in), serves a folder
' with the stub update server and runs EvvaTec.exe as a user does.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random folder under the temp path, and xUnit builds a new instance
    ''' per test, so no run sees files left by another.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly app As String = Path.Combine(root, "app")
    Private ReadOnly served As String = Path.Combine(root, "served")
    Private ReadOnly updateInc As String = Path.Combine(app, "update.inc")
    ''' <summary>
    ''' Five days back at 10:00 has whole seconds, so the stub's "yyyy-MM-dd-HHmmss" stamp and Entry
    ''' give the same text for it. Being only days old keeps it clear of the 13-month offsets in the
    ''' expiry theory.
    ''' </summary>
    Private ReadOnly recent As Date = Today.AddDays(-5).AddHours(10)

    Public Sub New()
        Directory.CreateDirectory(app)
        Directory.CreateDirectory(served)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In Directory.GetFiles(bin, "System.*.dll").Concat({Path.Combine(bin, "EvvaTec.exe"), Path.Combine(bin, "SOLBEFEN.exe")})
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes recursively, which removes the copied executables and anything the updater
        ' fetched.
        Directory.Delete(root, True)
    End Sub

    Private Sub Serve(ByVal name As String, ByVal written As Date, Optional ByVal size As Integer = 100)
        ' bytes(size - 1) holds exactly size bytes, for example 300000 for one.dll, which makes
        ' that download larger than one small read.
        Dim bytes(size - 1) As Byte
        Call New Random().NextBytes(bytes)
        File.WriteAllBytes(Path.Combine(served, name), bytes)
        ' The stub lists a file's last write time as its stamp, so this date is what the updater
        ' compares with update.inc.
        File.SetLastWriteTime(Path.Combine(served, name), written)
    End Sub

    Private Shared Function Entry(ByVal name As String, ByVal written As Date) As String
        ' Uses the stub's listing format, but ends in vbCrLf because the tests compare it against
        ' update.inc text.
        Return name & " " & written.ToString("yyyy-MM-dd-HHmmss") & vbCrLf
    End Function

    ' False when the updater still ran after the given seconds: it is ended then
    Private Function Run(ByVal seconds As Integer) As Boolean
        ' Binding port 0 lets the system pick a free port. It is released at once so the stub can
        ' listen on it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim server As New UpdateServer.UpdateServer(port, served)
        Dim start As New ProcessStartInfo("mono", "EvvaTec.exe") With {.WorkingDirectory = app, .UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono match paths case-insensitively and treat backslashes as
        ' separators, as Windows does.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Mono reads http_proxy, so every request the updater makes reaches the stub whatever host
        ' it names.
        start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        Using updater As Process = Process.Start(start)
            Dim ended As Boolean = updater.WaitForExit(seconds * 1000)
            ' A run still going after the timeout is killed, so the test never hangs on it.
            If Not ended Then updater.Kill()
            server.Stop()
            Return ended
        End Using
    End Function

    Private Function MainProgramStarted() As Boolean
        ' The main program is started when the updater ends and writes started.log only later. 50
        ' polls of 200 ms wait up to 10 seconds for it.
        For i As Integer = 1 To 50
            If File.Exists(Path.Combine(app, "started.log")) Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    <Fact>
    Public Sub UpdateOnAFreshInstallFetchesEveryFileRecordsTheListAndStartsTheMainProgram()
        Serve("one.dll", recent, 300000)
        Serve("two.txt", recent)
        Assert.True(Run(60))
        For Each name As String In {"one.dll", "two.txt"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(served, name)), File.ReadAllBytes(Path.Combine(app, name)))
        Next
        Assert.Equal(Entry("one.dll", recent) & Entry("two.txt", recent), File.ReadAllText(updateInc))
        Assert.True(MainProgramStarted())
    End Sub

    <Fact>
    Public Sub UpdateFetchesAFailedFileAgainOnTheNextRun()
        Serve("two.txt", recent)
        ' A directory named two.txt blocks the first download. The second run fetches the file
        ' only if the failed first run did not record it in update.inc.
        Directory.CreateDirectory(Path.Combine(app, "two.txt"))
        Assert.True(Run(60))
        Directory.Delete(Path.Combine(app, "two.txt"))
        Assert.True(Run(60))
        Assert.Equal(File.ReadAllBytes(Path.Combine(served, "two.txt")), File.ReadAllBytes(Path.Combine(app, "two.txt")))
        Assert.Equal(Entry("two.txt", recent), File.ReadAllText(updateInc))
    End Sub

    <Fact>
    Public Sub CheckFetchesOnlyWhatIsNewerThanUpdateInc()
        ' The line "f.dll " has an empty stamp. It has the space, unlike the line in the failure
        ' test, so the run is not treated as failed.
        Dim inc As String = Entry("a.dll", recent) & Entry("b.dll", recent) & Entry("c.dll", recent) & Entry("d.dll", recent) & "f.dll " & vbCrLf
        File.WriteAllText(updateInc, inc)
        Serve("c.dll", recent)
        ' c.dll has the same stamp as its entry and d.dll an older one. Neither is fetched, and
        ' update.inc stays as written.
        Serve("d.dll", recent.AddDays(-1))
        Assert.True(Run(60))
        Assert.Equal(inc, File.ReadAllText(updateInc))
        Assert.True(MainProgramStarted())
        Assert.False(File.Exists(Path.Combine(app, "c.dll")) OrElse File.Exists(Path.Combine(app, "d.dll")))

        ' Newer by a day (a), newer by an hour (b), missing from the list (e) and without a stamp
        ' (f): each of these is fetched, while c and d still are not.
        Serve("a.dll", recent.AddDays(1))
        Serve("b.dll", recent.AddHours(1))
        Serve("e.dll", recent)
        Serve("f.dll", recent)
        Assert.True(Run(60))
        Assert.Equal({"a.dll", "b.dll", "e.dll", "f.dll"}, Directory.GetFiles(app, "?.dll").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("..\x.dll")>
    Public Sub RefusalDownloadsNothing(ByVal outside As String)
        Dim inc As String = Entry("a.dll", recent)
        File.WriteAllText(updateInc, inc)
        If outside <> "" Then
            ' On Mono a file name can contain a backslash, so the stub lists "..\x.dll". With path
            ' mapping, that name would point outside app.
            Serve(outside, recent)
            Serve("a.dll", recent.AddDays(1))
        End If
        Assert.True(Run(60))
        Assert.Equal(inc, File.ReadAllText(updateInc))
        Assert.False(File.Exists(Path.Combine(app, "a.dll")) OrElse File.Exists(Path.Combine(root, "x.dll")))
    End Sub

    <Theory>
    <InlineData(-13, -1)>
    <InlineData(-1, -13)>
    Public Sub ExpiryDeletesTheMainProgram(ByVal localMonths As Integer, ByVal servedMonths As Integer)
        File.WriteAllText(updateInc, Entry("a.dll", recent.AddMonths(localMonths)))
        Serve("a.dll", recent.AddMonths(servedMonths))
        ' The exit result is not checked. Either stamp lying 13 months back must remove
        ' SOLBEFEN.exe and fetch nothing.
        Run(15)
        Assert.False(File.Exists(Path.Combine(app, "SOLBEFEN.exe")))
        Assert.False(File.Exists(Path.Combine(app, "a.dll")))
    End Sub

    <Fact>
    Public Sub FailureWaitsAtTheMessageBoxAndFetchesNothing()
        ' A line with no space and no stamp is expected to stop the updater at a message box.
        ' After 15 seconds it is still running, so Run returns False.
        File.WriteAllText(updateInc, "a.dll" & vbCrLf)
        Serve("a.dll", recent)
        Assert.False(Run(15))
        Assert.False(File.Exists(Path.Combine(app, "a.dll")) OrElse File.Exists(Path.Combine(app, "started.log")))
    End Sub
End Class
