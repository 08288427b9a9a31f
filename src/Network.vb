''' <summary>
''' Junction numbering is positional throughout this module. A junction's id is its row index in
''' HydroJunction.shp. That index is what from_node, to_node, junct_id and river_node store, so
''' reordering or deleting junction rows invalidates every stored link.
''' </summary>
Module Network

    ''' <summary>
    ''' Stops at the first invalid shape and sets EveryWentOK to False. The later layers are then
    ''' not checked, and the open shapefile is left as it is.
    ''' </summary>
    Public Sub CheckGeoIntegrity()

        'Initialize shapefile data structures & data
        Dim subSF As New MapWinGIS.Shapefile

        'Perform variables
        Dim i As Long

        'Open subbasin shapefile
        subSF.Open(mPublics.ProjectPath & "Subbasin.shp")

        'Check area in subbasin
        For i = 0 To subSF.NumShapes - 1

            ' Zero or negative area fails, so a degenerate polygon is rejected rather than carried
            ' into area-based fields.
            If subSF.Shape(i).Area <= 0 Then
                MsgBox("A subbasin has area<=0!", MsgBoxStyle.Exclamation)
                mPublics.EveryWentOK = False
                Exit Sub
            End If

        Next

        subSF.Close()

        'Open groundwater shapefile
        subSF.Open(mPublics.ProjectPath & "GroundWater.shp")

        'Check area in groundwater cells
        For i = 0 To subSF.NumShapes - 1

            If subSF.Shape(i).Area <= 0 Then
                MsgBox("A groundwater cell has area<=0!", MsgBoxStyle.Exclamation)
                mPublics.EveryWentOK = False
                Exit Sub
            End If

        Next

        subSF.Close()

        'Open reach shapefile
        subSF.Open(mPublics.ProjectPath & "River.shp")

        'Check length
        For i = 0 To subSF.NumShapes - 1

            If subSF.Shape(i).Length <= 0 Then
                MsgBox("A river segment has length<=0!", MsgBoxStyle.Exclamation)
                mPublics.EveryWentOK = False
                Exit Sub
            End If

        Next

        subSF.Close()

    End Sub

    ''' <summary>
    ''' Order matters here. The x and y fields must exist before AddIrrigationJunction can match on
    ''' them. Junctions must exist before topology, irrigation and subbasin links are built, because
    ''' all of these match geometry against junction coordinates.
    ''' </summary>
    Public Sub BuildNetwork()

        Dim i As Long
        Dim XCellCoord As Long
        Dim YcellCoord As Long
        Dim Grd As MapWinGIS.Grid
        Grd = New MapWinGIS.Grid
        Dim XCoo(-1) As Double
        Dim YCoo(-1) As Double

        'unload all layers
        UnloadLayer(mPublics.g_MW1, "River")
        UnloadLayer(mPublics.g_MW1, "Subbasin")
        UnloadLayer(mPublics.g_MW1, "Aqueduct")
        UnloadLayer(mPublics.g_MW1, "Irrigation")
        UnloadLayer(mPublics.g_MW1, "HydroJunction")

        'extract node and end point of river branch layer + write to layer field
        Call FindJunctionsXY(XCoo, YCoo)
        ' x and y are copied from each junction's first vertex into attribute columns, so code
        ' that reads junction positions from the table sees the same values as the geometry.
        Call AddField(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", "x", XCoo)
        Call AddField(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", "y", YCoo)

        'extract nodes' ground height
        Dim nodeele(UBound(XCoo)) As Double
        ' Without the hdr.bgd grid every junction gets z = 0, so z only holds ground height when
        ' that grid is present. With no junctions the arrays are empty and no grid cell is read.
        If (My.Computer.FileSystem.FileExists(ProjectPath & "hdr.bgd")) Then
            Grd.Open(ProjectPath & "hdr.bgd", MapWinGIS.GridDataType.UnknownDataType, True)
            For i = 0 To UBound(XCoo)
                Grd.ProjToCell(XCoo(i), YCoo(i), XCellCoord, YcellCoord)
                nodeele(i) = Grd.Value(XCellCoord, YcellCoord)
            Next
            Grd.Close()
        Else
            For i = 0 To UBound(XCoo)
                nodeele(i) = 0
            Next
        End If
        'write node ground height
        Call AddField(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", "z", nodeele)

        'build node segmentation
        Call SegmentNodes()
        'build the topology of stream network
        Call BuildTopology(mPublics.ProjectPath & "River.shp", mPublics.ProjectPath & "HydroJunction.shp", True)
        'build the topology of aqueduct network
        Call BuildTopology(mPublics.ProjectPath & "Aqueduct.shp", mPublics.ProjectPath & "HydroJunction.shp", False)
        'calculate length of aqueduct
        Call CalcAquedLength()
        'build the irrigation area point layer
        Call BuildIrrig()
        'build the subbasin shapefile
        Call BuildSubbas()

        'Add layers
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "Subbasin.shp")
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "Irrigation.shp")
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "Aqueduct.shp")
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "River.shp")
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "HydroJunction.shp")

    End Sub

    ''' <summary>
    ''' Only reads junct_type values; the Outlet list it builds is not returned or stored.
    ''' </summary>
    Private Sub SegmentNodes()
        'Initialize shapefile data structures & data
        Dim nodeSF As New MapWinGIS.Shapefile
        Dim idxJctType As Long
        Dim JunctType() As Long = New Long() {}
        Dim idxOutlet As Long
        Dim Outlet(-1) As Long

        'Perform variables
        Dim i As Long

        'Find outlets
        'open the hydrology junctions shapefile
        nodeSF.Open(mPublics.ProjectPath & "HydroJunction.shp")
        'find the type of junction
        idxJctType = FindColumn(nodeSF, "junct_type", True)
        'extract junction types into the list
        ExtractIds(nodeSF, JunctType, idxJctType)
        idxOutlet = -1
        For i = 0 To nodeSF.NumShapes - 1
            ' junct_type 0 is written by CreateHydroJunctionLayer for river start and exit points.
            ' JunctType(i) lines up with junction row i.
            If JunctType(i) = 0 Then 'if this junction is an outlet 
                'add a new value into the outlet list Outlet
                idxOutlet = idxOutlet + 1
                ReDim Preserve Outlet(idxOutlet)
                Outlet(idxOutlet) = idxOutlet
            End If
        Next
        nodeSF.Close()

    End Sub

    ''' <summary>
    ''' Requires one river segment per subbasin. Each subbasin gets the index of the river whose
    ''' last vertex lies inside it, that river's length, and the junction matching the river's first
    ''' vertex.
    ''' </summary>
    Private Sub BuildSubbas()

        'Initialize shapefile data structures
        Dim RivSF As New MapWinGIS.Shapefile
        Dim subSF As New MapWinGIS.Shapefile
        Dim pt As MapWinGIS.Point
        Dim pt_end As MapWinGIS.Point
        'Initialize variables
        Dim i, j, k As Long
        Dim idxRivID, nodeColm As Long, idxPrLen As Long
        Dim Xlist(-1) As Double, Ylist(-1) As Double
        Dim Found As Boolean

        'Open river shapefile
        RivSF.Open(mPublics.ProjectPath & "River.shp")
        'open subbasin shapefile
        subSF.Open(mPublics.ProjectPath & "Subbasin.shp")

        'find column with river id in it
        subSF.StartEditingTable()
        idxRivID = FindColumn(subSF, "river_id", True)
        'find column with node id in it
        nodeColm = FindColumn(subSF, "river_node", True)
        'find column with principal length in it
        idxPrLen = FindColumn(subSF, "pr_length", True)

        'find end node and start node
        Call FindJunctionsXY(Xlist, Ylist)

        'if rivers<>subbasins
        If RivSF.NumShapes <> subSF.NumShapes Then
            ' This count check runs before any matching, so a mismatch stops with EveryWentOK
            ' False and nothing is written.
            MsgBox("Num of rivers <> num of subbasins!", MsgBoxStyle.Exclamation)
            EveryWentOK = False
            RivSF.Close()
            subSF.Close()
            Exit Sub
        End If

        For i = 0 To RivSF.NumShapes - 1
            'extract the maximum vertex coordinates
            pt_end = RivSF.Shape(i).Point(RivSF.Shape(i).numPoints - 1)
            'extract the minimum vertex coordinates
            pt = RivSF.Shape(i).Point(0)

            ' If several subbasins contain the point, each of them is written with this river.
            Found = False
            'for each subbasins
            For j = 0 To subSF.NumShapes - 1
                'If the start point is within this sub-basin
                If (MapWinGeoProc.Utils.PointInPolygon(subSF.Shape(j), pt_end)) Then
                    Found = True 'set found to true
                    subSF.EditCellValue(idxRivID, j, i)
                    subSF.EditCellValue(idxPrLen, j, RivSF.Shape(i).Length)
                    'for each nodes (end point of river segments)
                    For k = 0 To UBound(Xlist)
                        ' Point(0) is matched here, while pt_end (last vertex) chose the subbasin.
                        ' The junction recorded is at the other end of the segment from the
                        ' containment test.
                        If (AreEqual(Xlist(k), pt.x, 1)) And AreEqual(Ylist(k), pt.y, 1) Then
                            'assign node id to the river_node field of the subbasin file
                            subSF.EditCellValue(nodeColm, j, k)
                        End If
                    Next
                End If
            Next
            If Not Found Then
                MsgBox("The start of a segment is outside of the subbasin!", MsgBoxStyle.Exclamation)
                EveryWentOK = False
                RivSF.Close()
                subSF.Close()
                Exit Sub
            End If
        Next
        RivSF.Close()
        subSF.StopEditingTable(True)
        subSF.Close()

    End Sub

    ''' <summary>
    ''' Writes irrig_area from polygon area, then junct_id as the row of the junction whose
    ''' coordinates equal the polygon's Shape.Centroid. A polygon with no matching junction keeps
    ''' its previous junct_id.
    ''' </summary>
    Private Sub BuildIrrig()
        Dim NewSF As New MapWinGIS.Shapefile
        Dim aqSF As New MapWinGIS.Shapefile
        Dim CentrPoint As New MapWinGIS.Point
        Dim i, j As Long
        Dim idxArea, junctionIDNum, aqIdNm As Long
        Dim Xlist(-1) As Double, Ylist(-1) As Double

        'build irrigation area point layer
        'represent the irrigation area as a point as the centroid of the polygon irrigation region
        'open original irrigation area polygon layer (edit mode)
        NewSF.Open(mPublics.ProjectPath & "Irrigation.shp")
        NewSF.StartEditingTable()
        'get id num of the area field
        idxArea = FindColumn(NewSF, "irrig_area", True)
        junctionIDNum = FindColumn(NewSF, "junct_id", True)
        'save area to the irrigation shapefile
        For i = 0 To NewSF.NumShapes - 1
            NewSF.EditCellValue(idxArea, i, NewSF.Shape(i).Area)
        Next
        Call FindJunctionsXY(Xlist, Ylist)  'calculate the x,y coordinates for each node
        For i = 0 To NewSF.NumShapes - 1
            CentrPoint = NewSF.Shape(i).Centroid  'this is the x,y of the centroid of the polygon
            For j = 0 To UBound(Xlist)
                ' When more than one junction matches, the last one in row order wins.
                If (AreEqual(Xlist(j), CentrPoint.x, 1)) And (AreEqual(Ylist(j), CentrPoint.y, 1)) Then
                    'If coordinate of junction j eqaul to polygon i's centroid's coordinate
                    'the nearest junction for irrigation area point is this junction j
                    NewSF.EditCellValue(junctionIDNum, i, j)
                End If
            Next
        Next
        'open aqueduct shapefile
        'get the to_node column num
        aqSF.Open(mPublics.ProjectPath & "Aqueduct.shp")
        aqIdNm = FindColumn(aqSF, "to_node", True)
        aqSF.Close()
        NewSF.StopEditingTable(True)
        NewSF.Close()

    End Sub

    ''' <summary>
    ''' ReverseDirect True treats the last vertex as upstream, as River.shp is called. False treats
    ''' the first vertex as upstream, as for Aqueduct.shp. Unmatched ends keep their old node
    ''' values, and with several matches the highest junction row wins.
    ''' </summary>
    Public Sub BuildTopology(ByVal RivPath As String, ByVal JunctPath As String, ByVal ReverseDirect As Boolean)
        'if branch begin with node, then ReverseDirect is true

        Dim RiverSF As New MapWinGIS.Shapefile
        Dim JunctSF As New MapWinGIS.Shapefile
        Dim StPoint As New MapWinGIS.Point
        Dim EndPoint As New MapWinGIS.Point
        Dim SnodeNum, EnodeNum As Long
        Dim i, j, PNum As Long
        Dim Xlist(-1) As Double, Ylist(-1) As Double

        RiverSF.Open(RivPath)
        JunctSF.Open(JunctPath)
        SnodeNum = FindColumn(RiverSF, "from_node", True)  ' get the startpoint id num
        EnodeNum = FindColumn(RiverSF, "to_node", True) ' get the end point id num
        FindJunctionsXY(Xlist, Ylist)  ' fill the Xlist and Ylist
        'find upstream (start point) and downstream (end point) node for all branchs
        RiverSF.StartEditingTable()  ' start editing the TABLE (attribute)
        For i = 0 To RiverSF.NumShapes - 1
            PNum = RiverSF.Shape(i).numPoints
            ' For example, a river digitized A→B→C gets from_node at C and to_node at A when this
            ' is True.
            If ReverseDirect = True Then ' if branch begin with node, then reversetrue
                StPoint = RiverSF.Shape(i).Point(PNum - 1) '  reverse the begin and end point
                EndPoint = RiverSF.Shape(i).Point(0)
            Else
                StPoint = RiverSF.Shape(i).Point(0)
                EndPoint = RiverSF.Shape(i).Point(PNum - 1)   '  get the start and end point
            End If

            For j = 0 To JunctSF.NumShapes - 1 ' find the JunctSF serial(id) of stPoint and Endpoint
                ' if junction j match upstream node of branch i
                If AreEqual(Xlist(j), StPoint.x, 1) And AreEqual(Ylist(j), StPoint.y, 1) Then
                    ' Xlist(j) and JunctSF row j come from the same file, so j is both the lookup
                    ' index and the stored node id.
                    RiverSF.EditCellValue(SnodeNum, i, j)
                End If
                ' if junction j match downstream node of branch i
                If AreEqual(Xlist(j), EndPoint.x, 1) And AreEqual(Ylist(j), EndPoint.y, 1) Then
                    RiverSF.EditCellValue(EnodeNum, i, j)
                End If
            Next
        Next
        RiverSF.StopEditingTable(True)
        RiverSF.Close()
        JunctSF.Close()

    End Sub

    ''' <summary>
    ''' length is the polyline's map-unit length, recomputed on every call, so manual edits to that
    ''' column are overwritten.
    ''' </summary>
    Private Sub CalcAquedLength()
        'Initialize shapefile data structures
        Dim aqSF As New MapWinGIS.Shapefile
        'variables
        Dim i As Long
        Dim idxLengthColm As Long

        'open aqueduct shapefile
        aqSF.Open(mPublics.ProjectPath & "Aqueduct.shp")

        'find length column
        aqSF.StartEditingTable()
        idxLengthColm = FindColumn(aqSF, "length", True)

        'for each aqueduct
        For i = 0 To aqSF.NumShapes - 1
            'write the length into the table
            aqSF.EditCellValue(idxLengthColm, i, aqSF.Shape(i).Length)
        Next

        aqSF.StopEditingTable(True)
        aqSF.Close()

    End Sub

    ''' <summary>
    ''' Layers are unloaded before editing and re-added only if they were loaded before, so the
    ''' map's layer set is kept.
    ''' </summary>
    Sub AddIrrigationJunction()

        Dim IrrigSF As New MapWinGIS.Shapefile
        Dim JunctSF As New MapWinGIS.Shapefile
        Dim CentrPoint As MapWinGIS.Point ' the centroid of the irrigation area
        Dim i, j As Long
        Dim idxX As Long, idxY As Long, idxJctID As Long
        Dim IrrigLoaded As Boolean, JunctLoaded As Boolean

        'unload layers
        IrrigLoaded = UnloadLayer(mPublics.g_MW1, "Irrigation")
        JunctLoaded = UnloadLayer(mPublics.g_MW1, "HydroJunction")
        'open the two layers to add junction to correspond to irrigation
        IrrigSF.Open(mPublics.ProjectPath & "Irrigation.shp")
        JunctSF.Open(mPublics.ProjectPath & "HydroJunction.shp")
        'get the coordinate of vertex of shapefile
        idxX = FindColumn(JunctSF, "x", True)
        idxY = FindColumn(JunctSF, "y", True)
        idxJctID = FindColumn(IrrigSF, "junct_id", True)
        'get the centroid of each polygon irrigation area
        IrrigSF.StartEditingTable()
        For i = 0 To IrrigSF.NumShapes - 1
            CentrPoint = MapWinGeoProc.Utils.Centroid(IrrigSF.Shape(i))
            'find which node is the closest point to centroid, and record this ID in the junct_id column
            For j = 0 To JunctSF.NumShapes - 1

                ' Junction positions come from the x and y attribute columns, not from geometry.
                ' They are only current after BuildNetwork has written them.
                If AreEqual(CentrPoint.x, JunctSF.CellValue(idxX, j), 1) And AreEqual(CentrPoint.y, JunctSF.CellValue(idxY, j), 1) Then

                    IrrigSF.EditCellValue(idxJctID, i, j)

                End If
            Next
        Next
        IrrigSF.StopEditingTable(True)
        IrrigSF.Close()
        JunctSF.Close()

        'add layers
        If IrrigLoaded Then mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "Irrigation.shp")
        If JunctLoaded Then mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "HydroJunction.shp")

    End Sub

    ''' <summary>
    ''' Entry i is junction row i's first vertex. An empty file gives empty arrays (upper bound -1),
    ''' so callers' loops do nothing.
    ''' </summary>
    Public Sub FindJunctionsXY(ByRef Xlist() As Double, ByRef Ylist() As Double)

        Dim JunctSF As New MapWinGIS.Shapefile
        Dim XYpoint As New MapWinGIS.Point, i As Long

        With JunctSF

            'Open junction shapefile
            .Open(mPublics.ProjectPath & "HydroJunction.shp")

            'Prepare list
            ReDim Xlist(.NumShapes - 1)
            ReDim Ylist(.NumShapes - 1)

            'Loop every junction
            For i = 0 To .NumShapes - 1

                'Get point
                XYpoint = .Shape(i).Point(0)
                'Get X
                Xlist(i) = XYpoint.x
                'Get Y
                Ylist(i) = XYpoint.y

            Next

            .Close()

        End With

    End Sub

    ''' <summary>
    ''' Rows are written in a fixed order: river starts and exits (type 0), then irrigation
    ''' centroids (type 2), then borehole group centres (type 3), each with its code in JunctTypes.
    ''' </summary>
    Public Sub CreateHydroJunctionLayer()

        'Generate arrays of river outlets coordinates
        Dim JunctPTs() As MapWinGIS.Shape = {}
        Dim UpXYPTs() As MapWinGIS.Shape = {}
        Dim IrrigPTs() As MapWinGIS.Shape = {}
        Dim BoreGPTs() As MapWinGIS.Shape = {}
        Dim JunctTypes() As Double = {}
        Dim UpX() As Double = {}
        Dim UpY() As Double = {}
        Dim RvrIrgX() As Double = {}
        Dim RvrIrgY() As Double = {}
        Dim BoreX As Double() = {}
        Dim BoreY As Double() = {}
        Dim nSF As New MapWinGIS.Shapefile
        Dim total As Long, ks As Long

        'Initialize junction shapefile
        UnloadLayer(mPublics.g_MW1, "HydroJunction")

        'Open river shapefile
        nSF.Open(mPublics.ProjectPath & "River.shp")

        'Get river starting points
        GetStartPoints(nSF, UpXYPTs, UpX, UpY)

        'Get river exit points
        GetRivExit(nSF, UpXYPTs, UpX, UpY)

        'Close river shapefile
        nSF.Close()

        'Open irrigation shapefile
        nSF.Open(mPublics.ProjectPath & "Irrigation.shp")

        'Get irrigation area centroid
        GetIrrigCentr(nSF, IrrigPTs, RvrIrgX, RvrIrgY)

        'Close irrigation shapefile
        nSF.Close()

        'Open borehole shapefile
        nSF.Open(mPublics.ProjectPath & "Borehole.shp")

        'Get borehole groups
        If nSF.NumShapes > 0 Then
            ' With no boreholes BoreX stays empty and adds nothing to the total.
            GetBorhGroup(nSF, BoreGPTs, BoreX, BoreY)
        End If

        'Close borehole shapefile
        nSF.Close()

        'Calculate length of the array
        total = UpX.Length + RvrIrgX.Length + BoreX.Length - 1
        'Redim the junction arrays
        ReDim JunctPTs(total)
        ' For example, 6 river points, 3 irrigation areas and 2 borehole groups give total =
        ' 6+3+2-1 = 10. Then rows 0–5 are type 0, 6–8 type 2 and 9–10 type 3.
        ReDim JunctTypes(total)

        'Add stream reach start
        For ks = 0 To UBound(UpX)
            'Add point
            JunctPTs(ks) = UpXYPTs(ks)
            JunctTypes(ks) = 0
        Next
        'Add irrigation area
        For ks = UBound(UpX) + 1 To UpX.Length + RvrIrgX.Length - 1
            'Add point
            JunctPTs(ks) = IrrigPTs(ks - UpX.Length)
            ' Index ks - UpX.Length maps row 6 back to irrigation point 0 in the example above.
            JunctTypes(ks) = 2
        Next
        'Add borehole groups
        For ks = UpX.Length + RvrIrgX.Length To total
            'Add point
            JunctPTs(ks) = BoreGPTs(ks - (UpX.Length + RvrIrgX.Length))
            JunctTypes(ks) = 3
        Next

        'Write shapefile
        Call WriteToSF(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", MapWinGIS.ShpfileType.SHP_POINT,
                      JunctPTs, "junct_type", JunctTypes)

        'Add shapefile fields
        'description
        Call AddDescr(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", "descr")
        'name
        Call AddDescr(mPublics.g_MW1, mPublics.ProjectPath & "HydroJunction.shp", "name")

        'Add layer
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "HydroJunction.shp")

    End Sub

    ''' <summary>
    ''' Point i is the MapWinGeoProc centroid of irrigation shape i, so irrigation order fixes
    ''' junction order.
    ''' </summary>
    Private Sub GetIrrigCentr(ByRef SF As MapWinGIS.Shapefile, ByRef IrrigPts() As MapWinGIS.Shape,
                              ByRef RXlist() As Double, ByRef RYlist() As Double)
        'variables
        Dim i As Long
        Dim CenPt As New MapWinGIS.Point

        'Redim ptShape and coords arrays
        ReDim RXlist(SF.NumShapes - 1)
        ReDim RYlist(SF.NumShapes - 1)
        ReDim IrrigPts(SF.NumShapes - 1)

        'For each irrigation shape
        For i = 0 To SF.NumShapes - 1

            'Get gravity center
            CenPt = MapWinGeoProc.Utils.Centroid(SF.Shape(i))

            'Add coords to list
            RXlist(i) = CenPt.x
            RYlist(i) = CenPt.y

            'Add shape to point shape array
            IrrigPts(i) = New MapWinGIS.Shape
            IrrigPts(i).Create(MapWinGIS.ShpfileType.SHP_POINT)
            IrrigPts(i).InsertPoint(CenPt, IrrigPts(i).numPoints)

        Next

    End Sub

    ''' <summary>
    ''' Output entry k is the centre of group_id k. The checks below make group ids exactly 0..n-1
    ''' so that index and id coincide.
    ''' </summary>
    Private Sub GetBorhGroup(ByRef SF As MapWinGIS.Shapefile, ByRef BorehGroup() As MapWinGIS.Shape,
                             ByRef Xlist() As Double, ByRef Ylist() As Double)
        'Create variables
        Dim i As Long, idxGrp As Long
        Dim nMembCoord() As MapWinGIS.Point = {}
        Dim GrLists() As MapWinGIS.Point = {}
        Dim vcoord As Long
        Dim GrIndx As Long
        Dim groupID As List(Of Long) = New List(Of Long)

        'Find group field
        idxGrp = FindColumn(SF, "group_id", True)

        'Get group_id values
        For i = 0 To SF.NumShapes - 1

            'Check for NULL values
            If IsDBNull(SF.CellValue(idxGrp, i)) Then

                MsgBox("group_id in Borehole should not be null!", MsgBoxStyle.Exclamation)
                EveryWentOK = False
                Exit Sub

            End If

            'No need to put groupID in more than once
            If groupID.BinarySearch(CLng(SF.CellValue(idxGrp, i))) < 0 Then

                ' groupID is re-sorted after each Add because BinarySearch needs a sorted list to
                ' find duplicates.
                groupID.Add(CLng(SF.CellValue(idxGrp, i)))
                groupID.Sort()

            End If

        Next

        'Check for 0 value
        If groupID.Item(0) <> 0 Then
            ' Ids must start at 0; for example {1,2} is rejected.
            MsgBox("group_id in Borehole should start from 0!", MsgBoxStyle.Exclamation)
            EveryWentOK = False
            Exit Sub
        End If

        'Check for group_id sequence
        For i = 0 To groupID.Count - 2

            'Check for values sequence
            If groupID.Item(i + 1) - groupID.Item(i) <> 1 Then

                ' Ids must be consecutive; for example {0,2} is rejected here, while {0,1,2}
                ' passes.
                MsgBox("Invalid group_id in Borehole!", MsgBoxStyle.Exclamation)
                EveryWentOK = False
                Exit Sub

            End If
        Next

        'Redim arrays
        ReDim GrLists(groupID.Count - 1)
        ReDim BorehGroup(groupID.Count - 1)
        ReDim Xlist(groupID.Count - 1)
        ReDim Ylist(groupID.Count - 1)

        'Set count to 0
        vcoord = 0

        'For each group
        For GrIndx = 0 To groupID.Count - 1

            'Get group coordinates
            For i = 0 To SF.NumShapes - 1

                'Perform check if current shape belongs to current group
                If SF.CellValue(idxGrp, i) = groupID.Item(GrIndx) Then

                    'Increment output array
                    ReDim Preserve nMembCoord(vcoord)
                    'Get vertex
                    nMembCoord(vcoord) = SF.Shape(i).Point(0)
                    'Increment vcoord
                    vcoord = vcoord + 1

                End If

            Next

            'Get groups' center
            GrLists(GrIndx) = GetGravCenter(nMembCoord)

            'Reset nMembCoord for next group
            ReDim nMembCoord(-1)
            ' Members are the first vertex of each borehole in the group, collected afresh per
            ' group and passed to GetGravCenter.
            vcoord = 0

        Next

        'Parse coordinate values
        For i = 0 To groupID.Count - 1

            Xlist(i) = GrLists(i).x
            Ylist(i) = GrLists(i).y

            'Add point to point shape array
            BorehGroup(i) = New MapWinGIS.Shape
            BorehGroup(i).Create(MapWinGIS.ShpfileType.SHP_POINT)
            BorehGroup(i).InsertPoint(GrLists(i), BorehGroup(i).numPoints)

        Next

    End Sub

    ''' <summary>
    ''' Takes the first vertex of each shape. Earlier contents of the arrays up to NumShapes-1 are
    ''' overwritten.
    ''' </summary>
    Public Sub GetEndPoints(ByRef SF As MapWinGIS.Shapefile, ByRef Pshapes() As MapWinGIS.Shape,
                            ByRef Xlist() As Double, ByRef Ylist() As Double)

        'Initialize the coordinates shape
        Dim Cpoint As New MapWinGIS.Point
        Dim i As Long

        'Extend the dimension of data structures
        ReDim Preserve Pshapes(SF.NumShapes - 1)
        ReDim Preserve Xlist(SF.NumShapes - 1)
        ReDim Preserve Ylist(SF.NumShapes - 1)

        For i = 0 To SF.NumShapes - 1

            'Allocate object
            Pshapes(i) = New MapWinGIS.Shape
            'Create geometry
            Pshapes(i).Create(MapWinGIS.ShpfileType.SHP_POINT)

            'Get end point
            Cpoint = SF.Shape(i).Point(0)

            'Add point to shapefile
            Pshapes(i).InsertPoint(Cpoint, Pshapes(i).numPoints)

            'Add point coordinate to list
            Xlist(i) = Cpoint.x
            Ylist(i) = Cpoint.y

        Next

    End Sub

    ''' <summary>
    ''' Takes the last vertex of each shape as its start, matching BuildTopology with ReverseDirect
    ''' True.
    ''' </summary>
    Public Sub GetStartPoints(ByRef SF As MapWinGIS.Shapefile, ByRef Pshapes() As MapWinGIS.Shape,
                        ByRef Xlist() As Double, ByRef Ylist() As Double)

        'Initialize the coordinates shape
        Dim i As Long, PNum As Long
        Dim Cpoint As New MapWinGIS.Point

        'Extend the dimension of data structures
        ReDim Preserve Pshapes(SF.NumShapes - 1)
        ReDim Preserve Xlist(SF.NumShapes - 1)
        ReDim Preserve Ylist(SF.NumShapes - 1)

        For i = 0 To SF.NumShapes - 1

            'Allocate object
            Pshapes(i) = New MapWinGIS.Shape
            'Create geometry
            Pshapes(i).Create(MapWinGIS.ShpfileType.SHP_POINT)

            'Get start point
            PNum = SF.Shape(i).numPoints
            ' A shape with no vertices would give index -1 here, so every shape needs at least one
            ' point.
            Cpoint = SF.Shape(i).Point(PNum - 1)

            'Add point to shapefile
            Pshapes(i).InsertPoint(Cpoint, Pshapes(i).numPoints)

            'Add point coordinate to list
            Xlist(i) = Cpoint.x
            Ylist(i) = Cpoint.y

        Next

    End Sub

    'Get exit points from main river shapefile
    Public Sub GetRivExit(ByRef SF As MapWinGIS.Shapefile, ByRef Pshapes() As MapWinGIS.Shape,
                          ByRef Xlist() As Double, ByRef Ylist() As Double)
        ' Appends each river's first vertex that does not exactly equal any of the first NumShapes
        ' entries, i.e. the start points from GetStartPoints. Those are the ends that no other
        ' segment starts from. Precondition: Xlist and Ylist hold exactly one start point per
        ' shape on entry.
        Dim CPoint As New MapWinGIS.Point
        Dim i As Long, j As Long, InListCount As Long, OutListCount As Long
        Dim Found As Boolean

        'Catch current list dimensions
        InListCount = SF.NumShapes
        ' The append positions for shapes and coordinates are tracked separately, since only
        ' InListCount assumes the coordinate lists have NumShapes entries.
        OutListCount = Pshapes.Length

        'Loop trough every shape
        For i = 0 To SF.NumShapes - 1

            'Get upperstream point
            CPoint = SF.Shape(i).Point(0)

            'Loop through every point in the list
            For j = 0 To SF.NumShapes - 1
                'Check equality
                If CPoint.x = Xlist(j) And CPoint.y = Ylist(j) Then
                    ' Comparison uses exact equality, unlike the AreEqual matching elsewhere. A
                    ' vertex that differs only slightly from a start point is appended as a
                    ' separate exit.
                    Found = False
                    Exit For
                Else
                    'No point found
                    Found = True
                End If

            Next

            'Check for point insertion
            If Found Then

                ' Arrays grow by one per exit found, so exits follow the start points in river
                ' order.
                ReDim Preserve Pshapes(OutListCount)
                ReDim Preserve Xlist(InListCount)
                ReDim Preserve Ylist(InListCount)

                'Allocate object
                Pshapes(OutListCount) = New MapWinGIS.Shape
                'Create geometry
                Pshapes(OutListCount).Create(MapWinGIS.ShpfileType.SHP_POINT)
                'Add point to shape
                Pshapes(OutListCount).InsertPoint(CPoint, Pshapes(OutListCount).numPoints)
                'Add coordinates to list
                Xlist(InListCount) = CPoint.x
                Ylist(InListCount) = CPoint.y
                'Increase dimension
                InListCount = InListCount + 1
                OutListCount = OutListCount + 1

            End If

        Next

    End Sub

    'Create aqueduct layer
    Public Sub CreateAqueductLayer(ByVal RivSegmPath As String)
        ' If Aqueduct.shp exists, its shapes are kept and ZeroXY gets one zero per shape for the
        ' added fields. Otherwise a new file is created from the first segment of RivSegmPath,
        ' which must hold at least one shape.
        Dim Created As Boolean
        Dim SF As New MapWinGIS.Shapefile
        Dim OnePolPts(0) As MapWinGIS.Shape   ' an array with one element
        Dim ZeroXY(0) As Double

        'Unload layer
        Auxiliary.UnloadLayer(mPublics.g_MW1, "Aqueduct")

        'Redim shape
        If (My.Computer.FileSystem.FileExists(mPublics.ProjectPath & "Aqueduct.shp")) Then
            'open aqueduct shapefile
            SF.Open(mPublics.ProjectPath & "Aqueduct.shp")
            'redim original arrays
            ReDim ZeroXY(SF.NumShapes - 1)
            'close shapefile
            SF.Close()
            Created = False
        Else
            'Open generating shapefile
            SF.Open(RivSegmPath)

            'Get only the first polyline geometry
            ' This segment only lets WriteToSF create the file with one row and the leak_cf field.
            ' It is deleted below once all fields exist, so a new layer ends up with no shapes.
            OnePolPts(0) = SF.Shape(0)

            'Close generating shapefile
            SF.Close()

            'Create aqueduct layer
            Call Auxiliary.WriteToSF(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp",
                       MapWinGIS.ShpfileType.SHP_POLYLINE, OnePolPts, "leak_cf", ZeroXY)

            Created = True

        End If

        'Add fields
        'description
        Call Auxiliary.AddDescr(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "descr")
        'name
        Call Auxiliary.AddDescr(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "name")

        'from_node
        Call Auxiliary.AddField(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "from_node", ZeroXY)
        'to_node
        Call Auxiliary.AddField(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "to_node", ZeroXY)
        'length
        Call Auxiliary.AddField(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "length", ZeroXY)
        'discharge capacity
        Call Auxiliary.AddField(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "disch_cap", ZeroXY)
        'unit cost
        Call Auxiliary.AddField(mPublics.g_MW1, mPublics.ProjectPath & "Aqueduct.shp", "unit_cost", ZeroXY)

        'delete the first shape in a newly created shapefile
        If Created Then
            ' Runs only for a newly created file, so existing aqueducts are never deleted.
            SF.Open(mPublics.ProjectPath & "Aqueduct.shp")
            SF.StartEditingShapes(True)
            SF.EditDeleteShape(0)
            SF.StopEditingShapes(True, True)
            SF.Close()
        End If
        'Add layer
        mPublics.g_MW1.Layers.Add(mPublics.ProjectPath & "Aqueduct.shp")

    End Sub

End Module
