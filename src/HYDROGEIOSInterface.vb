''' <summary>
''' The geographic operations window: one button per job of the network and groundwater tools.
''' Only Check geometry is enabled at first; the other jobs open once a job ends with EveryWentOK
''' still True, and close again when one leaves it False.
''' </summary>
Public Class HYDROGEIOSInterface

    Public Sub New()
        InitializeComponent()
        ' The layer chosen for aqueducts last time, kept by write_cfg in the project folder.
        If My.Computer.FileSystem.FileExists(ProjectPath & "HYDROGEIOS.cfg") Then
            lastDem = My.Computer.FileSystem.ReadAllText(ProjectPath & "HYDROGEIOS.cfg")
        End If
        fillCombos_lin(CmbAqueduct, g_MW1, "Choose a line layer")
    End Sub

    Private Sub HYDROGEIOSInterface_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        AreAllInsidePath(g_MW1, ProjectPath)
    End Sub

    Public Sub DisableButtons()
        EnableJobs(False)
    End Sub

    Public Sub write_cfg()
        My.Computer.FileSystem.WriteAllText(ProjectPath & "HYDROGEIOS.cfg", CmbAqueduct.Text, False)
    End Sub

    ' Every job button but Check geometry.
    Private Sub EnableJobs(ByVal Enabled As Boolean)
        btnJunctions.Enabled = Enabled
        btnAqueducts.Enabled = Enabled
        btnNetwork.Enabled = Enabled
        btnIrrigation.Enabled = Enabled
        btnHRU.Enabled = Enabled
        btnGroundwater.Enabled = Enabled
    End Sub

    Private Sub JobDone()
        If EveryWentOK Then
            EnableJobs(True)
        Else
            DisableButtons()
        End If
    End Sub

    Private Sub btnCheckGeo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCheckGeo.Click
        Network.CheckGeoIntegrity()
        JobDone()
    End Sub

    Private Sub btnJunctions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnJunctions.Click
        Network.CreateHydroJunctionLayer()
        JobDone()
    End Sub

    Private Sub btnAqueducts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAqueducts.Click
        ' Index 0 means no layer was chosen, and nothing is written.
        If CmbAqueduct.SelectedIndex = 0 Then Exit Sub
        Network.CreateAqueductLayer(getPathByName(g_MW1, CmbAqueduct.Text))
        JobDone()
    End Sub

    Private Sub btnNetwork_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNetwork.Click
        Network.BuildNetwork()
        JobDone()
    End Sub

    Private Sub btnIrrigation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnIrrigation.Click
        Network.AddIrrigationJunction()
        JobDone()
    End Sub

    Private Sub btnHRU_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnHRU.Click
        If Not HRUcreated Then
            HRUfrm = New frmHRU
            HRUcreated = True
            HRUfrm.Show()
        Else
            HRUfrm.Focus()
        End If
    End Sub

    Private Sub btnGroundwater_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGroundwater.Click
        GWB.CompileGWB()
        JobDone()
    End Sub
End Class
