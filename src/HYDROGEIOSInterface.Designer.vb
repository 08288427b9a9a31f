<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HYDROGEIOSInterface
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnCheckGeo = New System.Windows.Forms.Button()
        Me.btnJunctions = New System.Windows.Forms.Button()
        Me.btnAqueducts = New System.Windows.Forms.Button()
        Me.CmbAqueduct = New System.Windows.Forms.ComboBox()
        Me.btnNetwork = New System.Windows.Forms.Button()
        Me.btnIrrigation = New System.Windows.Forms.Button()
        Me.btnHRU = New System.Windows.Forms.Button()
        Me.btnGroundwater = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Project path:"
        '
        'btnCheckGeo
        '
        Me.btnCheckGeo.Location = New System.Drawing.Point(12, 35)
        Me.btnCheckGeo.Name = "btnCheckGeo"
        Me.btnCheckGeo.Size = New System.Drawing.Size(180, 25)
        Me.btnCheckGeo.Text = "Check geometry"
        '
        'btnJunctions
        '
        Me.btnJunctions.Location = New System.Drawing.Point(12, 66)
        Me.btnJunctions.Name = "btnJunctions"
        Me.btnJunctions.Size = New System.Drawing.Size(180, 25)
        Me.btnJunctions.Text = "Create junctions"
        '
        'btnAqueducts
        '
        Me.btnAqueducts.Location = New System.Drawing.Point(12, 97)
        Me.btnAqueducts.Name = "btnAqueducts"
        Me.btnAqueducts.Size = New System.Drawing.Size(180, 25)
        Me.btnAqueducts.Text = "Create aqueducts"
        '
        'CmbAqueduct
        '
        Me.CmbAqueduct.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbAqueduct.Location = New System.Drawing.Point(200, 98)
        Me.CmbAqueduct.Name = "CmbAqueduct"
        Me.CmbAqueduct.Size = New System.Drawing.Size(180, 21)
        '
        'btnNetwork
        '
        Me.btnNetwork.Location = New System.Drawing.Point(12, 128)
        Me.btnNetwork.Name = "btnNetwork"
        Me.btnNetwork.Size = New System.Drawing.Size(180, 25)
        Me.btnNetwork.Text = "Build network"
        '
        'btnIrrigation
        '
        Me.btnIrrigation.Location = New System.Drawing.Point(12, 159)
        Me.btnIrrigation.Name = "btnIrrigation"
        Me.btnIrrigation.Size = New System.Drawing.Size(180, 25)
        Me.btnIrrigation.Text = "Irrigation junctions"
        '
        'btnHRU
        '
        Me.btnHRU.Location = New System.Drawing.Point(12, 190)
        Me.btnHRU.Name = "btnHRU"
        Me.btnHRU.Size = New System.Drawing.Size(180, 25)
        Me.btnHRU.Text = "HRUs"
        '
        'btnGroundwater
        '
        Me.btnGroundwater.Location = New System.Drawing.Point(12, 221)
        Me.btnGroundwater.Name = "btnGroundwater"
        Me.btnGroundwater.Size = New System.Drawing.Size(180, 25)
        Me.btnGroundwater.Text = "Groundwater"
        '
        'HYDROGEIOSInterface
        '
        Me.ClientSize = New System.Drawing.Size(400, 260)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnCheckGeo)
        Me.Controls.Add(Me.btnJunctions)
        Me.Controls.Add(Me.btnAqueducts)
        Me.Controls.Add(Me.CmbAqueduct)
        Me.Controls.Add(Me.btnNetwork)
        Me.Controls.Add(Me.btnIrrigation)
        Me.Controls.Add(Me.btnHRU)
        Me.Controls.Add(Me.btnGroundwater)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "HYDROGEIOSInterface"
        Me.Text = "Geographic operations"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnCheckGeo As System.Windows.Forms.Button
    Friend WithEvents btnJunctions As System.Windows.Forms.Button
    Friend WithEvents btnAqueducts As System.Windows.Forms.Button
    Friend WithEvents CmbAqueduct As System.Windows.Forms.ComboBox
    Friend WithEvents btnNetwork As System.Windows.Forms.Button
    Friend WithEvents btnIrrigation As System.Windows.Forms.Button
    Friend WithEvents btnHRU As System.Windows.Forms.Button
    Friend WithEvents btnGroundwater As System.Windows.Forms.Button
End Class
