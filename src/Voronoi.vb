Public Structure Tpoint
    Dim x As Double
    Dim y As Double
End Structure

Public Structure Tline
    Dim start As Tpoint
    Dim thend As Tpoint
End Structure

Module Voronoi

    Public Declare Function c Lib "Voronoi.dll" Alias "Voronoi" (ByVal Points() As MWHYDROGEIOS.Tpoint, ByVal Bounds() As Double, ByVal npoints As Integer, ByRef Lines() As MWHYDROGEIOS.Tline) As Integer

    Public Sub BuildVoronoi()

    End Sub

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


        ReDim VorShapes(-1)
        ReDim SubbasinShapes(-1)
        ReDim VorSubShapes(-1)
        ' An empty table with two columns: column 0 receives the Voronoi polygon id and column 1
        ' the subbasin id of each piece.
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
        ' One Shapefile object is reused, so it is closed before the subbasin file is opened.
        VorSubShapefile.Close()
        VorSubShapefile.Open(ProjectPath & "Subbasin.shp")
        Auxiliary.ExtractShapes(VorSubShapefile, SubbasinShapes)
        Auxiliary.ExtractIds(VorSubShapefile, SubbasinIDs)
        VorSubShapefile.Close()
        Call HRU.SpatialOp2Ids(VorShapes, VorIds, SubbasinShapes, SubbasinIDs, 1, VorSubShapes, VorSubNetIDs)
        ' One buffer is reused for all three fields, one entry per row of the id table.
        ReDim VorSubShpFldIDs(UBound(VorSubNetIDs))
        For row = 0 To UBound(VorSubNetIDs)
            VorSubShpFldIDs(row) = VorSubNetIDs(row, 0)
        Next
        Call Auxiliary.WriteToSF(g_MW1, ProjectPath & "VorSub.shp", MapWinGIS.ShpfileType.SHP_POLYGON, VorSubShapes, "vor_id", VorSubShpFldIDs)
        For row = 0 To UBound(VorSubNetIDs)
            VorSubShpFldIDs(row) = VorSubNetIDs(row, 1)
        Next
        ' AddField needs VorSub.shp, so it can only run after WriteToSF has created it.
        Call Auxiliary.AddField(g_MW1, ProjectPath & "VorSub.shp", "sub_id", VorSubShpFldIDs)
        For row = 0 To UBound(VorSubNetIDs)
            ' Shapes and id rows share an index, so row n's area belongs to row n's ids.
            VorSubShpFldIDs(row) = VorSubShapes(row).Area
        Next
        Call Auxiliary.AddField(g_MW1, ProjectPath & "VorSub.shp", "area", VorSubShpFldIDs)
        Auxiliary.LoadIfNotThere(g_MW1, ProjectPath & "VorSub.shp")
    End Sub

End Module
