''' <summary>
''' Builds one polygon cell per site of a chosen point layer by clipping a bounding box with
''' half-plane squares, and writes the cells to VorPoly.shp. VorSubUnion then intersects those cells
''' with the subbasins and writes the pieces to VorSub.shp. BuildVoronoi must run first, because
''' VorSubUnion reads VorPoly.shp; both routines read Subbasin.shp from ProjectPath. Tpoint and
''' Tline are the record shapes passed to the native ComputeVoronoi entry point.
''' </summary>
Public Structure Tpoint
    Dim x As Double
    Dim y As Double
End Structure

Public Structure Tline
    Dim start As Tpoint
    Dim thend As Tpoint
End Structure

Module Voronoi

    ''' <summary>
    ''' Binds to the Voronoi entry of Voronoi.dll: npoints sites go in Points, Bounds is a Double
    ''' array, and Lines is passed by reference.
    ''' </summary>
    Public Declare Function ComputeVoronoi Lib "Voronoi.dll" Alias "Voronoi" (ByVal Points() As MWHYDROGEIOS.Tpoint, ByVal Bounds() As Double, ByVal npoints As Integer, ByRef Lines() As MWHYDROGEIOS.Tline) As Integer

    ''' <summary>
    ''' One cell per point of the layer chosen in Voronoifrm, in point order: the box that holds the
    ''' points and the subbasins, cut by the half-plane nearer the point than each other point.
    ''' Written to VorPoly.shp with vor_id, the point index that VorSubUnion reads back.
    ''' </summary>
    Public Sub BuildVoronoi()
        Dim SF As New MapWinGIS.Shapefile
        Dim Utils As New MapWinGIS.Utils
        Dim Points() As MapWinGIS.Point
        Dim Cells() As MapWinGIS.Shape
        Dim VorIds() As Double
        Dim Box As MapWinGIS.Shape, Subbasin As MapWinGIS.Shape
        Dim xmin, ymin As Double, xmax, ymax As Double
        Dim i, j, k As Long
        Dim dx, dy, far As Double

        i = Voronoifrm.CmbPoints.SelectedIndex
        ' Index 0 means no point layer was chosen, and nothing is written.
        If i = 0 Then Exit Sub

        ' The first vertex of each shape is the site, so shape order fixes each cell's vor_id.
        SF.Open(getPathByName(g_MW1, Voronoifrm.CmbPoints.Items(i)))
        ReDim Points(SF.NumShapes - 1)
        For j = 0 To SF.NumShapes - 1
            Points(j) = SF.Shape(j).Point(0)
        Next
        SF.Close()

        ' Extremes start reversed, so the first coordinate seen replaces both bounds.
        xmin = Double.MaxValue : ymin = Double.MaxValue
        xmax = Double.MinValue : ymax = Double.MinValue
        For j = 0 To UBound(Points)
            xmin = Math.Min(xmin, Points(j).x) : xmax = Math.Max(xmax, Points(j).x)
            ymin = Math.Min(ymin, Points(j).y) : ymax = Math.Max(ymax, Points(j).y)
        Next
        ' The box also spans every subbasin vertex, so the cells cover the subbasins that
        ' VorSubUnion intersects them with.
        SF.Open(ProjectPath & "Subbasin.shp")
        For j = 0 To SF.NumShapes - 1
            Subbasin = SF.Shape(j)
            For k = 0 To Subbasin.numPoints - 1
                xmin = Math.Min(xmin, Subbasin.Point(k).x) : xmax = Math.Max(xmax, Subbasin.Point(k).x)
                ymin = Math.Min(ymin, Subbasin.Point(k).y) : ymax = Math.Max(ymax, Subbasin.Point(k).y)
            Next
        Next
        SF.Close()
        Box = MakePolygon(New Double() {xmin, xmin, xmax, xmax}, New Double() {ymin, ymax, ymax, ymin})
        ' Longer than any distance inside the box, so each half-plane square covers its side of it.
        far = 2 * Math.Sqrt((xmax - xmin) ^ 2 + (ymax - ymin) ^ 2) + 1

        ReDim Cells(UBound(Points))
        ReDim VorIds(UBound(Points))
        For j = 0 To UBound(Points)
            Cells(j) = Box
            For k = 0 To UBound(Points)
                dx = Points(j).x - Points(k).x
                dy = Points(j).y - Points(k).y
                ' Coincident sites are skipped because len would be zero; duplicate sites
                ' therefore get identical, overlapping cells.
                If k <> j And (dx <> 0 Or dy <> 0) Then
                    ' A square on the bisector of j and k, on j's side: (dx, dy) points towards j
                    ' and (-dy, dx) runs along the bisector.
                    Dim midX As Double = (Points(j).x + Points(k).x) / 2, midY As Double = (Points(j).y + Points(k).y) / 2
                    Dim len As Double = Math.Sqrt(dx ^ 2 + dy ^ 2)
                    ' Worked example: j=(2,0) and k=(0,0) give mid (1,0), dx=far and dy=0, so the
                    ' square spans x from 1 to 1+far and y from -far to far, which is j's side of
                    ' the bisector x=1.
                    dx = dx / len * far : dy = dy / len * far
                    ' Each intersection can only shrink the cell, so after all k it is the part of
                    ' the box nearer j than any other site.
                    Cells(j) = Utils.ClipPolygon(MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, Cells(j), MakePolygon(
                        New Double() {midX + dy, midX - dy, midX - dy + dx, midX + dy + dx},
                        New Double() {midY - dx, midY + dx, midY + dx + dy, midY - dx + dy}))
                End If
            Next
            VorIds(j) = j
        Next

        Call Auxiliary.WriteToSF(g_MW1, ProjectPath & "VorPoly.shp", MapWinGIS.ShpfileType.SHP_POLYGON, Cells, "vor_id", VorIds)
        Auxiliary.LoadIfNotThere(g_MW1, ProjectPath & "VorPoly.shp")
    End Sub

    ''' <summary>
    ''' Builds a closed ring from parallel coordinate arrays. ys must be at least as long as xs;
    ''' four corners give five vertices.
    ''' </summary>
    Private Function MakePolygon(ByVal xs() As Double, ByVal ys() As Double) As MapWinGIS.Shape
        Dim Poly As New MapWinGIS.Shape
        Dim pt As MapWinGIS.Point
        Poly.Create(MapWinGIS.ShpfileType.SHP_POLYGON)
        ' The first vertex is repeated at the end to close the ring.
        For n As Long = 0 To xs.Length
            pt = New MapWinGIS.Point
            pt.x = xs(n Mod xs.Length)
            pt.y = ys(n Mod xs.Length)
            Poly.InsertPoint(pt, Poly.numPoints)
        Next
        Return Poly
    End Function

    ''' <summary>
    ''' Intersects every VorPoly cell with every subbasin through HRU.SpatialOp2Ids and writes the
    ''' pieces with vor_id, sub_id and area fields. Any loaded VorSub layer is removed first, and
    ''' the routine stops with a message if either input file is missing.
    ''' </summary>
    Public Sub VorSubUnion()
        Dim VorSubNetIDs(,) As Long
        Dim VorIds() As Long
        Dim SubbasinIDs() As Long
        Dim VorShapes() As MapWinGIS.Shape
        Dim SubbasinShapes() As MapWinGIS.Shape
        Dim VorSubShapes() As MapWinGIS.Shape
        Dim VorSubShapefile As New MapWinGIS.Shapefile
        Dim VorSubShpFldIDs() As Double
        Dim row As Long


        ' Zero-length arrays, so the extract and spatial helpers start from empty buffers.
        ReDim VorShapes(-1)
        ReDim SubbasinShapes(-1)
        ReDim VorSubShapes(-1)
        ' Two columns per result row: column 0 holds the Voronoi id and column 1 the subbasin id,
        ' as the field writes below read them.
        ReDim VorSubNetIDs(-1, 1)
        ReDim VorIds(-1)
        ReDim SubbasinIDs(-1)
        Auxiliary.UnloadLayer(g_MW1, "VorSub")
        If Not My.Computer.FileSystem.FileExists(ProjectPath & "VorPoly.shp") Then
            MsgBox(vbCrLf & "VorPoly is missing", MsgBoxStyle.Critical, "Subbasin Voronoi union")
            Exit Sub
        End If
        If Not My.Computer.FileSystem.FileExists(ProjectPath & "Subbasin.shp") Then
            MsgBox(vbCrLf & "Subbasin is missing", MsgBoxStyle.Critical, "Subbasin Voronoi union")
            Exit Sub
        End If
        VorSubShapefile.Open(ProjectPath & "VorPoly.shp")
        Auxiliary.ExtractShapes(VorSubShapefile, VorShapes)
        Auxiliary.ExtractIds(VorSubShapefile, VorIds)
        VorSubShapefile.Close()
        VorSubShapefile.Open(ProjectPath & "Subbasin.shp")
        Auxiliary.ExtractShapes(VorSubShapefile, SubbasinShapes)
        Auxiliary.ExtractIds(VorSubShapefile, SubbasinIDs)
        VorSubShapefile.Close()
        Call HRU.SpatialOp2Ids(VorShapes, VorIds, SubbasinShapes, SubbasinIDs, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, VorSubShapes, VorSubNetIDs)
        ' One row per output shape. This buffer is reused for all three fields and is overwritten
        ' before each write.
        ReDim VorSubShpFldIDs(UBound(VorSubNetIDs))
        For row = 0 To UBound(VorSubNetIDs)
            VorSubShpFldIDs(row) = VorSubNetIDs(row, 0)
        Next
        Call Auxiliary.WriteToSF(g_MW1, ProjectPath & "VorSub.shp", MapWinGIS.ShpfileType.SHP_POLYGON, VorSubShapes, "vor_id", VorSubShpFldIDs)
        For row = 0 To UBound(VorSubNetIDs)
            VorSubShpFldIDs(row) = VorSubNetIDs(row, 1)
        Next
        Call Auxiliary.AddField(g_MW1, ProjectPath & "VorSub.shp", "sub_id", VorSubShpFldIDs)
        For row = 0 To UBound(VorSubNetIDs)
            ' The area comes from each piece's own geometry, in the layer's coordinate units.
            VorSubShpFldIDs(row) = VorSubShapes(row).Area
        Next
        Call Auxiliary.AddField(g_MW1, ProjectPath & "VorSub.shp", "area", VorSubShpFldIDs)
        Auxiliary.LoadIfNotThere(g_MW1, ProjectPath & "VorSub.shp")
    End Sub

End Module
