Imports System.Threading
Imports VelleLio

''' <summary>Start: Main takes the language from the VelleLio.ini beside the exe.</summary>
Public Class SubMainTests
    <Fact>
    Public Sub CountrySwitch1041GivesJapaneseAndNoFileGivesEnglish()
        ' The ini is placed beside the assembly that holds frmMain.
        Dim ini As String = Path.Combine(Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "VelleLio.ini")
        Dim lines As New List(Of String) From {"[SETTING]"}
        lines.AddRange(Enumerable.Repeat("0", 15))
        ' A header, fifteen zero entries, then 1041, the Windows locale ID for Japanese.
        lines.Add("1041")
        File.WriteAllLines(ini, lines)
        ' The UI culture is restored in Finally so a Japanese run does not carry over into other
        ' tests.
        Dim culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Assert.Equal("十字・円", RunMain())
            ' With no ini, the second run must fall back to English.
            File.Delete(ini)
            Assert.Equal("Crosshair, circles", RunMain())
        Finally
            ' Deleting again covers an assertion that fails before the first delete.
            File.Delete(ini)
            Thread.CurrentThread.CurrentUICulture = culture
        End Try
    End Sub

    ''' <summary>Runs Main until its window has loaded, and returns the first entry of its mark list.</summary>
    Private Function RunMain() As String
        Dim firstMark As String = Nothing
        WriteCapture(Settings())
        ' A Windows Forms timer ticks on the message loop that Main runs, so it can poll the form
        ' every 10 ms.
        Using poll As New Windows.Forms.Timer With {.Interval = 10, .Enabled = True}
            AddHandler poll.Tick, Sub()
                                      Dim form As frmMain = Application.OpenForms.OfType(Of frmMain)().LastOrDefault()
                                      ' The Nothing check makes only the first tick that sees a
                                      ' filled list take the entry and close the form; the test
                                      ' relies on the close to let Main return.
                                      If form IsNot Nothing AndAlso form.cmbMark.Items.Count > 0 AndAlso firstMark Is Nothing Then
                                          firstMark = form.cmbMark.Items(0)
                                          form.Close()
                                      End If
                                  End Sub
            basSubMain.Main()
        End Using
        ' This stays Nothing if no loaded form ever showed a mark.
        Return firstMark
    End Function
End Class
