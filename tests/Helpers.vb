' The plug-in keeps its state in one module and shows modal dialogs, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A project folder of small layers, loaded in the stand-in host with the plug-in as the host
''' program loads it.
''' </summary>
Friend Class TestProject
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Host As MapWindow.MapWin
    ' The texts of the message boxes answered by Run, in order.
    Public ReadOnly Shown As New List(Of String)

    Public Sub New(Optional ByVal Saved As Boolean = True)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "hydrogeios-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Host = New MapWindow.MapWin(If(Saved, Path("basin.mwprj"), ""))
        Host.LoadPlugin(GetType(mwHYDROGEIOSInterface).Assembly.Location)
    End Sub

    Public Function Path(ByVal Name As String) As String
        Return IO.Path.Combine(Folder, Name)
    End Function

    ''' <summary>
    ''' Runs Action and answers each message box it shows by clicking Answer, as a person would,
    ''' keeping the box's text in Shown.
    ''' </summary>
    Public Sub Run(ByVal Action As Action, Optional ByVal Answer As String = "OK")
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    Shown.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                    box.Controls.OfType(Of Button)().First(Function(b) b.Text = Answer).PerformClick()
                Next
            End Sub
        timer.Start()
        Try
            Action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    ' Clicks the host's menu item with this caption.
    Public Sub ClickMenu(ByVal Caption As String)
        Run(Sub() FindMenu(Host.MainMenuStrip.Items, Caption).PerformClick())
    End Sub

    Public Function FindMenu(ByVal Items As ToolStripItemCollection, ByVal Caption As String) As ToolStripMenuItem
        For Each item As ToolStripMenuItem In Items.OfType(Of ToolStripMenuItem)()
            If item.Text = Caption Then Return item
            Dim found As ToolStripMenuItem = FindMenu(item.DropDownItems, Caption)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Sub Click(ByVal Button As Button)
        Run(Sub() Button.PerformClick())
    End Sub

    ''' <summary>
    ''' Writes a layer in the project folder and loads it in the host. Fields are "name:type" with
    ''' type S, I or D, and each row holds one shape's values.
    ''' </summary>
    Public Sub AddLayer(ByVal Name As String, ByVal Type As ShpfileType, ByVal Fields As String, ByVal Shapes As Shape(), ParamArray Rows As Object()())
        Dim sf As New Shapefile
        sf.CreateNew(Path(Name & ".shp"), Type)
        sf.StartEditingShapes(True)
        Dim names As String() = Fields.Split(","c)
        For f As Integer = 0 To names.Length - 1
            Dim kind As String = names(f).Split(":"c)(1)
            Dim fieldType As FieldType = If(kind = "S", FieldType.STRING_FIELD, If(kind = "I", FieldType.INTEGER_FIELD, FieldType.DOUBLE_FIELD))
            sf.EditInsertField(New Field With {.Name = names(f).Split(":"c)(0), .Type = fieldType, .Width = 20}, f)
        Next
        For s As Integer = 0 To Shapes.Length - 1
            sf.EditInsertShape(Shapes(s), s)
            For f As Integer = 0 To names.Length - 1
                If Rows.Length > s AndAlso Rows(s).Length > f Then sf.EditCellValue(f, s, Rows(s)(f))
            Next
        Next
        Assert.True(sf.StopEditingShapes(True, True))
        Host.Layers.Add(Path(Name & ".shp"))
    End Sub

    ''' <summary>
    ''' Two subbasins side by side, a river in each flowing west to the outlet at (0, 5), two
    ''' groundwater cells split at x = 12, an irrigation area, three boreholes in two groups and a
    ''' spring on the groundwater border.
    ''' </summary>
    Public Sub AddBasin()
        AddLayer("Subbasin", ShpfileType.SHP_POLYGON, "river_id:I,river_node:I,pr_length:D", {Box(0, 0, 10, 10), Box(10, 0, 20, 10)})
        AddLayer("River", ShpfileType.SHP_POLYLINE, "from_node:I,to_node:I", {Line(0, 5, 10, 5), Line(10, 5, 18, 5)})
        AddLayer("GroundWater", ShpfileType.SHP_POLYGON, "name:S,type:I", {Box(0, 0, 12, 10), Box(12, 0, 20, 10)}, {"", 1}, {"", 2})
        AddLayer("Irrigation", ShpfileType.SHP_POLYGON, "irrig_area:D,junct_id:I", {Box(2, 1, 4, 3)})
        AddLayer("Borehole", ShpfileType.SHP_POINT, "group_id:I,x:D,y:D,ground_id:I,sub_id:I", {Pt(5, 8), Pt(7, 8), Pt(15, 8)}, {0}, {0}, {1})
        AddLayer("Spring", ShpfileType.SHP_POINT, "x:D,y:D,ground_id:I,sub_id:I", {Pt(12, 5)})
    End Sub

    ' The values of one column of a .dbf in the project folder.
    Public Function Column(ByVal DbfName As String, ByVal FieldName As String) As List(Of Object)
        Dim tbl As New Table
        Assert.True(tbl.Open(Path(DbfName)))
        Dim f As Integer = Enumerable.Range(0, tbl.NumFields).First(Function(i) tbl.Field(i).Name = FieldName)
        Return Enumerable.Range(0, tbl.NumRows).Select(Function(r) tbl.CellValue(f, r)).ToList()
    End Function

    Public Function Shapes(ByVal ShpName As String) As List(Of Shape)
        Dim sf As New Shapefile
        Assert.True(sf.Open(Path(ShpName)))
        Return Enumerable.Range(0, sf.NumShapes).Select(Function(i) sf.Shape(i)).ToList()
    End Function

    Public Shared Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As Shape
        Return Make(ShpfileType.SHP_POLYGON, x0, y0, x0, y1, x1, y1, x1, y0, x0, y0)
    End Function

    Public Shared Function Line(ParamArray XY As Double()) As Shape
        Return Make(ShpfileType.SHP_POLYLINE, XY)
    End Function

    Public Shared Function Pt(ByVal x As Double, ByVal y As Double) As Shape
        Return Make(ShpfileType.SHP_POINT, x, y)
    End Function

    Private Shared Function Make(ByVal Type As ShpfileType, ParamArray XY As Double()) As Shape
        Dim shp As New Shape
        shp.Create(Type)
        For i As Integer = 0 To XY.Length - 1 Step 2
            shp.InsertPoint(New Point With {.x = XY(i), .y = XY(i + 1)}, shp.numPoints)
        Next
        Return shp
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f IsNot Host Then f.Close()
        Next
        Host.Close()
        Host.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
