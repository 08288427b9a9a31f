''' <summary>
''' The Voronoi window on three stations in the two subbasins (box 0..20 by 0..10): the bisectors
''' x = 9, y = 7 and 5x + 2y = 59 meet at (9, 7).
''' </summary>
Public Class VoronoiTests

    ''' <summary>
    ''' Adds the basin and three stations, opens the window from the menu and selects the stations
    ''' layer; callers get the shared window back to press its buttons.
    ''' </summary>
    Private Shared Function OpenVoronoi(ByVal project As TestProject) As frmVoronoi
        project.AddBasin()
        project.AddLayer("Stations", ShpfileType.SHP_POINT, "id:I", {TestProject.Pt(4, 5), TestProject.Pt(14, 5), TestProject.Pt(14, 9)})
        project.ClickMenu("Voronoi")
        Voronoifrm.CmbPoints.SelectedItem = "Stations"
        Return Voronoifrm
    End Function

    <Fact>
    Public Sub BuildVoronoiGivesEachStationTheCellNearestIt()
        Using project As New TestProject
            project.Click(OpenVoronoi(project).btnBuildVoronoi)
            Assert.Empty(project.Shown)
            Assert.Equal(New Object() {0.0, 1.0, 2.0}, project.Column("VorPoly.dbf", "vor_id"))
            Dim areas As Double() = project.Shapes("VorPoly.shp").Select(Function(s) s.Area).ToArray()
            ' Cell 0 is x < 9 less the triangle cut off above y = 7 by 5x + 2y = 59 (x from 7.8 to
            ' 9 at y = 10): 90 − 1.8 = 88.2; cell 1 is 11 × 7 = 77; cell 2 is the remaining 34.8
            ' of the 200 box.
            Assert.Equal({88.2, 77, 34.8}, areas.Select(Function(a) Math.Round(a, 6)).ToArray())
            Dim cells As New Shapefile
            cells.Open(project.Path("VorPoly.shp"))
            Assert.True(cells.PointInShape(0, 4, 5) And cells.PointInShape(1, 14, 5) And cells.PointInShape(2, 14, 9))
            ' The polygons are added as the last layer in the host.
            Assert.Equal("VorPoly", project.Host.Layers(project.Host.Layers.GetHandle(project.Host.Layers.NumLayers - 1)).Name)
        End Using
    End Sub

    <Fact>
    Public Sub VorSubUnionSplitsTheCellsBySubbasin()
        Using project As New TestProject
            Dim form As frmVoronoi = OpenVoronoi(project)
            project.Click(form.btnBuildVoronoi)
            project.Click(form.btnVorSubUnion)
            Assert.Empty(project.Shown)
            ' The subbasins split at x = 10: cell 0 lies wholly in subbasin 0, cell 1 splits 7 +
            ' 70 = 77 and cell 2 splits 4.8 + 30 = 34.8.
            Assert.Equal(New Object() {0.0, 1.0, 1.0, 2.0, 2.0}, project.Column("VorSub.dbf", "vor_id"))
            Assert.Equal(New Object() {0.0, 0.0, 1.0, 0.0, 1.0}, project.Column("VorSub.dbf", "sub_id"))
            Assert.Equal({88.2, 7, 70, 4.8, 30}, project.Column("VorSub.dbf", "area").Select(Function(a) Math.Round(CDbl(a), 6)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub VorSubUnionNeedsTheVoronoiPolygons()
        Using project As New TestProject
            project.Click(OpenVoronoi(project).btnVorSubUnion)
            ' The message starts with a line break, and nothing is written when the Voronoi layer
            ' is absent.
            Assert.Equal({vbCrLf & "VorPoly is missing"}, project.Shown)
            Assert.False(IO.File.Exists(project.Path("VorSub.shp")))
        End Using
    End Sub
End Class
