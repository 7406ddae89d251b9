' Shows a captured image, lets the user place a target point on it with one of up to three marks,
' and keeps that point and the view settings in a settings file between runs. Load reads the
' temporary bitmaps and the settings and derives the native image size and all display values from
' them; the mouse handlers move the point, PictureBoxMarge rescales for the zoom combo, and Paint
' draws from the fields they leave behind. The point, the handle ends and the clip box are held
' both in native image pixels and in display pixels of PictureBox1, so a change to one must
' recompute the other through the ratio of m_lMargeDefX/Y to the box size. FormClosing can refuse
' to close while the point is unusable, and FormClosed asks whether to keep a moved point, writes
' the settings in the order Load reads them and notifies basMessageProc.
Imports System.Runtime.InteropServices

Public Class frmMain
    ''' <summary>
    ''' The empty body is never run; DllImport binds the call to user32's GetSystemMetrics, which
    ''' Load and Resize use to take the caption and frame sizes off the form size.
    ''' </summary>
    <DllImport("user32", _
CharSet:=CharSet.Ansi, _
ExactSpelling:=True, _
EntryPoint:="GetSystemMetrics", _
SetLastError:=True)> _
Public Shared Function GetSystemMetrics( _
    ByVal nIndex As Integer _
) As Integer

    End Function

    ''' <summary>
    ''' Win32 metric indexes for the caption height and the sizing frame's width and height.
    ''' </summary>
    Const SM_CYCAPTION As Integer = 4
    Const SM_CXFRAME As Integer = 32
    Const SM_CYFRAME As Integer = 33
    ''' <summary>
    ''' Half the side of the clip square, divided by m_lScanStep to give pixels: at a step of 100 it
    ''' is 20 pixels, against a full side of 4000 / 100 = 40.
    ''' </summary>
    Const ORG_OFFSET As Integer = 2000

    ''' <summary>
    ''' Zoom exponents: Min and Max bound the cmbMarge items, Now is the one chosen there, and
    ''' m_lMargeCnt is Now after the scan-step offset, the exponent PictureBoxMarge applies.
    ''' </summary>
    Dim m_lMargeCntMin As Long
    Dim m_lMargeCntMax As Long
    Dim m_lMargeCntNow As Long
    Dim m_lMargeCnt As Long

    ''' <summary>
    ''' Native pixel size of the bitmap, taken once in Load; every conversion between native and
    ''' display pixels uses it.
    ''' </summary>
    Dim m_lMargeDefX As Long
    Dim m_lMargeDefY As Long
    ''' <summary>
    ''' The point in native pixels. The Back copies hold the point as loaded or as last accepted at
    ''' close, and they are what FormClosed saves.
    ''' </summary>
    Dim m_lBlackCircleX As Long
    Dim m_lBlackCircleY As Long
    Dim m_lBlackCircleXBack As Long
    Dim m_lBlackCircleYBack As Long
    ''' <summary>
    ''' m_lPixNow is the point in native pixels and m_lNow the same point in display pixels of
    ''' PictureBox1, where Paint draws modes 0 and 1.
    ''' </summary>
    Dim m_lPixNowX As Long
    Dim m_lPixNowY As Long
    Dim m_lNowX As Long
    Dim m_lNowY As Long
    ''' <summary>
    ''' Last pointer position over the box in display pixels, clamped to its bounds by MouseMove.
    ''' </summary>
    Dim m_lLocationX As Long
    Dim m_lLocationY As Long
    Dim m_lLine01X1 As Long
    Dim m_lLine01X2 As Long
    Dim m_lLine01Y1 As Long
    Dim m_lLine01Y2 As Long
    Dim m_lLine02X1 As Long
    Dim m_lLine02X2 As Long
    Dim m_lLine02Y1 As Long
    Dim m_lLine02Y2 As Long
    Dim m_lLine03X1 As Long
    Dim m_lLine03X2 As Long
    Dim m_lLine03Y1 As Long
    Dim m_lLine03Y2 As Long
    Dim m_lLine04X1 As Long
    Dim m_lLine04X2 As Long
    Dim m_lLine04Y1 As Long
    Dim m_lLine04Y2 As Long
    Dim m_lLine05X1 As Long
    Dim m_lLine05X2 As Long
    Dim m_lLine05Y1 As Long
    Dim m_lLine05Y2 As Long
    Dim m_lLine06X1 As Long
    Dim m_lLine06X2 As Long
    Dim m_lLine06Y1 As Long
    Dim m_lLine06Y2 As Long
    Dim m_lLine07X1 As Long
    Dim m_lLine07X2 As Long
    Dim m_lLine07Y1 As Long
    Dim m_lLine07Y2 As Long
    Dim m_lLine08X1 As Long
    Dim m_lLine08X2 As Long
    Dim m_lLine08Y1 As Long
    Dim m_lLine08Y2 As Long
    Dim m_lLine09X1 As Long
    Dim m_lLine09X2 As Long
    Dim m_lLine09Y1 As Long
    Dim m_lLine09Y2 As Long
    Dim m_lLine10X1 As Long
    Dim m_lLine10X2 As Long
    Dim m_lLine10Y1 As Long
    Dim m_lLine10Y2 As Long
    ''' <summary>
    ''' Ends of the two line-cross segments in display pixels; the Pix fields below hold them in
    ''' native pixels. LineCrossRefresh and the drag set both, and PictureBoxMarge turns the native
    ''' ones back into display ones.
    ''' </summary>
    Dim m_lLine11X1 As Long
    Dim m_lLine11X2 As Long
    Dim m_lLine11Y1 As Long
    Dim m_lLine11Y2 As Long
    Dim m_lLine12X1 As Long
    Dim m_lLine12X2 As Long
    Dim m_lLine12Y1 As Long
    Dim m_lLine12Y2 As Long
    Dim m_lLine11X1Pix As Long
    Dim m_lLine11X2Pix As Long
    Dim m_lLine11Y1Pix As Long
    Dim m_lLine11Y2Pix As Long
    Dim m_lLine12X1Pix As Long
    Dim m_lLine12X2Pix As Long
    Dim m_lLine12Y1Pix As Long
    Dim m_lLine12Y2Pix As Long
    ''' <summary>
    ''' m_lCircleSize is the base of m_lCircleSizeMerge, the diameter of the mode 0 and 1 marks in
    ''' display pixels; m_lCircleSize2 is the handle diameter and also sets how far the handles
    ''' start from the point.
    ''' </summary>
    Dim m_lCircleSize As Long
    Dim m_lCircleSize2 As Long
    Dim m_lCircleSizeMerge As Long
    ''' <summary>
    ''' Scan step from the settings, 100 by default; it offsets the zoom exponent and divides the
    ''' circle base, the clip offsets and the shift.
    ''' </summary>
    Dim m_lScanStep As Long
    Dim m_lTargetMarkMode As Long
    ''' <summary>
    ''' Flag from the settings: 0 shows no mark and allows no dragging, 1 and 3 add the clip check
    ''' and the save prompt, 2 hides the third mark unless it was the saved choice.
    ''' </summary>
    Dim m_lOrgSettingFlg As Long
    ''' <summary>
    ''' Drag state for MouseMove: the first is 1 when the last move had a button held, the second is
    ''' the grabbed handle, 1 to 4, or 0 for none.
    ''' </summary>
    Dim m_lMouseMoveDelayFlag As Long
    Dim m_lMouseMoveDelayFlag2 As Long
    Dim m_lSplitCommandWidth As Long
    Dim m_lSplitCommandLeft As Long
    ''' <summary>
    ''' The crossing in display pixels, where the yellow circle is drawn.
    ''' </summary>
    Dim m_lCrossX As Long
    Dim m_lCrossY As Long
    ''' <summary>
    ''' 1 while the line-cross segments do not meet; it hides the yellow circle and blocks closing.
    ''' </summary>
    Dim m_lNotLineCrossEffectFlag As Long
    Dim m_sIniFileSavePath As String
    Dim m_sBmpFilePath As String
    Dim m_sBmpFilePath2 As String
    ''' <summary>
    ''' Last cmbMark index seen, so its change handler rebuilds the handles only on a real change.
    ''' </summary>
    Dim m_iMarkSelectedIndexBackup As Integer
    ''' <summary>
    ''' Window handle read from the settings, saved back unchanged and handed to basMessageProc in
    ''' Load.
    ''' </summary>
    Dim m_iTargetHwnd As Integer
    ''' <summary>
    ''' Non-zero makes tmrTimer show a message once after Load.
    ''' </summary>
    Dim m_iMsgBoxDispFlag As Integer
    Dim m_sMarge As String
    ''' <summary>
    ''' Clip box in display pixels for Paint; the Pix fields below are the same box in native pixels
    ''' for the check in FormClosing.
    ''' </summary>
    Dim m_lOrgSetClipTop As Long
    Dim m_lOrgSetClipHeight As Long
    Dim m_lOrgSetClipLeft As Long
    Dim m_lOrgSetClipWidth As Long
    ''' <summary>
    ''' m_lOrgSetShiftPix is this shift in pixels, m_dOrgSetShift × 1000 / step, so at a step of 100
    ''' one unit is 10 pixels.
    ''' </summary>
    Dim m_dOrgSetShift As Double
    Dim m_lOrgSetClipTopPix As Long
    Dim m_lOrgSetClipHeightPix As Long
    Dim m_lOrgSetClipLeftPix As Long
    Dim m_lOrgSetClipWidthPix As Long
    Dim m_lOrgSetShiftPix As Long
    Dim m_lOrgSetShiftEnable As Long
    ''' <summary>
    ''' These two are only read from and written back to the settings file here.
    ''' </summary>
    Dim m_lLcidAutoSelect As Long
    Dim m_lLcid As Long
    ''' <summary>
    ''' 0 shows the first bitmap, any other value the second; cmdNegPos toggles it.
    ''' </summary>
    Dim m_lDispNegPosInvert As Long
    ''' <summary>
    ''' Last save path, offered again by cmdSave and kept in the settings.
    ''' </summary>
    Dim m_sSaveDataFilePath As String

    ''' <summary>
    ''' Runs after FormClosing has let the close go ahead. Asks whether a moved point should be
    ''' kept, then writes one value per line under a [SETTING] header; Load reads the lines back by
    ''' position alone, so any line added, dropped or moved here must change in Load the same way.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim iFile As Integer
        Dim sOut As String

        ' Load closes the form without an image when the capture files cannot be opened. The
        ' settings file, which it has not read then, is left as it is.
        If PictureBox1.Image Is Nothing Then Exit Sub

        ' Only flags 1 and 3 offer to keep a moved point; for the other flags the saved position
        ' stays what Load read.
        If (m_lOrgSettingFlg = 1 Or m_lOrgSettingFlg = 3) Then
            ' The Back fields still hold the position loaded at startup, so a difference means the
            ' user moved the point.
            If (m_lBlackCircleXBack <> m_lBlackCircleX) Or (m_lBlackCircleYBack <> m_lBlackCircleY) Then
                Dim rm As New Resources.ResourceManager("VelleLio.frmMain", GetType(VelleLio.frmMain).Assembly)
                Dim dgrPtn As DialogResult

                dgrPtn = MessageBox.Show(rm.GetString("MsgBox005_001"), rm.GetString("MsgBox005_002"), _
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                                        MessageBoxDefaultButton.Button2)
                ' Answering No leaves the Back fields as they were, so the old point is written
                ' and the move is lost.
                If (dgrPtn = Windows.Forms.DialogResult.Yes) Then
                    If (m_lOrgSetShiftEnable = 0) Then
                        m_lBlackCircleXBack = m_lBlackCircleX
                        m_lBlackCircleYBack = m_lBlackCircleY
                    Else
                        ' With the shift enabled Y is saved as the image centre and the vertical
                        ' place goes into m_dOrgSetShift instead. Example: m_lMargeDefY 600,
                        ' m_lOrgSetShiftPix 0, Y 280 and a step of 100 give (300 + 0 − 280) × 100
                        ' / 1000 = 2.00; Load turns that back into 2.00 × 1000 / 100 = 20 pixels.
                        m_lBlackCircleXBack = m_lBlackCircleX
                        m_lBlackCircleYBack = m_lMargeDefY / 2
                        m_dOrgSetShift = ((m_lMargeDefY / 2) + m_lOrgSetShiftPix - m_lBlackCircleY) * m_lScanStep / 1000#
                    End If
                End If
                rm = Nothing
            End If
        End If

        ' Load reads from the first line, so the header written below has to end up as the file's
        ' first line.
        basFileManager.OverWriteFileDelete(m_sIniFileSavePath)

        iFile = FreeFile()

        ' From here a failed open or write raises an exception out of the handler.
        On Error GoTo 0

        FileOpen(iFile, m_sIniFileSavePath, OpenMode.Append, OpenAccess.Write, OpenShare.Default)

        sOut = "[SETTING]"
        PrintLine(iFile, sOut)
        ' Str puts a space before a non-negative number and Trim removes it; Load reads each line
        ' back with Val.
        sOut = Trim(Str(m_iTargetHwnd))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lOrgSettingFlg))
        PrintLine(iFile, sOut)
        ' The Back values are written, not the current point, so only the point loaded or a move
        ' accepted above is kept.
        sOut = Trim(Str(m_lBlackCircleXBack))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lBlackCircleYBack))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lScanStep))
        PrintLine(iFile, sOut)
        ' Load restores this index after filling cmbMark, so it must name an item Load adds for
        ' the saved flag.
        sOut = Trim(Str(cmbMark.SelectedIndex))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_iMsgBoxDispFlag))
        PrintLine(iFile, sOut)
        ' The zoom combo's text as last chosen, such as x2.00; Load puts it back into
        ' cmbMarge.Text.
        sOut = m_sMarge
        PrintLine(iFile, sOut)
        ' Two decimals, so 2 is written as 2.00; Load parses it with Val.
        sOut = Format(m_dOrgSetShift, "0.00")
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lOrgSetShiftEnable))
        PrintLine(iFile, sOut)
        ' A minimized window is saved at the place and size it had before, so it reopens in view.
        Dim rcWindow As Rectangle = If(Me.WindowState = FormWindowState.Minimized, Me.RestoreBounds, Me.Bounds)
        sOut = Trim(Str(rcWindow.Top))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(rcWindow.Height))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(rcWindow.Left))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(rcWindow.Width))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lLcidAutoSelect))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lLcid))
        PrintLine(iFile, sOut)
        sOut = Trim(Str(m_lDispNegPosInvert))
        PrintLine(iFile, sOut)
        sOut = Trim(m_sSaveDataFilePath)
        PrintLine(iFile, sOut)

        FileClose(iFile)

        basMessageProc.MessageSendEnd()

    End Sub

    ''' <summary>
    ''' Runs before FormClosed and can keep the form open; each failing check shows its own message,
    ''' and both can show on one close.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim rm As New Resources.ResourceManager("VelleLio.frmMain", GetType(VelleLio.frmMain).Assembly)

        ' With the line-cross mark, closing is refused while the two segments do not meet, because
        ' the point was then reset to the centre rather than taken from them.
        If (cmbMark.SelectedIndex = 2) Then
            If (m_lNotLineCrossEffectFlag <> 0) Then
                MessageBox.Show(rm.GetString("MsgBox001_001"), rm.GetString("MsgBox001_002"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                                MessageBoxDefaultButton.Button1)
                e.Cancel = True
            End If
        End If

        ' For flags 1 and 3 the point, in native pixels, must lie inside the clip box, edges
        ' included. Example: left 380 and width 40 accept X from 380 to 420, and X = 421 cancels
        ' the close. With the shift disabled the box is the whole image.
        If (m_lOrgSettingFlg = 1) Or (m_lOrgSettingFlg = 3) Then
            If (m_lBlackCircleX < m_lOrgSetClipLeftPix) Or (m_lBlackCircleX > m_lOrgSetClipLeftPix + m_lOrgSetClipWidthPix) _
                Or (m_lBlackCircleY < m_lOrgSetClipTopPix) Or (m_lBlackCircleY > m_lOrgSetClipTopPix + m_lOrgSetClipHeightPix) Then
                MessageBox.Show(rm.GetString("MsgBox002_001"), rm.GetString("MsgBox002_002"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                                MessageBoxDefaultButton.Button1)
                e.Cancel = True
            End If
        End If

        rm = Nothing
    End Sub

    ''' <summary>
    ''' Sets defaults first, so any value missing from the settings file keeps them, then loads the
    ''' image, reads the settings, lays out the controls and derives the display values from native
    ''' pixels. basMessageProc is told about the form last.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim rm As New Resources.ResourceManager("VelleLio.frmMain", GetType(VelleLio.frmMain).Assembly)
        Dim iFile As Integer
        Dim txtStr As String
        Dim txtMarkIndex As String
        Dim lCnt As Long
        Dim sngX As Single

        m_lCircleSize = 60000
        m_lCircleSize2 = 10
        m_lSplitCommandWidth = 150
        m_lSplitCommandLeft = 135
        m_lNotLineCrossEffectFlag = 0
        m_sSaveDataFilePath = ""
        m_iTargetHwnd = 0
        m_lOrgSettingFlg = 1
        m_lScanStep = 100
        txtMarkIndex = "0"
        m_iMsgBoxDispFlag = 0
        m_sMarge = "x1.00"
        m_dOrgSetShift = 0
        m_lOrgSetShiftEnable = 0
        ' Default window place and size, replaced by the saved bounds when the settings file has
        ' them.
        Me.Top = 1
        Me.Height = 480
        Me.Left = 1
        Me.Width = 640
        m_lLcidAutoSelect = 0
        m_lLcid = 0
        m_lDispNegPosInvert = 0
        ' The settings file is named after the application title and, like both bitmaps, lives in
        ' the temporary folder.
        m_sIniFileSavePath = basFileManager.GetTempFolderPath & My.Application.Info.Title & ".ini"
        m_sBmpFilePath = basFileManager.GetTempFolderPath & "SelrafenTemp.bmp"
        m_sBmpFilePath2 = basFileManager.GetTempFolderPath & "SelrafenTemp2.bmp"

        ' Both bitmaps must be openable, since DispNegPosInvert can switch to the second one
        ' later; if either fails the form closes before anything else is set, and FormClosed then
        ' skips saving.
        If (basFileManager.FileOpenTest(m_sBmpFilePath) = True) And (basFileManager.FileOpenTest(m_sBmpFilePath2) = True) Then
            PictureBox1.Image = Image.FromFile(m_sBmpFilePath)
        Else
            MessageBox.Show(rm.GetString("MsgBox003_001"), rm.GetString("MsgBox003_002"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation, _
                                MessageBoxDefaultButton.Button1)
            rm = Nothing
            Me.Close()
            Exit Sub
        End If
        ' AutoSize makes the box exactly the bitmap's size, so the two reads below give the native
        ' pixel size; Zoom then stretches the image over whatever size PictureBoxMarge gives the
        ' box.
        PictureBox1.SizeMode = PictureBoxSizeMode.AutoSize
        m_lMargeDefY = PictureBox1.Height
        m_lMargeDefX = PictureBox1.Width
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        ' The default mark is the centre of the image, whose size is known from here on.
        m_lBlackCircleX = m_lMargeDefX / 2
        m_lBlackCircleY = m_lMargeDefY / 2


        ' With no file all defaults above stay. A first line other than [SETTING] skips straight
        ' to closing the file, which keeps the defaults too.
        If (basFileManager.FileOpenTest(m_sIniFileSavePath)) Then
            iFile = FreeFile()

            FileOpen(iFile, m_sIniFileSavePath, OpenMode.Input, OpenAccess.Read, OpenShare.Default)

            txtStr = LineInput(iFile)
            If (txtStr = "[SETTING]") Then
                ' A file that ends early keeps the values read so far and is still closed.
                On Error GoTo CloseSettingFile

                txtStr = LineInput(iFile)
                ' Val takes the leading number of a line and gives 0 for text that does not start
                ' with one.
                m_iTargetHwnd = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lOrgSettingFlg = Val(txtStr)

                txtStr = LineInput(iFile)
                ' The saved position, in native pixels, replaces the image centre set above.
                m_lBlackCircleX = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lBlackCircleY = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lScanStep = Val(txtStr)

                txtStr = LineInput(iFile)
                txtMarkIndex = txtStr

                txtStr = LineInput(iFile)
                m_iMsgBoxDispFlag = Val(txtStr)

                txtStr = LineInput(iFile)
                m_sMarge = txtStr

                txtStr = LineInput(iFile)
                m_dOrgSetShift = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lOrgSetShiftEnable = Val(txtStr)

                txtStr = LineInput(iFile)
                Me.Top = Val(txtStr)

                txtStr = LineInput(iFile)
                Me.Height = Val(txtStr)

                txtStr = LineInput(iFile)
                Me.Left = Val(txtStr)

                txtStr = LineInput(iFile)
                Me.Width = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lLcidAutoSelect = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lLcid = Val(txtStr)

                txtStr = LineInput(iFile)
                m_lDispNegPosInvert = Val(txtStr)
                
                txtStr = LineInput(iFile)
                m_sSaveDataFilePath = txtStr
            End If

' Reached both after the last line and from any read error above; the file is closed either way
' and error trapping is turned off again.
CloseSettingFile:
            FileClose(iFile)
            On Error GoTo 0
        End If

        ' Shows the second bitmap if the saved setting asks for it; the one loaded above is then
        ' disposed.
        DispNegPosInvert()

        ' The Back copies record the point as loaded, so FormClosed can tell later whether it was
        ' moved.
        m_lBlackCircleXBack = m_lBlackCircleX
        m_lBlackCircleYBack = m_lBlackCircleY

        ' With flag 0 only the zoom controls remain; Paint draws no mark and MouseMove does not
        ' move the point for this flag.
        If (m_lOrgSettingFlg = 0) Then
            lblMark.Visible = False
            cmbMark.Visible = False
            lblMarge.Visible = True
            cmbMarge.Visible = True
            lblXy.Visible = False
        End If

        ' Same layout as frmMain_Resize: Panel1 fills the client height and all but
        ' m_lSplitCommandWidth pixels of the width, and the command column starts
        ' m_lSplitCommandLeft pixels from the form's right edge. The two copies must stay alike.
        Panel1.Height = Me.Height - GetSystemMetrics(SM_CYCAPTION) - GetSystemMetrics(SM_CYFRAME) * 2
        Panel1.Width = Me.Width - GetSystemMetrics(SM_CXFRAME) * 2 - m_lSplitCommandWidth
        lblMark.Left = Me.Width - m_lSplitCommandLeft
        cmbMark.Left = Me.Width - m_lSplitCommandLeft
        lblMarge.Left = Me.Width - m_lSplitCommandLeft
        cmbMarge.Left = Me.Width - m_lSplitCommandLeft
        lblXy.Left = Me.Width - m_lSplitCommandLeft
        cmdSave.Left = Me.Width - m_lSplitCommandLeft
        cmdNegPos.Left = Me.Width - m_lSplitCommandLeft
        Button1.Left = Me.Width - m_lSplitCommandLeft

        ' Exponents −2 to 2 give the items x0.25, x0.50, x1.00, x2.00 and x4.00;
        ' cmbMarge_SelectedIndexChanged finds the exponent again by parsing the chosen text.
        m_lMargeCntMin = -2
        m_lMargeCntMax = 2
        m_lMargeCntNow = 0
        For lCnt = m_lMargeCntMin To m_lMargeCntMax
            sngX = 2 ^ lCnt
            cmbMarge.Items.Add("x" & Format(sngX, "0.00"))
        Next

        ' The applied exponent is the chosen one lowered by the scan step: 200 keeps it, 50 lowers
        ' it by 2 and any other step by 1. For steps 200, 100 and 50 the box becomes zoom × step /
        ' 200 of the native size, so x1.00 at a step of 100 shows the image at half size.
        If (m_lScanStep = 200) Then
            m_lMargeCnt = m_lMargeCntNow
        ElseIf (m_lScanStep = 50) Then
            m_lMargeCnt = m_lMargeCntNow - 2
        Else
            m_lMargeCnt = m_lMargeCntNow - 1
        End If

        ' Diameter of the zoom-scaled marks in display pixels: 60000 / step, times box size over
        ' native size. With a step of 100 and the box at native size this is 600.
        m_lCircleSizeMerge = m_lCircleSize / m_lScanStep / (m_lMargeDefY / PictureBox1.Height)

        cmbMarge.Text = m_sMarge

        ' Native point to display coordinates and back, so m_lPixNowX/Y sit on the display grid.
        m_lNowY = m_lBlackCircleY / (m_lMargeDefY / PictureBox1.Height)
        m_lNowX = m_lBlackCircleX / (m_lMargeDefX / PictureBox1.Width)
        m_lPixNowY = (m_lMargeDefY / PictureBox1.Height) * m_lNowY
        m_lPixNowX = (m_lMargeDefX / PictureBox1.Width) * m_lNowX

        ' Saved shift in pixels: m_dOrgSetShift × 1000 / step, so 1.50 at a step of 100 is 15
        ' pixels.
        m_lOrgSetShiftPix = m_dOrgSetShift * 1000# / m_lScanStep
        ' Without the shift the clip box is the whole image, 0 to size − 1. With it, a square of
        ' 4000 / step pixels centred on the image and moved down by the shift: 800 × 600, step 100
        ' and shift 15 give left 380, top 300 − 20 + 15 = 295 and a 40 pixel side.
        If (m_lOrgSetShiftEnable = 0) Then
            m_lOrgSetClipTopPix = 0
            m_lOrgSetClipHeightPix = m_lMargeDefY - 1
            m_lOrgSetClipLeftPix = 0
            m_lOrgSetClipWidthPix = m_lMargeDefX - 1
        Else
            m_lOrgSetClipTopPix = CLng(m_lMargeDefY / 2) - (ORG_OFFSET / m_lScanStep) + m_lOrgSetShiftPix
            m_lOrgSetClipHeightPix = (4000# / m_lScanStep)
            m_lOrgSetClipLeftPix = CLng(m_lMargeDefX / 2) - (ORG_OFFSET / m_lScanStep)
            m_lOrgSetClipWidthPix = (4000# / m_lScanStep)
        End If
        ' Display copies of the clip box, read only by Paint; PictureBoxMarge recomputes them on
        ' each zoom change.
        m_lOrgSetClipTop = PictureBox1.Height * m_lOrgSetClipTopPix / m_lMargeDefY
        m_lOrgSetClipHeight = PictureBox1.Height * m_lOrgSetClipHeightPix / m_lMargeDefY
        m_lOrgSetClipLeft = PictureBox1.Width * m_lOrgSetClipLeftPix / m_lMargeDefX
        m_lOrgSetClipWidth = PictureBox1.Width * m_lOrgSetClipWidthPix / m_lMargeDefX

        ' Flag 2 offers the third mark only when it was the saved choice, so a saved index of 2
        ' still names an added item.
        If (m_lOrgSettingFlg = 2) Then
            cmbMark.Items.Add(rm.GetString("TargetMark01"))
            cmbMark.Items.Add(rm.GetString("TargetMark02"))
            If (txtMarkIndex = "2") Then
                cmbMark.Items.Add(rm.GetString("TargetMark03"))
            End If
        Else
            cmbMark.Items.Add(rm.GetString("TargetMark01"))
            cmbMark.Items.Add(rm.GetString("TargetMark02"))
            cmbMark.Items.Add(rm.GetString("TargetMark03"))
        End If

        rm = Nothing
        ' Setting the index raises cmbMark_SelectedIndexChanged.
        cmbMark.SelectedIndex = Val(txtMarkIndex)

        ' Called in any case, because cmbMark_SelectedIndexChanged skips it when the index equals
        ' m_iMarkSelectedIndexBackup, which starts at 0.
        LineCrossRefresh()

        ' The startup message is left to tmrTimer so that it shows after Load returns.
        If (m_iMsgBoxDispFlag <> 0) Then
            tmrTimer.Enabled = True
        End If

        cmbMarge.Select()

        ' 光学プローブ制御システムへの通知
        basMessageProc.TargetHwnd = m_iTargetHwnd
        ' The target handle from the settings is handed to basMessageProc before the two calls
        ' that pass this form's handle.
        basMessageProc.FuncLoad(Me.Handle)
        basMessageProc.MessageSendInit(Me.Handle)

    End Sub

    ''' <summary>
    ''' Rebuilds the line-cross handles around the current point: segment 11 runs horizontally
    ''' m_lCircleSize2 × 5 = 50 native pixels each side of it and segment 12 vertically the same,
    ''' each end converted to display pixels and kept inside the box. It then derives native copies
    ''' of the ends and the display place of the point, and clears the no-crossing flag, since the
    ''' new segments cross at the point.
    ''' </summary>
    Private Sub LineCrossRefresh()
        Dim lTmpX As Long

        ' Example: native 800 × 600 shown at 400 × 300 with the point at (400, 300) gives X1 = 400
        ' × 350 / 800 = 175, X2 = 225 and Y1 = Y2 = 150. The × 0 terms leave that coordinate on
        ' the point.
        lTmpX = PictureBox1.Width * (m_lBlackCircleX - (m_lCircleSize2 * 5)) / m_lMargeDefX
        ' Ends beyond the box are clamped to 0 to size − 1, so every handle lies inside the box.
        If (lTmpX < 0) Then
            m_lLine11X1 = 0
        ElseIf (lTmpX > PictureBox1.Width - 1) Then
            m_lLine11X1 = PictureBox1.Width - 1
        Else
            m_lLine11X1 = lTmpX
        End If

        lTmpX = PictureBox1.Height * (m_lBlackCircleY + (m_lCircleSize2 * 0)) / m_lMargeDefY
        If (lTmpX < 0) Then
            m_lLine11Y1 = 0
        ElseIf (lTmpX > PictureBox1.Height - 1) Then
            m_lLine11Y1 = PictureBox1.Height - 1
        Else
            m_lLine11Y1 = lTmpX
        End If

        lTmpX = PictureBox1.Width * (m_lBlackCircleX + (m_lCircleSize2 * 5)) / m_lMargeDefX
        If (lTmpX < 0) Then
            m_lLine11X2 = 0
        ElseIf (lTmpX > PictureBox1.Width - 1) Then
            m_lLine11X2 = PictureBox1.Width - 1
        Else
            m_lLine11X2 = lTmpX
        End If

        lTmpX = PictureBox1.Height * (m_lBlackCircleY - (m_lCircleSize2 * 0)) / m_lMargeDefY
        If (lTmpX < 0) Then
            m_lLine11Y2 = 0
        ElseIf (lTmpX > PictureBox1.Height - 1) Then
            m_lLine11Y2 = PictureBox1.Height - 1
        Else
            m_lLine11Y2 = lTmpX
        End If

        lTmpX = PictureBox1.Width * (m_lBlackCircleX - (m_lCircleSize2 * 0)) / m_lMargeDefX
        If (lTmpX < 0) Then
            m_lLine12X1 = 0
        ElseIf (lTmpX > PictureBox1.Width - 1) Then
            m_lLine12X1 = PictureBox1.Width - 1
        Else
            m_lLine12X1 = lTmpX
        End If

        lTmpX = PictureBox1.Height * (m_lBlackCircleY - (m_lCircleSize2 * 5)) / m_lMargeDefY
        If (lTmpX < 0) Then
            m_lLine12Y1 = 0
        ElseIf (lTmpX > PictureBox1.Height - 1) Then
            m_lLine12Y1 = PictureBox1.Height - 1
        Else
            m_lLine12Y1 = lTmpX
        End If

        lTmpX = PictureBox1.Width * (m_lBlackCircleX + (m_lCircleSize2 * 0)) / m_lMargeDefX
        If (lTmpX < 0) Then
            m_lLine12X2 = 0
        ElseIf (lTmpX > PictureBox1.Width - 1) Then
            m_lLine12X2 = PictureBox1.Width - 1
        Else
            m_lLine12X2 = lTmpX
        End If

        lTmpX = PictureBox1.Height * (m_lBlackCircleY + (m_lCircleSize2 * 5)) / m_lMargeDefY
        If (lTmpX < 0) Then
            m_lLine12Y2 = 0
        ElseIf (lTmpX > PictureBox1.Height - 1) Then
            m_lLine12Y2 = PictureBox1.Height - 1
        Else
            m_lLine12Y2 = lTmpX
        End If

        ' Native copies of the ends, which the crossing test in MouseMove and the rescaling in
        ' PictureBoxMarge read.
        m_lLine11X1Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine11X1
        m_lLine11Y1Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine11Y1
        m_lLine11X2Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine11X2
        m_lLine11Y2Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine11Y2
        m_lLine12X1Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine12X1
        m_lLine12Y1Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine12Y1
        m_lLine12X2Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine12X2
        m_lLine12Y2Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine12Y2

        m_lCrossX = m_lBlackCircleX / (m_lMargeDefX / PictureBox1.Width)
        m_lCrossY = m_lBlackCircleY / (m_lMargeDefY / PictureBox1.Height)
        ' m_lCrossX/Y place the yellow intersection circle in PictureBox1_Paint; m_lNowX/Y place
        ' the other marks.
        m_lPixNowX = m_lBlackCircleX
        m_lPixNowY = m_lBlackCircleY
        m_lNowX = m_lPixNowX / (m_lMargeDefX / PictureBox1.Width)
        m_lNowY = m_lPixNowY / (m_lMargeDefY / PictureBox1.Height)

        m_lNotLineCrossEffectFlag = 0

    End Sub

    Private Sub frmMain_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

    End Sub

    ''' <summary>
    ''' Click carries no position, so this uses the last spot MouseMove stored. Modes 0 and 1 move
    ''' the point there; the line-cross mode moves it only by dragging handles.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        If (cmbMark.SelectedIndex <> 2) Then
            m_lNowX = m_lLocationX
            m_lNowY = m_lLocationY

            ' Display to native pixels, clamped below the image size. Example: at double size
            ' (ratio 0.5) a location of 1599 gives 799.5, which rounds to 800 and is clamped to
            ' 799.
            m_lPixNowY = (m_lMargeDefY / PictureBox1.Height) * m_lNowY
            m_lPixNowX = (m_lMargeDefX / PictureBox1.Width) * m_lNowX
            If (m_lPixNowY >= m_lMargeDefY) Then m_lPixNowY = m_lMargeDefY - 1
            If (m_lPixNowX >= m_lMargeDefX) Then m_lPixNowX = m_lMargeDefX - 1

            m_lBlackCircleX = m_lPixNowX
            m_lBlackCircleY = m_lPixNowY

            lblXy.Text = "X=" & Trim(Str(m_lPixNowX)) & " : Y=" & Trim(Str(m_lPixNowY))

            m_lNotLineCrossEffectFlag = 0

            PictureBox1.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Stores the clamped pointer position on every move, for Click and the zoom change to use.
    ''' With a button held and a flag other than 0, mode 2 drags one handle and moves the point to
    ''' where the segments cross, while modes 0 and 1 move the point under the pointer.
    ''' m_lMouseMoveDelayFlag ends as 1 while a button is held, so the next move knows a drag is
    ''' going on.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        Dim dXa As Double
        Dim dXb As Double
        Dim dXc As Double
        Dim dXd As Double
        Dim dXx As Double
        Dim dYx As Double
        Dim lHandleRadius As Long

        m_lLocationX = e.Location.X
        m_lLocationY = e.Location.Y
        ' Clamped so that a drag outside the box still maps to its edge.
        If (m_lLocationX > PictureBox1.Width - 1) Then m_lLocationX = PictureBox1.Width - 1
        If (m_lLocationY > PictureBox1.Height - 1) Then m_lLocationY = PictureBox1.Height - 1
        If (m_lLocationX < 0) Then m_lLocationX = 0
        If (m_lLocationY < 0) Then m_lLocationY = 0

        If (e.Button <> Windows.Forms.MouseButtons.None) Then

            If (m_lOrgSettingFlg <> 0) Then
                If (cmbMark.SelectedIndex = 2) Then
                    ' 始点線１Pointを動かす
                    lHandleRadius = m_lCircleSize2 / 2
                    If ((((m_lLine11X1 + lHandleRadius) > m_lLocationX And (m_lLine11X1 - lHandleRadius) < m_lLocationX) And _
                            ((m_lLine11Y1 + lHandleRadius) > m_lLocationY And (m_lLine11Y1 - lHandleRadius) < m_lLocationY)) And m_lMouseMoveDelayFlag2 = 0) _
                            Or (m_lMouseMoveDelayFlag <> 0 And m_lMouseMoveDelayFlag2 = 1) Then
                        m_lMouseMoveDelayFlag2 = 1
                        m_lLine11X1 = m_lLocationX
                        m_lLine11Y1 = m_lLocationY
                        m_lLine11X1Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine11X1
                        m_lLine11Y1Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine11Y1
                        ' 始点線２Pointを動かす
                    ElseIf ((((m_lLine11X2 + lHandleRadius) > m_lLocationX And (m_lLine11X2 - lHandleRadius) < m_lLocationX) And _
                            ((m_lLine11Y2 + lHandleRadius) > m_lLocationY And (m_lLine11Y2 - lHandleRadius) < m_lLocationY)) And m_lMouseMoveDelayFlag2 = 0) _
                            Or (m_lMouseMoveDelayFlag <> 0 And m_lMouseMoveDelayFlag2 = 2) Then
                        m_lMouseMoveDelayFlag2 = 2
                        m_lLine11X2 = m_lLocationX
                        m_lLine11Y2 = m_lLocationY
                        m_lLine11X2Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine11X2
                        m_lLine11Y2Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine11Y2
                        ' 終点線１Pointを動かす
                    ElseIf ((((m_lLine12X1 + lHandleRadius) > m_lLocationX And (m_lLine12X1 - lHandleRadius) < m_lLocationX) And _
                            ((m_lLine12Y1 + lHandleRadius) > m_lLocationY And (m_lLine12Y1 - lHandleRadius) < m_lLocationY)) And m_lMouseMoveDelayFlag2 = 0) _
                            Or (m_lMouseMoveDelayFlag <> 0 And m_lMouseMoveDelayFlag2 = 3) Then
                        m_lMouseMoveDelayFlag2 = 3
                        m_lLine12X1 = m_lLocationX
                        m_lLine12Y1 = m_lLocationY
                        m_lLine12X1Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine12X1
                        m_lLine12Y1Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine12Y1
                        ' 終点線２Pointを動かす
                    ElseIf ((((m_lLine12X2 + lHandleRadius) > m_lLocationX And (m_lLine12X2 - lHandleRadius) < m_lLocationX) And _
                            ((m_lLine12Y2 + lHandleRadius) > m_lLocationY And (m_lLine12Y2 - lHandleRadius) < m_lLocationY)) And m_lMouseMoveDelayFlag2 = 0) _
                            Or (m_lMouseMoveDelayFlag <> 0 And m_lMouseMoveDelayFlag2 = 4) Then
                        m_lMouseMoveDelayFlag2 = 4
                        m_lLine12X2 = m_lLocationX
                        m_lLine12Y2 = m_lLocationY
                        m_lLine12X2Pix = (m_lMargeDefX / PictureBox1.Width) * m_lLine12X2
                        m_lLine12Y2Pix = (m_lMargeDefY / PictureBox1.Height) * m_lLine12Y2
                    Else
                        m_lMouseMoveDelayFlag2 = 0
                    End If

                    ' 始点線１と終点線１の会点を求める（Pix単位）
                    If (m_lLine11X1Pix - m_lLine11X2Pix = 0) Then
                        dXa = 0
                    Else
                        dXa = (m_lLine11Y1Pix - m_lLine11Y2Pix) / (m_lLine11X1Pix - m_lLine11X2Pix)
                    End If
                    dXb = m_lLine11Y1Pix - (dXa * m_lLine11X1Pix)

                    ' 始点線２と終点線２の会点を求める（Pix単位）
                    If (m_lLine12X2Pix - m_lLine12X1Pix = 0) Then
                        dXc = 0
                    Else
                        dXc = (m_lLine12Y2Pix - m_lLine12Y1Pix) / (m_lLine12X2Pix - m_lLine12X1Pix)
                    End If
                    dXd = m_lLine12Y1Pix - (dXc * m_lLine12X1Pix)

                    ' Pix単位での交点を求める
                    If (m_lLine11X1Pix - m_lLine11X2Pix = 0) Then
                        dXx = m_lLine11X1Pix
                        dYx = (dXc * dXx) + dXd
                    ElseIf (m_lLine12X1Pix - m_lLine12X2Pix = 0) Then
                        dXx = m_lLine12X1Pix
                        dYx = (dXa * dXx) + dXb
                    Else
                        If (dXa - dXc = 0) Then
                            dXx = 0
                            dYx = (dXa * dXx) + dXb
                        Else
                            dXx = (dXd - dXb) / (dXa - dXc)
                            dYx = (dXa * dXx) + dXb
                        End If
                    End If

                    ' 交点が点線１に含まれるかどうか判定
                    ' 交点が点線２に含まれるかどうか判定
                    If ((m_lLine11X1Pix <= m_lLine11X2Pix) And ((CLng(dXx) < m_lLine11X1Pix) Or (CLng(dXx) > m_lLine11X2Pix))) _
                        Or ((m_lLine11X1Pix >= m_lLine11X2Pix) And ((CLng(dXx) > m_lLine11X1Pix) Or (CLng(dXx) < m_lLine11X2Pix))) _
                        Or ((m_lLine12X1Pix <= m_lLine12X2Pix) And ((CLng(dXx) < m_lLine12X1Pix) Or (CLng(dXx) > m_lLine12X2Pix))) _
                        Or ((m_lLine12X1Pix >= m_lLine12X2Pix) And ((CLng(dXx) > m_lLine12X1Pix) Or (CLng(dXx) < m_lLine12X2Pix))) _
                        Or ((m_lLine11Y1Pix <= m_lLine11Y2Pix) And ((CLng(dYx) < m_lLine11Y1Pix) Or (CLng(dYx) > m_lLine11Y2Pix))) _
                        Or ((m_lLine11Y1Pix >= m_lLine11Y2Pix) And ((CLng(dYx) > m_lLine11Y1Pix) Or (CLng(dYx) < m_lLine11Y2Pix))) _
                        Or ((m_lLine12Y1Pix <= m_lLine12Y2Pix) And ((CLng(dYx) < m_lLine12Y1Pix) Or (CLng(dYx) > m_lLine12Y2Pix))) _
                        Or ((m_lLine12Y1Pix >= m_lLine12Y2Pix) And ((CLng(dYx) > m_lLine12Y1Pix) Or (CLng(dYx) < m_lLine12Y2Pix))) _
                        Then
                        ' 始点線と終点線の交点が無ければ0を返す。
                        ' かつ無いというフラグをTRUE
                        m_lBlackCircleX = m_lMargeDefX / 2
                        m_lBlackCircleY = m_lMargeDefY / 2
                        m_lNotLineCrossEffectFlag = 1
                    Else
                        ' 交点があれば、その値を返す
                        m_lBlackCircleX = dXx
                        m_lBlackCircleY = dYx

                        ' 無いというフラグをFALSE
                        m_lNotLineCrossEffectFlag = 0
                    End If

                    ' Passing the pixel point through display coordinates and back snaps it to the
                    ' display grid, the same way clicks are handled. It also leaves m_lCrossX/Y at
                    ' the yellow circle's display position.
                    m_lCrossX = m_lBlackCircleX / (m_lMargeDefX / PictureBox1.Width)
                    m_lCrossY = m_lBlackCircleY / (m_lMargeDefY / PictureBox1.Height)
                    m_lNowX = m_lCrossX
                    m_lNowY = m_lCrossY

                    m_lPixNowY = (m_lMargeDefY / PictureBox1.Height) * m_lNowY
                    m_lPixNowX = (m_lMargeDefX / PictureBox1.Width) * m_lNowX
                    If (m_lPixNowY >= m_lMargeDefY) Then m_lPixNowY = m_lMargeDefY - 1
                    If (m_lPixNowX >= m_lMargeDefX) Then m_lPixNowX = m_lMargeDefX - 1

                    m_lBlackCircleX = m_lPixNowX
                    m_lBlackCircleY = m_lPixNowY
                Else
                    ' Modes 0 and 1: the point follows the pointer through the same conversion and
                    ' clamp as a click.
                    m_lNowY = m_lLocationY
                    m_lNowX = m_lLocationX

                    m_lPixNowY = (m_lMargeDefY / PictureBox1.Height) * m_lNowY
                    m_lPixNowX = (m_lMargeDefX / PictureBox1.Width) * m_lNowX
                    If (m_lPixNowY >= m_lMargeDefY) Then m_lPixNowY = m_lMargeDefY - 1
                    If (m_lPixNowX >= m_lMargeDefX) Then m_lPixNowX = m_lMargeDefX - 1

                    m_lBlackCircleX = m_lPixNowX
                    m_lBlackCircleY = m_lPixNowY

                    m_lNotLineCrossEffectFlag = 0
                End If
            End If

            ' Remembered for the next move: a button held here means the following move continues
            ' the drag.
            m_lMouseMoveDelayFlag = 1
        Else
            m_lMouseMoveDelayFlag = 0
        End If

        ' Updated on every move, button or not; the label shows the native point, not the pointer.
        lblXy.Text = "X=" & Trim(Str(m_lPixNowX)) & " : Y=" & Trim(Str(m_lPixNowY))

        PictureBox1.Refresh()
    End Sub

    Private Sub PictureBox1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseWheel
    End Sub


    ''' <summary>
    ''' Resizes the box to the native size times 2 ^ m_lMargeCnt and recomputes each display value
    ''' from its native copy: the point, the handle ends, the crossing and the clip box. Native
    ''' values are not changed, so zooming does not move the point. Example: native 800 × 600 with
    ''' m_lMargeCnt −1 gives a 400 × 300 box.
    ''' </summary>
    Private Sub PictureBoxMarge()
        PictureBox1.Height = m_lMargeDefY * 2 ^ m_lMargeCnt
        PictureBox1.Width = m_lMargeDefX * 2 ^ m_lMargeCnt

        ' Stays the same on screen for one zoom text whatever the step: x1.00 gives 60000 / 100 ×
        ' 0.5 = 300 at a step of 100 and 60000 / 200 × 1 = 300 at a step of 200.
        m_lCircleSizeMerge = m_lCircleSize / m_lScanStep / (m_lMargeDefY / PictureBox1.Height)

        m_lPixNowX = m_lBlackCircleX
        m_lPixNowY = m_lBlackCircleY

        m_lNowX = m_lPixNowX / (m_lMargeDefX / PictureBox1.Width)
        m_lNowY = m_lPixNowY / (m_lMargeDefY / PictureBox1.Height)

        m_lLine11X1 = (PictureBox1.Width * m_lLine11X1Pix) / m_lMargeDefX
        m_lLine11Y1 = (PictureBox1.Height * m_lLine11Y1Pix) / m_lMargeDefY
        m_lLine11X2 = (PictureBox1.Width * m_lLine11X2Pix) / m_lMargeDefX
        m_lLine11Y2 = (PictureBox1.Height * m_lLine11Y2Pix) / m_lMargeDefY
        m_lLine12X1 = (PictureBox1.Width * m_lLine12X1Pix) / m_lMargeDefX
        m_lLine12Y1 = (PictureBox1.Height * m_lLine12Y1Pix) / m_lMargeDefY
        m_lLine12X2 = (PictureBox1.Width * m_lLine12X2Pix) / m_lMargeDefX
        m_lLine12Y2 = (PictureBox1.Height * m_lLine12Y2Pix) / m_lMargeDefY

        m_lCrossX = (PictureBox1.Width * m_lPixNowX) / m_lMargeDefX
        m_lCrossY = (PictureBox1.Height * m_lPixNowY) / m_lMargeDefY

        m_lOrgSetClipTop = PictureBox1.Height * m_lOrgSetClipTopPix / m_lMargeDefY
        m_lOrgSetClipHeight = PictureBox1.Height * m_lOrgSetClipHeightPix / m_lMargeDefY
        m_lOrgSetClipLeft = PictureBox1.Width * m_lOrgSetClipLeftPix / m_lMargeDefX
        m_lOrgSetClipWidth = PictureBox1.Width * m_lOrgSetClipWidthPix / m_lMargeDefX

        PictureBox1.Refresh()
    End Sub

    ''' <summary>
    ''' Draws from the display fields left by the other handlers, and nothing at all for flag 0. For
    ''' flags 1 and 3 with the shift enabled the clip box is outlined in blue first, then the mark
    ''' chosen in cmbMark is drawn.
    ''' </summary>
    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim lCirclePix3 As Long

        If (m_lOrgSettingFlg <> 0) Then
            If (m_lOrgSettingFlg = 1 Or m_lOrgSettingFlg = 3) Then
                If (m_lOrgSetShiftEnable <> 0) Then
                    e.Graphics.DrawLine(Pens.Blue, _
                                        m_lOrgSetClipLeft, _
                                        m_lOrgSetClipTop, _
                                        m_lOrgSetClipLeft + m_lOrgSetClipWidth, _
                                        m_lOrgSetClipTop)
                    e.Graphics.DrawLine(Pens.Blue, _
                                        m_lOrgSetClipLeft + m_lOrgSetClipWidth, _
                                        m_lOrgSetClipTop, _
                                        m_lOrgSetClipLeft + m_lOrgSetClipWidth, _
                                        m_lOrgSetClipTop + m_lOrgSetClipHeight)
                    e.Graphics.DrawLine(Pens.Blue, _
                                        m_lOrgSetClipLeft + m_lOrgSetClipWidth, _
                                        m_lOrgSetClipTop + m_lOrgSetClipHeight, _
                                        m_lOrgSetClipLeft, _
                                        m_lOrgSetClipTop + m_lOrgSetClipHeight)
                    e.Graphics.DrawLine(Pens.Blue, _
                                        m_lOrgSetClipLeft, _
                                        m_lOrgSetClipTop + m_lOrgSetClipHeight, _
                                        m_lOrgSetClipLeft, _
                                        m_lOrgSetClipTop)
                End If
            End If
            ' Mode 0: full-width and full-height lines through the point, plus a circle of
            ' diameter m_lCircleSizeMerge and one of half that, both centred on it.
            If (cmbMark.SelectedIndex = 0) Then
                ' マーク１の表示
                m_lLine01X1 = m_lNowX
                m_lLine01X2 = m_lNowX
                m_lLine01Y1 = 0
                m_lLine01Y2 = PictureBox1.Height
                m_lLine02X1 = 0
                m_lLine02X2 = PictureBox1.Width
                m_lLine02Y1 = m_lNowY
                m_lLine02Y2 = m_lNowY

                e.Graphics.DrawLine(Pens.Red, m_lLine01X1, m_lLine01Y1, m_lLine01X2, m_lLine01Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine02X1, m_lLine02Y1, m_lLine02X2, m_lLine02Y2)

                ' lCirclePix3 is the outer circle's radius and the inner one's diameter; lCircle3
                ' is the inner radius. Example: a size of 300 gives radii 150 and 75.
                lCirclePix3 = m_lCircleSizeMerge / 2
                Dim lCircle3 As Long = m_lCircleSizeMerge / 4
                e.Graphics.DrawEllipse(Pens.Red, (m_lNowX - lCirclePix3), (m_lNowY - lCirclePix3), m_lCircleSizeMerge, m_lCircleSizeMerge)
                e.Graphics.DrawEllipse(Pens.Red, (m_lNowX - lCircle3), (m_lNowY - lCircle3), lCirclePix3, lCirclePix3)

            ElseIf (cmbMark.SelectedIndex = 1) Then
                ' マーク２の表示
                m_lLine01X1 = m_lNowX
                m_lLine01X2 = m_lNowX
                m_lLine01Y1 = 0
                m_lLine01Y2 = PictureBox1.Height
                m_lLine02X1 = 0
                m_lLine02X2 = PictureBox1.Width
                m_lLine02Y1 = m_lNowY
                m_lLine02Y2 = m_lNowY

                e.Graphics.DrawLine(Pens.Red, m_lLine01X1, m_lLine01Y1, m_lLine01X2, m_lLine01Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine02X1, m_lLine02Y1, m_lLine02X2, m_lLine02Y2)

                ' Mode 1 adds eight ticks of length m_lCircleSizeMerge / 4: vertical ones a
                ' quarter and a half of that size left and right of the point, horizontal ones at
                ' the same distances above and below. Example: 300 puts ticks 75 and 150 pixels
                ' out, each 75 long.
                m_lLine03X1 = m_lNowX - (m_lCircleSizeMerge / 4)
                m_lLine03X2 = m_lNowX - (m_lCircleSizeMerge / 4)
                m_lLine03Y1 = m_lNowY + (m_lCircleSizeMerge / 8)
                m_lLine03Y2 = m_lNowY - (m_lCircleSizeMerge / 8)

                m_lLine04X1 = m_lNowX + (m_lCircleSizeMerge / 4)
                m_lLine04X2 = m_lNowX + (m_lCircleSizeMerge / 4)
                m_lLine04Y1 = m_lNowY + (m_lCircleSizeMerge / 8)
                m_lLine04Y2 = m_lNowY - (m_lCircleSizeMerge / 8)

                m_lLine05X1 = m_lNowX + (m_lCircleSizeMerge / 8)
                m_lLine05X2 = m_lNowX - (m_lCircleSizeMerge / 8)
                m_lLine05Y1 = m_lNowY + (m_lCircleSizeMerge / 4)
                m_lLine05Y2 = m_lNowY + (m_lCircleSizeMerge / 4)

                m_lLine06X1 = m_lNowX + (m_lCircleSizeMerge / 8)
                m_lLine06X2 = m_lNowX - (m_lCircleSizeMerge / 8)
                m_lLine06Y1 = m_lNowY - (m_lCircleSizeMerge / 4)
                m_lLine06Y2 = m_lNowY - (m_lCircleSizeMerge / 4)

                m_lLine07X1 = m_lNowX - (m_lCircleSizeMerge / 2)
                m_lLine07X2 = m_lNowX - (m_lCircleSizeMerge / 2)
                m_lLine07Y1 = m_lNowY + (m_lCircleSizeMerge / 8)
                m_lLine07Y2 = m_lNowY - (m_lCircleSizeMerge / 8)

                m_lLine08X1 = m_lNowX + (m_lCircleSizeMerge / 2)
                m_lLine08X2 = m_lNowX + (m_lCircleSizeMerge / 2)
                m_lLine08Y1 = m_lNowY + (m_lCircleSizeMerge / 8)
                m_lLine08Y2 = m_lNowY - (m_lCircleSizeMerge / 8)

                m_lLine09X1 = m_lNowX + (m_lCircleSizeMerge / 8)
                m_lLine09X2 = m_lNowX - (m_lCircleSizeMerge / 8)
                m_lLine09Y1 = m_lNowY + (m_lCircleSizeMerge / 2)
                m_lLine09Y2 = m_lNowY + (m_lCircleSizeMerge / 2)

                m_lLine10X1 = m_lNowX + (m_lCircleSizeMerge / 8)
                m_lLine10X2 = m_lNowX - (m_lCircleSizeMerge / 8)
                m_lLine10Y1 = m_lNowY - (m_lCircleSizeMerge / 2)
                m_lLine10Y2 = m_lNowY - (m_lCircleSizeMerge / 2)

                e.Graphics.DrawLine(Pens.Red, m_lLine03X1, m_lLine03Y1, m_lLine03X2, m_lLine03Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine04X1, m_lLine04Y1, m_lLine04X2, m_lLine04Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine05X1, m_lLine05Y1, m_lLine05X2, m_lLine05Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine06X1, m_lLine06Y1, m_lLine06X2, m_lLine06Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine07X1, m_lLine07Y1, m_lLine07X2, m_lLine07Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine08X1, m_lLine08Y1, m_lLine08X2, m_lLine08Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine09X1, m_lLine09Y1, m_lLine09X2, m_lLine09Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine10X1, m_lLine10Y1, m_lLine10X2, m_lLine10Y2)
            ElseIf (cmbMark.SelectedIndex = 2) Then
                ' マーク３の表示
                lCirclePix3 = m_lCircleSize2 / 2
                If (m_lNotLineCrossEffectFlag = 0) Then
                    e.Graphics.DrawEllipse(Pens.Yellow, (m_lCrossX - lCirclePix3), (m_lCrossY - lCirclePix3), m_lCircleSize2, m_lCircleSize2)
                End If
                e.Graphics.DrawLine(Pens.Red, m_lLine11X1, m_lLine11Y1, m_lLine11X2, m_lLine11Y2)
                e.Graphics.DrawLine(Pens.Red, m_lLine12X1, m_lLine12Y1, m_lLine12X2, m_lLine12Y2)
                e.Graphics.DrawEllipse(Pens.Red, (m_lLine11X1 - lCirclePix3), (m_lLine11Y1 - lCirclePix3), m_lCircleSize2, m_lCircleSize2)
                e.Graphics.DrawEllipse(Pens.Red, (m_lLine11X2 - lCirclePix3), (m_lLine11Y2 - lCirclePix3), m_lCircleSize2, m_lCircleSize2)
                e.Graphics.DrawEllipse(Pens.Red, (m_lLine12X1 - lCirclePix3), (m_lLine12Y1 - lCirclePix3), m_lCircleSize2, m_lCircleSize2)
                e.Graphics.DrawEllipse(Pens.Red, (m_lLine12X2 - lCirclePix3), (m_lLine12Y2 - lCirclePix3), m_lCircleSize2, m_lCircleSize2)
            End If
        End If
    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    End Sub

    ''' <summary>
    ''' Applies a new zoom while keeping the view near the last pointer position. The pointer's
    ''' place as a fraction of the old box size is taken before PictureBoxMarge resizes; the panel
    ''' is then scrolled to its far end to learn the largest position it takes, which is scaled by
    ''' the fraction. Example: a fraction of 0.25 and a largest position of 800 scroll to 200.
    ''' </summary>
    Private Sub cmbMarge_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMarge.SelectedIndexChanged
        Dim lCnt As Long
        Dim lLen As Long
        Dim sngX As Single
        Dim sMarge As String
        Dim sngBai As Single
        Dim lPanel1HScl As Long
        Dim lPanel1VScl As Long
        Dim dPanel1HScl As Double
        Dim dPanel1VScl As Double

        dPanel1HScl = m_lLocationX / PictureBox1.Width
        dPanel1VScl = m_lLocationY / PictureBox1.Height
        ' Fractions above 1 fall back to 0, the left or top edge.
        If (dPanel1HScl > 1) Then dPanel1HScl = 0
        If (dPanel1VScl > 1) Then dPanel1VScl = 0

        ' Drops the leading x and parses the rest, so x0.50 gives 0.5, which matches 2 ^ −1. Text
        ' matching no item leaves m_lMargeCntNow unchanged.
        sMarge = cmbMarge.Text
        lLen = Len(sMarge)
        sMarge = Mid(sMarge, 2, lLen)
        sngBai = Val(sMarge)
        For lCnt = m_lMargeCntMin To m_lMargeCntMax
            sngX = 2 ^ lCnt
            If (sngX = sngBai) Then
                m_lMargeCntNow = lCnt
            End If
        Next

        ' Same step offset as in Load; the two must agree.
        If (m_lScanStep = 200) Then
            m_lMargeCnt = m_lMargeCntNow
        ElseIf (m_lScanStep = 50) Then
            m_lMargeCnt = m_lMargeCntNow - 2
        Else
            m_lMargeCnt = m_lMargeCntNow - 1
        End If
        ' From the top left, so that a shrunken picture is not left scrolled out of sight.
        Panel1.HorizontalScroll.Value = 0
        Panel1.VerticalScroll.Value = 0
        PictureBoxMarge()

        ' Kept for FormClosed to save.
        m_sMarge = cmbMarge.Text

        Panel1.HorizontalScroll.Value = Panel1.HorizontalScroll.Maximum
        Panel1.HorizontalScroll.Value = Panel1.HorizontalScroll.Maximum
        lPanel1HScl = Panel1.HorizontalScroll.Value
        lPanel1HScl = lPanel1HScl * dPanel1HScl
        Panel1.HorizontalScroll.Value = lPanel1HScl
        Panel1.HorizontalScroll.Value = lPanel1HScl

        Panel1.VerticalScroll.Value = Panel1.VerticalScroll.Maximum
        Panel1.VerticalScroll.Value = Panel1.VerticalScroll.Maximum
        lPanel1VScl = Panel1.VerticalScroll.Value
        lPanel1VScl = lPanel1VScl * dPanel1VScl
        Panel1.VerticalScroll.Value = lPanel1VScl
        Panel1.VerticalScroll.Value = lPanel1VScl
        ' The scroll position stops at the picture's edges, which the Values alone do not under Mono.
        Panel1.AutoScrollPosition = New Point(lPanel1HScl, lPanel1VScl)
    End Sub

    ''' <summary>
    ''' LineCrossRefresh runs only when the index really changes, so reselecting the same mark keeps
    ''' dragged handles, while switching marks rebuilds them around the point.
    ''' </summary>
    Private Sub cmbMark_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMark.SelectedIndexChanged
        If (m_iMarkSelectedIndexBackup <> cmbMark.SelectedIndex) Then
            LineCrossRefresh()
        End If
        m_iMarkSelectedIndexBackup = cmbMark.SelectedIndex

        PictureBox1.Refresh()
    End Sub

    Private Sub frmMain_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move

    End Sub

    ''' <summary>
    ''' Keeps Panel1 and the right-hand column fitted to the form, by the same code Load runs.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Panel1.Height = Me.Height - GetSystemMetrics(SM_CYCAPTION) - GetSystemMetrics(SM_CYFRAME) * 2
        Panel1.Width = Me.Width - GetSystemMetrics(SM_CXFRAME) * 2 - m_lSplitCommandWidth
        lblMark.Left = Me.Width - m_lSplitCommandLeft
        cmbMark.Left = Me.Width - m_lSplitCommandLeft
        lblMarge.Left = Me.Width - m_lSplitCommandLeft
        cmbMarge.Left = Me.Width - m_lSplitCommandLeft
        lblXy.Left = Me.Width - m_lSplitCommandLeft
        cmdSave.Left = Me.Width - m_lSplitCommandLeft
        cmdNegPos.Left = Me.Width - m_lSplitCommandLeft
        Button1.Left = Me.Width - m_lSplitCommandLeft
    End Sub

    ''' <summary>
    ''' Disabled before the modal message box, so further ticks cannot open more boxes and the
    ''' message shows once.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick
        tmrTimer.Enabled = False
        Dim rm As New Resources.ResourceManager("VelleLio.frmMain", GetType(VelleLio.frmMain).Assembly)
        MessageBox.Show(rm.GetString("MsgBox004_001"), rm.GetString("MsgBox004_002"), _
                        MessageBoxButtons.OK, MessageBoxIcon.Asterisk, _
                        MessageBoxDefaultButton.Button1)
        rm = Nothing
    End Sub

    ''' <summary>
    ''' Builds a two-entry filter, all files then *.try, and asks basFileManager for a save path,
    ''' passing m_sSaveDataFilePath. If the dialog returns False nothing is sent; otherwise
    ''' basMessageProc gets the path.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim rm As New Resources.ResourceManager("VelleLio.frmMain", GetType(VelleLio.frmMain).Assembly)
        Dim sTmp As String
        Dim sFilters As String

        sTmp = rm.GetString("ComDlgMes03")
        sFilters = sTmp & " (*.*)|*.*|"

        sTmp = rm.GetString("ComDlgMes02")
        sFilters = sFilters & sTmp & " (*.try)|*.try"

        If (basFileManager.CommonDialogSaveFile(rm.GetString("ComDlgMes01"), sFilters, m_sSaveDataFilePath, 2) = False) Then
            Exit Sub
        End If

        basMessageProc.MessageSendCsvsave(m_sSaveDataFilePath)
    End Sub

    ''' <summary>
    ''' Toggles between 0 and 1, shows the matching bitmap and passes the new value to
    ''' basMessageProc; FormClosed saves it, so Load shows the same bitmap next time.
    ''' </summary>
    Private Sub cmdNegPos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNegPos.Click
        If (m_lDispNegPosInvert = 0) Then
            m_lDispNegPosInvert = 1
        Else
            m_lDispNegPosInvert = 0
        End If

        DispNegPosInvert()

        basMessageProc.MessageSendNegPosInvert(m_lDispNegPosInvert)
    End Sub

    ''' <summary>
    ''' 0 shows the first temporary bitmap and any other value the second. Image.FromFile keeps its
    ''' file open while the Image exists, so the image shown before is disposed.
    ''' </summary>
    Private Sub DispNegPosInvert()
        ' Both callers run with an image already shown, so imgOld is set here.
        Dim imgOld As Image = PictureBox1.Image
        If (m_lDispNegPosInvert = 0) Then
            PictureBox1.Image = Image.FromFile(m_sBmpFilePath)
        Else
            PictureBox1.Image = Image.FromFile(m_sBmpFilePath2)
        End If
        imgOld.Dispose()
    End Sub
End Class
