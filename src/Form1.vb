' Opens a capture device through Lanvovex2255Api, applies one mode to channels 1 to 4, and draws
' channel 1 video into PanelVideoWindow. Form1_Load pins two frame byte arrays and a buffer
' descriptor that holds their addresses. The grab button copies one frame synchronously into
' picdata1. The stream button registers the pinned descriptor, starts acquisition and loops on an
' event, drawing picdata1 and picdata2 in turn. The Stop button sets stopflag, which the loop sees
' once Application.DoEvents has run that handler.
Imports System.Runtime.InteropServices
Partial Public Class Form1

    Public hdev As Integer
    Public res As Integer

    ''' <summary>
    ''' Passed to S2255_StartAcquire, then waited on with WaitForSingleObject before each streamed
    ''' frame is drawn.
    ''' </summary>
    Dim hevent As Int64
    Dim mode As Lanvovex2255Api.MODE2255
    Dim buffer1 As Lanvovex2255Api.BUFFER2255
    Dim stopflag As Integer
    ''' <summary>
    ''' Set to 1 while the streaming loop runs; both capture buttons refuse to start while it is 1.
    ''' </summary>
    Dim acquiring_flag As Integer
    Const NUMFRAMES = 2
    Const ACTIVE_CHANNEL = 1
    Const FRAME_SIZE = 1327104
    <VBFixedArray(FRAME_SIZE)> Dim picdata1() As Byte
    <VBFixedArray(FRAME_SIZE)> Dim picdata2() As Byte
    Dim gc_pic1, gc_pic2, gc_buf As GCHandle

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Releases the pins taken in Form1_Load, after which the GC may move or collect the arrays and
    ''' the pinned descriptor copy.
    ''' </summary>
    Private Sub Form1_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        gc_pic1.Free()
        gc_pic2.Free()
        gc_buf.Free()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Long
        Dim res As Long

        ' Opens device 0; any nonzero result disposes the form and skips all buffer setup.
        res = Lanvovex2255Api.S2255_DeviceOpen(0, hdev)
        If (res <> 0) Then
            MsgBox("Could not open board")
            Me.Dispose(True)
            Exit Sub
        End If
        mode.bright = Lanvovex2255Api.DEF_BRIGHT
        mode.contrast = Lanvovex2255Api.DEF_CONTRAST
        mode.saturation = Lanvovex2255Api.DEF_SATURATION
        mode.fdec = Lanvovex2255Api.DEF_FDEC
        mode.format = Lanvovex2255Api.FORMAT_NTSC
        mode.color = Lanvovex2255Api.DEF_COLOR
        mode.hue = Lanvovex2255Api.DEF_HUE
        mode.scaling = Lanvovex2255Api.DEF_SCALE
        mode.reserved = 0

        ' A failed channel is only reported, and the loop still tries the remaining channels.
        For i = 1 To 4
            res = Lanvovex2255Api.S2255_SetMode(hdev, i, mode)
            If (res <> 0) Then
                MsgBox("Could not set mode")
            End If
        Next
        buffer1.dwFrames = NUMFRAMES

        ' ReDim takes an upper bound, so each array holds FRAME_SIZE + 1 bytes, indices 0 to
        ' 1327104.
        ReDim picdata1(FRAME_SIZE)
        ReDim picdata2(FRAME_SIZE)

        ' Pinning keeps each array at a fixed address, so the addresses stored in buffer1 stay
        ' valid while the driver writes frames into them.
        gc_pic1 = GCHandle.Alloc(picdata1, GCHandleType.Pinned)
        gc_pic2 = GCHandle.Alloc(picdata2, GCHandleType.Pinned)
        buffer1.frame1.pdata = gc_pic1.AddrOfPinnedObject.ToInt32
        buffer1.frame2.pdata = gc_pic2.AddrOfPinnedObject.ToInt32
        ' The driver keeps the address of the registered buffer, so a pinned copy of it, made once
        ' its frame addresses are set, is what RegBuffer gets.
        gc_buf = GCHandle.Alloc(buffer1, GCHandleType.Pinned)
    End Sub

    Function VarPtr(ByVal e As Object) As Integer
        Dim gh As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim pobj As Int32 = gh.AddrOfPinnedObject.ToInt32
        gh.Free()
        Return pobj
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim x As Int32
        Dim bmiheader As Lanvovex2255Api.BITMAPINFO

        ' Refused while the continuous capture loop runs, until Stop has ended it.
        If (acquiring_flag = 1) Then
            MsgBox("stop continuous capture first")
            Exit Sub
        End If

        Dim graph = PanelVideoWindow.CreateGraphics
        Dim hDC = graph.GetHdc
        bmiheader.bmiHeader.biPlanes = 1
        bmiheader.bmiHeader.biClrImportant = 0
        ' Describes a 640x480, 24-bit, uncompressed bitmap; biSize 40 is the size of a
        ' BITMAPINFOHEADER, and a positive height makes it bottom-up.
        bmiheader.bmiHeader.biBitCount = 24
        bmiheader.bmiHeader.biClrUsed = 0
        bmiheader.bmiHeader.biCompression = 0
        bmiheader.bmiHeader.biHeight = 480
        bmiheader.bmiHeader.biWidth = 640
        bmiheader.bmiHeader.biSizeImage = 0
        bmiheader.bmiHeader.biSize = 40
        bmiheader.bmiHeader.biXPelsPerMeter = 0
        bmiheader.bmiHeader.biYPelsPerMeter = 0

        ' Fills picdata1 with one channel 1 frame, passing FRAME_SIZE as the length and 1000 as
        ' the wait limit.
        x = Lanvovex2255Api.S2255_GrabFrame(hdev, ACTIVE_CHANNEL, picdata1, FRAME_SIZE, 1000, bmiheader)
        ' Draws every scan line of picdata1 at the panel's top-left corner.
        x = Lanvovex2255Api.SetDIBitsToDevice(hDC, 0, 0, bmiheader.bmiHeader.biWidth, bmiheader.bmiHeader.biHeight, 0, 0, 0, bmiheader.bmiHeader.biHeight, picdata1, bmiheader, 0)
        graph.ReleaseHdc(hDC)
        graph.Dispose()

    End Sub

    Private Sub ButtonStartStream_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStartStream.Click
        Dim n As Integer
        Dim view_frame_num As Integer
        Dim bmiheader(2) As Lanvovex2255Api.BITMAPINFO

        Dim retval As Int64

        If (acquiring_flag = 1) Then
            MsgBox("already started")
            Exit Sub
        End If
        ' Registers the pinned descriptor copy, whose frame addresses point at picdata1 and
        ' picdata2.
        res = Lanvovex2255Api.S2255_RegBuffer(hdev, ACTIVE_CHANNEL, gc_buf.AddrOfPinnedObject, FRAME_SIZE)
        If (res <> 0) Then
            MsgBox("Could not reg buffer")
            Exit Sub
        End If

        ' Builds one bitmap header per frame slot, 0 and 1, matching picdata1 and picdata2.
        For n = 0 To 1
            Lanvovex2255Api.S2255_fill_bmi_vbhelper(hdev, bmiheader(n), ACTIVE_CHANNEL, n)
        Next
        Me.res = Lanvovex2255Api.S2255_StartAcquire(hdev, ACTIVE_CHANNEL, hevent)
        If (res <> 0) Then
            MsgBox("Could not start acquire")
            Exit Sub
        End If

        view_frame_num = 0

        stopflag = 0
        acquiring_flag = 1
        PanelVideoWindow.Visible = True
        PanelVideoWindow.Show()
        PanelVideoWindow.Width = bmiheader(0).bmiHeader.biWidth
        PanelVideoWindow.Height = bmiheader(0).bmiHeader.biHeight
        stopflag = 0
        Dim graph = PanelVideoWindow.CreateGraphics
        Dim hDC As IntPtr = graph.GetHdc
        Do
            ' A result of 0 means the event was signalled; any other value, such as a timeout
            ' after 2000 ms, stops acquisition and releases the DC.
            retval = Lanvovex2255Api.WaitForSingleObject(hevent, 2000)
            If (retval <> 0) Then
                MsgBox("Timeout waiting for frame ready")
                Lanvovex2255Api.S2255_StopAcquire(hdev, ACTIVE_CHANNEL)
                acquiring_flag = 0
                graph.ReleaseHdc(hDC)
                graph.Dispose()
                Exit Sub
            End If
            ' view_frame_num cycles through the slots: 0 draws picdata1, calls DqBuf(0) and
            ' becomes 1; 1 draws picdata2, calls DqBuf(1), and 2 equals NUMFRAMES, so it wraps to
            ' 0.
            If (view_frame_num = 0) Then
                res = Lanvovex2255Api.SetDIBitsToDevice(hDC, 0, 0, bmiheader(view_frame_num).bmiHeader.biWidth, bmiheader(view_frame_num).bmiHeader.biHeight, 0, 0, 0, bmiheader(view_frame_num).bmiHeader.biHeight, picdata1, bmiheader(0), 0)
            ElseIf (view_frame_num = 1) Then
                res = Lanvovex2255Api.SetDIBitsToDevice(hDC, 0, 0, bmiheader(view_frame_num).bmiHeader.biWidth, bmiheader(view_frame_num).bmiHeader.biHeight, 0, 0, 0, bmiheader(view_frame_num).bmiHeader.biHeight, picdata2, bmiheader(1), 0)
            End If
            res = Lanvovex2255Api.S2255_DqBuf(hdev, ACTIVE_CHANNEL, view_frame_num)
            view_frame_num = view_frame_num + 1
            If (view_frame_num = NUMFRAMES) Then
                view_frame_num = 0
            End If
            ' This is the only point where the Stop click can run, so stopflag is checked once per
            ' drawn frame.
            Application.DoEvents()                    ' Keep UI responsive.
        Loop Until stopflag = 1
        res = Lanvovex2255Api.S2255_StopAcquire(hdev, ACTIVE_CHANNEL)
        acquiring_flag = 0
        graph.ReleaseHdc(hDC)
        graph.Dispose()
    End Sub

    Private Sub ButtonStopStream_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStopStream.Click
        ' Only raises the flag; the streaming loop itself stops acquisition and clears
        ' acquiring_flag.
        stopflag = 1
        PanelVideoWindow.Refresh()
    End Sub

End Class
