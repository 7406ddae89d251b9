<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblXy = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.cmbMark = New System.Windows.Forms.ComboBox()
        Me.cmbMarge = New System.Windows.Forms.ComboBox()
        Me.lblMark = New System.Windows.Forms.Label()
        Me.lblMarge = New System.Windows.Forms.Label()
        Me.tmrTimer = New System.Windows.Forms.Timer(Me.components)
        Me.cmdNegPos = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Name = "Panel1"
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'lblXy
        '
        Me.lblXy.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        resources.ApplyResources(Me.lblXy, "lblXy")
        Me.lblXy.Name = "lblXy"
        '
        'Button1
        '
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.Name = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'cmbMark
        '
        Me.cmbMark.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMark.FormattingEnabled = True
        resources.ApplyResources(Me.cmbMark, "cmbMark")
        Me.cmbMark.Name = "cmbMark"
        '
        'cmbMarge
        '
        Me.cmbMarge.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMarge.FormattingEnabled = True
        resources.ApplyResources(Me.cmbMarge, "cmbMarge")
        Me.cmbMarge.Name = "cmbMarge"
        '
        'lblMark
        '
        resources.ApplyResources(Me.lblMark, "lblMark")
        Me.lblMark.Name = "lblMark"
        '
        'lblMarge
        '
        resources.ApplyResources(Me.lblMarge, "lblMarge")
        Me.lblMarge.Name = "lblMarge"
        '
        'tmrTimer
        '
        Me.tmrTimer.Interval = 1
        '
        'cmdNegPos
        '
        resources.ApplyResources(Me.cmdNegPos, "cmdNegPos")
        Me.cmdNegPos.Name = "cmdNegPos"
        Me.cmdNegPos.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        resources.ApplyResources(Me.cmdSave, "cmdSave")
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdNegPos)
        Me.Controls.Add(Me.cmbMark)
        Me.Controls.Add(Me.cmbMarge)
        Me.Controls.Add(Me.lblMarge)
        Me.Controls.Add(Me.lblMark)
        Me.Controls.Add(Me.lblXy)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmMain"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblXy As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cmbMark As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMarge As System.Windows.Forms.ComboBox
    Friend WithEvents lblMark As System.Windows.Forms.Label
    Friend WithEvents lblMarge As System.Windows.Forms.Label
    Friend WithEvents tmrTimer As System.Windows.Forms.Timer
    Friend WithEvents cmdNegPos As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button

End Class
