''' <summary>
''' The groundwater job of the geographic operations window: two cells split at x = 12.
''' </summary>
Public Class GroundwaterTests

    ''' <summary>
    ''' The expected values follow from AddBasin's shapes. The cells measure 12 by 10 and 8 by 10,
    ''' which gives areas of 120 and 80 and centroid x values of 6 and 16. The boreholes at x 5 and
    ''' 7 fall in cell 0 and in subbasin 0 (x below 10), and the one at x 15 falls in cell 1 and
    ''' subbasin 1.
    ''' </summary>
    <Fact>
    Public Sub CompileGWBLinksPointsToCellsAndWritesTheCellTables()
        Using project As New TestProject
            project.AddBasin()
            project.ClickMenu("Geographic operations")
            project.Click(start.btnCheckGeo)
            project.Click(start.btnGroundwater)
            ' Shown stays empty only if no message box came up while the buttons ran.
            Assert.Empty(project.Shown)
            Assert.True(EveryWentOK)
            ' The spring lies on the border of both cells and keeps the higher one.
            Assert.Equal(New Object() {1L}, project.Column("Spring.dbf", "ground_id"))
            ' The spring at x = 12 lies inside subbasin 1 (x 10 to 20), not on its border, so
            ' sub_id 1 does not rest on the tie between cells.
            Assert.Equal(New Object() {1L}, project.Column("Spring.dbf", "sub_id"))
            Assert.Equal(New Object() {12.0}, project.Column("Spring.dbf", "x"))
            Assert.Equal(New Object() {0L, 0L, 1L}, project.Column("Borehole.dbf", "ground_id"))
            Assert.Equal(New Object() {0L, 0L, 1L}, project.Column("Borehole.dbf", "sub_id"))
            Assert.Equal(New Object() {8.0, 8.0, 8.0}, project.Column("Borehole.dbf", "y"))
            ' The distance of 10 equals the gap between the two centroids, 16 - 6, since both sit
            ' at y = 5.
            Assert.Equal(New Object() {0L}, project.Column("Distance.dbf", "cell_1"))
            Assert.Equal(New Object() {1L}, project.Column("Distance.dbf", "cell_2"))
            Assert.Equal(New Object() {10.0}, project.Column("Distance.dbf", "distance"))
            ' The cells share the line x = 12 from y = 0 to 10, hence one row for the pair 0 and 1
            ' with an edge of 10.
            Assert.Equal(New Object() {0L}, project.Column("Edge.dbf", "cell_1"))
            Assert.Equal(New Object() {1L}, project.Column("Edge.dbf", "cell_2"))
            Assert.Equal(New Object() {10.0}, project.Column("Edge.dbf", "edge"))
            Assert.Equal(New Object() {0L}, project.Column("Edge.dbf", "imperm"))
            ' The columns added to GroundWater.dbf stay when the cell names are written.
            Assert.Equal(New Object() {1L, 2L}, project.Column("GroundWater.dbf", "type"))
            Assert.Equal(New Object() {6.0, 16.0}, project.Column("GroundWater.dbf", "x_centroid"))
            Assert.Equal(New Object() {120.0, 80.0}, project.Column("GroundWater.dbf", "area"))
            Assert.Equal(New Object() {"Cell 0", "Cell 1"}, project.Column("GroundWater.dbf", "name"))
        End Using
    End Sub

    <Fact>
    Public Sub CompileGWBAsksForAMissingLayerAndChangesNothing()
        Using project As New TestProject
            project.AddBasin()
            project.ClickMenu("Geographic operations")
            project.Click(start.btnCheckGeo)
            ' Position 5 is Spring, the sixth layer AddBasin loads. It is removed after the check
            ' runs but before the job, so the job has to notice the missing layer itself.
            project.Host.Layers.Remove(project.Host.Layers.GetHandle(5))
            project.Click(start.btnGroundwater)
            Assert.Equal({"Please load Spring layer."}, project.Shown)
            Assert.False(EveryWentOK)
            Assert.False(start.btnGroundwater.Enabled)
            ' With no Distance.dbf and the borehole cells still empty, the job stopped before
            ' writing any table.
            Assert.False(IO.File.Exists(project.Path("Distance.dbf")))
            Assert.Equal(New Object() {DBNull.Value, DBNull.Value, DBNull.Value}, project.Column("Borehole.dbf", "ground_id"))
        End Using
    End Sub
End Class
