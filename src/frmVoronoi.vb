''' <summary>
''' Chooses the point layer for BuildVoronoi (index 0 is "no layer") and runs the two Voronoi
''' jobs.
''' </summary>
Public Class frmVoronoi

    Public Sub New(ByVal MapWin As MapWindow.Interfaces.IMapWin)
        InitializeComponent()
        fillCombos_pnt(CmbPoints, MapWin, "Choose a point layer")
    End Sub

    Private Sub btnBuildVoronoi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBuildVoronoi.Click
        Voronoi.BuildVoronoi()
    End Sub

    Private Sub btnVorSubUnion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVorSubUnion.Click
        Voronoi.VorSubUnion()
    End Sub
End Class
