' Each job through Form1 as the program runs it: the window shown, its buttons clicked, with the
' stand-ins of stubs/ in place of the board's driver and the Windows DLLs.
Public Class Form1Tests

    ''' <summary>
    ''' Every test starts here: the form is shown and any message box raised while showing fails the
    ''' test, so a board that cannot be opened stops the test at this point.
    ''' </summary>
    Private Shared Function Shown() As Form1
        Dim form As New Form1()
        Assert.Empty(Messages(AddressOf form.Show))
        Return form
    End Function

    ' Runs the action, closing each message box that it shows; returns their texts (Mono's message
    ' box keeps its text in msgbox_text).
    Private Shared Function Messages(action As Action) As List(Of String)
        ' The timer ticks on the UI thread every 100 ms while the action runs, so it can close a
        ' modal message box whose own message loop keeps timer ticks flowing; any visible form
        ' other than Form1 is treated as a message box.
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' ToList takes a snapshot first, because Close removes the box from OpenForms
                    ' while the loop is still walking it.
                    For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) f.Visible AndAlso Not TypeOf f Is Form1).ToList()
                        texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                        box.Close()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    ' The share of the video panel, as the screen shows it, that a picture covers: the stand-in's
    ' pictures are blue, the empty panel grey.
    Private Shared Function PictureShare(form As Form1) As Double
        Dim panel = form.PanelVideoWindow
        Dim blue = 0, all = 0
        ' CopyFromScreen reads what is on screen, so the panel must be visible and not covered by
        ' another window.
        Using shot As New Bitmap(panel.Width, panel.Height)
            Using g = Graphics.FromImage(shot)
                g.CopyFromScreen(panel.PointToScreen(Point.Empty), Point.Empty, shot.Size)
            End Using
            ' Every 8th pixel is sampled in each direction; a 640x480 panel gives 80 x 60 = 4800
            ' samples, so a share above 0.5 needs more than 2400 of them to be blue.
            For y = 0 To shot.Height - 1 Step 8
                For x = 0 To shot.Width - 1 Step 8
                    Dim c = shot.GetPixel(x, y)
                    If c.B > c.R + 40 Then blue += 1
                    all += 1
                Next
            Next
        End Using
        Return blue / all
    End Function

    <Fact>
    Public Sub StartOpensBoardZeroAndSetsTheModeOfChannelsOneToFour()
        Using form = Shown()
            Dim other As Integer
            ' A nonzero result is expected here because the form already holds board 0.
            Assert.NotEqual(0, S2255_DeviceOpen(0, other))
            For chn = 1 To 4
                Dim bmi As BITMAPINFO
                ' For each channel the helper must succeed, returning 0, and report a 640x480
                ' frame.
                Assert.Equal(0, S2255_fill_bmi_vbhelper(form.hdev, bmi, chn, 0))
                Assert.Equal({640, 480}, {bmi.bmiHeader.biWidth, bmi.bmiHeader.biHeight})
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousCaptureDrawsFramesUntilStopAndStartsAgain()
        Using form = Shown()
            For round = 1 To 2
                Dim share As Double, ticks = 0
                ' A collection mid-stream, and new objects where unpinned ones were: the driver
                ' reads the registered buffer for each frame.
                Using stopper As New Timer With {.Interval = 250}
                    AddHandler stopper.Tick,
                        Sub()
                            ticks += 1
                            If ticks = 1 Then
                                GC.Collect()
                                ' Allocates 100000 small arrays to fill memory that the collection
                                ' freed.
                                Dim junk = Enumerable.Range(0, 100000).Select(Function(i) New Byte(15) {}).ToList()
                                Return
                            End If
                            stopper.Stop()
                            share = PictureShare(form)
                            form.ButtonStopStream.PerformClick()
                        End Sub
                    stopper.Start()
                    Assert.Empty(Messages(Sub() form.ButtonStartStream.PerformClick()))
                End Using
                Assert.True(share > 0.5, $"round {round}: a picture covers {share:P0} of the panel")
                ' Checked after each round, so the second start must have set up acquisition
                ' again.
                Assert.NotEqual(0, S2255_StopAcquire(form.hdev, 1))
            Next
            ' The panel must keep its 640x480 size after two rounds of capture.
            Assert.Equal(New Size(640, 480), form.PanelVideoWindow.Size)
        End Using
    End Sub

    <Fact>
    Public Sub SingleGrabDrawsAFrameUnlessCaptureRuns()
        Using form = Shown()
            ' No grab has happened yet, so the panel should still be almost entirely grey.
            Assert.True(PictureShare(form) < 0.1)
            Assert.Empty(Messages(Sub() form.Button1.PerformClick()))
            Assert.True(PictureShare(form) > 0.5)
            Dim during As List(Of String) = Nothing
            Using stopper As New Timer With {.Interval = 250}
                AddHandler stopper.Tick,
                    Sub()
                        stopper.Stop()
                        during = Messages(Sub() form.Button1.PerformClick())
                        form.ButtonStopStream.PerformClick()
                    End Sub
                stopper.Start()
                form.ButtonStartStream.PerformClick()
            End Using
            ' A grab clicked during continuous capture must produce only this one message.
            Assert.Equal({"stop continuous capture first"}, during)
            Assert.Empty(Messages(Sub() form.Button1.PerformClick()))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowClosesTheBoard()
        ' Closing the form must release the board, so opening board 0 again succeeds with 0.
        Shown().Close()
        Dim hdev As Integer
        Assert.Equal(0, S2255_DeviceOpen(0, hdev))
        S2255_DeviceClose(hdev)
    End Sub

    <Fact>
    Public Sub StartSaysWhenTheBoardCannotBeOpened()
        Dim hdev As Integer
        ' The test takes board 0 first so that the form's own open fails. Finally releases the
        ' board even if the assertion fails.
        S2255_DeviceOpen(0, hdev)
        Try
            Assert.Equal({"Could not open board"}, Messages(AddressOf New Form1().Show))
        Finally
            S2255_DeviceClose(hdev)
        End Try
    End Sub

End Class
