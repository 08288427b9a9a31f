<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHRU
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbLayer1 = New System.Windows.Forms.ComboBox()
        Me.CmbLayer2 = New System.Windows.Forms.ComboBox()
        Me.CmbLayer3 = New System.Windows.Forms.ComboBox()
        Me.CmbLayer4 = New System.Windows.Forms.ComboBox()
        Me.CmbLayer5 = New System.Windows.Forms.ComboBox()
        Me.btnDefineHRUs = New System.Windows.Forms.Button()
        Me.btnSubRivGround = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Polygon layers to intersect, in order:"
        '
        'CmbLayer1 .. CmbLayer5
        '
        Dim combos() As System.Windows.Forms.ComboBox = {Me.CmbLayer1, Me.CmbLayer2, Me.CmbLayer3, Me.CmbLayer4, Me.CmbLayer5}
        For n As Integer = 0 To combos.Length - 1
            combos(n).DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            combos(n).Location = New System.Drawing.Point(12, 32 + 28 * n)
            combos(n).Name = "CmbLayer" & (n + 1)
            combos(n).Size = New System.Drawing.Size(260, 21)
            Me.Controls.Add(combos(n))
        Next
        '
        'btnDefineHRUs
        '
        Me.btnDefineHRUs.Location = New System.Drawing.Point(12, 175)
        Me.btnDefineHRUs.Name = "btnDefineHRUs"
        Me.btnDefineHRUs.Size = New System.Drawing.Size(260, 25)
        Me.btnDefineHRUs.Text = "Define HRUs"
        '
        'btnSubRivGround
        '
        Me.btnSubRivGround.Location = New System.Drawing.Point(12, 206)
        Me.btnSubRivGround.Name = "btnSubRivGround"
        Me.btnSubRivGround.Size = New System.Drawing.Size(260, 25)
        Me.btnSubRivGround.Text = "Subbasin, groundwater and river HRUs"
        '
        'frmHRU
        '
        Me.ClientSize = New System.Drawing.Size(284, 243)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefineHRUs)
        Me.Controls.Add(Me.btnSubRivGround)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmHRU"
        Me.Text = "HRUs"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CmbLayer1 As System.Windows.Forms.ComboBox
    Friend WithEvents CmbLayer2 As System.Windows.Forms.ComboBox
    Friend WithEvents CmbLayer3 As System.Windows.Forms.ComboBox
    Friend WithEvents CmbLayer4 As System.Windows.Forms.ComboBox
    Friend WithEvents CmbLayer5 As System.Windows.Forms.ComboBox
    Friend WithEvents btnDefineHRUs As System.Windows.Forms.Button
    Friend WithEvents btnSubRivGround As System.Windows.Forms.Button
End Class
