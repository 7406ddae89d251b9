Imports System.Runtime.InteropServices

''' <summary>
''' Takes the capture controller's part on stubs/win32: a window whose procedure records each
''' WM_SCICTL message posted to it as "NAME wParam lParam", and that posts framed texts.
''' </summary>
Friend NotInheritable Class ControllerWindow
    Implements IDisposable

    Private Const GWL_WNDPROC As Integer = -4
    Private Delegate Function WindowProc(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    <DllImport("user32")>
    Private Shared Function RegisterWindowMessage(ByVal name As String) As Integer
    End Function

    <DllImport("user32")>
    Private Shared Function PostMessage(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32")>
    Private Shared Function SetWindowLong(ByVal hwnd As Integer, ByVal index As Integer, ByVal proc As IntPtr) As IntPtr
    End Function

    Friend ReadOnly Handle As Integer
    Private ReadOnly received As New List(Of String)
    Private ReadOnly names As New Dictionary(Of Integer, String)
    Private ReadOnly window As New NativeWindow()
    ''' <summary>
    ''' The delegate is held in a field so it stays alive while its function pointer is installed as
    ''' the window procedure.
    ''' </summary>
    Private ReadOnly proc As WindowProc = AddressOf Record

    Friend Sub New()
        window.CreateHandle(New CreateParams() With {.Caption = "Controller"})
        Handle = window.Handle.ToInt32()
        ' Only these four IDs go into names, stored without the WM_SCICTL_ prefix, so an entry
        ' reads like "CPOINT 1 0"; any other message, WM_SCICTL_ERR included, is not recorded.
        For Each name As String In {"INT", "END", "CSVSAVE", "CPOINT"}
            names(RegisterWindowMessage("WM_SCICTL_" & name)) = name
        Next
        ' The procedure is installed only after names is filled, so Record can already recognise
        ' the first message it receives.
        SetWindowLong(Handle, GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(proc))
    End Sub

    Friend ReadOnly Property Messages As String()
        Get
            ' Messages returns a copy taken under the same lock Record adds under, so a test can
            ' read it while messages are still arriving.
            SyncLock received
                Return received.ToArray()
            End SyncLock
        End Get
    End Property

    Private Function Record(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim name As String = Nothing
        If names.TryGetValue(msg, name) Then
            SyncLock received
                received.Add(name & " " & wParam & " " & lParam)
            End SyncLock
        End If
        ' Every message gets 0, whether recorded or not; none is passed on to another procedure.
        Return 0
    End Function

    ''' <summary>Posts text to the window as WM_SCICTL_ERR: START, one byte a character, END.</summary>
    Friend Sub PostError(ByVal target As Integer, ByVal text As String)
        Dim msg As Integer = RegisterWindowMessage("WM_SCICTL_ERR")
        PostMessage(target, msg, 0, 0)
        For Each c As Char In text
            ' Each character goes as its UTF-16 code from AscW in one message, not split into
            ' bytes, so "A" posts lParam 65; wParam 0, 1 and 2 are the START, CHAR and END codes.
            PostMessage(target, msg, 1, AscW(c))
        Next
        PostMessage(target, msg, 2, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Record is detached by writing IntPtr.Zero in its place.
        SetWindowLong(Handle, GWL_WNDPROC, IntPtr.Zero)
    End Sub
End Class
