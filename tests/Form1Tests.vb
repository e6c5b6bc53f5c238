''' <summary>
''' Drives the program's own Form1, started by its own Main on a thread of its own, on the X
''' display that the tests run under. Form1 is never closed here: its Closing handler runs End.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Created once, when the class is first used, so every test drives the same Form1 and the same
    ''' marker; the tests rely on one another leaving the form usable.
    ''' </summary>
    Shared ReadOnly Window As Form = Start()

    Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Declare Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As Long
    Declare Function XSendEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As Long, ByVal propagate As Boolean, ByVal mask As Long, ByVal e As Long()) As Integer
    Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Declare Function GetGuiResources Lib "user32.dll" (ByVal process As IntPtr, ByVal flags As Integer) As Integer

    ''' <summary>
    ''' Starts the program and puts a red marker at 100,20 (50 by 30) for the captures to find.
    ''' </summary>
    Shared Function Start() As Form
        ' The thread is a background thread so that Form1's message loop cannot keep the test
        ' process alive after the tests finish.
        Dim main As New Thread(AddressOf Form1.Main)
        main.IsBackground = True
        main.Start()
        ' Polls every 100 ms until Main has shown a visible form. There is no timeout, so a Main
        ' that never shows one hangs the class.
        Do Until Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).Visible
            Thread.Sleep(100)
        Loop
        Dim form = Application.OpenForms(0)
        ' The marker is created inside Invoke so that it belongs to Form1's UI thread and is
        ' pumped by Form1's message loop.
        form.Invoke(New MethodInvoker(Sub()
                                          Dim marker As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .BackColor = Color.Red}
                                          marker.Show()
                                          marker.Bounds = New Rectangle(100, 20, 50, 30)
                                      End Sub))
        ' Gives the marker time to be painted before any capture can be taken.
        Thread.Sleep(500)
        Return form
    End Function

    Shared Sub OnUi(ByVal action As MethodInvoker)
        Window.Invoke(action)
    End Sub

    ''' <summary>
    ''' Raises one of a control's own events, so that Form1's Handles clauses run.
    ''' </summary>
    Shared Sub Raise(ByVal target As Control, ByVal name As String, ByVal e As EventArgs)
        ' GetMethod returns Nothing when the name matches no protected instance method, so a
        ' misspelt name fails with a NullReferenceException.
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {e})
    End Sub

    Shared Function Xdotool(ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using run = Process.Start(info)
            ' Fails the test when xdotool takes more than 15 seconds. Otherwise it returns
            ' everything xdotool printed.
            Assert.True(run.WaitForExit(15000), "xdotool " & arguments)
            Return run.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Clicks one of Form1's buttons, with the small window moved clear of the marker first and
    ''' the move given time to reach the display.
    ''' </summary>
    Shared Function Click(ByVal button As String) As IAsyncResult
        OnUi(Sub() Window.Location = New Point(500, 500))
        Thread.Sleep(500)
        ' BeginInvoke is used because the click opens a modal save dialog; a blocking Invoke would
        ' leave the test thread unable to answer it.
        Return Window.BeginInvoke(New MethodInvoker(AddressOf CType(Window.Controls(button), Button).PerformClick))
    End Function

    Shared Function Drag(ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer) As IAsyncResult
        Dim box = Window.Controls("PictureBox1")
        OnUi(Sub()
                 Raise(box, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, fromX, fromY, 0))
                 Raise(box, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, toX, toY, 0))
             End Sub)
        ' Down and move are raised synchronously. Up is queued, because it may open the save
        ' dialog, and the caller must answer the dialog or wait on the returned result.
        Return Window.BeginInvoke(New MethodInvoker(Sub() Raise(box, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, toX, toY, 0))))
    End Function

    ''' <summary>
    ''' Types the file name into the save dialog and presses the key, as a user does, then waits
    ''' for the handler that showed the dialog to finish.
    ''' </summary>
    Shared Sub Answer(ByVal pending As IAsyncResult, ByVal file As String, ByVal key As String)
        ' --sync blocks until a visible window whose name is exactly "Save As" exists, so typing
        ' cannot start before the dialog is up.
        Xdotool("search --sync --onlyvisible --name ""^Save As$"" windowfocus --sync type " & file)
        Xdotool("key " & key)
        ' Rethrows any exception from the click or drag handler on the test thread.
        Window.EndInvoke(pending)
    End Sub

    Shared Function NewFile() As String
        ' A GUID name avoids collisions between runs; the .jpg extension is what the save dialog
        ' receives.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".jpg")
    End Function

    Shared Function IsRed(ByVal pixel As Color) As Boolean
        ' Loose thresholds accept shades near pure red, since the captures are saved as JPEG,
        ' which does not keep exact colours.
        Return pixel.R > 200 AndAlso pixel.G < 60 AndAlso pixel.B < 60
    End Function

    <Fact>
    Sub StartOpensTheWindow()
        Assert.IsType(Of Form1)(Window)
        Assert.Equal("Take Screenshot", Window.Text)
        Assert.Equal("Click to choose area of screen and save", Window.Controls("Button1").Text)
        Assert.Equal("Click to save entire screen", Window.Controls("Button2").Text)
        Assert.Equal("Website", Window.Controls("LinkLabel1").Text)
    End Sub

    <Fact>
    Sub EntireScreenIsSaved()
        Dim file = NewFile()
        ' Flag 0 asks for GDI objects. An equal count afterwards shows the capture left no GDI
        ' objects behind.
        Dim gdiObjects = GetGuiResources(Process.GetCurrentProcess().Handle, 0)
        Answer(Click("Button2"), file, "Return")
        Assert.Equal(gdiObjects, GetGuiResources(Process.GetCurrentProcess().Handle, 0))
        Using saved As New Bitmap(file)
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, saved.Size)
            ' (125,35) lies inside the marker, which spans x 100–149 and y 20–49. (95,35) is five
            ' pixels left of it.
            Assert.True(IsRed(saved.GetPixel(125, 35)))
            Assert.False(IsRed(saved.GetPixel(95, 35)))
        End Using
    End Sub

    <Fact>
    Sub CancelSavesNothing()
        Dim file = NewFile()
        Answer(Click("Button2"), file, "Escape")
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Sub DraggedAreaIsSavedInEitherDirection()
        ' The second rectangle has Right = 90 and Bottom = 10, so it is dragged from (160,60) up
        ' and left to (90,10). Both drags cover the same 70 by 50 area.
        For Each area In {New Rectangle(90, 10, 70, 50), New Rectangle(160, 60, -70, -50)}
            Dim file = NewFile()
            Click("Button1")
            Dim pending = Drag(area.X, area.Y, area.Right, area.Bottom)
            ' Checked while the mouse-up is still pending, that is, while the area is being
            ' chosen.
            Assert.Equal(FormBorderStyle.None, Window.FormBorderStyle)
            Answer(pending, file, "Return")
            Using saved As New Bitmap(file)
                Assert.Equal(New Size(70, 50), saved.Size)
                ' Saved pixel (35,25) is screen point 90+35, 10+25 = (125,35) inside the marker.
                ' (5,25) is screen point (95,35) outside it.
                Assert.True(IsRed(saved.GetPixel(35, 25)))
                Assert.False(IsRed(saved.GetPixel(5, 25)))
            End Using
            Assert.Equal(FormBorderStyle.FixedDialog, Window.FormBorderStyle)
        Next
    End Sub

    <Fact>
    Sub DragUnderFivePixelsSavesNothing()
        Click("Button1")
        ' The drag is only 3 pixels wide. No dialog should open, so the queued mouse-up must
        ' finish within 5 seconds on its own.
        Assert.True(Drag(100, 20, 103, 40).AsyncWaitHandle.WaitOne(5000))
        Assert.Equal(FormBorderStyle.FixedDialog, Window.FormBorderStyle)
        Assert.Equal(1, Window.Controls("PictureBox1").Width)
    End Sub

    <Fact>
    Sub WebsiteLinkHandsTheAddressToExplorer()
        Dim log = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("EXPLORER_LOG", log)
        Dim link = CType(Window.Controls("LinkLabel1"), LinkLabel)
        OnUi(Sub() Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0))))
        ' Polls for up to 50 × 100 ms, about 5 seconds, for the log file to gain content.
        For wait = 1 To 50
            If New FileInfo(log).Length > 0 Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Equal("http://www.vendor.example", File.ReadAllText(log).Trim())
    End Sub

    <Fact>
    Sub ClickOnWindowShowsControlBoxAndSingleBorder()
        OnUi(Sub()
                 ' Cleared first so that the assertion below shows the Click handler turned it
                 ' back on.
                 Window.ControlBox = False
                 Raise(Window, "OnClick", EventArgs.Empty)
             End Sub)
        Assert.True(Window.ControlBox)
        Assert.Equal(FormBorderStyle.FixedSingle, Window.FormBorderStyle)
    End Sub

    ''' <summary>
    ''' End ends the process it runs in, so the program runs as its own process here and is asked
    ''' to close by WM_DELETE_WINDOW, as a window manager's close button does.
    ''' </summary>
    <Fact>
    Sub ClosingTheWindowEndsTheProgram()
        Const Search = "search --name ""^Take Screenshot$"""
        ' Windows with this title that exist before the start are excluded, so only the new
        ' process's window is picked.
        Dim before = Xdotool(Search).Split()
        Using program = Process.Start("mono", """" & GetType(Form1).Assembly.Location & """")
            Dim opened As String() = {}
            For wait = 1 To 100
                opened = Xdotool(Search).Split().Except(before).ToArray()
                If opened.Length > 0 Then Exit For
                Thread.Sleep(100)
            Next
            Dim display = XOpenDisplay(IntPtr.Zero)
            ' 24 longs form a 192-byte XEvent. In order, the fields are type, serial, send_event,
            ' display, window, message_type and format, followed by the data longs.
            Dim message(23) As Long
            message(0) = 33 ' ClientMessage
            ' xdotool prints window ids in decimal; opened(0) throws when no new window appeared
            ' within about 10 seconds.
            message(4) = CLng(opened(0))
            message(5) = XInternAtom(display, "WM_PROTOCOLS", False)
            message(6) = 32
            message(7) = XInternAtom(display, "WM_DELETE_WINDOW", False)
            XSendEvent(display, message(4), False, 0, message)
            XCloseDisplay(display)
            Assert.True(program.WaitForExit(10000))
            ' Exit code 0 shows that the program ended normally after the close request.
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

End Class
