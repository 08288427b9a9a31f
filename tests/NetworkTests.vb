''' <summary>
''' The network jobs of the geographic operations window, run through its buttons.
''' </summary>
Public Class NetworkTests

    ''' <summary>
    ''' Opens the window from the menu and runs the geometry check at once, because only the check
    ''' button is enabled on opening and every other job needs it to pass first; the window is read
    ''' back from the shared start rather than from the click.
    ''' </summary>
    Private Shared Function OpenTool(ByVal project As TestProject) As HYDROGEIOSInterface
        project.ClickMenu("Geographic operations")
        project.Click(start.btnCheckGeo)
        Return start
    End Function

    ''' <summary>
    ''' Or, not OrElse, reads all three buttons, so the assertion fails if any one of junctions,
    ''' network or groundwater is left enabled; the other three job buttons are not checked here.
    ''' </summary>
    Private Shared Sub AssertDisabled(ByVal tool As HYDROGEIOSInterface)
        Assert.False(EveryWentOK)
        Assert.False(tool.btnJunctions.Enabled Or tool.btnNetwork.Enabled Or tool.btnGroundwater.Enabled)
    End Sub

    <Fact>
    Public Sub CheckGeometryPassesAGoodProjectAndEnablesTheJobs()
        Using project As New TestProject
            project.AddBasin()
            Dim tool As HYDROGEIOSInterface = OpenTool(project)
            Assert.Empty(project.Shown)
            Assert.True(EveryWentOK)
            ' And evaluates all six flags, so a single job button left disabled fails the test.
            Assert.True(tool.btnJunctions.Enabled And tool.btnAqueducts.Enabled And tool.btnNetwork.Enabled And
                        tool.btnIrrigation.Enabled And tool.btnHRU.Enabled And tool.btnGroundwater.Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData("Subbasin", "A subbasin has area<=0!")>
    <InlineData("GroundWater", "A groundwater cell has area<=0!")>
    Public Sub CheckGeometryRefusesAPolygonOfNoArea(ByVal layer As String, ByVal message As String)
        Using project As New TestProject
            project.AddBasin()
            ' The layer replaces the basin's own layer of that name: the first box is a valid 10
            ' by 10 square, and the second, Box(0, 0, 10, 0), has height 0 and so area 0, which
            ' the check must reject with the message for that layer.
            project.AddLayer(layer, ShpfileType.SHP_POLYGON, "type:I", {TestProject.Box(0, 0, 10, 10), TestProject.Box(0, 0, 10, 0)})
            AssertDisabled(OpenTool(project))
            Assert.Equal({message}, project.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub CreateJunctionsWritesRiverIrrigationAndBoreholeJunctions()
        Using project As New TestProject
            project.AddBasin()
            project.Click(OpenTool(project).btnJunctions)
            Assert.Empty(project.Shown)
            ' Three type 0 junctions come first, then one type 2 and then two type 3; the points
            ' below follow the same order.
            Assert.Equal(New Object() {0.0, 0.0, 0.0, 2.0, 3.0, 3.0}, project.Column("HydroJunction.dbf", "junct_type"))
            Dim points As String() = project.Shapes("HydroJunction.shp").Select(Function(s) s.Point(0).x & "," & s.Point(0).y).ToArray()
            Assert.Equal({"10,5", "18,5", "0,5", "3,2", "6,8", "15,8"}, points)
            Assert.Equal(6, project.Column("HydroJunction.dbf", "name").Count)
            ' Layers are listed by position and looked up by handle, so every layer loaded in the
            ' host is searched for the new junction layer.
            Assert.Contains("HydroJunction", Enumerable.Range(0, project.Host.Layers.NumLayers).Select(Function(i) project.Host.Layers(project.Host.Layers.GetHandle(i)).Name))
        End Using
    End Sub

    <Theory>
    <InlineData(1, 2, "group_id in Borehole should start from 0!")>
    <InlineData(0, 2, "Invalid group_id in Borehole!")>
    <InlineData(0, Nothing, "group_id in Borehole should not be null!")>
    Public Sub CreateJunctionsRefusesBadBoreholeGroups(ByVal first As Object, ByVal second As Object, ByVal message As String)
        Using project As New TestProject
            project.AddBasin()
            ' The two trailing arrays are the attribute rows of the two points, in shape order.
            project.AddLayer("Borehole", ShpfileType.SHP_POINT, "group_id:I", {TestProject.Pt(5, 8), TestProject.Pt(15, 8)}, {first}, {second})
            Dim tool As HYDROGEIOSInterface = OpenTool(project)
            project.Click(tool.btnJunctions)
            Assert.Equal({message}, project.Shown)
            ' The failed junction step leaves the jobs disabled again, even though the geometry
            ' check had passed.
            AssertDisabled(tool)
        End Using
    End Sub

    <Fact>
    Public Sub CreateAqueductsMakesAnEmptyLayerWithTheAqueductFields()
        Using project As New TestProject
            project.AddBasin()
            Dim tool As HYDROGEIOSInterface = OpenTool(project)
            ' With no aqueduct lines present, the job still writes Aqueduct.shp with no shapes and
            ' the eight fields in the order asserted below.
            tool.CmbAqueduct.SelectedItem = "River"
            project.Click(tool.btnAqueducts)
            Dim aqueduct As New Shapefile
            aqueduct.Open(project.Path("Aqueduct.shp"))
            Assert.Equal(0, aqueduct.NumShapes)
            Assert.Equal({"leak_cf", "descr", "name", "from_node", "to_node", "length", "disch_cap", "unit_cost"},
                         Enumerable.Range(0, aqueduct.NumFields).Select(Function(i) aqueduct.Field(i).Name).ToArray())
            Assert.True(EveryWentOK)
        End Using
    End Sub

    ''' <summary>
    ''' Junctions, then an aqueduct drawn from the upper river's start to the irrigation area, then
    ''' the network, with a ground-height grid of 100 west of x = 10 and 200 east of it.
    ''' </summary>
    <Fact>
    Public Sub BuildNetworkLinksRiversAqueductsIrrigationAndSubbasinsToJunctions()
        Using project As New TestProject
            project.AddBasin()
            ' The grid has 2 columns of 10 from x = 0, so x in 0..10 reads 100 and x in 10..20
            ' reads 200; the junction at x = 10 gets 200, which puts that boundary in the eastern
            ' cell.
            IO.File.WriteAllText(project.Path("hdr.bgd"), "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "100 200" & vbLf)
            Dim tool As HYDROGEIOSInterface = OpenTool(project)
            project.Click(tool.btnJunctions)
            ' The line runs from junction 1 at (18, 5) to junction 3 at (3, 2), so it is sqrt(15^2
            ' + 3^2), about 15.297, long.
            project.AddLayer("Aqueduct", ShpfileType.SHP_POLYLINE, "leak_cf:D", {TestProject.Line(18, 5, 3, 2)})
            tool.CmbAqueduct.SelectedItem = "River"
            project.Click(tool.btnAqueducts)
            project.Click(tool.btnNetwork)
            Assert.Empty(project.Shown)
            Assert.True(EveryWentOK)
            Assert.Equal(New Object() {10.0, 18.0, 0.0, 3.0, 6.0, 15.0}, project.Column("HydroJunction.dbf", "x"))
            Assert.Equal(New Object() {5.0, 5.0, 5.0, 2.0, 8.0, 8.0}, project.Column("HydroJunction.dbf", "y"))
            Assert.Equal(New Object() {200.0, 200.0, 100.0, 100.0, 100.0, 200.0}, project.Column("HydroJunction.dbf", "z"))
            ' River 0 flows from junction 0 (10, 5) to junction 2 (0, 5) and river 1 from junction
            ' 1 (18, 5) to junction 0, so the River nodes are read as Long while the Aqueduct
            ' nodes come back as Double.
            Assert.Equal(New Object() {0L, 1L}, project.Column("River.dbf", "from_node"))
            Assert.Equal(New Object() {2L, 0L}, project.Column("River.dbf", "to_node"))
            Assert.Equal(New Object() {1.0}, project.Column("Aqueduct.dbf", "from_node"))
            Assert.Equal(New Object() {3.0}, project.Column("Aqueduct.dbf", "to_node"))
            Assert.Equal(Math.Sqrt(15 ^ 2 + 3 ^ 2), CDbl(project.Column("Aqueduct.dbf", "length")(0)), 5)
            Assert.Equal(New Object() {4.0}, project.Column("Irrigation.dbf", "irrig_area"))
            Assert.Equal(New Object() {3L}, project.Column("Irrigation.dbf", "junct_id"))
            ' Each subbasin takes the river of the same index and that river's end node; pr_length
            ' is 10 for river 0 (10 to 0) and 8 for river 1 (18 to 10).
            Assert.Equal(New Object() {0L, 1L}, project.Column("Subbasin.dbf", "river_id"))
            Assert.Equal(New Object() {2L, 0L}, project.Column("Subbasin.dbf", "river_node"))
            Assert.Equal(New Object() {10.0, 8.0}, project.Column("Subbasin.dbf", "pr_length"))
        End Using
    End Sub

    <Fact>
    Public Sub BuildNetworkRefusesMoreRiversThanSubbasins()
        Using project As New TestProject
            project.AddBasin()
            Dim tool As HYDROGEIOSInterface = OpenTool(project)
            project.Click(tool.btnJunctions)
            ' Three rivers against the basin's two subbasins.
            project.AddLayer("River", ShpfileType.SHP_POLYLINE, "from_node:I,to_node:I", {TestProject.Line(0, 5, 10, 5), TestProject.Line(10, 5, 18, 5), TestProject.Line(18, 5, 19, 9)})
            project.Click(tool.btnNetwork)
            Assert.Equal({"Num of rivers <> num of subbasins!"}, project.Shown)
            AssertDisabled(tool)
            ' river_id is still null, so the count is checked before anything is written to the
            ' subbasins.
            Assert.Equal(New Object() {DBNull.Value, DBNull.Value}, project.Column("Subbasin.dbf", "river_id"))
        End Using
    End Sub

    <Fact>
    Public Sub IrrigationJunctionsLinkEachAreaToTheJunctionAtItsCentroid()
        Using project As New TestProject
            project.AddBasin()
            ' The rows copy each point's coordinates into x and y; the irrigation area resolves to
            ' the second point, (3, 2), so junct_id is 1.
            project.AddLayer("HydroJunction", ShpfileType.SHP_POINT, "x:D,y:D", {TestProject.Pt(0, 5), TestProject.Pt(3, 2)}, {0, 5}, {3, 2})
            project.Click(OpenTool(project).btnIrrigation)
            Assert.Equal(New Object() {1L}, project.Column("Irrigation.dbf", "junct_id"))
            Assert.True(EveryWentOK)
        End Using
    End Sub
End Class
