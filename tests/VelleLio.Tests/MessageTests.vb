Imports VelleLio

''' <summary>The window messages between frmMain and the capture controller.</summary>
Public Class MessageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own controller window, and its handle is written into the first settings
    ''' entry before the form opens, so every message the form sends lands on this window.
    ''' </summary>
    Private ReadOnly controller As New ControllerWindow()
    Private ReadOnly form As frmMain

    Public Sub New()
        Dim s() As String = Settings()
        s(0) = controller.Handle.ToString()
        WriteCapture(s)
        ' The form opens only after the settings are written, so the INT message it sends on load
        ' already reaches this controller.
        form = OpenForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed before the controller, so the window it sends to still exists while
        ' it shuts down.
        form.Dispose()
        controller.Dispose()
    End Sub

    Private Function Received(ByVal count As Integer) As String()
        ' This returns every message seen so far, including the INT from load at index 0, so
        ' callers ask for one more than they check and then skip it.
        PumpUntil(Function() controller.Messages.Length >= count)
        Return controller.Messages
    End Function

    <Fact>
    Public Sub LoadSendsIntWithTheFormsHandle()
        Assert.Equal({"INT " & form.Handle.ToString() & " 0"}, Received(1))
    End Sub

    <Fact>
    Public Sub NegPosSendsCpointWithTheNewState()
        form.cmdNegPos.PerformClick()
        form.cmdNegPos.PerformClick()
        ' Each click flips the state, so the first click sends 1 and the second sends 0.
        Assert.Equal({"CPOINT 1 0", "CPOINT 0 0"}, Received(3).Skip(1))
    End Sub

    <Fact>
    Public Sub SaveDataSendsThePathFramedAndNothingWhenCancelled()
        Using boxes As New Dialogs(DialogResult.Cancel, "/tmp/a.try")
            form.cmdSave.PerformClick()
            form.cmdSave.PerformClick()
        End Using
        Dim expected As New List(Of String) From {"CSVSAVE 0 0"}
        ' The path is framed as a start message, then one message per character carrying its
        ' UTF-16 code (for example "/" gives "CSVSAVE 1 47"), then an end message; the cancelled
        ' click adds nothing.
        expected.AddRange("/tmp/a.try".Select(Function(c) "CSVSAVE 1 " & AscW(c)))
        expected.Add("CSVSAVE 2 0")
        Assert.Equal(expected, Received(expected.Count + 1).Skip(1))
    End Sub

    <Fact>
    Public Sub CloseSendsEndAfterTheSettingsAreWritten()
        form.Close()
        Assert.Equal("END 0 0", Received(2).Last())
        ' END is checked as the last message, and the settings file must already hold all 19 lines
        ' by then.
        Assert.Equal(19, File.ReadAllLines(IniPath).Length)
    End Sub

    <Runtime.InteropServices.DllImport("user32")>
    Private Shared Function GetWindowLong(ByVal hwnd As Integer, ByVal index As Integer) As IntPtr
    End Function

    <Fact>
    Public Sub UnloadGivesTheFormBackTheWindowProcedureItHadBeforeLoad()
        ' The stand-in's windows have no procedure of their own until one is set.
        basMessageProc.FuncUnLoad()
        ' Index -4 is GWL_WNDPROC, so this reads the address of the window's procedure.
        Assert.Equal(IntPtr.Zero, GetWindowLong(form.Handle.ToInt32(), -4))
    End Sub

    <Fact>
    Public Sub ErrorTextFromTheControllerIsShownTitledError()
        Using boxes As New Dialogs()
            controller.PostError(form.Handle.ToInt32(), "Probe stopped")
            Assert.True(PumpUntil(Function() boxes.Seen.Count > 0))
            Assert.Equal({"エラー: Probe stopped"}, boxes.Seen)

            ' A byte above &H7F leads a double-byte character of the culture's ANSI code page.
            Dim previous As Globalization.CultureInfo = Globalization.CultureInfo.DefaultThreadCurrentCulture
            ' Each byte of the Shift-JIS (code page 932) bytes travels as its own character, so
            ' the form has to rejoin the pair into one character; the culture is restored in
            ' Finally so other tests keep theirs.
            Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("ja-JP")
            Try
                Dim bytes() As Byte = Text.Encoding.GetEncoding(932).GetBytes("温")
                controller.PostError(form.Handle.ToInt32(), String.Concat(bytes.Select(Function(b) ChrW(b))))
                Assert.True(PumpUntil(Function() boxes.Seen.Count > 1))
            Finally
                Globalization.CultureInfo.DefaultThreadCurrentCulture = previous
            End Try
            Assert.Equal("エラー: 温", boxes.Seen(1))
        End Using
    End Sub
End Class
