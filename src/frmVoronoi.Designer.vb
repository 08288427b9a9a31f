<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVoronoi
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CmbPoints = New System.Windows.Forms.ComboBox()
        Me.btnBuildVoronoi = New System.Windows.Forms.Button()
        Me.btnVorSubUnion = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CmbPoints
        '
        Me.CmbPoints.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbPoints.Location = New System.Drawing.Point(12, 12)
        Me.CmbPoints.Name = "CmbPoints"
        Me.CmbPoints.Size = New System.Drawing.Size(260, 21)
        '
        'btnBuildVoronoi
        '
        Me.btnBuildVoronoi.Location = New System.Drawing.Point(12, 43)
        Me.btnBuildVoronoi.Name = "btnBuildVoronoi"
        Me.btnBuildVoronoi.Size = New System.Drawing.Size(260, 25)
        Me.btnBuildVoronoi.Text = "Build Voronoi polygons"
        '
        'btnVorSubUnion
        '
        Me.btnVorSubUnion.Location = New System.Drawing.Point(12, 74)
        Me.btnVorSubUnion.Name = "btnVorSubUnion"
        Me.btnVorSubUnion.Size = New System.Drawing.Size(260, 25)
        Me.btnVorSubUnion.Text = "Voronoi and subbasin union"
        '
        'frmVoronoi
        '
        Me.ClientSize = New System.Drawing.Size(284, 111)
        Me.Controls.Add(Me.CmbPoints)
        Me.Controls.Add(Me.btnBuildVoronoi)
        Me.Controls.Add(Me.btnVorSubUnion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmVoronoi"
        Me.Text = "Voronoi"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CmbPoints As System.Windows.Forms.ComboBox
    Friend WithEvents btnBuildVoronoi As System.Windows.Forms.Button
    Friend WithEvents btnVorSubUnion As System.Windows.Forms.Button
End Class
