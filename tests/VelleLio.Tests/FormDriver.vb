Imports System.Drawing.Imaging
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the capture controller's and the user's parts around frmMain: lays the captured image, its
''' negative and the settings file in the temp folder, opens the form as Application.Run would,
''' raises its picture's mouse events and pumps its messages.
''' </summary>
Friend Module FormDriver
    Friend ReadOnly IniPath As String = Path.GetTempPath() & "VelleLio.ini"
    Friend ReadOnly PositiveColor As Color = Color.FromArgb(200, 60, 10)
    Friend ReadOnly NegativeColor As Color = Color.FromArgb(55, 195, 245)

    ''' <summary>
    ''' The 18 lines after [SETTING] for a 400x320 capture: mode 1, mark at the centre, step 200,
    ''' Mark 1, x1.00, no shift, window 700x400 at (20, 10).
    ''' </summary>
    Friend Function Settings() As String()
        Return {"0", "1", "200", "160", "200", "0", "0", "x1.00", "0.00", "0", "10", "400", "20", "700", "0", "0", "0", ""}
    End Function

    Friend Sub WriteCapture(ByVal settings() As String, Optional ByVal withNegative As Boolean = True)
        SaveBitmap("SelrafenTemp.bmp", PositiveColor)
        If withNegative Then
            SaveBitmap("SelrafenTemp2.bmp", NegativeColor)
        Else
            File.Delete(Path.GetTempPath() & "SelrafenTemp2.bmp")
        End If
        File.WriteAllLines(IniPath, {"[SETTING]"}.Concat(settings))
    End Sub

    Private Sub SaveBitmap(ByVal name As String, ByVal fill As Color)
        Using bmp As New Bitmap(400, 320), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(fill)
            File.Delete(Path.GetTempPath() & name)
            bmp.Save(Path.GetTempPath() & name, ImageFormat.Bmp)
        End Using
    End Sub

    Friend Function OpenForm() As VelleLio.frmMain
        Dim form As New VelleLio.frmMain()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Moves the cursor over the picture to display pixel (x, y), a button held or not.</summary>
    Friend Sub MouseAt(ByVal form As VelleLio.frmMain, ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.None)
        Raise(form.PictureBox1, "OnMouseMove", New MouseEventArgs(button, 0, x, y, 0))
    End Sub

    Friend Sub ClickAt(ByVal form As VelleLio.frmMain, ByVal x As Integer, ByVal y As Integer)
        MouseAt(form, x, y)
        Raise(form.PictureBox1, "OnClick", EventArgs.Empty)
    End Sub

    Private Sub Raise(ByVal target As Control, ByVal name As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub

    ''' <summary>Pumps messages until the condition holds, for five seconds at most.</summary>
    Friend Function PumpUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(5)
        Do Until condition() OrElse Now > limit
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return condition()
    End Function
End Module

''' <summary>
''' Answers the modal boxes shown while it lives, in order: each is recorded in Seen as
''' "caption: text" and closed with the next reply (OK when none is left). A String reply is typed
''' as a file dialog's file name and saved. The answer is posted, so a box that it opens is met too.
''' </summary>
Friend NotInheritable Class Dialogs
    Implements IDisposable

    Friend ReadOnly Seen As New List(Of String)
    Private ReadOnly replies As Queue(Of Object)
    Private ReadOnly met As New HashSet(Of Form)
    Private WithEvents Poll As New Timer With {.Interval = 10, .Enabled = True}

    Friend Sub New(ByVal ParamArray replies() As Object)
        Me.replies = New Queue(Of Object)(replies)
    End Sub

    Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Poll.Tick
        If Application.OpenForms.Count = 0 Then Exit Sub
        Dim box As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If Not box.Modal OrElse Not met.Add(box) Then Exit Sub
        Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Seen.Add(box.Text & ": " & If(text Is Nothing, "", text.GetValue(box)))
        Dim reply As Object = If(replies.Count > 0, replies.Dequeue(), DialogResult.OK)
        If TypeOf reply Is String Then
            box.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = reply
            box.BeginInvoke(New MethodInvoker(AddressOf box.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick))
        Else
            box.BeginInvoke(New MethodInvoker(Sub() box.DialogResult = reply))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Poll.Dispose()
    End Sub
End Class
