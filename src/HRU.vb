''' <summary>
''' Builds HRU polygons by intersecting up to five polygon layers chosen in HRUfrm, then splits them
''' by subbasin and groundwater polygons and cuts river lines by groundwater polygons. DefineHRUs
''' chains SpatialOpEnc intersections, packs each source polygon id into a 4-bit field of one Long
''' code, and writes HRU.shp. SubRivGroundWaterHRU reads that HRU.shp back, so DefineHRUs must run
''' first. It chains SpatialOp2Ids (HRU by subbasin), SpatialOp3Ids (that result by groundwater) and
''' RiverGroundUnion, writing SubbasinHRU.shp, SubGroundHRU.shp and RiverGround.shp under
''' ProjectPath. Failures show a message box and set the shared EveryWentOK flag to False.
''' </summary>
Module HRU
    ''' <summary>
    ''' Needs HRU.shp in ProjectPath plus loaded GroundWater, Subbasin and River layers. Each id
    ''' table it builds holds one row per clipped piece, in the same order as the matching shape
    ''' array, so a column index and a shape index always refer to the same piece.
    ''' </summary>
    Public Sub SubRivGroundWaterHRU()
        ' THE FOLLOWING SUBROUTINE IS USED FOR GETTING HRU DISCRETIZATION ONLY
        ' FOR SOIL/GROUNDWATER COMPONENT

        Dim Values() As Double
        Dim GroundPath As String
        Dim SubGroundLoaded As Boolean, SubHRULoaded As Boolean
        Dim nn As Long
        Dim HRUIds() As Long
        Dim SubHRUIds(,) As Long
        Dim SubGroundIds(,) As Long
        Dim GroundIds() As Long, RiverIds() As Long, SubIds() As Long
        Dim Utils As MapWinGIS.Utils
        Dim RiverGroundLoaded As Boolean
        Dim RiverPath As String
        Dim SegPolLen(,) As Double
        Dim SF As New MapWinGIS.Shapefile
        Dim HRUShapes() As MapWinGIS.Shape
        Dim SubHRUShapes() As MapWinGIS.Shape
        Dim SubGroundShapes() As MapWinGIS.Shape
        Dim GroundShapes() As MapWinGIS.Shape
        Dim SubShapes() As MapWinGIS.Shape
        Dim SubbasinPath As String

        ReDim SubHRUShapes(-1)
        ReDim SubGroundShapes(-1)
        ReDim SubShapes(-1)
        ReDim GroundShapes(-1)
        ReDim HRUShapes(-1)
        Utils = New MapWinGIS.Utils
        ReDim SubHRUIds(-1, 1)
        ReDim SubGroundIds(-1, 2)
        ReDim SegPolLen(-1, 2)
        ReDim SubIds(-1)
        ReDim GroundIds(-1)
        ReDim HRUIds(-1)
        ReDim RiverIds(-1)
        ReDim Values(-1)

        ' The Boolean results are kept so that, at the end, the rebuilt SubGroundHRU.shp and
        ' RiverGround.shp are added back to the map only when these calls returned True.
        SubGroundLoaded = UnloadLayer(g_MW1, "SubGroundHRU")
        RiverGroundLoaded = UnloadLayer(g_MW1, "RiverGround")
        SubHRULoaded = UnloadLayer(g_MW1, "SubHRU")

        ' The three layer checks run before any file is written, so a missing layer exits with no
        ' output touched.
        GroundPath = getPathByName(g_MW1, "GroundWater")
        If GroundPath = "" Then
            MsgBox("Please load GroundWater layer.", MsgBoxStyle.Exclamation, "GroundWater layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        SubbasinPath = getPathByName(g_MW1, "Subbasin")
        If SubbasinPath = "" Then
            MsgBox("Please load Subbasin layer.", MsgBoxStyle.Exclamation, "Subbasin layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        RiverPath = getPathByName(g_MW1, "River")
        If RiverPath = "" Then
            MsgBox("Please load River layer.", MsgBoxStyle.Exclamation, "River layer not loaded!")
            EveryWentOK = False
            Exit Sub
        End If

        'HRUs & Subbasins
        SF.Open(ProjectPath & "HRU.shp")
        ExtractShapes(SF, HRUShapes)
        ExtractIds(SF, HRUIds, -1)
        SF.Close()

        SF.Open(SubbasinPath)
        ExtractShapes(SF, SubShapes)
        ExtractIds(SF, SubIds, -1)
        ' Each HRU polygon is clipped against each subbasin; SubHRUIds rows are (HRU code,
        ' subbasin id), aligned with SubHRUShapes.
        SpatialOp2Ids(HRUShapes, HRUIds, SubShapes, SubIds, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, SubHRUShapes, SubHRUIds)
        SF.Close()

        ' Values is one column buffer reused for every field below, sized to the number of
        ' HRU-subbasin pieces; with no overlaps it stays empty.
        ReDim Values(UBound(SubHRUIds, 1))
        For nn = 0 To UBound(SubHRUIds, 1)
            Values(nn) = SubHRUIds(nn, 0)
        Next
        WriteToSF(g_MW1, ProjectPath & "SubbasinHRU.shp", MapWinGIS.ShpfileType.SHP_POLYGON, SubHRUShapes, "HRU_id", Values)

        For nn = 0 To UBound(SubHRUIds, 1)
            Values(nn) = SubHRUIds(nn, 1)
        Next
        AddField(g_MW1, ProjectPath & "SubbasinHRU.shp", "sub_id", Values)

        For nn = 0 To UBound(SubHRUIds, 1)
            ' Area is measured on the clipped piece, not on the original HRU, so a HRU split
            ' across two subbasins gives two smaller areas.
            Values(nn) = Utils.Area(SubHRUShapes(nn))
        Next
        AddField(g_MW1, ProjectPath & "SubbasinHRU.shp", "area", Values)

        AddDescr(g_MW1, ProjectPath & "SubbasinHRU.shp", "descr")
        AddDescr(g_MW1, ProjectPath & "SubbasinHRU.shp", "name")

        ' ReDim without Preserve resets every element to 0, so ini_stor and ini_evap start as zero
        ' columns.
        ReDim Values(UBound(SubHRUIds, 1))
        AddField(g_MW1, ProjectPath & "SubbasinHRU.shp", "ini_stor", Values)
        AddField(g_MW1, ProjectPath & "SubbasinHRU.shp", "ini_evap", Values)

        'Subbasin HRUs & GroundWater
        SF.Open(GroundPath)
        ExtractShapes(SF, GroundShapes)
        ExtractIds(SF, GroundIds, -1)
        ' The groundwater intersection runs on the already split subbasin pieces, so each
        ' SubGroundIds row carries (HRU code, subbasin id, groundwater id) for one final piece.
        SpatialOp3Ids(SubHRUShapes, SubHRUIds, GroundShapes, GroundIds, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, SubGroundShapes, SubGroundIds)
        SF.Close()

        ReDim Values(UBound(SubGroundIds, 1))
        For nn = 0 To UBound(SubGroundIds, 1)
            Values(nn) = SubGroundIds(nn, 0)
        Next
        WriteToSF(g_MW1, ProjectPath & "SubGroundHRU.shp", MapWinGIS.ShpfileType.SHP_POLYGON, SubGroundShapes, "HRU_id", Values)

        For nn = 0 To UBound(SubGroundIds, 1)
            Values(nn) = SubGroundIds(nn, 1)
        Next
        AddField(g_MW1, ProjectPath & "SubGroundHRU.shp", "sub_id", Values)

        For nn = 0 To UBound(SubGroundIds, 1)
            Values(nn) = SubGroundIds(nn, 2)
        Next
        AddField(g_MW1, ProjectPath & "SubGroundHRU.shp", "ground_id", Values)

        For nn = 0 To UBound(SubGroundIds, 1)
            Values(nn) = Utils.Area(SubGroundShapes(nn))
        Next
        AddField(g_MW1, ProjectPath & "SubGroundHRU.shp", "area", Values)

        'Rivers & GroundWater
        SF.Open(RiverPath)
        ' The river layer is saved to Riv_copy.shp and the RiverId field is added to that copy,
        ' not to RiverPath; RiverGroundUnion reads RiverId back from the clipped lines to know
        ' which river each segment came from.
        SF.SaveAs(ProjectPath & "Riv_copy.shp")
        ExtractIds(SF, RiverIds, -1)
        SF.Close()

        AddField_Int(g_MW1, ProjectPath & "Riv_copy.shp", "RiverId", RiverIds)

        SF.Open(ProjectPath & "Riv_copy.shp")
        ' GroundShapes and GroundIds are the ones read above, so river segments are cut by the
        ' same groundwater polygons as the HRU pieces.
        RiverGroundUnion(GroundShapes, GroundIds, SF, SegPolLen)
        SF.Close()

        ' The temporary copy's .shp, .shx and .dbf are deleted only after SF.Close, once the copy
        ' is no longer open.
        My.Computer.FileSystem.DeleteFile(ProjectPath & "Riv_copy.shp")
        My.Computer.FileSystem.DeleteFile(ProjectPath & "Riv_copy.shx")
        My.Computer.FileSystem.DeleteFile(ProjectPath & "Riv_copy.dbf")

        If SubGroundLoaded Then g_MW1.Layers.Add(ProjectPath & "SubGroundHRU.shp")
        If RiverGroundLoaded Then g_MW1.Layers.Add(ProjectPath & "RiverGround.shp")

    End Sub

    ''' <summary>
    ''' Index 0 of each layer combo box counts as no selection, and a later combo is read only when
    ''' every earlier one chose a layer. Each added layer n is intersected with the running result,
    ''' and its polygon id is added into the code shifted by 4*(n-1) bits.
    ''' </summary>
    Public Sub DefineHRUs()

        Dim LayerPath(5) As String

        UnloadLayer(g_MW1, "HRU")

        Dim SF As New MapWinGIS.Shapefile

        Dim LayerShapes() As MapWinGIS.Shape
        Dim NewLayerShapes() As MapWinGIS.Shape
        Dim NewLayerIds() As Long

        Dim LayerShapes1() As MapWinGIS.Shape
        Dim LayerIds1() As Long
        Dim LayerShapes2() As MapWinGIS.Shape
        Dim LayerIds2() As Long
        Dim LayerShapes3() As MapWinGIS.Shape
        Dim LayerIds3() As Long
        Dim LayerShapes4() As MapWinGIS.Shape
        Dim LayerIds4() As Long

        Dim AddShapes2() As MapWinGIS.Shape
        Dim AddIds2() As Long
        Dim AddShapes3() As MapWinGIS.Shape
        Dim AddIds3() As Long
        Dim AddShapes4() As MapWinGIS.Shape
        Dim AddIds4() As Long
        Dim AddShapes5() As MapWinGIS.Shape
        Dim AddIds5() As Long

        Dim LayerFid() As Long
        Dim Area() As Double
        Dim EmptyValues() As Double

        Dim i As Long, layCnt As Long
        Dim nn As Long

        ReDim LayerShapes(-1)
        ReDim LayerShapes1(-1)
        ReDim LayerShapes2(-1)
        ReDim LayerShapes3(-1)
        ReDim LayerShapes4(-1)
        ReDim NewLayerShapes(-1)
        ReDim AddShapes2(-1)
        ReDim AddShapes3(-1)
        ReDim AddShapes4(-1)
        ReDim AddShapes5(-1)

        ReDim LayerIds1(-1)
        ReDim LayerIds2(-1)
        ReDim LayerIds3(-1)
        ReDim LayerIds4(-1)
        ReDim NewLayerIds(-1)
        ReDim AddIds2(-1)
        ReDim AddIds3(-1)
        ReDim AddIds4(-1)
        ReDim AddIds5(-1)

        ReDim LayerFid(-1)
        ReDim EmptyValues(-1)
        ReDim Area(-1)

        i = HRUfrm.CmbLayer1.SelectedIndex
        ' Without a first layer nothing is built; the HRU layer has already been unloaded at this
        ' point.
        If i = 0 Then Exit Sub

        'Layers 1 & 2
        layCnt = 1 'Number of layers we did the Spatial Operations
        LayerPath(1) = getPathByName(g_MW1, HRUfrm.CmbLayer1.Items(i))
        SF.Open(LayerPath(1))
        ExtractShapes(SF, LayerShapes1)
        LayerShapes = LayerShapes1 'Necessary for PreviousOperation indexing
        ExtractIds(SF, LayerIds1, 0)
        SF.Close()

        ''3rd & 4nth & 5th Layer - Optional
        i = HRUfrm.CmbLayer2.SelectedIndex
        If i > 0 Then 'exists
            layCnt = 2 'We now do 1st & 2nd & 3rd layer
            LayerPath(2) = getPathByName(g_MW1, HRUfrm.CmbLayer2.Items(i))
            SF.Open(LayerPath(2))
            ExtractShapes(SF, AddShapes2)
            ExtractIds(SF, AddIds2, 0)
            ' Layer 1 ids are kept raw as the low 4 bits, and layer 2 ids are added in the next 4
            ' bits (order 2). Example: layer 1 id 5 and layer 2 id 3 give 5 + 3*16 = 53.
            SpatialOpEnc(LayerShapes1, LayerIds1, AddShapes2, AddIds2, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, 2, LayerShapes2, LayerIds2)
            SF.Close()

            i = HRUfrm.CmbLayer3.SelectedIndex
            If i > 0 Then 'exists
                layCnt = 3 'We now do 1st & 2nd & 3rd & 4th layer
                LayerPath(3) = getPathByName(g_MW1, HRUfrm.CmbLayer3.Items(i))
                SF.Open(LayerPath(3))
                ExtractShapes(SF, AddShapes3)
                ExtractIds(SF, AddIds3, 0)
                SpatialOpEnc(LayerShapes2, LayerIds2, AddShapes3, AddIds3, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, 3, LayerShapes3, LayerIds3)
                SF.Close()

                i = HRUfrm.CmbLayer4.SelectedIndex
                If i > 0 Then
                    layCnt = 4
                    LayerPath(4) = getPathByName(g_MW1, HRUfrm.CmbLayer4.Items(i))
                    SF.Open(LayerPath(4))
                    ExtractShapes(SF, AddShapes4)
                    ExtractIds(SF, AddIds4, 0)
                    SpatialOpEnc(LayerShapes3, LayerIds3, AddShapes4, AddIds4, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, 4, LayerShapes4, LayerIds4)
                    SF.Close()

                    i = HRUfrm.CmbLayer5.SelectedIndex
                    If i > 0 Then
                        layCnt = 5
                        LayerPath(5) = getPathByName(g_MW1, HRUfrm.CmbLayer5.Items(i))
                        SF.Open(LayerPath(5))
                        ExtractShapes(SF, AddShapes5)
                        ExtractIds(SF, AddIds5, 0)
                        SpatialOpEnc(LayerShapes4, LayerIds4, AddShapes5, AddIds5, MapWinGIS.PolygonOperation.INTERSECTION_OPERATION, 5, NewLayerShapes, NewLayerIds)
                        SF.Close()

                    Else
                        NewLayerShapes = LayerShapes4
                        NewLayerIds = LayerIds4
                    End If
                Else
                    NewLayerShapes = LayerShapes3
                    NewLayerIds = LayerIds3
                End If
            Else
                NewLayerShapes = LayerShapes2
                NewLayerIds = LayerIds2
            End If
        Else
            NewLayerShapes = LayerShapes1
            NewLayerIds = LayerIds1
        End If

        'Save the new HRUs
        ReDim LayerFid(UBound(NewLayerIds))
        ReDim Area(UBound(NewLayerIds))

        ' LayerFid and Area are index-aligned with NewLayerShapes, which WriteToSF writes in
        ' order, so row nn of HRU.shp gets code LayerFid(nn).
        For nn = 0 To UBound(NewLayerIds)
            LayerFid(nn) = NewLayerIds(nn)
            Area(nn) = NewLayerShapes(nn).Area
        Next

        WriteToSF(g_MW1, ProjectPath & "HRU.shp", MapWinGIS.ShpfileType.SHP_POLYGON, NewLayerShapes, "area", Area)
        AddField_Int(g_MW1, ProjectPath & "HRU.shp", "HRU_code", LayerFid) 'The Subbasin_HRU is the new HRU and have a unique Identifier based on L1 & L2 & L3 & L4
        ' A zero-filled buffer gives each parameter column below a 0 in every row.
        ReDim EmptyValues(UBound(NewLayerIds))

        'Create nesessary fields
        AddField(g_MW1, ProjectPath & "HRU.shp", "rnf_cf", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "cap", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "kapa", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "lamda", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "mi", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "epsilon", EmptyValues)
        AddField(g_MW1, ProjectPath & "HRU.shp", "evap_cap", EmptyValues)
        AddDescr(g_MW1, ProjectPath & "HRU.shp", "descr")
        AddDescr(g_MW1, ProjectPath & "HRU.shp", "name")


        '############################################################################################
        'Description calculations
        Dim Desc(UBound(NewLayerIds, 1)) As String : Dim k As Long
        ' For each HRU, the text joins "layer file name=decoded id, " for layers 1..layCnt.
        ' Example: code 53 from layers Soil and Land gives "Soil=5, Land=3, " with a trailing
        ' separator.
        For nn = 0 To UBound(NewLayerIds)
            For k = 1 To layCnt
                Desc(nn) = Desc(nn) & System.IO.Path.GetFileNameWithoutExtension(LayerPath(k))
                ' DecodeIds with k = 1 returns the low 4 bits, which match layer 1's raw id only
                ' when that id is between 0 and 15.
                Desc(nn) = Desc(nn) & "=" & FormatNumber(DecodeIds(LayerFid(nn), k), 0)
                Desc(nn) = Desc(nn) & ", "
            Next
        Next

        '*****************************************************************************
        SF.Open(ProjectPath & "HRU.shp")

        '============================================================================
        'pick the "name" column and make sure the following edits (below) are put there

        Dim ColumnIndex As Long = FindColumn(SF, "name", True)
        If SF.StartEditingShapes(True) = False Then
            MsgBox("Error start-editing shapefile:" & SF.ErrorMsg(SF.LastErrorCode))
            EveryWentOK = False
            Exit Sub
        End If

        SF.StartEditingTable()
        ' Row nn of HRU.shp is matched to Desc(nn) by position, which holds because HRU.shp was
        ' just written from NewLayerShapes in that order.
        For nn = 0 To SF.NumShapes - 1

            If Not SF.EditCellValue(ColumnIndex, nn, Desc(nn)) Then
                MsgBox("Error adding shapes:" & SF.ErrorMsg(SF.LastErrorCode))
                EveryWentOK = False
                SF.Close()
                Exit Sub
            End If

        Next
        '============================================================================
        If SF.StopEditingShapes(True, True) = False Then
            MsgBox("Error stop-editing shapefile:" & SF.ErrorMsg(SF.LastErrorCode))
            EveryWentOK = False
            Exit Sub
        End If

        SF.Close()

        '##############################################################################################
        'Add the layers to the legend
        g_MW1.Layers.Add(ProjectPath & "HRU.shp")

    End Sub

    ''' <summary>
    ''' Intersects every shape of Shapes1 with every shape of Shapes2 (n times m clips) and appends
    ''' each piece with nonzero area. Its code is Ids1(i) plus Ids2(j) shifted into the 4-bit field
    ''' for order. Shapes and IdsIds are appended to, so both must start empty to stay aligned.
    ''' </summary>
    Private Sub SpatialOpEnc(ByRef Shapes1() As MapWinGIS.Shape, ByRef Ids1() As Long, ByRef Shapes2() As MapWinGIS.Shape, ByVal Ids2() As Long, ByVal operation As Long, ByVal order As Long, ByRef Shapes() As MapWinGIS.Shape, ByRef IdsIds() As Long)

        Dim i As Long, j As Long, k As Long
        Dim CPolygon As New MapWinGIS.Shape
        Dim Utils As New MapWinGIS.Utils

        For i = 0 To UBound(Shapes1)
            For j = 0 To UBound(Shapes2)
                CPolygon = Utils.ClipPolygon(operation, Shapes1(i), Shapes2(j))
                ' Non-overlapping pairs yield a zero-area result and produce no row.
                If Utils.Area(CPolygon) > 0 Then
                    k = UBound(Shapes) + 1
                    ReDim Preserve Shapes(k)
                    ReDim Preserve IdsIds(k)
                    Shapes(k) = CPolygon
                    IdsIds(k) = Ids1(i) + EncodeIds(Ids2(j), order)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Same pairwise clip as SpatialOpEnc, but the two source ids are kept in separate columns
    ''' instead of being packed. The output IdsIds has one row per piece: column 0 is from Ids1 and
    ''' column 1 is from Ids2. Shapes must start empty, because its new index k is also used as the
    ''' row of the freshly started id table.
    ''' </summary>
    Public Sub SpatialOp2Ids(ByRef Shapes1() As MapWinGIS.Shape, ByRef Ids1() As Long, ByRef Shapes2() As MapWinGIS.Shape, ByVal Ids2() As Long, ByVal operation As Long, ByRef Shapes() As MapWinGIS.Shape, ByRef IdsIds(,) As Long)

        Dim i As Long, j As Long, k As Long
        Dim CPolygon As New MapWinGIS.Shape
        Dim IdsIdstmp(,) As Long
        Dim Utils As New MapWinGIS.Utils
        ' Rows are collected along the second dimension because ReDim Preserve can only resize the
        ' last dimension of a VB array; the loop at the end turns them into the (row, column)
        ' layout callers read.
        ReDim IdsIdstmp(1, -1)

        For i = 0 To UBound(Shapes1)
            For j = 0 To UBound(Shapes2)
                CPolygon = Utils.ClipPolygon(operation, Shapes1(i), Shapes2(j))
                If Utils.Area(CPolygon) > 0 Then
                    k = UBound(Shapes) + 1
                    ReDim Preserve Shapes(k)
                    ReDim Preserve IdsIdstmp(1, k)
                    Shapes(k) = CPolygon
                    IdsIdstmp(0, k) = Ids1(i)
                    IdsIdstmp(1, k) = Ids2(j)
                End If
            Next
        Next

        ' With no overlapping pair, UBound is -1 and IdsIds becomes an empty table.
        ReDim IdsIds(UBound(IdsIdstmp, 2), 1)

        For i = 0 To UBound(IdsIdstmp, 2)
            IdsIds(i, 0) = IdsIdstmp(0, i)
            IdsIds(i, 1) = IdsIdstmp(1, i)
        Next

    End Sub

    ''' <summary>
    ''' Extends SpatialOp2Ids by one level: each input row of Ids1 (two ids) is carried into the
    ''' output together with the Ids2 id of the clipping polygon, giving rows (Ids1 col 0, Ids1 col
    ''' 1, Ids2).
    ''' </summary>
    Private Sub SpatialOp3Ids(ByRef Shapes1() As MapWinGIS.Shape, ByRef Ids1(,) As Long, ByRef Shapes2() As MapWinGIS.Shape, ByVal Ids2() As Long, ByVal operation As Long, ByRef Shapes() As MapWinGIS.Shape, ByRef IdsIds(,) As Long)

        Dim i As Long, j As Long, k As Long
        Dim CPolygon As New MapWinGIS.Shape
        Dim Utils As New MapWinGIS.Utils
        Dim IdsIdstmp(2, -1) As Long

        For i = 0 To UBound(Shapes1)
            For j = 0 To UBound(Shapes2)
                CPolygon = Utils.ClipPolygon(operation, Shapes1(i), Shapes2(j))
                If Utils.Area(CPolygon) > 0 Then
                    k = UBound(Shapes) + 1
                    ReDim Preserve Shapes(k)
                    ReDim Preserve IdsIdstmp(2, k)
                    Shapes(k) = CPolygon
                    IdsIdstmp(0, k) = Ids1(i, 0)
                    IdsIdstmp(1, k) = Ids1(i, 1)
                    IdsIdstmp(2, k) = Ids2(j)
                End If
            Next
        Next

        ReDim IdsIds(UBound(IdsIdstmp, 2), 2)

        For i = 0 To UBound(IdsIdstmp, 2)
            IdsIds(i, 0) = IdsIdstmp(0, i)
            IdsIds(i, 1) = IdsIdstmp(1, i)
            IdsIds(i, 2) = IdsIdstmp(2, i)
        Next

    End Sub

    ''' <summary>
    ''' Places a 0..15 value into 4-bit field number order (1..7) by multiplying by 16^(order-1).
    ''' Example: num 3, order 2 gives 48. Out-of-range num or order returns -1.
    ''' </summary>
    Private Function EncodeIds(ByVal num As Long, ByVal order As Long) As Long

        If order < 1 Or order > 7 Then
            EncodeIds = -1
            Exit Function
        End If

        If num > 15 Or num < 0 Then
            EncodeIds = -1
            Exit Function
        End If

        EncodeIds = num * (2 ^ (4 * (order - 1)))

    End Function

    ''' <summary>
    ''' Reverses EncodeIds for one field: it masks 15 shifted to the field, then divides the shift
    ''' away. Example: num 53, order 2 gives (53 And 240) / 16 = 48 / 16 = 3. Inputs outside
    ''' 0..2^28-1, the seven 4-bit fields, or an order outside 1..7 return -1.
    ''' </summary>
    Private Function DecodeIds(ByVal num As Long, ByVal order As Long) As Long

        If order < 1 Or order > 7 Then
            DecodeIds = -1
            Exit Function
        End If

        If num > 268435455 Or num < 0 Then
            DecodeIds = -1
            Exit Function
        End If

        DecodeIds = (num And (15 * (2 ^ (4 * (order - 1))))) / (2 ^ (4 * (order - 1)))

    End Function

    'Returns SegPolLen. This Sub is used only in SubRivGroundWaterHRU()
    Private Sub RiverGroundUnion(ByRef Polys() As MapWinGIS.Shape, ByRef PolyIds() As Long, ByRef LineSF As MapWinGIS.Shapefile, ByRef SegPolLen(,) As Double)

        ' LineSF is clipped by each polygon in turn. Every resulting segment longer than 0.001
        ' becomes one row of (RiverId, polygon id, length) and one polyline in RiverGround.shp,
        ' with shapes and rows sharing index k.
        Dim LineShapes() As MapWinGIS.Shape
        ReDim LineShapes(-1)
        Dim PolySoil() As Double
        Dim i As Long, j As Long, k As Long
        Dim l As Double
        Dim nshp As Long
        Dim op As Boolean
        Dim tmpShapes() As MapWinGIS.Shape
        ReDim tmpShapes(-1)
        Dim TempSF As New MapWinGIS.Shapefile
        Dim TmpSegSoilLen(2, -1) As Double
        Dim LineIds() As Long
        ReDim LineIds(-1)
        ReDim PolySoil(-1)
        Dim Utils As New MapWinGIS.Utils


        For i = 0 To UBound(Polys)

            ' On a failed clip the routine exits before RiverGround.shp is written, and SegPolLen
            ' stays as the caller passed it.
            op = MapWinGeoProc.SpatialOperations.ClipShapesWithPolygon(LineSF, Polys(i), TempSF, True, True)
            If op = False Then
                MsgBox(TempSF.ErrorMsg(TempSF.LastErrorCode))
                EveryWentOK = False
                Exit Sub
            End If

            nshp = TempSF.NumShapes

            If nshp > 0 Then

                ' LineIds and LineShapes are read from TempSF for the current polygon, so index j
                ' addresses the same segment in both.
                ExtractIds_Txt(TempSF, LineIds, "RiverId") 'Keep from the new line the values of River_id
                ExtractShapes(TempSF, LineShapes)

                For j = 0 To nshp - 1
                    l = SegLength(LineShapes(j))
                    ' Segments of length 0.001 or less are dropped from both the table and the
                    ' shapes, which keeps tmpShapes and TmpSegSoilLen aligned.
                    If l > 0.001 Then
                        k = UBound(TmpSegSoilLen, 2) + 1
                        ReDim Preserve TmpSegSoilLen(2, k)
                        TmpSegSoilLen(0, k) = LineIds(j)
                        TmpSegSoilLen(1, k) = PolyIds(i)
                        TmpSegSoilLen(2, k) = l

                        ReDim Preserve tmpShapes(k)
                        tmpShapes(k) = LineShapes(j)
                    End If
                Next


            End If

        Next

        ' Rows were grown along the last dimension for ReDim Preserve; here they are laid out as
        ' SegPolLen(row, column).
        ReDim SegPolLen(UBound(TmpSegSoilLen, 2), 2)
        For i = 0 To UBound(TmpSegSoilLen, 2)
            SegPolLen(i, 0) = TmpSegSoilLen(0, i)
            SegPolLen(i, 1) = TmpSegSoilLen(1, i)
            SegPolLen(i, 2) = TmpSegSoilLen(2, i)
        Next

        'Write the above in the new layer

        'unload layer RiverGround if exists.
        UnloadLayer(g_MW1, "RiverGround")


        ' PolySoil is one Double column buffer reused for river_id, ground_id and length, so ids
        ' are stored as Double values.
        ReDim PolySoil(UBound(SegPolLen, 1))

        For i = 0 To UBound(SegPolLen, 1)
            PolySoil(i) = SegPolLen(i, 0)
        Next

        WriteToSF(g_MW1, ProjectPath & "RiverGround.shp", MapWinGIS.ShpfileType.SHP_POLYLINE, tmpShapes, "river_id", PolySoil)

        '****************************************************
        For i = 0 To UBound(SegPolLen, 1)
            PolySoil(i) = SegPolLen(i, 1)
        Next
        AddField(g_MW1, ProjectPath & "RiverGround.shp", "ground_id", PolySoil)
        '*******************************************************
        For i = 0 To UBound(SegPolLen, 1)
            PolySoil(i) = SegPolLen(i, 2)
        Next
        AddField(g_MW1, ProjectPath & "RiverGround.shp", "length", PolySoil)

    End Sub

End Module
