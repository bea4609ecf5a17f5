Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Runs the built updater as Sub Main starts it, from a copy of its output folder, under Mono,
' against the update server's stand-in reached through http_proxy.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' The test's own output folder, which must hold the built AutoUpdateQLHH.exe and
    ''' UpdateServer.exe with their libraries; the constructor copies each of its files into App,
    ''' and StartServer runs the server from here.
    ''' </summary>
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A new folder name per test class instance, so runs never share files; Dispose deletes the
    ''' whole tree, server updates included.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "updater-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly App As String = Path.Combine(Work, "app")
    ''' <summary>
    ''' Passed to the updater as TEMP, so its temporary files land here, where the first test checks
    ''' that none are left.
    ''' </summary>
    Private ReadOnly TempDir As String = Path.Combine(Work, "temp")

    Public Sub New()
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(TempDir)
        For Each f As String In Directory.GetFiles(Bin)
            File.Copy(f, Path.Combine(App, Path.GetFileName(f)))
        Next
        ' The main program's stand-in: it records each start.
        File.WriteAllText(Path.Combine(App, "QLHANGHOA.exe"), "#!/bin/sh" & vbLf & "echo ran >> ""$(dirname ""$0"")/ran.txt""" & vbLf)
        ' The script only runs when started as a program if it is executable. Waiting for chmod to
        ' end makes sure that bit is set before any updater can start it. Each start appends one
        ' line to ran.txt, which WaitForStarts counts.
        Process.Start("chmod", "+x """ & Path.Combine(App, "QLHANGHOA.exe") & """").WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive, so the folder goes even when a test failed partway.
        Directory.Delete(Work, True)
    End Sub

    <Fact>
    Public Sub UpdatesBothPartsThenFindsNothingNew()
        Dim updates As String = Path.Combine(Work, "updates")
        Directory.CreateDirectory(Path.Combine(updates, "GeneralUpdate", "sub"))
        Directory.CreateDirectory(Path.Combine(updates, "AgentUpdate"))
        File.WriteAllText(Path.Combine(updates, "GeneralUpdate", "main.txt"), "general")
        File.WriteAllText(Path.Combine(updates, "GeneralUpdate", "sub", "part.txt"), "part")
        File.WriteAllText(Path.Combine(updates, "AgentUpdate", "agent.txt"), "agent")
        File.WriteAllText(Path.Combine(App, "readonly.txt"), "old")
        File.SetAttributes(Path.Combine(App, "readonly.txt"), FileAttributes.ReadOnly)
        ' Copying sleep under the name QLHANGHOA gives a running process with that name, kept
        ' alive for 600 seconds; the updater must end it within the 10 seconds allowed below.
        File.Copy("/bin/sleep", Path.Combine(Work, "QLHANGHOA"))
        Dim running As Process = Process.Start(Path.Combine(Work, "QLHANGHOA"), "600")

        Dim port As Integer = FreePort()
        Dim log As New List(Of String)
        ' StartServer returns only after the server's first output line, so the updater never
        ' finds the port closed.
        Dim server As Process = StartServer(port, updates, log)
        Try
            RunUpdater(port)
            Assert.True(running.WaitForExit(10000), "the running main program was not closed")
            Assert.Equal("general", File.ReadAllText(Path.Combine(App, "main.txt")))
            Assert.Equal("part", File.ReadAllText(Path.Combine(App, "sub", "part.txt")))
            Assert.Equal("agent", File.ReadAllText(Path.Combine(App, "agent.txt")))
            ' readonly.txt is in no update, yet the updater must leave it writable.
            Assert.False(New FileInfo(Path.Combine(App, "readonly.txt")).IsReadOnly)
            Assert.Empty(Directory.GetFileSystemEntries(TempDir))
            WaitForStarts(1)

            ' The server logs one "Download " line per zip served, so two means each update type
            ' was fetched once.
            Dim downloads As Integer = CountDownloads(log)
            Assert.Equal(2, downloads)
            ' The server keeps, per client ID and update type, the folder state that was
            ' downloaded. The folders are unchanged, so this second run must download nothing. The
            ' last line is the CheckUpdatev2 answer, and the main program is still started a
            ' second time.
            RunUpdater(port)
            WaitForStarts(2)
            Assert.Equal(downloads, CountDownloads(log))
            ' The log is filled on the server's output thread, so reads take the same lock.
            SyncLock log
                Assert.EndsWith(": UpToDate-UpToDate", log.Last())
            End SyncLock
        Finally
            ' Runs even when an assert failed, so no sleep or server process outlives the test.
            If Not running.HasExited Then running.Kill()
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub GoesOnCopyingPastAFileInUseAndTellsOfIt()
        Dim updates As String = Path.Combine(Work, "updates")
        Directory.CreateDirectory(Path.Combine(updates, "GeneralUpdate", "sub"))
        File.WriteAllText(Path.Combine(updates, "GeneralUpdate", "sub", "part.txt"), "part")
        File.WriteAllText(Path.Combine(updates, "GeneralUpdate", "helper"), "new helper")
        ' A program of the folder that is running: Linux refuses to write over it, as Windows refuses a locked file.
        File.Copy("/bin/sleep", Path.Combine(App, "helper"))
        ' helper runs from App, so the update's helper cannot replace it, while sub/part.txt can
        ' still be written.
        Dim helper As Process = Process.Start(Path.Combine(App, "helper"), "600")

        Dim port As Integer = FreePort()
        Dim server As Process = StartServer(port, updates, New List(Of String))
        Try
            ' A message box, a shown window without a title beside the root window, tells of the failure: close it.
            Dim updater As Process = StartUpdater(port)
            Dim told As Boolean = False
            ' At 500 ms per turn this polls for about two minutes, leaving early once the updater
            ' exits.
            For i As Integer = 1 To 240
                If updater.HasExited Then Exit For
                Dim xdotool As New ProcessStartInfo("xdotool", "search --onlyvisible --maxdepth 1 --name ^$")
                xdotool.UseShellExecute = False
                xdotool.RedirectStandardOutput = True
                Dim windows() As String = Process.Start(xdotool).StandardOutput.ReadToEnd().Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                ' The root window always matches the empty-title search, so a second match is
                ' taken as the message box. The newest, last, one gets Return to close it and let
                ' the updater go on.
                If windows.Length > 1 Then
                    told = True
                    Process.Start("xdotool", "key --window " & windows.Last() & " Return").WaitForExit()
                End If
                Thread.Sleep(500)
            Next
            Assert.True(updater.HasExited, "the updater did not end")
            Assert.True(told, "no message told of the file that could not be replaced")
            ' part.txt still arrived, so copying went on past the failed file.
            Assert.Equal("part", File.ReadAllText(Path.Combine(App, "sub", "part.txt")))
            WaitForStarts(1)
        Finally
            helper.Kill()
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub StartsTheMainProgramWhenTheServiceIsUnreachable()
        ' Nothing listens on a fresh free port, so every request through the proxy fails; the main
        ' program must start anyway.
        RunUpdater(FreePort())
        WaitForStarts(1)
    End Sub

    Private Sub RunUpdater(ByVal port As Integer)
        Dim updater As Process = StartUpdater(port)
        ' A two-minute limit; an updater stuck on a dialog fails here instead of hanging the test.
        Assert.True(updater.WaitForExit(120000), "the updater did not end")
    End Sub

    Private Function StartUpdater(ByVal port As Integer) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(App, "AutoUpdateQLHH.exe") & """")
        info.UseShellExecute = False
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths (backslashes, any letter case).
        ' http_proxy sends the updater's web service calls and downloads to the server on this
        ' port.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("TEMP") = TempDir
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        Return Process.Start(info)
    End Function

    Private Function StartServer(ByVal port As Integer, ByVal updates As String, ByVal log As List(Of String)) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "UpdateServer.exe") & """ " & port & " """ & updates & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim server As Process = Process.Start(info)
        ' Handlers run on another thread; Nothing marks the end of the output and is not logged.
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  If e.Data IsNot Nothing Then SyncLock log : log.Add(e.Data) : End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        ' Up to 100 tries of 100 ms: about 10 seconds for the server's startup line.
        For i As Integer = 1 To 100
            If log.Count > 0 Then Return server
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("the update server did not start")
    End Function

    Private Function CountDownloads(ByVal log As List(Of String)) As Integer
        SyncLock log
            Return log.Where(Function(line) line.StartsWith("Download ")).Count()
        End SyncLock
    End Function

    ' The main program's stand-in runs on its own after the updater ends: wait for its mark.
    Private Sub WaitForStarts(ByVal count As Integer)
        Dim ran As String = Path.Combine(App, "ran.txt")
        ' The script is started after the updater ends and may lag, so this polls up to about 10
        ' seconds for count lines.
        For i As Integer = 1 To 100
            If File.Exists(ran) AndAlso File.ReadAllLines(ran).Length >= count Then Return
            Thread.Sleep(100)
        Next
        Assert.True(False, "QLHANGHOA.exe was not started " & count & " time(s)")
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system pick a free port. Stopping the listener releases it for the
        ' server, or leaves it unanswered in the unreachable test.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Class
