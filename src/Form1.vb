Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Raster operation that copies the source pixels unchanged.
    ''' </summary>
    Const SRCCOPY = &HCC0020
    Const SM_CXSCREEN As Integer = (&H0)
    Const SM_CYSCREEN As Integer = (&H1)
    Const SWP_SHOWWINDOW As Integer = (&H40)
    ''' <summary>
    ''' Zero places the window at the top of the z-order.
    ''' </summary>
    Shared HWND_TOP As IntPtr = IntPtr.Zero


    'Get the handle to the desktop
    Public Declare Auto Function GetDesktopHandle Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr

    'get the device context of the screen
    Public Declare Auto Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    'create a bitmap compatible with the screen device context
    Public Declare Auto Function CreateBitmap Lib "gdi32.dll" Alias "CreateCompatibleBitmap" (ByVal hDC As IntPtr, ByVal width As Int32, ByVal height As Int32) As IntPtr

    'create a device context compatible with the screen
    Public Declare Auto Function CreateCompDC Lib "gdi32.dll" Alias "CreateCompatibleDC" (ByVal hDC As IntPtr) As IntPtr

    'Select the compatible bitmap in to the compatible DC
    Public Declare Auto Function SelectObject Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr

    'copy your screen
    Public Declare Auto Function BitBlt Lib "gdi32.dll" (ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Int32) As IntPtr

    'release the screen's device context, and delete the compatible DC and bitmap
    Public Declare Auto Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    Public Declare Auto Function DeleteDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As Boolean
    Public Declare Auto Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    Private Declare Function GetSystemMetrics Lib "user32.dll" (ByVal Which As Integer) As Integer
    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    Private Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As Integer, ByVal nIndex As Integer) As Integer

    Dim cropX As Integer
    Dim cropY As Integer
    Dim cropWidth As Integer
    Dim cropHeight As Integer
    Dim curdir As String
    Public cropPen As Pen
    Public cropPenSize As Integer = 1
    Public cropDashStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Dash
    Public cropPenColor As Color = Color.DarkSlateGray
    Dim factor As Double
    Public c As Cursors

    ''' <summary>
    ''' Width of the primary screen, read again on every call.
    ''' </summary>
    ReadOnly Property ScreenX() As Integer
        Get
            Return GetSystemMetrics(SM_CXSCREEN)
        End Get
    End Property

    ReadOnly Property ScreenY() As Integer
        Get
            Return GetSystemMetrics(SM_CYSCREEN)
        End Get
    End Property

    ''' <summary>
    ''' The border is removed before SetWindowPos, so the window covers the whole primary screen
    ''' from 0,0.
    ''' </summary>
    Private Sub FullScreen()
        Me.WindowState = FormWindowState.Maximized
        Me.FormBorderStyle = FormBorderStyle.None
        SetWindowPos(Me.Handle, HWND_TOP, 0, 0, ScreenX, ScreenY, SWP_SHOWWINDOW)
    End Sub

    ''' <summary>
    ''' The picture box shrinks to one pixel at a point outside the small window's client area,
    ''' which hides it until the next region capture.
    ''' </summary>
    Private Sub NormalScreen()
        Me.WindowState = FormWindowState.Normal
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Width = 300
        Me.Height = 104
        Me.PictureBox1.Height = 1
        Me.PictureBox1.Width = 1
        Me.PictureBox1.Location = New Point(128, 224)
        Me.PictureBox1.SendToBack()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Top-left corner of the current selection, shared by MouseMove and MouseUp.
    ''' </summary>
    Dim cropLeft As Integer
    Dim cropTop As Integer
    'the function to take the screen shot
    Private Function GetScreenShot() As Image
        'Build the needed variables
        Dim Height As Int32
        Dim Width As Int32
        Dim WinDC As IntPtr
        Dim Desktop As IntPtr
        Dim TempDC As IntPtr
        Dim ScreenBMP As IntPtr
        Dim TempBMP As IntPtr

        'get the desktop handle ad DC
        Desktop = GetDesktopHandle()
        WinDC = GetWindowDC(Desktop)

        'Create a device context compatible with the screen
        TempDC = CreateCompDC(WinDC)

        '=======================GET REAL SCREEN WIDTH=======================
        Width = GetDeviceCaps(WinDC.ToInt32(), 8)

        '=======================GET REAL SCREEN HEIGHT=======================
        Height = GetDeviceCaps(WinDC.ToInt32(), 10)

        'create a bitmap to hold the screen
        ScreenBMP = CreateBitmap(WinDC, Width, Height)

        'select the bitmap into the Temp DC
        TempBMP = SelectObject(TempDC, ScreenBMP)

        'Copy the screen to the bitmap 
        BitBlt(TempDC, 0, 0, Width, Height, WinDC, 0, 0, SRCCOPY)

        'select the old bitmap back into the temp DC
        SelectObject(TempDC, TempBMP)

        GetScreenShot = System.Drawing.Image.FromHbitmap(ScreenBMP)

        'FromHbitmap makes a copy, so the bitmap and both DCs are freed
        DeleteObject(ScreenBMP)
        DeleteDC(TempDC)
        ReleaseDC(Desktop, WinDC)

    End Function

    Sub Form1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Me.ControlBox = True
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Hide()
        ' Hiding alone is not enough; the pause gives the windows behind this form time to repaint
        ' so it does not appear in the capture.
        System.Threading.Thread.Sleep(500)
        If Me.PictureBox1.Image IsNot Nothing Then Me.PictureBox1.Image.Dispose()
        Me.PictureBox1.Image = GetScreenShot()
        Me.Show()
        Me.FullScreen()
        ' The picture box is sized and placed at 0,0 after going full screen, so mouse coordinates
        ' on it match pixel coordinates in the captured image.
        Me.PictureBox1.Width = Me.Width
        Me.PictureBox1.Height = Me.Height
        Me.PictureBox1.Location = New Point(0, 0)
        Me.PictureBox1.BringToFront()
    End Sub

    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        Try
            If e.Button = MouseButtons.Left Then
                cropX = e.X 'Set cropX to X-Coordinate
                cropY = e.Y 'Set cropY to Y-Coordinate
                cropWidth = 0
                cropHeight = 0
                cropPen = New Pen(cropPenColor, cropPenSize) 'Create Pen with specified color and size
                cropPen.DashStyle = cropDashStyle 'Set dashstyle of pen (default=dash)
                Me.Cursor = Cursors.Cross
            End If
            GC.Collect()
            PictureBox1.Refresh()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        ' MouseDown sets the size to zero, so a click without a drag, or a selection under 5
        ' pixels in either direction, saves nothing and only restores the small window.
        If cropWidth >= 5 And cropHeight >= 5 Then
            Dim img As Image = PictureBox1.Image

            Dim g As Graphics
            Dim cropThis As Rectangle
            ' cropLeft and cropTop are the top-left corner that the last MouseMove worked out, so
            ' MouseUp depends on a move having happened during this drag.
            cropThis.X = cropLeft
            cropThis.Y = cropTop

            cropThis.Width = cropWidth
            cropThis.Height = cropHeight

            Dim bmp As New Bitmap(cropWidth, cropHeight) 'Bitmap with size of cropped region
            g = Graphics.FromImage(bmp) 'Get Graphics-object from Bitmap
            'Cut region from picture and draw it to Graphics
            g.DrawImage(img, 0, 0, cropThis, GraphicsUnit.Pixel)
            g.Dispose()

            Dim Result As DialogResult
            Result = save.ShowDialog 'Get choice from user
            ' Any result other than Cancel or Abort saves, as JPEG, to the name chosen in the
            ' dialog.
            If Result = DialogResult.Cancel Or Result = DialogResult.Abort Then
            Else
                bmp.Save(save.FileName, System.Drawing.Imaging.ImageFormat.Jpeg) 'Save as jpg
            End If
            bmp.Dispose()
            GC.Collect()
        End If
        ' Cleared so that a right click in a later capture, which sets no size, saves nothing.
        cropWidth = 0
        cropHeight = 0
        NormalScreen()
    End Sub

    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        Try

            ' Moves are ignored until a capture has been loaded into the picture box.
            If PictureBox1.Image Is Nothing Then
            Else
                If e.Button = MouseButtons.Left Then
                    Dim cropRight As Integer
                    Dim cropBottom As Integer
                    Dim t As Integer
                    ' Drawing through CreateGraphics is not kept, so the refresh clears the
                    ' previous rectangle before the new one is drawn.
                    PictureBox1.Refresh()
                    cropRight = e.X
                    cropBottom = e.Y
                    cropLeft = cropX
                    cropTop = cropY
                    ' Swap so that dragging up or left still gives a positive width and height,
                    ' e.g. start (100,80), mouse at (40,120) gives cropLeft=40, width 60, cropTop=80,
                    ' height 40.
                    If cropRight < cropLeft Then
                        t = cropLeft
                        cropLeft = cropRight
                        cropRight = t
                    End If
                    If cropBottom < cropTop Then
                        t = cropTop
                        cropTop = cropBottom
                        cropBottom = t
                    End If
                    If cropLeft < 0 Then cropLeft = 0
                    If cropRight > PictureBox1.Width Then cropRight = PictureBox1.Width - 5
                    If cropTop < 0 Then cropTop = 0
                    If cropBottom > PictureBox1.Height Then cropBottom = PictureBox1.Height - 5

                    cropWidth = cropRight - cropLeft
                    cropHeight = cropBottom - cropTop

                    Using g As Graphics = PictureBox1.CreateGraphics
                        g.DrawRectangle(cropPen, cropLeft, cropTop, cropWidth, cropHeight)
                    End Using

                    GC.Collect()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Shell("explorer.exe http://www.vendor.example", AppWinStyle.MinimizedFocus, False, -1)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Hide()
        System.Threading.Thread.Sleep(500)
        Dim shot As Image = GetScreenShot()
        Dim bmp As New Bitmap(shot)
        shot.Dispose()
        Me.Show()
        Dim Result As DialogResult
        Result = save.ShowDialog 'Get choice from user
        If Result = DialogResult.Cancel Or Result = DialogResult.Abort Then
        Else
            bmp.Save(save.FileName, System.Drawing.Imaging.ImageFormat.Jpeg) 'Save as jpg
        End If
        bmp.Dispose()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' End stops the whole process at once when the form closes.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        End
    End Sub


End Class
