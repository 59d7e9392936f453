Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports FPSC_Windowed_Mode
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Creates the program's own form in this process, as My.MyApplication does, from a
' Files\windowed.txt written beside the test assembly. The form is never closed here: closing
' it calls Application.Exit, which Mono re-enters until the process ends.
Public Class SettingsWindowTests

    Private Shared Function Open(ByVal settings As String) As Main
        Directory.CreateDirectory(Application.StartupPath & "\Files")
        File.WriteAllText(Application.StartupPath & "\Files\windowed.txt", settings)
        Dim form As New Main()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub ShowsTheWindowThatTheSettingsFileSetsUp()
        Dim form As Main = Open("EXECUTABLE=nogame.exe" & vbCrLf & "WINDOWTITLE=My Game" & vbCrLf &
            "WINDOWWIDTH=640" & vbCrLf & "WINDOWHEIGHT=480" & vbCrLf & "WINDOWMAXIMISED=false" & vbCrLf &
            "ALLOWMINIMISE=false" & vbCrLf & "ALLOWMAXIMISE=False" & vbCrLf)
        Try
            Assert.Equal("My Game", form.Text)
            Assert.Equal(New Size(640, 480), form.Size)
            Assert.Equal(New Point((Screen.PrimaryScreen.Bounds.Width - 640) \ 2, (Screen.PrimaryScreen.Bounds.Height - 480) \ 2), form.Location)
            Assert.Equal(FormWindowState.Normal, form.WindowState)
            Assert.False(form.MinimizeBox)
            Assert.False(form.MaximizeBox)
            ' The game does not exist, and the window stays open.
            Assert.True(form.Visible)
        Finally
            form.Hide()
        End Try
    End Sub

    <Fact>
    Public Sub SkipsBadLinesAndMatchesKeysInAnyCase()
        Dim form As Main = Open("windowTitle=Lower case" & vbCrLf & "WINDOWWIDTH=wide" & vbCrLf &
            "WINDOWHEIGHT" & vbCrLf & "WINDOWMAXIMISED=false" & vbCrLf)
        Try
            Assert.Equal("Lower case", form.Text)
            Assert.Equal(New Size(800, 600), form.Size)
            Assert.Equal(FormWindowState.Normal, form.WindowState)
            Assert.True(form.MinimizeBox)
            Assert.True(form.MaximizeBox)
        Finally
            form.Hide()
        End Try
    End Sub

    <Fact>
    Public Sub UsesAnExistingImageAsTheWindowIcon()
        ' Under Mono, File.Exists finds the image in the folder, and Image.FromFile opens the
        ' backslash path literally: the image is saved under both.
        Using image As New Bitmap(16, 16)
            image.Save(Path.Combine(Application.StartupPath, "icon.png"), ImageFormat.Png)
            image.Save(Application.StartupPath & "\icon.png", ImageFormat.Png)
        End Using
        Dim shown As Main = Open("WINDOWMAXIMISED=false" & vbCrLf & "WINDOWICON=icon.png" & vbCrLf)
        Dim hidden As Main = Open("WINDOWMAXIMISED=false" & vbCrLf & "WINDOWICON=icon.png" & vbCrLf & "SHOWICON=false" & vbCrLf)
        Dim missing As Main = Open("WINDOWMAXIMISED=false" & vbCrLf & "WINDOWICON=none.png" & vbCrLf)
        Try
            Assert.True(shown.ShowIcon)
            Assert.Equal(New Size(16, 16), shown.Icon.Size)
            Assert.False(hidden.ShowIcon)
            Assert.False(missing.ShowIcon)
        Finally
            shown.Hide()
            hidden.Hide()
            missing.Hide()
        End Try
    End Sub

End Class
