Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Xunit

' Runs the built program as its own process under Mono, in a game folder laid out as the
' README's start command does, and looks at it from outside through the X display.
Public Class GameTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "game" & Guid.NewGuid().ToString("N"))
    Private program As Process

    Private Shared Function Shell(ByVal command As String) As String
        ' Each single quote becomes '\'' so the whole command stays one quoted sh argument; for
        ' example it's turns into 'it'\''s'.
        Dim info As New ProcessStartInfo("/bin/sh", "-c '" & command.Replace("'", "'\''") & "'")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using run As Process = Process.Start(info)
            Dim output As String = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Checks the condition before each 100 ms sleep and returns False once 20 seconds have passed
    ''' without it holding.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(20)
        Do Until condition()
            If Now > limit Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Private Shared Function WindowNamed(ByVal name As String) As String
        ' The ^ and $ anchors make xdotool match the whole title, and head -1 keeps the first id;
        ' the result is empty when no window matches.
        Return Shell("xdotool search --name '^" & name & "$' | head -1")
    End Function

    ' Starts the program from another folder, with its settings and the stand-ins beside it,
    ' and waits for the playing text.
    Private Sub Start(ByVal settings As String, Optional ByVal gameFolder As String = "")
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(folder, "Files"))
        File.Copy(Path.Combine(built, "FPSCWindowedMode.exe"), Path.Combine(folder, "FPSCWindowedMode.exe"))
        File.Copy(Path.Combine(built, "libuser32.so"), Path.Combine(folder, "libuser32.so"))
        ' With the default empty gameFolder, Path.Combine puts game.exe straight into the folder;
        ' "Files" puts it beside windowed.txt.
        File.Copy(Path.Combine(built, "game.exe"), Path.Combine(folder, gameFolder, "game.exe"))
        ' The title is the unique folder name, so WindowNamed finds this run's window and no
        ' other.
        File.WriteAllText(Path.Combine(folder, "Files", "windowed.txt"), "WINDOWTITLE=" & Path.GetFileName(folder) & vbCrLf & settings)
        ' Makes a link whose name is the folder path with a trailing backslash, pointing at the
        ' folder, so a path built with a literal backslash still reaches it.
        Shell("ln -s '" & Path.GetFileName(folder) & "' '" & folder & "\'")
        Dim info As New ProcessStartInfo("mono", "'" & Path.Combine(folder, "FPSCWindowedMode.exe") & "'")
        info.UseShellExecute = False
        ' Lets Mono resolve the Windows-style backslash paths that the settings and program use.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Mono ends the program with a stack overflow on closing (see the README): no crash files.
        info.EnvironmentVariables("MONO_CRASH_NOFILE") = "1"
        program = Process.Start(info)
        Assert.True(WaitFor(Function() WindowNamed("Playing game...") <> ""), "no playing text")
    End Sub

    ' Polls from its own process for a window named name, which may be shown only briefly.
    Private Shared Function WatchForWindow(ByVal name As String) As Process
        ' The empty loop polls without pause so a short-lived title is still caught; timeout ends
        ' it after 20 seconds with a nonzero exit code, so ExitCode 0 means the window was seen.
        Return Process.Start("timeout", "20 sh -c 'until xdotool search --name ""^" & name & "$""; do :; done'")
    End Function

    Private Function GameWindow() As String
        Return WindowNamed("Game in " & folder)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If program IsNot Nothing Then
            ' Ends the program's child processes first, such as the game, and then the program
            ' itself.
            Shell("pkill -P " & program.Id)
            If Not program.HasExited Then program.Kill()
            program.WaitForExit()
        End If
        ' Removes both the folder and the backslash-named link made in Start.
        Shell("rm -rf '" & folder & "' '" & folder & "\'")
    End Sub

    <Fact>
    Public Sub StartsTheGameInTheProgramsFolder()
        ' The watcher starts before Start, since the loading text may already be gone when Start
        ' returns.
        Dim watch As Process = WatchForWindow("Loading " & Path.GetFileName(folder))
        Start("EXECUTABLE=Files\game.exe" & vbCrLf & "LOADINGTEXT=Loading " & Path.GetFileName(folder) & vbCrLf & "EMBEDDELAY=2000" & vbCrLf, "Files")
        watch.WaitForExit()
        Assert.True(watch.ExitCode = 0, "no loading text")
        ' The game's window is titled with its working directory.
        Assert.True(WaitFor(Function() GameWindow() <> ""), "no game window")
        ' game.exe was copied only into Files, so this shows a copy placed beside the program.
        Assert.True(File.Exists(Path.Combine(folder, "game.exe")))
    End Sub

    <Fact>
    Public Sub TrapsTheMouseOnlyWhenAsked()
        ' The x of a centred 640-pixel window; on a 1920-wide display that is 640, so a trapped
        ' pointer moved to 5 ends at X=641.
        Dim left As Integer = (CInt(Shell("xdotool getdisplaygeometry").Split(" "c)(0)) - 640) \ 2
        Start("EXECUTABLE=game.exe" & vbCrLf & "WINDOWMAXIMISED=false" & vbCrLf & "WINDOWWIDTH=640" & vbCrLf & "TRAPMOUSE=true" & vbCrLf)
        Shell("xdotool mousemove 5 5")
        Assert.True(WaitFor(Function() Shell("xdotool getmouselocation --shell | head -1") = "X=" & (left + 1)))

        ' Ends the first run and deletes the folder so the second Start can lay it out again under
        ' the same name.
        Dispose()
        Start("EXECUTABLE=game.exe" & vbCrLf & "WINDOWMAXIMISED=false" & vbCrLf & "WINDOWWIDTH=640" & vbCrLf)
        Shell("xdotool mousemove 5 5")
        ' A free pointer stays where it was put, so the test waits a fixed second instead of
        ' polling for a change.
        Thread.Sleep(1000)
        Assert.Equal("X=5", Shell("xdotool getmouselocation --shell | head -1"))
    End Sub

    <Fact>
    Public Sub RestoresTheMinimisedWindowWhileTheGameHasFocus()
        Start("EXECUTABLE=game.exe" & vbCrLf & "WINDOWMAXIMISED=false" & vbCrLf)
        Dim window As String = WindowNamed(Path.GetFileName(folder))
        Shell("xdotool windowminimize " & window)
        Thread.Sleep(1000)
        ' xwininfo reports IsViewable only once the window is mapped again after minimising.
        Assert.Contains("IsViewable", Shell("xwininfo -id " & window))
    End Sub

    <Fact>
    Public Sub EndsWhenTheGameEnds()
        Start("EXECUTABLE=Files\game.exe" & vbCrLf, "Files")
        Assert.True(WaitFor(Function() GameWindow() <> ""), "no game window")
        ' -F matches the exact title, so only the game's window is closed.
        Shell("wmctrl -F -c 'Game in " & folder & "'")
        Assert.True(program.WaitForExit(20000))
        ' The copy placed beside the program is removed once the game has ended.
        Assert.False(File.Exists(Path.Combine(folder, "game.exe")))
    End Sub

    <Fact>
    Public Sub KillsTheGameWhenTheWindowIsClosed()
        Start("EXECUTABLE=Files\game.exe" & vbCrLf & "CLOSINGTEXT=Saving nothing" & vbCrLf, "Files")
        Assert.True(WaitFor(Function() GameWindow() <> ""), "no game window")
        Dim watch As Process = WatchForWindow("Saving nothing")
        ' This closes the program's own window, titled with the folder name, not the game's.
        Shell("wmctrl -F -c '" & Path.GetFileName(folder) & "'")
        watch.WaitForExit()
        Assert.True(watch.ExitCode = 0, "no closing text")
        Assert.True(program.WaitForExit(20000))
        Assert.True(WaitFor(Function() GameWindow() = ""), "the game still runs")
        Assert.False(File.Exists(Path.Combine(folder, "game.exe")))
    End Sub

End Class
