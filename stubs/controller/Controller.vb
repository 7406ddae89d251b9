' Stand-in for the capture controller (an optical probe control system) that VelleLio works
' beside. It lays a captured image, its negative and the settings in the temp folder, prints each
' message VelleLio posts to it, and sends each line typed on its standard input to VelleLio as an
' error text. It runs with mono on the stubs/win32 libraries.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Module Controller
    Private Const GWL_WNDPROC As Integer = -4
    Private Const USER_MSG_START As Integer = 0
    Private Const USER_MSG_CHAR As Integer = 1
    Private Const USER_MSG_END As Integer = 2

    Private Delegate Function WindowProc(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    <DllImport("user32")>
    Private Function RegisterWindowMessage(ByVal name As String) As Integer
    End Function

    <DllImport("user32")>
    Private Function PostMessage(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32")>
    Private Function SetWindowLong(ByVal hwnd As Integer, ByVal index As Integer, ByVal proc As IntPtr) As IntPtr
    End Function

    Private ReadOnly proc As WindowProc = AddressOf OnMessage
    Private ReadOnly names As New Dictionary(Of Integer, String)
    Private ReadOnly ended As New ManualResetEvent(False)
    Private ReadOnly csvBytes As New List(Of Byte)
    ' Texts travel in the ANSI code page of the culture, as on the controller's Windows.
    Private ReadOnly ansi As Encoding = Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
    Private velleLioHwnd As Integer

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: mono Controller.exe IMAGE")
            Return 2
        End If
        ' The terminal's encoding, whatever the culture's.
        Console.InputEncoding = Encoding.UTF8
        Console.OutputEncoding = New UTF8Encoding(False)
        Dim window As New NativeWindow()
        window.CreateHandle(New CreateParams() With {.Caption = "Controller"})
        Dim hwnd As Integer = window.Handle.ToInt32()
        For Each name As String In {"WM_SCICTL_INT", "WM_SCICTL_END", "WM_SCICTL_CSVSAVE", "WM_SCICTL_CPOINT", "WM_SCICTL_ERR"}
            names(RegisterWindowMessage(name)) = name
        Next
        WriteCapture(args(0), hwnd)
        SetWindowLong(hwnd, GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(proc))
        Console.WriteLine("Capture written to " & Path.GetTempPath() & "; start VelleLio.")

        Dim reader As New Thread(AddressOf SendErrorTexts) With {.IsBackground = True}
        reader.Start()
        ended.WaitOne()
        Return 0
    End Function

    ''' <summary>
    ''' Writes the image as SelrafenTemp.bmp, its colour negative as SelrafenTemp2.bmp, and the
    ''' settings with this window's handle on line 1, keeping the other lines of an existing file.
    ''' </summary>
    Private Sub WriteCapture(ByVal imagePath As String, ByVal hwnd As Integer)
        Dim temp As String = Path.GetTempPath()
        Dim settings() As String
        Using image As New Bitmap(imagePath)
            image.Save(temp & "SelrafenTemp.bmp", ImageFormat.Bmp)
            Using negative As New Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(negative)
                    g.DrawImage(image, 0, 0, image.Width, image.Height)
                End Using
                Dim data As BitmapData = negative.LockBits(New Rectangle(Point.Empty, negative.Size), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                Dim bytes(data.Stride * data.Height - 1) As Byte
                Marshal.Copy(data.Scan0, bytes, 0, bytes.Length)
                For i As Integer = 0 To bytes.Length - 1
                    ' Blue, green and red are inverted; every fourth byte is alpha.
                    If i Mod 4 <> 3 Then bytes(i) = 255 - bytes(i)
                Next
                Marshal.Copy(bytes, 0, data.Scan0, bytes.Length)
                negative.UnlockBits(data)
                negative.Save(temp & "SelrafenTemp2.bmp", ImageFormat.Bmp)
            End Using
            ' Mode 1, mark at the centre, step 100, Mark 1, x1.00, no shift, and a window that
            ' shows the half-size image beside the 150-pixel command column.
            settings = {"[SETTING]", "", "1", CStr(image.Width \ 2), CStr(image.Height \ 2), "100", "0", "0", "x1.00", "0.00", "0",
                        "0", CStr(Math.Max(image.Height \ 2 + 40, 300)), "0", CStr(image.Width \ 2 + 160), "0", "0", "0", ""}
        End Using
        Dim iniPath As String = temp & "VelleLio.ini"
        If File.Exists(iniPath) Then
            Dim existing() As String = File.ReadAllLines(iniPath)
            If existing.Length >= 19 AndAlso existing(0) = "[SETTING]" Then settings = existing.Take(19).ToArray()
        End If
        settings(1) = CStr(hwnd)
        File.WriteAllLines(iniPath, settings)
    End Sub

    Private Function OnMessage(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim name As String = Nothing
        If Not names.TryGetValue(msg, name) Then Return 0
        Select Case name
            Case "WM_SCICTL_INT"
                velleLioHwnd = wParam
                Console.WriteLine("INT: VelleLio's window is " & wParam)
            Case "WM_SCICTL_CPOINT"
                Console.WriteLine("CPOINT: " & If(wParam = 0, "positive", "negative") & " shown")
            Case "WM_SCICTL_CSVSAVE"
                If wParam = USER_MSG_START Then
                    csvBytes.Clear()
                ElseIf wParam = USER_MSG_CHAR Then
                    csvBytes.Add(CByte(lParam And &HFF))
                ElseIf wParam = USER_MSG_END Then
                    Console.WriteLine("CSVSAVE: " & ansi.GetString(csvBytes.ToArray()))
                End If
            Case "WM_SCICTL_END"
                Console.WriteLine("END")
                ended.Set()
        End Select
        Return 0
    End Function

    ''' <summary>Sends each line read as WM_SCICTL_ERR: START, a byte a message, END.</summary>
    Private Sub SendErrorTexts()
        Dim msg As Integer = RegisterWindowMessage("WM_SCICTL_ERR")
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            If velleLioHwnd = 0 Then
                Console.WriteLine("No INT from VelleLio yet: not sent.")
            Else
                PostMessage(velleLioHwnd, msg, USER_MSG_START, 0)
                For Each b As Byte In ansi.GetBytes(line)
                    PostMessage(velleLioHwnd, msg, USER_MSG_CHAR, b)
                Next
                PostMessage(velleLioHwnd, msg, USER_MSG_END, 0)
            End If
            line = Console.ReadLine()
        Loop
    End Sub
End Module
