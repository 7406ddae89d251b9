' Starts the application: it reads two switches from an .ini file beside the executable, picks the
' UI culture from them, and allows only one running instance by means of a named mutex. Then it
' runs frmMain on this STA thread.
Option Explicit On
Option Strict On

Imports System.Threading
Imports System.Runtime.InteropServices

Module basSubMain

    <DllImport("kernel32", EntryPoint:="GetUserDefaultLCID")> _
    Private Function GetUserDefaultLCID() As Integer 'GetSystemDefaultLCIDに変更可
    End Function

    Private _mutex As Mutex

    <STAThread()> _
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim lProductSw As Long
        Dim lCountrySw As Long
        lProductSw = 0
        lCountrySw = 0
        Dim sFileName As String
        ' The settings file is named after the application title, for example its title plus
        ' ".ini", in the executable's folder.
        sFileName = My.Application.Info.DirectoryPath + "\" + My.Application.Info.Title + ".ini"
        If FileOpenTest(sFileName) = True Then
            Dim iFile As Integer
            Dim sLineData As String
            iFile = FreeFile()

            ' ---------------------------------------------
            FileOpen(iFile, sFileName, OpenMode.Input, OpenAccess.Read)
            ' ---------------------------------------------

            sLineData = LineInput(iFile)
            If sLineData = "[SETTING]" Then
                ' A file that ends early keeps the switches read so far and is still closed.
                On Error GoTo CloseSettingFile
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                sLineData = LineInput(iFile)
                lProductSw = CLng(Val(sLineData))
                sLineData = LineInput(iFile)
                lCountrySw = CLng(Val(sLineData))
            End If

CloseSettingFile:
            ' ---------------------------------------------
            FileClose(iFile)
            ' ---------------------------------------------
            On Error GoTo 0
        End If

        Dim iLcid As Integer
        ' A nonzero product switch uses the user's locale; otherwise the country switch itself is
        ' taken as the locale id.
        If CBool(lProductSw) = True Then
            iLcid = GetUserDefaultLCID()
        Else
            iLcid = CInt(lCountrySw)
        End If

        ' A value of 1041 (&H411) selects ja-JP; any other value, including 0, selects "en".
        If iLcid = &H411 Then
            Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfoByIetfLanguageTag("ja-JP")
        Else
            Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfoByIetfLanguageTag("en")
        End If

        ' Kept in a module field so the mutex lives as long as Main. WaitOne(0) fails at once when
        ' another instance holds it, and Main then returns without showing a form.
        _mutex = New Mutex(False, "VelleLio")
        If _mutex.WaitOne(0, False) = False Then
            Exit Sub
        End If

        Application.Run(New frmMain())
    End Sub


End Module
