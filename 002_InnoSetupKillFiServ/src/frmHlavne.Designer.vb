<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHlavne
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdKoniec = New System.Windows.Forms.Button()
        Me.GroupBoxHlavne = New System.Windows.Forms.GroupBox()
        Me.lblServis = New System.Windows.Forms.Label()
        Me.lblFiServ = New System.Windows.Forms.Label()
        Me.lblWinSHOP = New System.Windows.Forms.Label()
        Me.lblServis1 = New System.Windows.Forms.Label()
        Me.lblFiServ1 = New System.Windows.Forms.Label()
        Me.lblWinSHOP1 = New System.Windows.Forms.Label()
        Me.lblNapis = New System.Windows.Forms.Label()
        Me.timStart = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBoxHlavne.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdKoniec
        '
        Me.cmdKoniec.Location = New System.Drawing.Point(287, 71)
        Me.cmdKoniec.Name = "cmdKoniec"
        Me.cmdKoniec.Size = New System.Drawing.Size(75, 23)
        Me.cmdKoniec.TabIndex = 0
        Me.cmdKoniec.Text = "Prerušiť"
        Me.cmdKoniec.UseVisualStyleBackColor = True
        '
        'GroupBoxHlavne
        '
        Me.GroupBoxHlavne.Controls.Add(Me.lblServis)
        Me.GroupBoxHlavne.Controls.Add(Me.lblFiServ)
        Me.GroupBoxHlavne.Controls.Add(Me.lblWinSHOP)
        Me.GroupBoxHlavne.Controls.Add(Me.lblServis1)
        Me.GroupBoxHlavne.Controls.Add(Me.lblFiServ1)
        Me.GroupBoxHlavne.Controls.Add(Me.lblWinSHOP1)
        Me.GroupBoxHlavne.Controls.Add(Me.lblNapis)
        Me.GroupBoxHlavne.Controls.Add(Me.cmdKoniec)
        Me.GroupBoxHlavne.Location = New System.Drawing.Point(4, -2)
        Me.GroupBoxHlavne.Name = "GroupBoxHlavne"
        Me.GroupBoxHlavne.Size = New System.Drawing.Size(368, 101)
        Me.GroupBoxHlavne.TabIndex = 1
        Me.GroupBoxHlavne.TabStop = False
        '
        'lblServis
        '
        Me.lblServis.AutoSize = True
        Me.lblServis.Location = New System.Drawing.Point(188, 79)
        Me.lblServis.Name = "lblServis"
        Me.lblServis.Size = New System.Drawing.Size(51, 13)
        Me.lblServis.TabIndex = 8
        Me.lblServis.Text = "zisťuje sa"
        '
        'lblFiServ
        '
        Me.lblFiServ.AutoSize = True
        Me.lblFiServ.Location = New System.Drawing.Point(188, 63)
        Me.lblFiServ.Name = "lblFiServ"
        Me.lblFiServ.Size = New System.Drawing.Size(51, 13)
        Me.lblFiServ.TabIndex = 7
        Me.lblFiServ.Text = "zisťuje sa"
        '
        'lblWinSHOP
        '
        Me.lblWinSHOP.AutoSize = True
        Me.lblWinSHOP.Location = New System.Drawing.Point(188, 47)
        Me.lblWinSHOP.Name = "lblWinSHOP"
        Me.lblWinSHOP.Size = New System.Drawing.Size(51, 13)
        Me.lblWinSHOP.TabIndex = 6
        Me.lblWinSHOP.Text = "zisťuje sa"
        '
        'lblServis1
        '
        Me.lblServis1.AutoSize = True
        Me.lblServis1.Location = New System.Drawing.Point(8, 79)
        Me.lblServis1.Name = "lblServis1"
        Me.lblServis1.Size = New System.Drawing.Size(97, 13)
        Me.lblServis1.TabIndex = 5
        Me.lblServis1.Text = "Servisný program..."
        '
        'lblFiServ1
        '
        Me.lblFiServ1.AutoSize = True
        Me.lblFiServ1.Location = New System.Drawing.Point(8, 63)
        Me.lblFiServ1.Name = "lblFiServ1"
        Me.lblFiServ1.Size = New System.Drawing.Size(46, 13)
        Me.lblFiServ1.TabIndex = 4
        Me.lblFiServ1.Text = "FiServ..."
        '
        'lblWinSHOP1
        '
        Me.lblWinSHOP1.AutoSize = True
        Me.lblWinSHOP1.Location = New System.Drawing.Point(8, 47)
        Me.lblWinSHOP1.Name = "lblWinSHOP1"
        Me.lblWinSHOP1.Size = New System.Drawing.Size(65, 13)
        Me.lblWinSHOP1.TabIndex = 3
        Me.lblWinSHOP1.Text = "WinSHOP..."
        '
        'lblNapis
        '
        Me.lblNapis.AutoSize = True
        Me.lblNapis.Location = New System.Drawing.Point(8, 16)
        Me.lblNapis.Name = "lblNapis"
        Me.lblNapis.Size = New System.Drawing.Size(232, 13)
        Me.lblNapis.TabIndex = 2
        Me.lblNapis.Text = "Kontrola spustených aplikácií pred inštaláciou..."
        '
        'timStart
        '
        Me.timStart.Interval = 500
        '
        'frmHlavne
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(376, 103)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBoxHlavne)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmHlavne"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "InnoSetup - Kill FiServ"
        Me.TopMost = True
        Me.GroupBoxHlavne.ResumeLayout(False)
        Me.GroupBoxHlavne.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdKoniec As System.Windows.Forms.Button
    Friend WithEvents GroupBoxHlavne As System.Windows.Forms.GroupBox
    Friend WithEvents lblServis As System.Windows.Forms.Label
    Friend WithEvents lblFiServ As System.Windows.Forms.Label
    Friend WithEvents lblWinSHOP As System.Windows.Forms.Label
    Friend WithEvents lblServis1 As System.Windows.Forms.Label
    Friend WithEvents lblFiServ1 As System.Windows.Forms.Label
    Friend WithEvents lblWinSHOP1 As System.Windows.Forms.Label
    Friend WithEvents lblNapis As System.Windows.Forms.Label
    Friend WithEvents timStart As System.Windows.Forms.Timer

End Class
