Imports VelleLio

''' <summary>The on-screen jobs of frmMain, each through the form's own events.</summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' Every form opened here is disposed in Dispose, which xUnit calls after each test, so no form
    ''' is carried into the next test.
    ''' </summary>
    Private ReadOnly opened As New List(Of frmMain)

    Private Function Open(ByVal settings() As String) As frmMain
        WriteCapture(settings)
        Dim form As frmMain = OpenForm()
        opened.Add(form)
        Return form
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As frmMain In opened
            form.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub LoadAppliesTheSettings()
        Dim s() As String = Settings()
        ' Indexes count from the line after [SETTING]: 1 is the mode, 2 and 3 the mark, 4 the
        ' step, 5 the mark type, 7 the zoom.
        s(1) = "2" : s(2) = "120" : s(3) = "90" : s(4) = "100" : s(5) = "2" : s(7) = "x2.00"
        Dim form As frmMain = Open(s)

        Assert.Equal({"Crosshair, circles", "Crosshair, scale", "Line intersection"}, form.cmbMark.Items.Cast(Of String)())
        Assert.Equal(2, form.cmbMark.SelectedIndex)
        Assert.Equal({"x0.25", "x0.50", "x1.00", "x2.00", "x4.00"}, form.cmbMarge.Items.Cast(Of String)())
        Assert.Equal("x2.00", form.cmbMarge.Text)
        ' At step 120, x2.00 gives factor 1, the same as x1.00 at step 200, so the picture stays
        ' 400x320.
        Assert.Equal(New Size(400, 320), form.PictureBox1.Size)
        Assert.Equal(New Rectangle(20, 10, 700, 400), form.Bounds)
        form.Close()
        Assert.Equal({"2", "120", "90"}, File.ReadAllLines(IniPath).Skip(2).Take(3))
    End Sub

    <Fact>
    Public Sub LoadWithoutTheNegativeShowsMsgBox003AndCloses()
        WriteCapture(Settings(), withNegative:=False)
        Using boxes As New Dialogs()
            Dim form As frmMain = OpenForm()
            ' The box comes up during Load, and the form is already disposed by the time OpenForm
            ' returns.
            Assert.Equal({"Error: The captured image files cannot be opened. VelleLio will close."}, boxes.Seen)
            Assert.True(form.IsDisposed)
        End Using
        ' The settings file is left exactly as written.
        Assert.Equal({"[SETTING]"}.Concat(Settings()), File.ReadAllLines(IniPath))
    End Sub

    <Fact>
    Public Sub ClickPlacesTheMarkWithMark1AndMark2()
        Dim s() As String = Settings()
        s(4) = "100"
        Dim form As frmMain = Open(s)

        ' At step 100, x1.00 shows the picture at half size, so picture point 50,40 is image point
        ' 100,80.
        ClickAt(form, 50, 40)
        Assert.Equal("X=100 : Y=80", form.lblXy.Text)
        form.cmbMark.SelectedIndex = 1
        ClickAt(form, 150, 110)
        ' Mark 2 maps the same way: 150,110 becomes 300,220.
        Assert.Equal("X=300 : Y=220", form.lblXy.Text)
    End Sub

    <Fact>
    Public Sub DragMovesTheMarkButNotInMode0()
        Dim form As frmMain = Open(Settings())
        ' At step 200 the factor is 1, so the mark follows the cursor to 70,44.
        MouseAt(form, 60, 30, MouseButtons.Left)
        MouseAt(form, 70, 44, MouseButtons.Left)
        Assert.Equal("X=70 : Y=44", form.lblXy.Text)

        Dim s() As String = Settings()
        s(1) = "0"
        form = Open(s)
        MouseAt(form, 60, 30, MouseButtons.Left)
        ' In mode 0 the drag leaves the mark at 200,160, the centre given in the settings.
        Assert.Equal("X=200 : Y=160", form.lblXy.Text)
    End Sub

    <Fact>
    Public Sub IntersectionMarkFollowsTheDraggedLinesAndRefusesToCloseWhenTheyDoNotCross()
        Dim s() As String = Settings()
        s(5) = "2"
        Dim form As frmMain = Open(s)

        ' The horizontal line runs from (150,160) to (250,160), the vertical one from (200,110) to (200,210).
        MouseAt(form, 150, 160, MouseButtons.Left)
        ' Moving the left end from y 160 up to 140 tilts the line; it now meets x 200 halfway
        ' between 140 and 160, at y 150.
        MouseAt(form, 150, 140, MouseButtons.Left)
        ' Moving with no button held ends the drag.
        MouseAt(form, 150, 140)
        Assert.Equal("X=200 : Y=150", form.lblXy.Text)

        ' The first move of this drag only clears the last one's hold on an endpoint.
        MouseAt(form, 250, 160, MouseButtons.Left)
        MouseAt(form, 251, 160, MouseButtons.Left)
        MouseAt(form, 190, 160, MouseButtons.Left)
        ' The vertical line stays at x 200.
        Assert.Equal("X=200 : Y=160", form.lblXy.Text)
        Using boxes As New Dialogs()
            form.Close()
            ' The lines no longer cross, so the close is refused with a warning.
            Assert.Equal({"Warning: The two lines of the intersection mark do not cross. Make them cross before closing."}, boxes.Seen)
        End Using
        ' The form stays open after the refused close.
        Assert.False(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub EachZoomEntryScalesThePictureShiftedByTheScanStepAndKeepsItInView()
        ' The scan step sets the shift: 200 gives 0, 100 gives -1, 50 gives -2. At step 100 and
        ' x1.00 (i 2), the factor is 2^-1, so the picture is 200x160.
        For Each stepShift In {New With {.Step = "200", .Shift = 0}, New With {.Step = "100", .Shift = -1}, New With {.Step = "50", .Shift = -2}}
            Dim s() As String = Settings()
            s(4) = stepShift.Step
            Dim form As frmMain = Open(s)
            For i As Integer = 0 To 4
                form.cmbMarge.SelectedIndex = i
                Dim factor As Double = 2 ^ (i - 2 + stepShift.Shift)
                Assert.Equal(New Size(400 * factor, 320 * factor), form.PictureBox1.Size)
            Next
        Next

        ' With the cursor at the lower right, x2.00 scrolls no further than the picture's edges;
        ' after x4.00, each size down to x0.25, where the picture fits, shows it at the top left.
        Dim zoomed As frmMain = Open(Settings())
        ' The cursor at the lower right is what the zoom scrolls toward.
        MouseAt(zoomed, 399, 319)
        zoomed.cmbMarge.SelectedIndex = 3
        ' Mono counts the scroll bars in the panel's client size.
        Assert.InRange(zoomed.Panel1.ClientSize.Width - SystemInformation.VerticalScrollBarWidth, 1, zoomed.PictureBox1.Right)
        Assert.InRange(zoomed.Panel1.ClientSize.Height - SystemInformation.HorizontalScrollBarHeight, 1, zoomed.PictureBox1.Bottom)
        ' x4.00 comes first, so each size after it is reached from a scrolled position.
        zoomed.cmbMarge.SelectedIndex = 4
        For i As Integer = 2 To 0 Step -1
            zoomed.cmbMarge.SelectedIndex = i
            Assert.Equal(Point.Empty, zoomed.PictureBox1.Location)
        Next
    End Sub

    <Fact>
    Public Sub NegPosShowsTheOtherBitmapAndBack()
        Dim form As frmMain = Open(Settings())
        form.cmdNegPos.PerformClick()
        ' The image is the negative file's bitmap, recognised by its fill colour.
        Assert.Equal(NegativeColor.ToArgb(), CType(form.PictureBox1.Image, Bitmap).GetPixel(0, 0).ToArgb())
        form.cmdNegPos.PerformClick()
        Assert.Equal(PositiveColor.ToArgb(), CType(form.PictureBox1.Image, Bitmap).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub SaveDataKeepsTheChosenPathAndDeletesTheFileThere()
        Dim dataPath As String = Path.GetTempPath() & "data.try"
        File.WriteAllText(dataPath, "old data")
        Dim form As frmMain = Open(Settings())
        ' The path is typed into the save dialog, and Yes answers the box that follows it.
        Using boxes As New Dialogs(dataPath, DialogResult.Yes)
            form.cmdSave.PerformClick()
            Assert.Equal(2, boxes.Seen.Count)
        End Using
        Assert.False(File.Exists(dataPath))
        form.Close()
        Assert.Equal(dataPath, File.ReadAllLines(IniPath)(18))
    End Sub

    <Fact>
    Public Sub FileDialogsCancelledOnASeedFileReturnFalseAndKeepIt()
        Dim dataPath As String = Path.GetTempPath() & "data.try"
        File.WriteAllText(dataPath, "old data")
        Dim seed As String = dataPath
        Using boxes As New Dialogs(DialogResult.Cancel, DialogResult.Cancel)
            Assert.False(basFileManager.CommonDialogSaveFile("Save", "All (*.*)|*.*|Data (*.try)|*.try", seed, 3))
            Assert.False(basFileManager.CommonDialogOpenFile("Open", "All (*.*)|*.*|Data (*.try)|*.try", seed, 3))
            ' Each cancelled dialog counts as a seen box.
            Assert.Equal(2, boxes.Seen.Count)
        End Using
        ' The seed file survives both cancelled dialogs.
        Assert.True(File.Exists(dataPath))
    End Sub

    <Fact>
    Public Sub CloseRewritesTheSettingsWithTheOriginAnsweredYes()
        Dim form As frmMain = Open(Settings())
        form.cmdNegPos.PerformClick()
        ClickAt(form, 100, 80)
        Using boxes As New Dialogs(DialogResult.Yes)
            form.Close()
            Assert.Equal({"Confirm: The origin has changed. Keep the new origin?"}, boxes.Seen)
        End Using
        Assert.Equal({"[SETTING]", "0", "1", "100", "80", "200", "0", "0", "x1.00", "0.00", "0", "10", "400", "20", "700", "0", "0", "1", ""},
                     File.ReadAllLines(IniPath))
    End Sub

    <Fact>
    Public Sub CloseWithTheShiftRefusesAMarkOutsideTheAreaAndStoresTheShift()
        ' Step 100 and shift 0.50 (5 pixels) make the allowed square x 180 to 220, y 145 to 185.
        Dim s() As String = Settings()
        s(4) = "100" : s(8) = "0.50" : s(9) = "1"
        Dim form As frmMain = Open(s)
        ' At factor 0.5 this click is image point 100,100, far outside the allowed square.
        ClickAt(form, 50, 50)
        Using boxes As New Dialogs()
            form.Close()
            Assert.Equal({"Warning: The mark lies outside the allowed area. Place it inside the area before closing."}, boxes.Seen)
        End Using
        ' The refused close leaves the form open.
        Assert.False(form.IsDisposed)

        ' This click is image point 190,150, inside the square.
        ClickAt(form, 95, 75)
        Using boxes As New Dialogs(DialogResult.Yes)
            form.Close()
        End Using
        ' The test pins the stored x, y and step as 190, 160 and 100.
        Assert.Equal({"190", "160", "100"}, File.ReadAllLines(IniPath).Skip(3).Take(3))
        Assert.Equal("1.50", File.ReadAllLines(IniPath)(9))
    End Sub

    <Fact>
    Public Sub CloseAnsweredNoKeepsTheOldOrigin()
        Dim form As frmMain = Open(Settings())
        ClickAt(form, 100, 80)
        Using boxes As New Dialogs(DialogResult.No)
            form.Close()
        End Using
        ' Answering No leaves the settings' origin 200,160 in the file.
        Assert.Equal({"200", "160"}, File.ReadAllLines(IniPath).Skip(3).Take(2))
    End Sub

    <Fact>
    Public Sub NoticeFlagShowsMsgBox004OnceLoadHasReturned()
        Dim s() As String = Settings()
        s(6) = "1"
        WriteCapture(s)
        Using boxes As New Dialogs()
            Dim form As New frmMain()
            opened.Add(form)
            Dim seenInLoad As Integer = -1
            ' The count is taken when Load runs; 0 means the box was not shown inside Load, and
            ' PumpUntil then waits for it to come up.
            AddHandler form.Load, Sub() seenInLoad = boxes.Seen.Count
            form.Show()
            Assert.Equal(0, seenInLoad)
            Assert.True(PumpUntil(Function() boxes.Seen.Count > 0))
            Assert.Equal({"Confirm: Capture is complete. Please save the data."}, boxes.Seen)
        End Using
    End Sub
End Class
