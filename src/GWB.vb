' Builds groundwater-balance tables from a polygon grid of groundwater cells. CompileGWB first
' requires five named layers to be loaded. It then tags each spring and borehole point with the
' grid cell and subbasin that contain it, and writes per-cell and per-pair tables: centroid
' distances to Distance.dbf, shared edge lengths to Edge.dbf, and type, centroid and area columns
' to GroundWater.dbf. Before a file is edited by path, its map layer is unloaded, and it is added
' back afterwards only if it had been loaded. Cells are identified everywhere by their zero-based
' shape index, and all files live under ProjectPath.
Option Strict Off
Option Explicit On
Imports MapWinGIS
Imports MapWindow.Interfaces
Imports MapWinGeoProc

Module GWB
    ''' <summary>
    ''' Map host, set from g_MW1 each time CompileGWB runs; the helpers below open files by path and
    ''' do not use it.
    ''' </summary>
    Private MapWinInt As IMapWin
    Public Sub CompileGWB()
        Dim SF As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim Layer As String
        Dim FileName As String
        Dim ReUse As Boolean
        Dim ReUseSpring As Boolean
        Dim ReUseBorehole As Boolean
        MapWinInt = g_MW1

        'Выбираем файлы
        'Слой грид-районов
        FileName = getPathByName(MapWinInt, "GroundWater")
        ' Each required layer is checked in turn; the first one missing stops the run with a
        ' message and EveryWentOK set to False, before any file is touched.
        If FileName = "" Then
            MsgBox("Please load GroundWater layer.", MsgBoxStyle.Exclamation, "GroundWater layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'Слой боковых притоков
        FileName = getPathByName(MapWinInt, "Borehole")
        If FileName = "" Then
            MsgBox("Please load Borehole layer.", MsgBoxStyle.Exclamation, "Borehole layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'Слой речек
        FileName = getPathByName(MapWinInt, "River")
        If FileName = "" Then
            MsgBox("Please load River layer.", MsgBoxStyle.Exclamation, "River layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'Слой водосб.
        FileName = getPathByName(MapWinInt, "Subbasin")
        If FileName = "" Then
            MsgBox("Please load Subbasin layer.", MsgBoxStyle.Exclamation, "Subbasins layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'Слой точеных источников
        FileName = getPathByName(MapWinInt, "Spring")
        If FileName = "" Then
            MsgBox("Please load Spring layer.", MsgBoxStyle.Exclamation, "Spring layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'Открываем shape-файл  Gridaz
        Layer = getPathByName(MapWinInt, "GroundWater")
        SF.Open(Layer)
        ' An empty grid ends the run here with no message and EveryWentOK left unchanged.
        If SF.NumShapes <= 0 Then
            SF.Close()
            Exit Sub
        End If

        ' The point layers are unloaded before AddSprCnst and BoreholeGWB edit Spring.shp and
        ' Borehole.shp by path; the returned flags decide which layers are added back at the end
        ' or on an error.
        ReUseSpring = UnloadLayer(MapWinInt, "Spring") 'Проверяем выгружен ли слой, если нет выгружаем и запоминаем
        AddSprCnst()
        ReUseBorehole = UnloadLayer(MapWinInt, "Borehole")
        BoreholeGWB()
        ' The grid layer is unloaded by its file name without extension, e.g. GroundWater for
        ' GroundWater.shp, before the three table builders write files beside it.
        Layer = System.IO.Path.GetFileNameWithoutExtension(SF.Filename)
        ReUse = UnloadLayer(MapWinInt, Layer) 'Проверяем выгружен ли слой, если нет выгружаем и запоминаем
        CalcCentrDist(SF)
        CalculateArea(SF)
        CalcCommonEdge(SF)

        'Начинаем запись данных в таблицу
        Dim FldID As Long = FindColumn(SF, "name", True)
        Dim i As Long
        If (Not SF.StartEditingShapes(True)) Then
            MsgBox("Error start-editing shapefile:" & SF.ErrorMsg(SF.LastErrorCode))
            EveryWentOK = False
            ' On this failure every layer that was unloaded is put back before returning.
            If ReUse Then MapWinInt.Layers.Add(SF.Filename)
            SF.Close()
            If ReUseSpring Then MapWinInt.Layers.Add(ProjectPath & "Spring.shp")
            If ReUseBorehole Then MapWinInt.Layers.Add(ProjectPath & "Borehole.shp")
            Exit Sub
        End If
        SF.StartEditingTable()
        For i = 0 To SF.NumShapes - 1
            If (Not SF.EditCellValue(FldID, i, "Cell " & CStr(i))) Then
                MsgBox("Error adding shapes:" & SF.ErrorMsg(SF.LastErrorCode))
                EveryWentOK = False
                If ReUse Then MapWinInt.Layers.Add(SF.Filename)
                SF.Close()
                If ReUseSpring Then MapWinInt.Layers.Add(ProjectPath & "Spring.shp")
                If ReUseBorehole Then MapWinInt.Layers.Add(ProjectPath & "Borehole.shp")
                Exit Sub
            End If
        Next i

        ' Both flags True apply the name edits and end table editing as well.
        If (Not SF.StopEditingShapes(True, True)) Then
            MsgBox("Error stop-editing shapefile:" & SF.ErrorMsg(SF.LastErrorCode))
            EveryWentOK = False
            Exit Sub
        End If

        ' The layer is added back after the edits are saved, and only if it was on the
        ' map before.
        If ReUse Then
            MapWinInt.Layers.Add(SF.Filename)
        End If
        SF.Close()

        If ReUseSpring Then
            MapWinInt.Layers.Add(ProjectPath & "Spring.shp")
        End If

        If ReUseBorehole Then
            MapWinInt.Layers.Add(ProjectPath & "Borehole.shp")
        End If
    End Sub
    ''' <summary>
    ''' Tags each spring with the grid cell and subbasin its first vertex lies in: ground_id and
    ''' sub_id get the zero-based index of the containing polygon, and x and y get that vertex's
    ''' coordinates. Every polygon is tested against every point, so when polygons overlap the
    ''' highest index wins, because later matches overwrite earlier ones. A spring inside no grid
    ''' cell gets no ground_id, x or y written.
    ''' </summary>
    Private Sub AddSprCnst()
        Dim SFGWB As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim SFSpring As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim SFSubBas As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim i As Long
        Dim j As Long

        'Открываем shape-файл  Gridaz
        SFGWB.Open(ProjectPath & "GroundWater.shp")
        ' A grid or subbasin file with no shapes ends the step without touching Spring.shp.
        If SFGWB.NumShapes <= 0 Then
            SFGWB.Close()
            Exit Sub
        End If
        'Сохраняем номер ячейки в shape-файл
        SFSubBas.Open(ProjectPath & "Subbasin.shp")
        If SFSubBas.NumShapes <= 0 Then
            SFSubBas.Close()
            SFGWB.Close()
            Exit Sub
        End If
        'Начинаем процесс записи данных
        SFSpring.Open(ProjectPath & "Spring.shp")
        SFSpring.StartEditingTable()
        Dim XID As Long = FindColumn(SFSpring, "x", True)
        Dim YID As Long = FindColumn(SFSpring, "y", True)
        Dim GrIDID As Long = FindColumn(SFSpring, "ground_id", True)
        Dim SubID As Long = FindColumn(SFSpring, "sub_id", True)

        For i = 0 To SFGWB.NumShapes - 1
            For j = 0 To SFSpring.NumShapes - 1
                'Записыаем в значение
                If SFGWB.PointInShape(i, SFSpring.Shape(j).Point(0).x, SFSpring.Shape(j).Point(0).y) Then
                    SFSpring.EditCellValue(GrIDID, j, i)
                    ' x and y are written only on a grid match, from the same first vertex used in
                    ' the test.
                    SFSpring.EditCellValue(XID, j, SFSpring.Shape(j).Point(0).x)
                    SFSpring.EditCellValue(YID, j, SFSpring.Shape(j).Point(0).y)
                End If
            Next
        Next

        For i = 0 To SFSubBas.NumShapes - 1
            For j = 0 To SFSpring.NumShapes - 1
                'Записыаем в значение
                If SFSubBas.PointInShape(i, SFSpring.Shape(j).Point(0).x, SFSpring.Shape(j).Point(0).y) Then
                    SFSpring.EditCellValue(SubID, j, i)
                End If
            Next
        Next
        ' Saves the new values to the spring table before the file is closed.
        SFSpring.StopEditingTable(True)
        SFSpring.Close()
        SFSubBas.Close()
        SFGWB.Close()
    End Sub
    ''' <summary>
    ''' Same tagging as AddSprCnst, applied to Borehole.shp: each borehole's first vertex gets the
    ''' index of the containing grid cell and subbasin, with the highest matching index winning.
    ''' </summary>
    Private Sub BoreholeGWB()
        Dim SFGWB As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim SFBorehole As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim SFSubBas As MapWinGIS.Shapefile = New MapWinGIS.Shapefile
        Dim i As Long
        Dim j As Long

        'Открываем shape-файл  Gridaz
        SFGWB.Open(ProjectPath & "GroundWater.shp")
        If SFGWB.NumShapes <= 0 Then
            SFGWB.Close()
            Exit Sub
        End If
        'Сохраняем номер ячейки в shape-файл
        SFSubBas.Open(ProjectPath & "Subbasin.shp")
        If SFSubBas.NumShapes <= 0 Then
            SFSubBas.Close()
            SFGWB.Close()
            Exit Sub
        End If
        'Начинаем процесс записи данных
        SFBorehole.Open(ProjectPath & "Borehole.shp")
        SFBorehole.StartEditingTable()
        Dim XID As Long = FindColumn(SFBorehole, "x", True)
        Dim YID As Long = FindColumn(SFBorehole, "y", True)
        Dim GrIDID As Long = FindColumn(SFBorehole, "ground_id", True)
        Dim SubID As Long = FindColumn(SFBorehole, "sub_id", True)

        For i = 0 To SFGWB.NumShapes - 1
            For j = 0 To SFBorehole.NumShapes - 1
                'Записыаем в значение
                If SFGWB.PointInShape(i, SFBorehole.Shape(j).Point(0).x, SFBorehole.Shape(j).Point(0).y) Then
                    SFBorehole.EditCellValue(GrIDID, j, i)
                    SFBorehole.EditCellValue(XID, j, SFBorehole.Shape(j).Point(0).x)
                    SFBorehole.EditCellValue(YID, j, SFBorehole.Shape(j).Point(0).y)
                End If
            Next
        Next

        For i = 0 To SFSubBas.NumShapes - 1
            For j = 0 To SFBorehole.NumShapes - 1
                'Записыаем в значение
                If SFSubBas.PointInShape(i, SFBorehole.Shape(j).Point(0).x, SFBorehole.Shape(j).Point(0).y) Then
                    SFBorehole.EditCellValue(SubID, j, i)
                End If
            Next
        Next
        SFBorehole.StopEditingTable(True)
        SFBorehole.Close()
        SFSubBas.Close()
        SFGWB.Close()
    End Sub
    ''' <summary>
    ''' Finds the boundary length shared by each pair of grid cells from perimeters. The shared
    ''' stretch counts once in each cell's perimeter and not at all in the union's, so union minus
    ''' both perimeters is minus twice its length. For two unit squares side by side, 6 - 4 - 4 =
    ''' -2, giving edge 1. Pairs where twice the shared length is not above 0.01 get no row, so
    ''' Edge.dbf lists only touching cells, with j &lt; k in each row.
    ''' </summary>
    Private Sub CalcCommonEdge(ByRef SF As MapWinGIS.Shapefile)
        Dim i As Long
        Dim perim As Double
        Dim mUtils As MapWinGIS.Utils = New MapWinGIS.Utils
        Dim mShp As MapWinGIS.Shape = New MapWinGIS.Shape
        Dim cell_1() As Long = Nothing
        Dim cell_2() As Long = Nothing
        Dim edge() As Double = Nothing
        ' ReDim to -1 makes empty arrays with UBound -1, so the first match lands at index 0.
        ReDim cell_1(-1)
        ReDim cell_2(-1)
        ReDim edge(-1)
        Dim j As Long
        Dim k As Long

        ' Any Edge.dbf from an earlier run is deleted before the columns are written.
        If (My.Computer.FileSystem.FileExists(ProjectPath & "Edge.dbf")) Then
            My.Computer.FileSystem.DeleteFile(ProjectPath & "Edge.dbf")
        End If

        For j = 0 To SF.NumShapes - 1
            For k = j + 1 To SF.NumShapes - 1
                mShp = mUtils.ClipPolygon(PolygonOperation.UNION_OPERATION, SF.Shape(j), SF.Shape(k))
                perim = mUtils.Perimeter(mShp) - mUtils.Perimeter(SF.Shape(j)) - mUtils.Perimeter(SF.Shape(k))
                If -perim > 0.01 Then
                    ' All three arrays grow by one together, keeping row i of cell_1, cell_2 and
                    ' edge aligned.
                    i = UBound(edge) + 1
                    ReDim Preserve edge(i)
                    ReDim Preserve cell_1(i)
                    ReDim Preserve cell_2(i)
                    cell_1(i) = j
                    cell_2(i) = k
                    edge(i) = -perim / 2.0
                End If

            Next
        Next

        AddFieldDbf_Int(ProjectPath & "Edge.dbf", "cell_1", cell_1)
        AddFieldDbf_Int(ProjectPath & "Edge.dbf", "cell_2", cell_2)
        AddFieldDbf(ProjectPath & "Edge.dbf", "edge", edge)

        ' ReDim without Preserve refills cell_1 with zeros, so imperm is written as 0 on each
        ' row, and on none when no cells share an edge.
        ReDim cell_1(UBound(edge))
        AddFieldDbf_Int(ProjectPath & "Edge.dbf", "imperm", cell_1)
    End Sub
    ''' <summary>
    ''' Computes each cell's area and centroid, indexed by shape position, and writes them together
    ''' with the cell's type value as columns of GroundWater.dbf.
    ''' </summary>
    Private Sub CalculateArea(ByRef SF As MapWinGIS.Shapefile)
        Dim area() As Double
        Dim x() As Double = Nothing
        Dim y() As Double = Nothing
        Dim [type]() As Long = Nothing

        Dim mUtils As New MapWinGIS.Utils
        Dim pnt As New MapWinGIS.Point
        Dim i As Long

        ReDim area(SF.NumShapes - 1)
        ReDim x(SF.NumShapes - 1)
        ReDim y(SF.NumShapes - 1)
        ReDim [type](SF.NumShapes - 1)
        For i = 0 To SF.NumShapes - 1
            area(i) = mUtils.Area(SF.Shape(i))
            pnt = MapWinGeoProc.Utils.Centroid(SF.Shape(i))
            x(i) = pnt.x
            y(i) = pnt.y
        Next i

        ' type is read from the grid's own attributes into the array sized above, then written
        ' back alongside the new columns.
        ReadField_Int(ProjectPath & "GroundWater.shp", "type", [type], 0)

        'Выводим их в DBF
        AddFieldDbf_Int(ProjectPath & "GroundWater.dbf", "type", [type])
        AddFieldDbf(ProjectPath & "GroundWater.dbf", "x_centroid", x)
        AddFieldDbf(ProjectPath & "GroundWater.dbf", "y_centroid", y)
        AddFieldDbf(ProjectPath & "GroundWater.dbf", "area", area)
    End Sub
    ''' <summary>
    ''' Writes to Distance.dbf the straight-line distance between the centroids of every pair of
    ''' grid cells, one row per unordered pair j &lt; k.
    ''' </summary>
    Private Sub CalcCentrDist(ByRef SF As MapWinGIS.Shapefile)
        Dim point As MapWinGIS.Point = New MapWinGIS.Point
        Dim numvert As Long = SF.NumShapes
        Dim x(numvert - 1) As Double
        Dim y(numvert - 1) As Double
        ' n cells give n(n-1)/2 pairs, so the arrays end at that count minus one. With 4 cells
        ' there are 6 rows, in the order (0,1), (0,2), (0,3), (1,2), (1,3), (2,3). n(n-1) is
        ' always even, so the division is exact, and one cell gives empty arrays.
        Dim dist((numvert - 1) * numvert / 2.0 - 1) As Double
        Dim cell_1((numvert - 1) * numvert / 2.0 - 1) As Long
        Dim cell_2((numvert - 1) * numvert / 2.0 - 1) As Long
        Dim i As Long
        Dim j As Long
        Dim k As Long

        ' Any Distance.dbf from an earlier run is deleted first.
        If (My.Computer.FileSystem.FileExists(ProjectPath & "Distance.dbf")) Then
            My.Computer.FileSystem.DeleteFile(ProjectPath & "Distance.dbf")
        End If

        For j = 0 To SF.NumShapes - 1
            point = MapWinGeoProc.Utils.Centroid(SF.Shape(j))
            x(j) = point.x
            y(j) = point.y
        Next

        ' numvert is reused from here as the next row to fill; it ends equal to the pair count.
        numvert = 0

        For j = 0 To SF.NumShapes - 1
            For k = j + 1 To SF.NumShapes - 1
                dist(numvert) = Math.Sqrt((x(j) - x(k)) ^ 2 + (y(j) - y(k)) ^ 2)
                cell_1(numvert) = j
                cell_2(numvert) = k
                numvert = numvert + 1
            Next
        Next

        AddFieldDbf_Int(ProjectPath & "Distance.dbf", "cell_1", cell_1)
        AddFieldDbf_Int(ProjectPath & "Distance.dbf", "cell_2", cell_2)
        AddFieldDbf(ProjectPath & "Distance.dbf", "distance", dist)
    End Sub
End Module
