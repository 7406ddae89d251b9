' Form that closes itself when its exit button is clicked.
Imports System.IO.Ports

Public Class frmMsgBox

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' Dispose closes and frees the form, so this instance cannot be shown again.
        Dispose()
    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
