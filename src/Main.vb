' Starts another program and hosts its main window inside this form. Settings are read from a
' key=value text file, the executable is started, and after a delay its main window is reparented
' into lblLoading and sent a maximize command. timWindowed repeats that embedding for a short
' period after launch. timProcess watches focus, process exit and form state changes, and can
' confine the cursor. All handlers share progProcess; ReadSettings must run before the form is
' configured because it overwrites the field defaults.
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading
Imports System.Diagnostics
Imports System.IO

Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions
Imports System.AppDomain


Public Class Main
    ''' <summary>
    ''' Win32 calls used to reparent the child window, send it a system command and move foreground
    ''' focus; their return values are ignored everywhere.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function GetParent(ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' WM_SYSCOMMAND with SC_MAXIMIZE asks the child to maximize, which after SetParent means
    ''' filling the label's client area rather than the screen.
    ''' </summary>
    Const WM_SYSCOMMAND = &H112
    Const SC_MAXIMIZE = &HF030

    ''' <summary>
    ''' Nothing until Main_Load starts it, so every handler that touches it wraps the call in Try
    ''' and swallows the error.
    ''' </summary>
    Private progProcess As Process
    Private mAttempts As Integer = 1
    ''' <summary>
    ''' Time of the first embed in Main_Load; timWindowed stops re-embedding once more than twice
    ''' EmbedDelay has passed since it.
    ''' </summary>
    Private mTimer As Date
    ''' <summary>
    ''' Last WindowState seen by timProcess; -1 matches no FormWindowState, so the first tick always
    ''' re-embeds.
    ''' </summary>
    Private lSize As Integer = -1

    ''' <summary>
    ''' Path relative to the startup folder; a value starting with "files\" also gets a copy with
    ''' that prefix stripped, created at load and deleted at close.
    ''' </summary>
    Private strExecutable As String = ""
    Private strLoading As String = "Loading game, please wait..."
    Private strClosing As String = "Closing game, please wait..."
    Private strPlaying As String = "Playing game..."
    Private WindowWidth As Integer = 800
    Private WindowHeight As Integer = 600
    ''' <summary>
    ''' Flags are kept as strings: only "true" (any case) maximizes, while for AllowMinimise and
    ''' AllowMaximise only "false" disables the box.
    ''' </summary>
    Private WindowMaximised As String = "True"
    Private WindowTitle As String = "FPSC X9 - Windowed Mode by allevik"
    Private AllowMinimise As String = "True"
    Private AllowMaximise As String = "True"
    ''' <summary>
    ''' Milliseconds waited after WaitForInputIdle before the window handle is used.
    ''' </summary>
    Private EmbedDelay As Integer = 300
    Private strIcon As String = "cog.png"
    Private ShowWIcon As String = "True"
    Private strTrapMouse As String = "False"

    ''' <summary>
    ''' Each line is split on "=" and the key is uppercased, so "windowwidth=1024" sets WindowWidth
    ''' to 1024; only element 1 is used, so a value containing "=" is cut at it, and unknown keys
    ''' are ignored.
    ''' </summary>
    Public Sub ReadSettings()
        ' Read settings from settings file
        Dim strTemp As String
        Dim strArray() As String
        Dim chrSplit() As Char
        Dim strCommand As String

        Dim mFileRead As System.IO.StreamReader
        ' A missing file throws here; the exception reaches Main_Load's outer Catch and its
        ' message is shown in the label.
        mFileRead = New System.IO.StreamReader(Application.StartupPath & "\Files\windowed.txt")

        ' Do…Loop Until runs the body once even for an empty file; ReadLine then returns Nothing,
        ' Split throws, and the Catch skips it.
        Do
            strTemp = mFileRead.ReadLine()
            Try
                chrSplit = New Char() {"="c}
                strArray = strTemp.Split(chrSplit)
                strCommand = strArray(0).ToUpper

                If strCommand = "EXECUTABLE" Then strExecutable = strArray(1)
                If strCommand = "LOADINGTEXT" Then strLoading = strArray(1)
                If strCommand = "PLAYINGTEXT" Then strPlaying = strArray(1)
                If strCommand = "CLOSINGTEXT" Then strClosing = strArray(1)
                ' A non-numeric value makes CInt throw; the Catch drops that line and the default
                ' stays.
                If strCommand = "WINDOWWIDTH" Then WindowWidth = CInt(strArray(1))
                If strCommand = "WINDOWHEIGHT" Then WindowHeight = CInt(strArray(1))
                If strCommand = "WINDOWMAXIMISED" Then WindowMaximised = strArray(1)
                If strCommand = "WINDOWTITLE" Then WindowTitle = strArray(1)
                If strCommand = "ALLOWMINIMISE" Then AllowMinimise = strArray(1)
                If strCommand = "ALLOWMAXIMISE" Then AllowMaximise = strArray(1)
                If strCommand = "EMBEDDELAY" Then EmbedDelay = strArray(1)
                If strCommand = "WINDOWICON" Then strIcon = strArray(1)
                If strCommand = "SHOWICON" Then ShowWIcon = strArray(1)
                If strCommand = "TRAPMOUSE" Then strTrapMouse = strArray(1)
            Catch
            End Try
        Loop Until mFileRead.Peek = -1 'Loop until end of file.
        mFileRead.Close() 'Close the filestream.
    End Sub

    ''' <summary>
    ''' Kills the child so it does not outlive the host; Kill throws if the process never started or
    ''' already exited, which is ignored.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' If form is closing
        lblLoading.Text = strClosing
        ' Lets the label repaint with the closing text before the blocking Kill.
        Application.DoEvents()

        Try
            ' If process is alive, kill
            progProcess.Kill()
        Catch
        End Try

        Try
            'Delete temporary file
            If strExecutable.ToLower.StartsWith("files\") = True Then File.Delete(Application.StartupPath & "\" & strExecutable.Substring(6, strExecutable.Length - 6))
        Catch
        End Try

        Application.Exit()
    End Sub

    ''' <summary>
    ''' Saves the HICON to a fixed temp .ico file and reloads it, so the returned Icon does not
    ''' depend on the handle destroyed here; each call overwrites that file.
    ''' </summary>
    Public Function ConvertToIcon(ByVal imgPic As System.Drawing.Image) As System.Drawing.Icon
        ' Returns an icon from an image
        Dim bmpPic As Bitmap = CType(imgPic.Clone, Bitmap)
        Dim fsStream As FileStream = New FileStream(My.Computer.FileSystem.SpecialDirectories.Temp & "\fpscgameico.ico", FileMode.Create)
        Dim hIcon As IntPtr = bmpPic.GetHicon
        Dim icnPic As System.Drawing.Icon
        icnPic = System.Drawing.Icon.FromHandle(hIcon)
        icnPic.Save(fsStream)
        fsStream.Flush()
        icnPic.Dispose()
        DestroyIcon(hIcon)
        bmpPic.Dispose()
        fsStream.Close()
        fsStream = Nothing
        Return New Icon(My.Computer.FileSystem.SpecialDirectories.Temp & "\fpscgameico.ico")
    End Function

    Private Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Form load
        Dim tmpTime As Date
        Dim tmpTimeSpan As TimeSpan

        Try
            Call ReadSettings()

            'Set form title and size, center form
            Me.Text = WindowTitle
            Me.Width = WindowWidth
            Me.Height = WindowHeight
            ' Centers on the primary screen, e.g. a 1920-wide screen and 800-wide form give Left =
            ' 960 - 400 = 560.
            Me.Left = Screen.PrimaryScreen.Bounds.Width / 2 - Me.Width / 2
            Me.Top = Screen.PrimaryScreen.Bounds.Height / 2 - Me.Height / 2

            If WindowMaximised.ToLower = "true" Then
                Me.WindowState = FormWindowState.Maximized
            Else
                Me.WindowState = FormWindowState.Normal
            End If

            If AllowMinimise.ToLower = "false" Then
                Me.MinimizeBox = False
            Else
                Me.MinimizeBox = True
            End If

            If AllowMaximise.ToLower = "false" Then
                Me.MaximizeBox = False
            Else
                Me.MaximizeBox = True
            End If

            ' The icon is only touched if the file exists; a load or conversion failure leaves the
            ' default icon.
            If System.IO.File.Exists(Application.StartupPath & "\" & strIcon) = True Then
                If ShowWIcon.ToLower = "false" Then
                    Me.ShowIcon = False
                Else
                    Try
                        Using imgIcon As Image = Image.FromFile(Application.StartupPath & "\" & strIcon)
                            Me.Icon = ConvertToIcon(imgIcon)
                        End Using
                        Me.ShowIcon = True
                    Catch
                    End Try
                End If
            End If

            lblLoading.Text = strLoading
            Call Application.DoEvents()

            Try

                ' Copies with overwrite, so a leftover copy from an earlier run is replaced.
                If strExecutable.ToLower.StartsWith("files\") = True Then File.Copy(Application.StartupPath & "\" & strExecutable, Application.StartupPath & "\" & strExecutable.Substring(6, strExecutable.Length - 6), True)

                ' Setup process
                progProcess = New Process()
                progProcess.StartInfo.FileName = Application.StartupPath & "\" & strExecutable
                progProcess.StartInfo.WorkingDirectory = Application.StartupPath & "\"

                ' Start process
                progProcess.Start()

                ' Wait for process to load
                progProcess.WaitForInputIdle()

                ' Busy-waits on the UI thread for EmbedDelay, e.g. 300 spins about 300 ms so the
                ' child can create its main window before its handle is read.
                tmpTime = Now
                While True
                    tmpTimeSpan = Now.Subtract(tmpTime)
                    If tmpTimeSpan.TotalMilliseconds >= EmbedDelay Then Exit While
                End While

                mTimer = Now

                ' The label becomes the child's parent, so the game draws inside the label's area.
                SetParent(progProcess.MainWindowHandle, lblLoading.Handle)
                SendMessage(progProcess.MainWindowHandle, WM_SYSCOMMAND, SC_MAXIMIZE, 0)
                Application.DoEvents()

                ' Starts the repeated re-embedding that covers windows the child recreates or
                ' resizes just after start-up.
                timWindowed.Enabled = True

                lblLoading.Text = strPlaying
                Application.DoEvents()
            Catch ex As Exception
                lblLoading.Text = ex.Message
            End Try

        Catch ex As Exception
            lblLoading.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Four independent Try blocks, so a failure in one check does not skip the others.
    ''' </summary>
    Private Sub timProcess_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timProcess.Tick
        Me.Focus()

        'Detect if application regains focus
        Try
            ' StartTime throws if the process never started, which the Catch treats as nothing to
            ' do.
            If progProcess.StartTime > Date.MinValue And progProcess.HasExited = False Then 'Not closed
                Dim handle As IntPtr = GetForegroundWindow()
                ' If the child is foreground while this form is minimized, the form is restored
                ' and focus is returned to the child.
                If handle = progProcess.MainWindowHandle Then
                    If Me.WindowState = FormWindowState.Minimized Then
                        Me.WindowState = FormWindowState.Normal
                        Call SetFocus()
                    End If
                End If
            End If
        Catch
        End Try

        'Detect if application closes
        Try
            ' When the child exits the whole application exits with it.
            If progProcess.StartTime > Date.MinValue And progProcess.HasExited = True Then 'Process is closed
                lblLoading.Text = strClosing
                Application.DoEvents()
                Application.Exit()
            End If
        Catch
        End Try

        Try
            ' Any switch between minimized, normal and maximized re-parents and re-maximizes the
            ' child so it matches the label's new size.
            If lSize <> Me.WindowState Then 'If state has changed
                Try
                    SetParent(progProcess.MainWindowHandle, lblLoading.Handle)
                    SendMessage(progProcess.MainWindowHandle, WM_SYSCOMMAND, SC_MAXIMIZE, 0)
                    SetFocus()
                Catch
                End Try
                lSize = Me.WindowState
            End If
        Catch
        End Try

        Try
            If strTrapMouse.ToLower = "true" Then
                If Me.WindowState = FormWindowState.Normal Or Me.WindowState = FormWindowState.Maximized Then

                    Dim handle As IntPtr = GetForegroundWindow()
                    If handle = progProcess.MainWindowHandle Then
                        ' Clamps the cursor to one pixel inside the form's screen bounds, e.g.
                        ' Left 100 and cursor X 90 moves it to 101; this only happens while the
                        ' child is foreground.
                        If Cursor.Position.X < Me.Left + 1 Then
                            Cursor.Position = New Point(Me.Left + 1, Cursor.Position.Y)
                        End If

                        If Cursor.Position.Y < Me.Top + 1 Then
                            Cursor.Position = New Point(Cursor.Position.X, Me.Top + 1)
                        End If

                        If Cursor.Position.X > Me.Right - 1 Then
                            Cursor.Position = New Point(Me.Right - 1, Cursor.Position.Y)
                        End If

                        If Cursor.Position.Y > Me.Bottom - 1 Then
                            Cursor.Position = New Point(Cursor.Position.X, Me.Bottom - 1)
                        End If
                    End If

                End If
            End If
        Catch
        End Try

    End Sub

    Private Sub timWindowed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timWindowed.Tick
        ' Timer
        Try
            ' With EmbedDelay 300, re-embedding repeats on each tick for 600 ms after mTimer, then
            ' the timer stops and focus is handed to the child once.
            If Now.Subtract(mTimer).TotalMilliseconds > EmbedDelay * 2 Then
                timWindowed.Enabled = False
                SetFocus()
            Else

                SetParent(progProcess.MainWindowHandle, lblLoading.Handle)
                SendMessage(progProcess.MainWindowHandle, WM_SYSCOMMAND, SC_MAXIMIZE, 0)
                Call Application.DoEvents()
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' After a drag-resize, the child is re-maximized to the label's new size and refocused.
    ''' </summary>
    Private Sub Main_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Try
            SetParent(progProcess.MainWindowHandle, lblLoading.Handle)
            SendMessage(progProcess.MainWindowHandle, WM_SYSCOMMAND, SC_MAXIMIZE, 0)
            SetFocus()
        Catch
        End Try
    End Sub

    Public Sub SetFocus()
        Try
            ' TopMost is set briefly to lift the form forward, then focus moves to the label and
            ' then to the child, so the child ends with input focus; TopMost is cleared so the
            ' form does not stay above other windows.
            Me.TopMost = True
            SetForegroundWindow(lblLoading.Handle)
            SetForegroundWindow(progProcess.MainWindowHandle)
            Me.TopMost = False
        Catch
        End Try
    End Sub


End Class
