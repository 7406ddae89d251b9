' Lets this program exchange registered window messages with another window. FuncLoad registers
' the shared message ids and subclasses a window of this program so that WinProcClass.WndProc sees
' its messages first, and FuncUnLoad puts the saved procedure back. Every send looks up the target
' window again, using whichever of ClassName, CaptionName or TargetHwnd was set last. Strings
' travel as a START message, one CHAR message per byte and an END message, and WndProc rebuilds
' WmErr text with the same framing before showing it. FuncLoad must run before any send, because
' the message id fields hold zero until then.
Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices

Module basMessageProc

    ''' <summary>
    ''' Layout handed to GetVersionEx; the fixed 128-character szCSDVersion makes Marshal.SizeOf
    ''' report the full structure size that GetOS writes into dwOSVersionInfoSize.
    ''' </summary>
    Private Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, _
            SizeConst:=128)> _
        Public szCSDVersion As String
    End Structure

    Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1
    Const VER_PLATFORM_WIN32_NT As Integer = 2

    ''' <summary>
    ''' wParam values that frame a string transfer: START resets the receiver, CHAR carries one byte
    ''' in lParam, and END completes the string.
    ''' </summary>
    Const USER_MSG_START As Integer = 0
    Const USER_MSG_CHAR As Integer = 1
    Const USER_MSG_END As Integer = 2

    Const GWL_WNDPROC As Integer = (-4)
    Const WM_CLOSE As Integer = &H10

    ''' <summary>
    ''' Overwritten by every send, so it only holds the target found by the latest call.
    ''' </summary>
    Private hSendWnd As Integer
    ''' <summary>
    ''' Window procedure saved by FuncLoad; WndProc forwards unhandled messages to it and FuncUnLoad
    ''' restores it.
    ''' </summary>
    Private OldWndProc As IntPtr
    Private hLoadWnd As Integer
    Private CallBackWndProc As CallBackWndProcDelegate

    Private strClassName As String
    Private strCaptionName As String
    Private m_iTargetHwnd As Integer

    ''' <summary>
    ''' Message ids from RegisterWindowMessage, shared by name with the other side; they stay zero
    ''' until FuncLoad runs.
    ''' </summary>
    Private WmInt As Integer
    Private WmEnd As Integer
    Private WmCsvOpen As Integer
    Private WmCsvSave As Integer
    Private WmPict As Integer
    Private WmCalc As Integer
    Private WmCWidth As Integer
    Private WmCPoint As Integer
    Private WmErr As Integer

    Private Const PROCESS_QUERY_INFORMATION As Integer = &H400
    Private Const STILL_ACTIVE As Integer = &H103
    ''' <summary>
    ''' Process polled by WaitShellEnd and WaitShellStart; zero makes both return at once.
    ''' </summary>
    Private m_iShellEndProcessID As Integer

  
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" _
        (ByVal lpClassName As String, _
         ByVal lpWindowName As String) As Integer


    <DllImport("user32", EntryPoint:="SendMessage")> _
    Private Function SendMessage _
        (ByVal hwnd As IntPtr, _
         ByVal wMsg As Integer, _
         ByVal wParam As Integer, _
         ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32", EntryPoint:="PostMessage")> _
    Private Function PostMessage _
        (ByVal hwd As Integer, _
         ByVal msg As Integer, _
         ByVal wpara As Integer, _
         ByVal lpara As Integer) As Integer
    End Function

    <DllImport("user32", EntryPoint:="RegisterWindowMessage")> _
    Private Function RegisterWindowMessage _
        (ByVal msgid As String) As Integer
    End Function


    ' ----GetOS-----
    <DllImport("kernel32", EntryPoint:="GetVersionEx")> _
    Private Function GetVersionEx _
        (ByRef osvi As OSVERSIONINFO) As Boolean
    End Function

    ' ----FuncLoad,FuncUnLoad-----
    <DllImport("user32", EntryPoint:="GetWindowLong")> _
    Private Function GetWindowLong _
        (ByVal hwd As Integer, _
         ByVal nIndex As Integer) As IntPtr
    End Function

    <DllImport("user32", EntryPoint:="SetWindowLong")> _
    Private Function SetWindowLong _
       (ByVal hwd As Integer, _
        ByVal nIndex As Integer, _
        ByVal dt As IntPtr) As IntPtr
    End Function

    <DllImport("user32", EntryPoint:="CallWindowProc")> _
    Private Function CallWindowProc _
       (ByVal oldproc As IntPtr, _
        ByVal hwd As Integer, _
        ByVal msg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) As Integer
    End Function

    ' ----mhClass-----
    <DllImport("kernel32", EntryPoint:="OpenProcess")> _
    Private Function OpenProcess _
       (ByVal dwDesiredAccess As Integer, _
        ByVal bInheritHandle As Integer, _
        ByVal dwProcessId As Integer) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="GetExitCodeProcess")> _
    Private Function GetExitCodeProcess _
       (ByVal hProcess As Integer, _
        ByRef lpExitCode As Integer) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="CloseHandle")> _
    Private Function CloseHandle _
       (ByVal hObject As Integer) As Integer
    End Function


    ''' <summary>
    ''' dwOSVersionInfoSize has to be filled in before GetVersionEx is called; the result is the
    ''' platform id, which can be compared with VER_PLATFORM_WIN32_WINDOWS (1) or
    ''' VER_PLATFORM_WIN32_NT (2).
    ''' </summary>
    Function GetOS() As Integer
        Dim vos As OSVERSIONINFO
        vos = Nothing
        vos.dwOSVersionInfoSize = System.Runtime.InteropServices.Marshal.SizeOf(vos)
        Call GetVersionEx(vos)
        GetOS = vos.dwPlatformId
    End Function

    ''' <summary>
    ''' Class name wins over caption, and caption wins over an explicit handle; with none set, the
    ''' result is 0.
    ''' </summary>
    Private Function hwndAcquire() As Integer
        If Len(strClassName) Then
            hwndAcquire = FindWindow(strClassName, Nothing)
        ElseIf Len(strCaptionName) Then
            hwndAcquire = FindWindow(Nothing, strCaptionName)
        ElseIf m_iTargetHwnd Then
            hwndAcquire = m_iTargetHwnd
        Else
            hwndAcquire = 0
        End If
    End Function


    ''' <summary>
    ''' Registers the ids first, then saves the current window procedure, and only then installs
    ''' WndProc, so the saved procedure is in place before any message can be forwarded to it.
    ''' </summary>
    Sub FuncLoad(ByVal mhwnd As Integer)
        Dim cm As New WinProcClass
        ' Kept in a module field so the delegate is not collected while the window lives.
        CallBackWndProc = New CallBackWndProcDelegate(AddressOf cm.WndProc)

        ' RegisterWindowMessage returns the same id for the same string in every process, so both
        ' sides agree on these values without sharing constants.
        WmInt = RegisterWindowMessage("WM_SCICTL_INT")
        WmEnd = RegisterWindowMessage("WM_SCICTL_END")
        WmCsvOpen = RegisterWindowMessage("WM_SCICTL_CSVOPEN")
        WmCsvSave = RegisterWindowMessage("WM_SCICTL_CSVSAVE")
        WmPict = RegisterWindowMessage("WM_SCICTL_PICT")
        WmCalc = RegisterWindowMessage("WM_SCICTL_CALC")
        WmCWidth = RegisterWindowMessage("WM_SCICTL_CWIDTH")
        WmCPoint = RegisterWindowMessage("WM_SCICTL_CPOINT")
        WmErr = RegisterWindowMessage("WM_SCICTL_ERR")

        OldWndProc = GetWindowLong(mhwnd, GWL_WNDPROC)
        hLoadWnd = mhwnd

        SetWindowLong(mhwnd, GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(CallBackWndProc))

    End Sub

    ''' <summary>
    ''' Restores the procedure saved by FuncLoad; before FuncLoad both hLoadWnd and OldWndProc are
    ''' still zero.
    ''' </summary>
    Sub FuncUnLoad()
        SetWindowLong(hLoadWnd, GWL_WNDPROC, OldWndProc)
    End Sub

    ''' <summary>
    ''' Sends lWndHandle to the target in wParam; nothing is posted when no target window is found.
    ''' </summary>
    Sub MessageSendInit(ByVal lWndHandle As Integer)
        hSendWnd = hwndAcquire()
        If hSendWnd Then
            PostMessage(hSendWnd, WmInt, lWndHandle, 0)
        End If
    End Sub

    Sub MessageSendEnd()
        hSendWnd = hwndAcquire()
        If hSendWnd Then
            PostMessage(hSendWnd, WmEnd, 0, 0)
        End If
    End Sub


    ''' <summary>
    ''' Sends each character as one or two bytes. Asc gives the character's code in the system code
    ''' page, and a code above &amp;H100 is split into a high byte and a low byte, with the high
    ''' byte posted first.
    ''' </summary>
    Sub MessageSendCsvopen(ByVal sSendStr As String)
        Dim lresult As Integer
        Dim lCode As Integer
        Dim icngval As Integer
        Dim ilopval As Integer
        hSendWnd = hwndAcquire()
        lresult = PostMessage(hSendWnd, WmCsvOpen, USER_MSG_START, 0)
        For ilopval = 1 To Len(sSendStr)
            lCode = Asc(Mid$(sSendStr, ilopval, 1))
            ' Keeps only the low 16 bits, so a negative Asc result becomes its unsigned 16-bit
            ' value.
            lCode = lCode And &HFFFF
            ' For example, &H82A0 posts &H82 and then &HA0, while "A" (&H41) posts the single byte
            ' &H41.
            If lCode > &H100 Then
                icngval = (lCode And &HFF00) / &H100
                lresult = PostMessage(hSendWnd, WmCsvOpen, USER_MSG_CHAR, icngval)
                lCode = lCode And &HFF
                lresult = PostMessage(hSendWnd, WmCsvOpen, USER_MSG_CHAR, lCode)
            Else
                lresult = PostMessage(hSendWnd, WmCsvOpen, USER_MSG_CHAR, lCode)
            End If
        Next
        lresult = PostMessage(hSendWnd, WmCsvOpen, USER_MSG_END, 0)
    End Sub


    ''' <summary>
    ''' Same framing as MessageSendCsvopen, but under WmCsvSave, so the receiver tells the two apart
    ''' only by message id.
    ''' </summary>
    Sub MessageSendCsvsave(ByVal sSendStr As String)
        Dim lresult As Integer
        Dim lCode As Integer
        Dim icngval As Integer
        Dim ilopval As Integer
        hSendWnd = hwndAcquire()
        lresult = PostMessage(hSendWnd, WmCsvSave, USER_MSG_START, 0)
        For ilopval = 1 To Len(sSendStr)
            lCode = Asc(Mid$(sSendStr, ilopval, 1))
            lCode = lCode And &HFFFF
            If lCode > &H100 Then
                icngval = (lCode And &HFF00) / &H100
                lresult = PostMessage(hSendWnd, WmCsvSave, USER_MSG_CHAR, icngval)
                lCode = lCode And &HFF
                lresult = PostMessage(hSendWnd, WmCsvSave, USER_MSG_CHAR, lCode)
            Else
                lresult = PostMessage(hSendWnd, WmCsvSave, USER_MSG_CHAR, lCode)
            End If
        Next
        lresult = PostMessage(hSendWnd, WmCsvSave, USER_MSG_END, 0)
    End Sub

    ''' <summary>
    ''' Single notifications with no payload; each looks up the target again before posting.
    ''' </summary>
    Sub MessageSendPict()
        hSendWnd = hwndAcquire()
        PostMessage(hSendWnd, WmPict, 0, 0)
    End Sub

    Sub MessageSendCalc()
        hSendWnd = hwndAcquire()
        PostMessage(hSendWnd, WmCalc, 0, 0)
    End Sub

    ''' <summary>
    ''' The value travels in wParam; lParam is always 0.
    ''' </summary>
    Sub MessageSendCwidth(ByVal iVal As Integer)
        hSendWnd = hwndAcquire()
        PostMessage(hSendWnd, WmCWidth, iVal, 0)
    End Sub

    ''' <summary>
    ''' Posts WmCPoint, carrying iVal in wParam.
    ''' </summary>
    Sub MessageSendNegPosInvert(ByVal iVal As Integer)
        hSendWnd = hwndAcquire()
        PostMessage(hSendWnd, WmCPoint, iVal, 0)
    End Sub

    ''' <summary>
    ''' Window-procedure shape used for the subclass; FuncLoad passes a pointer to an instance of it
    ''' to SetWindowLong.
    ''' </summary>
    Public Delegate Function CallBackWndProcDelegate(ByVal hwindow As Integer, ByVal message As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Its fields persist between calls, so a WmErr string can be collected across many messages;
    ''' the one instance is created in FuncLoad and reached through the stored delegate.
    ''' </summary>
    Public Class WinProcClass
        Dim strErrStr As String
        Dim iUtfCod As Integer
        Dim imojistr As String

        Public Function WndProc(ByVal hwindow As Integer, ByVal message As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
            Select Case message
                Case WmErr
                    Select Case wParam

                        ' Clears the buffer and any pending lead byte, so a new transfer never
                        ' inherits a half-built character.
                        Case USER_MSG_START
                            strErrStr = ""
                            WndProc = False
                            iUtfCod = 0
                            Exit Function

                        Case USER_MSG_CHAR
                            ' A byte above &H7F is kept as a lead byte and waits for its partner;
                            ' for example, &H82 then &HA0 gives Chr(&H82A0), while &H41 alone
                            ' appends "A".
                            If iUtfCod = 0 Then
                                If lParam > &H7F Then
                                    iUtfCod = lParam * 256
                                Else
                                    imojistr = Chr(lParam)
                                    strErrStr = strErrStr & imojistr
                                End If
                            Else
                                iUtfCod = iUtfCod + lParam
                                imojistr = Chr(iUtfCod)
                                iUtfCod = 0
                                strErrStr = strErrStr & imojistr
                            End If
                            WndProc = False
                            Exit Function

                        ' Shows the collected text, then returns 0 without passing the message on.
                        Case USER_MSG_END
                            MessageBox.Show(strErrStr, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                            WndProc = False
                            Exit Function

                    End Select
                Case WmEnd

            End Select
            ' Every other message, WmEnd included, goes to the window procedure saved in
            ' OldWndProc.
            WndProc = CallWindowProc(OldWndProc, hwindow, message, wParam, lParam)
        End Function

    End Class


    ''' <summary>
    ''' Setting any one of ClassName, CaptionName or TargetHwnd clears the other two, so only one
    ''' lookup method is active at a time.
    ''' </summary>
    Public Property ClassName() As String
        Get
            ClassName = strClassName
        End Get
        Set(ByVal Value As String)
            strClassName = Value
            strCaptionName = ""
            m_iTargetHwnd = 0
        End Set
    End Property

    Public Property CaptionName() As String
        Get
            CaptionName = strCaptionName
        End Get
        Set(ByVal Value As String)
            strCaptionName = Value
            strClassName = ""
            m_iTargetHwnd = 0
        End Set

    End Property

    Public Property TargetHwnd() As Integer
        Get
            TargetHwnd = m_iTargetHwnd
        End Get
        Set(ByVal Value As Integer)
            m_iTargetHwnd = Value
            strCaptionName = ""
            strClassName = ""
        End Set

    End Property


    Public Property ShellEndProcessID() As Integer
        Get
            ShellEndProcessID = m_iShellEndProcessID
        End Get
        Set(ByVal Value As Integer)
            m_iShellEndProcessID = Value
        End Set
    End Property

    ''' <summary>
    ''' Polls the exit code until it is no longer STILL_ACTIVE, calling DoEvents so this program's
    ''' windows keep processing messages while it waits.
    ''' </summary>
    Sub WaitShellEnd()
        If m_iShellEndProcessID = 0 Then Exit Sub
        Dim lpExitCode As Integer
        Dim lResult As Integer
        Dim lHandle As Integer
        lHandle = OpenProcess(PROCESS_QUERY_INFORMATION, 1, m_iShellEndProcessID)
        Do
            lResult = GetExitCodeProcess(lHandle, lpExitCode)
            Application.DoEvents()
        Loop While lpExitCode = STILL_ACTIVE
        lResult = CloseHandle(lHandle)
    End Sub

    ''' <summary>
    ''' The reverse of WaitShellEnd: it polls until the process reports STILL_ACTIVE, meaning it is
    ''' running. It returns at once when the process cannot be opened or reports another exit
    ''' code, as it has then ended.
    ''' </summary>
    Sub WaitShellStart()
        If m_iShellEndProcessID = 0 Then Exit Sub
        Dim lpExitCode As Integer
        Dim lResult As Integer
        Dim lHandle As Integer
        lHandle = OpenProcess(PROCESS_QUERY_INFORMATION, 1, m_iShellEndProcessID)
        Do
            lResult = GetExitCodeProcess(lHandle, lpExitCode)
            Application.DoEvents()
        Loop While lpExitCode <> STILL_ACTIVE And lResult = 0 And lHandle <> 0
        lResult = CloseHandle(lHandle)
    End Sub

End Module
