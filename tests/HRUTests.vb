''' <summary>
''' The HRU window, opened from the geographic operations window. Soil ids 3 and 1 split at x = 10,
''' a landuse polygon 5 covers x = 5 to 15.
''' </summary>
Public Class HRUTests

    ''' <summary>
    ''' Soil and landuse load after AddBasin's six layers, so they sit at positions 6 and 7. HRUfrm
    ''' is the window that btnHRU opened.
    ''' </summary>
    Private Shared Function OpenHRU(ByVal project As TestProject) As frmHRU
        project.AddBasin()
        project.AddLayer("soil", ShpfileType.SHP_POLYGON, "id:I", {TestProject.Box(0, 0, 10, 10), TestProject.Box(10, 0, 20, 10)}, {3}, {1})
        project.AddLayer("landuse", ShpfileType.SHP_POLYGON, "id:I", {TestProject.Box(5, 0, 15, 10)}, {5})
        project.ClickMenu("Geographic operations")
        project.Click(start.btnCheckGeo)
        project.Click(start.btnHRU)
        Return HRUfrm
    End Function

    <Fact>
    Public Sub DefineHRUsIntersectsTheChosenLayers()
        Using project As New TestProject
            Dim form As frmHRU = OpenHRU(project)
            form.CmbLayer1.SelectedItem = "soil"
            form.CmbLayer2.SelectedItem = "landuse"
            project.Click(form.btnDefineHRUs)
            Assert.Empty(project.Shown)
            ' Soil 3 (x 0 to 10) meets the landuse polygon (x 5 to 15) on x 5 to 10, and soil 1
            ' meets it on x 10 to 15. Each overlap is 5 by 10, which gives two HRUs of area 50.
            Assert.Equal(New Object() {50.0, 50.0}, project.Column("HRU.dbf", "area"))
            ' The expected codes, 83 and 81, are the first layer's id plus 16 times the second
            ' layer's id.
            Assert.Equal(New Object() {3L + 5 * 16, 1L + 5 * 16}, project.Column("HRU.dbf", "HRU_code"))
            Assert.Equal(New Object() {"soil=3, landuse=5,", "soil=1, landuse=5,"}, project.Column("HRU.dbf", "name"))
            Assert.Equal(New Object() {0.0, 0.0}, project.Column("HRU.dbf", "evap_cap"))
            ' The new HRU layer is the last one loaded in the host.
            Assert.Equal("HRU", project.Host.Layers(project.Host.Layers.GetHandle(project.Host.Layers.NumLayers - 1)).Name)
        End Using
    End Sub

    <Fact>
    Public Sub HRUsOpenOneWindowAtATime()
        Using project As New TestProject
            Dim form As frmHRU = OpenHRU(project)
            ' A second click while the window is open gives back the same form. After Close, a new
            ' one is made and shown.
            project.Click(start.btnHRU)
            Assert.Same(form, HRUfrm)
            form.Close()
            project.Click(start.btnHRU)
            Assert.NotSame(form, HRUfrm)
            Assert.True(HRUfrm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DefineHRUsWritesNothingWithoutAFirstLayer()
        Using project As New TestProject
            Dim form As frmHRU = OpenHRU(project)
            ' Only the second layer is chosen, so CmbLayer1 has no selection.
            form.CmbLayer2.SelectedItem = "landuse"
            project.Click(form.btnDefineHRUs)
            Assert.False(IO.File.Exists(project.Path("HRU.shp")))
        End Using
    End Sub

    <Fact>
    Public Sub SubbasinGroundwaterAndRiverHRUsSplitTheHRUs()
        Using project As New TestProject
            Dim form As frmHRU = OpenHRU(project)
            ' The HRU boxes are x 5 to 10 and x 10 to 15, and their area column is left empty.
            project.AddLayer("HRU", ShpfileType.SHP_POLYGON, "area:D", {TestProject.Box(5, 0, 10, 10), TestProject.Box(10, 0, 15, 10)})
            project.Click(form.btnSubRivGround)
            Assert.Empty(project.Shown)
            ' Each HRU lies wholly in one subbasin, split at x = 10, so each gets one row of area
            ' 50. The ids come back as Double values here.
            Assert.Equal(New Object() {0.0, 1.0}, project.Column("SubbasinHRU.dbf", "HRU_id"))
            Assert.Equal(New Object() {0.0, 1.0}, project.Column("SubbasinHRU.dbf", "sub_id"))
            Assert.Equal(New Object() {50.0, 50.0}, project.Column("SubbasinHRU.dbf", "area"))
            ' HRU 1 (x 10 to 15) crosses the groundwater border at x = 12. It splits into 2 by 10
            ' = 20 in cell 0 and 3 by 10 = 30 in cell 1, while HRU 0 stays whole in cell 0.
            Assert.Equal(New Object() {0.0, 1.0, 1.0}, project.Column("SubGroundHRU.dbf", "HRU_id"))
            Assert.Equal(New Object() {0.0, 1.0, 1.0}, project.Column("SubGroundHRU.dbf", "sub_id"))
            Assert.Equal(New Object() {0.0, 0.0, 1.0}, project.Column("SubGroundHRU.dbf", "ground_id"))
            Assert.Equal(New Object() {50.0, 20.0, 30.0}, project.Column("SubGroundHRU.dbf", "area"))
            ' River 0 runs from x 0 to 10, all within cell 0. River 1 runs from x 10 to 18 and
            ' splits at 12 into lengths of 2 and 6.
            Assert.Equal(New Object() {0.0, 1.0, 1.0}, project.Column("RiverGround.dbf", "river_id"))
            Assert.Equal(New Object() {0.0, 0.0, 1.0}, project.Column("RiverGround.dbf", "ground_id"))
            Assert.Equal(New Object() {10.0, 2.0, 6.0}, project.Column("RiverGround.dbf", "length"))
            ' No Riv_copy.shp may remain in the project folder after the job.
            Assert.False(IO.File.Exists(project.Path("Riv_copy.shp")))
        End Using
    End Sub

    <Fact>
    Public Sub SubbasinGroundwaterAndRiverHRUsAskForAMissingLayer()
        Using project As New TestProject
            Dim form As frmHRU = OpenHRU(project)
            ' Position 2 is GroundWater, the third layer AddBasin loads.
            project.Host.Layers.Remove(project.Host.Layers.GetHandle(2))
            project.Click(form.btnSubRivGround)
            Assert.Equal({"Please load GroundWater layer."}, project.Shown)
            Assert.False(EveryWentOK)
        End Using
    End Sub
End Class
