' Stand-in for the MapWinGIS component, a Windows-only ActiveX library that cannot be had here.
' It holds only the members the plug-in calls. Geometry is handed to NetTopologySuite, and
' .shp/.shx/.dbf files are read and written with NetTopologySuite.IO.Esri.Shapefile.
Imports G = NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Readers
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports EsriShapefile = NetTopologySuite.IO.Esri.Shapefile
Imports EsriShapeType = NetTopologySuite.IO.Esri.ShapeType

Namespace MapWinGIS

    ''' <summary>
    ''' MapWinGIS also has multipoint, Z and M shape types. A file of such a type still opens here,
    ''' but with a type number outside these four names. Its shapes then hold no points, because
    ''' FromGeometry keeps pieces only when the type is point, polyline or polygon.
    ''' </summary>
    Public Enum ShpfileType
        SHP_NULLSHAPE = 0
        SHP_POINT = 1
        SHP_POLYLINE = 3
        SHP_POLYGON = 5
    End Enum

    Public Enum FieldType
        STRING_FIELD
        INTEGER_FIELD
        DOUBLE_FIELD
    End Enum

    Public Enum PolygonOperation
        INTERSECTION_OPERATION = 1
        UNION_OPERATION = 2
    End Enum

    Public Enum GridDataType
        UnknownDataType
    End Enum

    ' Codes behind LastErrorCode; ErrorMsg turns them into words.
    Friend Module ErrorCodes
        Public Const NoError As Integer = 0
        Public Const IndexOutOfBounds As Integer = 1
        Public Const NotEditing As Integer = 2
        Public Const FileFailed As Integer = 3

        Public Function Describe(ByVal ErrorCode As Integer) As String
            Select Case ErrorCode
                Case NoError : Return "No error"
                Case IndexOutOfBounds : Return "Index out of bounds (a field, row or shape index that does not exist)"
                Case NotEditing : Return "Not in editing mode"
                Case Else : Return "The file could not be read or written"
            End Select
        End Function
    End Module

    Public Class Point
        Public Property x As Double
        Public Property y As Double

        Friend Function Copy() As Point
            Return New Point With {.x = x, .y = y}
        End Function
    End Class

    Public Class Field
        Public Property Name As String = ""
        Public Property Type As FieldType = FieldType.STRING_FIELD
        Public Property Width As Integer = 10
        ' Fractional digits a DOUBLE_FIELD keeps on disk; the callers set only Width.
        Friend Decimals As Integer = 6

        Friend Function ToDbf() As DbfField
            Select Case Type
                Case FieldType.INTEGER_FIELD
                    Return New DbfNumericInt64Field(Name, Math.Min(Width, 18))
                Case FieldType.DOUBLE_FIELD
                    Return New DbfNumericDoubleField(Name, Width, Math.Min(Decimals, Width - 2))
                Case Else
                    Return New DbfCharacterField(Name, Width)
            End Select
        End Function

        Friend Shared Function FromDbf(ByVal Source As DbfField) As Field
            Dim fld As New Field With {.Name = Source.Name, .Width = Source.Length, .Decimals = Source.NumericScale}
            If TypeOf Source Is DbfCharacterField OrElse TypeOf Source Is DbfLogicalField OrElse TypeOf Source Is DbfDateField Then
                fld.Type = FieldType.STRING_FIELD
            ElseIf Source.NumericScale = 0 AndAlso Not TypeOf Source Is DbfFloatField Then
                fld.Type = FieldType.INTEGER_FIELD
            Else
                fld.Type = FieldType.DOUBLE_FIELD
            End If
            Return fld
        End Function

        ' A blank cell is DBNull; otherwise whole numbers, fractions or text, as the field type says.
        Friend Function Convert(ByVal Value As Object) As Object
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DBNull.Value
            Select Case Type
                Case FieldType.INTEGER_FIELD : Return CLng(Value)
                Case FieldType.DOUBLE_FIELD : Return CDbl(Value)
                Case Else : Return CStr(Value).TrimEnd()
            End Select
        End Function
    End Class

    ''' <summary>
    ''' A dBase table held in memory. Open reads the whole file; the file is written only by
    ''' StopEditingTable or SaveAs.
    ''' </summary>
    Public Class Table
        Private m_Fields As New List(Of Field)
        Private m_Rows As New List(Of Object())
        Private m_Filename As String = ""
        Private m_Editing As Boolean
        Private m_LastError As Integer
        ' Every table write in this process bumps it, so a reader knows when its copy is stale.
        Friend Shared Writes As Integer

        Public ReadOnly Property LastErrorCode As Integer
            Get
                Return m_LastError
            End Get
        End Property

        Public Function ErrorMsg(ByVal ErrorCode As Integer) As String
            Return Describe(ErrorCode)
        End Function

        Friend ReadOnly Property Editing As Boolean
            Get
                Return m_Editing
            End Get
        End Property

        Public Function Open(ByVal dbfFilename As String) As Boolean
            m_Fields.Clear()
            m_Rows.Clear()
            m_Filename = dbfFilename
            m_Editing = False
            Try
                Using reader As New DbfReader(dbfFilename, Text.Encoding.UTF8)
                    For Each fld As DbfField In reader.Fields
                        m_Fields.Add(MapWinGIS.Field.FromDbf(fld))
                    Next
                    While reader.Read()
                        Dim row(m_Fields.Count - 1) As Object
                        For i As Integer = 0 To m_Fields.Count - 1
                            row(i) = m_Fields(i).Convert(reader.Fields(i).Value)
                        Next
                        m_Rows.Add(row)
                    End While
                End Using
            Catch ex As Exception
                m_LastError = FileFailed
                Return False
            End Try
            Return True
        End Function

        Public Function CreateNew(ByVal dbfFilename As String) As Boolean
            m_Fields.Clear()
            m_Rows.Clear()
            m_Filename = dbfFilename
            m_Editing = False
            Return True
        End Function

        Public Function SaveAs(ByVal dbfFilename As String) As Boolean
            m_Filename = dbfFilename
            Return Write()
        End Function

        Public Function Close() As Boolean
            m_Fields.Clear()
            m_Rows.Clear()
            m_Editing = False
            Return True
        End Function

        Public Function StartEditingTable() As Boolean
            m_Editing = True
            Return True
        End Function

        Public Function StopEditingTable(Optional ByVal ApplyChanges As Boolean = True) As Boolean
            EndEditing()
            If ApplyChanges Then Return Write()
            Return Open(m_Filename)
        End Function

        Friend Sub EndEditing()
            m_Editing = False
        End Sub

        Public ReadOnly Property NumFields As Integer
            Get
                Return m_Fields.Count
            End Get
        End Property

        Public ReadOnly Property NumRows As Integer
            Get
                Return m_Rows.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal FieldIndex As Integer) As Field
            Get
                If FieldIndex < 0 OrElse FieldIndex >= m_Fields.Count Then Return Nothing
                Return m_Fields(FieldIndex)
            End Get
        End Property

        Public ReadOnly Property CellValue(ByVal FieldIndex As Integer, ByVal RowIndex As Integer) As Object
            Get
                If Not InRange(FieldIndex, RowIndex) Then Return Nothing
                Return m_Rows(RowIndex)(FieldIndex)
            End Get
        End Property

        ''' <summary>
        ''' An index past the last field adds the field at the end, and FieldIndex then says where.
        ''' </summary>
        Public Function EditInsertField(ByVal NewField As Field, ByRef FieldIndex As Integer) As Boolean
            If Not CanEdit() Then Return False
            FieldIndex = Math.Max(0, Math.Min(FieldIndex, m_Fields.Count))
            m_Fields.Insert(FieldIndex, New Field With {.Name = NewField.Name, .Type = NewField.Type, .Width = NewField.Width, .Decimals = NewField.Decimals})
            For r As Integer = 0 To m_Rows.Count - 1
                Dim row As New List(Of Object)(m_Rows(r))
                row.Insert(FieldIndex, DBNull.Value)
                m_Rows(r) = row.ToArray()
            Next
            Return True
        End Function

        Public Function EditInsertRow(ByRef RowIndex As Integer) As Boolean
            If Not CanEdit() Then Return False
            RowIndex = Math.Max(0, Math.Min(RowIndex, m_Rows.Count))
            Dim row(m_Fields.Count - 1) As Object
            For i As Integer = 0 To row.Length - 1
                row(i) = DBNull.Value
            Next
            m_Rows.Insert(RowIndex, row)
            Return True
        End Function

        Friend Function EditDeleteRow(ByVal RowIndex As Integer) As Boolean
            If Not CanEdit() Then Return False
            If RowIndex < 0 OrElse RowIndex >= m_Rows.Count Then Return Fail(IndexOutOfBounds)
            m_Rows.RemoveAt(RowIndex)
            Return True
        End Function

        Public Function EditCellValue(ByVal FieldIndex As Integer, ByVal RowIndex As Integer, ByVal NewVal As Object) As Boolean
            If Not CanEdit() Then Return False
            If Not InRange(FieldIndex, RowIndex) Then Return False
            m_Rows(RowIndex)(FieldIndex) = m_Fields(FieldIndex).Convert(NewVal)
            Return True
        End Function

        Private Function InRange(ByVal FieldIndex As Integer, ByVal RowIndex As Integer) As Boolean
            If FieldIndex < 0 OrElse FieldIndex >= m_Fields.Count OrElse RowIndex < 0 OrElse RowIndex >= m_Rows.Count Then Return Fail(IndexOutOfBounds)
            Return True
        End Function

        Private Function CanEdit() As Boolean
            If Not m_Editing Then Return Fail(NotEditing)
            Return True
        End Function

        Friend Function Fail(ByVal ErrorCode As Integer) As Boolean
            m_LastError = ErrorCode
            Return False
        End Function

        Friend Function DbfFields() As DbfField()
            Return m_Fields.Select(Function(f) f.ToDbf()).ToArray()
        End Function

        Friend Sub SetRecord(ByVal Target As IReadOnlyList(Of DbfField), ByVal RowIndex As Integer)
            For i As Integer = 0 To m_Fields.Count - 1
                Dim v As Object = m_Rows(RowIndex)(i)
                If IsDBNull(v) Then
                    Target(i).Value = Nothing
                ElseIf m_Fields(i).Type = FieldType.STRING_FIELD Then
                    Target(i).Value = CStr(v)
                Else
                    Target(i).Value = v
                End If
            Next
        End Sub

        Private Function Write() As Boolean
            Try
                Dim fields As DbfField() = DbfFields()
                Using writer As New DbfWriter(m_Filename, fields, Text.Encoding.UTF8)
                    For r As Integer = 0 To m_Rows.Count - 1
                        SetRecord(fields, r)
                        writer.Write()
                    Next
                End Using
                IO.File.Delete(IO.Path.ChangeExtension(m_Filename, ".cpg"))
            Catch ex As Exception
                Return Fail(FileFailed)
            End Try
            Writes += 1
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A shape is its own copy of its points; parts hold the index of each ring's or line's first
    ''' point.
    ''' </summary>
    Public Class Shape
        Private m_Type As ShpfileType = ShpfileType.SHP_NULLSHAPE
        Private m_Points As New List(Of Point)
        Friend Parts As New List(Of Integer)

        Public Function Create(ByVal ShpType As ShpfileType) As Boolean
            m_Type = ShpType
            m_Points.Clear()
            Parts.Clear()
            Return True
        End Function

        Public ReadOnly Property ShapeType As ShpfileType
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property numPoints As Integer
            Get
                Return m_Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal PointIndex As Integer) As Point
            Get
                If PointIndex < 0 OrElse PointIndex >= m_Points.Count Then Return Nothing
                Return m_Points(PointIndex)
            End Get
        End Property

        Public Function InsertPoint(ByVal NewPoint As Point, ByRef PointIndex As Integer) As Boolean
            PointIndex = Math.Max(0, Math.Min(PointIndex, m_Points.Count))
            m_Points.Insert(PointIndex, NewPoint.Copy())
            Return True
        End Function

        Public ReadOnly Property Area As Double
            Get
                Return ToGeometry().Area
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return ToGeometry().Length
            End Get
        End Property

        ' The area centroid of a polygon, the length centroid of a line.
        Public ReadOnly Property Centroid As Point
            Get
                Dim c As G.Point = ToGeometry().Centroid
                If c.IsEmpty Then Return Nothing
                Return New Point With {.x = c.X, .y = c.Y}
            End Get
        End Property

        Friend Function Copy() As Shape
            Dim result As New Shape
            result.m_Type = m_Type
            For Each pt As Point In m_Points
                result.m_Points.Add(pt.Copy())
            Next
            result.Parts.AddRange(Parts)
            Return result
        End Function

        Private Function PartCoordinates() As List(Of G.Coordinate())
            Dim starts As New List(Of Integer)(Parts)
            If starts.Count = 0 OrElse starts(0) <> 0 Then starts.Insert(0, 0)
            Dim result As New List(Of G.Coordinate())
            For p As Integer = 0 To starts.Count - 1
                Dim last As Integer = If(p < starts.Count - 1, starts(p + 1), m_Points.Count) - 1
                Dim coords As New List(Of G.Coordinate)
                For i As Integer = starts(p) To last
                    coords.Add(New G.Coordinate(m_Points(i).x, m_Points(i).y))
                Next
                If coords.Count > 0 Then result.Add(coords.ToArray())
            Next
            Return result
        End Function

        ''' <summary>
        ''' Rings are read in order: a counter-clockwise ring inside the shell before it is a hole,
        ''' any other ring starts a new polygon, whatever way it was drawn.
        ''' </summary>
        Friend Function ToGeometry() As G.Geometry
            Dim factory As G.GeometryFactory = G.GeometryFactory.Default
            If m_Points.Count = 0 Then Return factory.CreateGeometryCollection()
            Select Case m_Type
                Case ShpfileType.SHP_POINT
                    Return factory.CreatePoint(New G.Coordinate(m_Points(0).x, m_Points(0).y))
                Case ShpfileType.SHP_POLYLINE
                    Dim lines As G.LineString() = PartCoordinates().Where(Function(c) c.Length > 1).Select(Function(c) factory.CreateLineString(c)).ToArray()
                    If lines.Length = 1 Then Return lines(0)
                    Return factory.CreateMultiLineString(lines)
                Case Else
                    Dim shells As New List(Of G.LinearRing)
                    Dim holes As New List(Of List(Of G.LinearRing))
                    For Each coords As G.Coordinate() In PartCoordinates()
                        If Not coords(0).Equals2D(coords(coords.Length - 1)) Then coords = coords.Concat({coords(0).Copy()}).ToArray()
                        If coords.Length < 4 Then Continue For
                        Dim ring As G.LinearRing = factory.CreateLinearRing(coords)
                        If shells.Count > 0 AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(coords) AndAlso
                           factory.CreatePolygon(shells(shells.Count - 1)).Covers(ring) Then
                            holes(holes.Count - 1).Add(ring)
                        Else
                            shells.Add(ring)
                            holes.Add(New List(Of G.LinearRing))
                        End If
                    Next
                    Dim polygons As G.Polygon() = shells.Select(Function(s, i) factory.CreatePolygon(s, holes(i).ToArray())).ToArray()
                    If polygons.Length = 1 Then Return polygons(0)
                    Return factory.CreateMultiPolygon(polygons)
            End Select
        End Function

        ''' <summary>
        ''' Polygon results keep only their polygon pieces, written as shapefile rings: shells
        ''' clockwise, holes counter-clockwise. An empty geometry gives a shape with no points.
        ''' </summary>
        Friend Shared Function FromGeometry(ByVal Geometry As G.Geometry, ByVal ShpType As ShpfileType) As Shape
            Dim result As New Shape
            result.Create(ShpType)
            If Geometry Is Nothing Then Return result
            For i As Integer = 0 To Geometry.NumGeometries - 1
                Dim part As G.Geometry = Geometry.GetGeometryN(i)
                If TypeOf part Is G.Polygon AndAlso ShpType = ShpfileType.SHP_POLYGON Then
                    Dim poly As G.Polygon = DirectCast(part, G.Polygon)
                    If poly.IsEmpty Then Continue For
                    result.AddPart(poly.ExteriorRing.Coordinates, False)
                    For Each hole As G.LineString In poly.InteriorRings
                        result.AddPart(hole.Coordinates, True)
                    Next
                ElseIf TypeOf part Is G.LineString AndAlso ShpType = ShpfileType.SHP_POLYLINE Then
                    result.AddPart(part.Coordinates, Nothing)
                ElseIf TypeOf part Is G.Point AndAlso ShpType = ShpfileType.SHP_POINT AndAlso Not part.IsEmpty Then
                    result.AddPart(part.Coordinates, Nothing)
                End If
            Next
            Return result
        End Function

        Private Sub AddPart(ByVal Coords As G.Coordinate(), ByVal CounterClockwise As Boolean?)
            If CounterClockwise.HasValue AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(Coords) <> CounterClockwise.Value Then
                Coords = Coords.Reverse().ToArray()
            End If
            Parts.Add(m_Points.Count)
            For Each c As G.Coordinate In Coords
                m_Points.Add(New Point With {.x = c.X, .y = c.Y})
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A shapefile held in memory. While it is not being edited its attributes are read from the
    ''' .dbf on disk, so that changes written there by others are seen; editing starts from what
    ''' is on disk then.
    ''' </summary>
    Public Class Shapefile
        Private m_Filename As String = ""
        Private m_Type As ShpfileType = ShpfileType.SHP_NULLSHAPE
        Private m_Shapes As New List(Of Shape)
        Private m_Table As New Table
        Private m_OnDisk As Boolean
        Private m_TableWrites As Integer = -1
        Private m_EditingShapes As Boolean

        Public ReadOnly Property Filename As String
            Get
                Return m_Filename
            End Get
        End Property

        Public ReadOnly Property ShapefileType As ShpfileType
            Get
                Return m_Type
            End Get
        End Property

        ' The table keeps the last error of the shapefile's calls too.
        Public ReadOnly Property LastErrorCode As Integer
            Get
                Return m_Table.LastErrorCode
            End Get
        End Property

        Public Function ErrorMsg(ByVal ErrorCode As Integer) As String
            Return Describe(ErrorCode)
        End Function

        Private ReadOnly Property DbfPath As String
            Get
                Return IO.Path.ChangeExtension(m_Filename, ".dbf")
            End Get
        End Property

        Public Function Open(ByVal ShapefileName As String) As Boolean
            Close()
            m_Filename = ShapefileName
            Try
                m_Type = CType(CInt(EsriShapefile.GetShapeType(ShapefileName)), ShpfileType)
                Dim options As New ShapefileReaderOptions With {.GeometryBuilderMode = GeometryBuilderMode.QuickFixInvalidShapes}
                For Each geometry As G.Geometry In EsriShapefile.ReadAllGeometries(ShapefileName, options)
                    m_Shapes.Add(MapWinGIS.Shape.FromGeometry(geometry, m_Type))
                Next
            Catch ex As Exception
                Return Fail(FileFailed)
            End Try
            m_OnDisk = True
            Return True
        End Function

        Public Function CreateNew(ByVal ShapefileName As String, ByVal ShapefileType As ShpfileType) As Boolean
            Close()
            m_Filename = ShapefileName
            m_Type = ShapefileType
            m_Table.CreateNew(DbfPath)
            Return True
        End Function

        Public Function SaveAs(ByVal ShapefileName As String) As Boolean
            Dim current As Table = Attributes()
            m_Filename = ShapefileName
            Return Write(current)
        End Function

        Public Function Close() As Boolean
            m_Shapes.Clear()
            m_Table.Close()
            m_OnDisk = False
            m_TableWrites = -1
            m_EditingShapes = False
            Return True
        End Function

        ''' <summary>
        ''' The attributes: the copy being edited, or else what the .dbf holds now.
        ''' </summary>
        Friend Function Attributes() As Table
            If m_OnDisk AndAlso Not m_Table.Editing AndAlso m_TableWrites <> MapWinGIS.Table.Writes Then
                m_TableWrites = MapWinGIS.Table.Writes
                m_Table.Open(DbfPath)
            End If
            Return m_Table
        End Function

        Public ReadOnly Property NumShapes As Integer
            Get
                Return m_Shapes.Count
            End Get
        End Property

        Public ReadOnly Property NumFields As Integer
            Get
                Return Attributes().NumFields
            End Get
        End Property

        Public ReadOnly Property Field(ByVal FieldIndex As Integer) As Field
            Get
                Return Attributes().Field(FieldIndex)
            End Get
        End Property

        Public ReadOnly Property CellValue(ByVal FieldIndex As Integer, ByVal ShapeIndex As Integer) As Object
            Get
                Return Attributes().CellValue(FieldIndex, ShapeIndex)
            End Get
        End Property

        Public ReadOnly Property Shape(ByVal ShapeIndex As Integer) As Shape
            Get
                If ShapeIndex < 0 OrElse ShapeIndex >= m_Shapes.Count Then Return Nothing
                Return m_Shapes(ShapeIndex).Copy()
            End Get
        End Property

        Public Function StartEditingTable() As Boolean
            Return Attributes().StartEditingTable()
        End Function

        Public Function StopEditingTable(Optional ByVal ApplyChanges As Boolean = True) As Boolean
            m_TableWrites = -1
            Return m_Table.StopEditingTable(ApplyChanges)
        End Function

        Public Function StartEditingShapes(Optional ByVal StartEditTable As Boolean = True) As Boolean
            If StartEditTable Then Attributes().StartEditingTable()
            m_EditingShapes = True
            Return True
        End Function

        Public Function StopEditingShapes(Optional ByVal ApplyChanges As Boolean = True, Optional ByVal StopEditTable As Boolean = True) As Boolean
            m_EditingShapes = False
            If Not ApplyChanges Then Return Open(m_Filename)
            If StopEditTable Then m_Table.EndEditing()
            Return Write(m_Table)
        End Function

        Public Function EditInsertField(ByVal NewField As Field, ByRef FieldIndex As Integer) As Boolean
            Return Attributes().EditInsertField(NewField, FieldIndex)
        End Function

        Public Function EditCellValue(ByVal FieldIndex As Integer, ByVal ShapeIndex As Integer, ByVal NewVal As Object) As Boolean
            Return Attributes().EditCellValue(FieldIndex, ShapeIndex, NewVal)
        End Function

        Public Function EditInsertShape(ByVal NewShape As Shape, ByRef ShapeIndex As Integer) As Boolean
            If Not m_EditingShapes Then Return Fail(NotEditing)
            ShapeIndex = Math.Max(0, Math.Min(ShapeIndex, m_Shapes.Count))
            m_Shapes.Insert(ShapeIndex, NewShape.Copy())
            Return m_Table.EditInsertRow(ShapeIndex)
        End Function

        Public Function EditDeleteShape(ByVal ShapeIndex As Integer) As Boolean
            If Not m_EditingShapes Then Return Fail(NotEditing)
            If ShapeIndex < 0 OrElse ShapeIndex >= m_Shapes.Count Then Return Fail(IndexOutOfBounds)
            m_Shapes.RemoveAt(ShapeIndex)
            Return m_Table.EditDeleteRow(ShapeIndex)
        End Function

        ' A point on the shape's boundary counts as inside.
        Public Function PointInShape(ByVal ShapeIndex As Integer, ByVal x As Double, ByVal y As Double) As Boolean
            If ShapeIndex < 0 OrElse ShapeIndex >= m_Shapes.Count Then Return Fail(IndexOutOfBounds)
            Return m_Shapes(ShapeIndex).ToGeometry().Covers(G.GeometryFactory.Default.CreatePoint(New G.Coordinate(x, y)))
        End Function

        ' Fills a shapefile that lives only in memory, as MapWinGeoProc's results do.
        Friend Sub Fill(ByVal ShpType As ShpfileType, ByVal Shapes As IEnumerable(Of Shape), ByVal Attributes As Table)
            Close()
            m_Type = ShpType
            m_Shapes.AddRange(Shapes)
            m_Table = Attributes
        End Sub

        Private Function Fail(ByVal ErrorCode As Integer) As Boolean
            Return m_Table.Fail(ErrorCode)
        End Function

        Private Function Write(ByVal Attributes As Table) As Boolean
            Try
                Dim options As New ShapefileWriterOptions(CType(CInt(m_Type), EsriShapeType), Attributes.DbfFields()) With {.Encoding = Text.Encoding.UTF8}
                Using writer As ShapefileWriter = EsriShapefile.OpenWrite(m_Filename, options)
                    For i As Integer = 0 To m_Shapes.Count - 1
                        writer.Geometry = m_Shapes(i).ToGeometry()
                        Attributes.SetRecord(writer.Fields, i)
                        writer.Write()
                    Next
                End Using
                ' Attributes are always UTF-8 here, so the code page file is left out: the
                ' callers know a shapefile as .shp, .shx and .dbf.
                IO.File.Delete(IO.Path.ChangeExtension(m_Filename, ".cpg"))
            Catch ex As Exception
                Return Fail(FileFailed)
            End Try
            MapWinGIS.Table.Writes += 1
            m_OnDisk = True
            m_TableWrites = -1
            Return True
        End Function
    End Class

    Public Class Utils
        ''' <summary>
        ''' Intersection (1) or union of two polygons; only polygon pieces are kept, and an empty
        ''' result is a shape of area 0.
        ''' </summary>
        Public Function ClipPolygon(ByVal Op As PolygonOperation, ByVal SubjectPolygon As Shape, ByVal ClippingPolygon As Shape) As Shape
            Dim code As NetTopologySuite.Operation.Overlay.SpatialFunction
            If Op = PolygonOperation.UNION_OPERATION Then
                code = NetTopologySuite.Operation.Overlay.SpatialFunction.Union
            Else
                code = NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection
            End If
            Dim result As G.Geometry = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(SubjectPolygon.ToGeometry(), ClippingPolygon.ToGeometry(), code)
            Return Shape.FromGeometry(result, ShpfileType.SHP_POLYGON)
        End Function

        Public Function Area(ByVal Shape As Shape) As Double
            Return Shape.Area
        End Function

        Public Function Perimeter(ByVal Shape As Shape) As Double
            Return Shape.Length
        End Function
    End Class

    ''' <summary>
    ''' There is no MapWinGIS grid format here: this stand-in reads the grid file as an ESRI ASCII
    ''' grid (ncols, nrows, xllcorner, yllcorner, cellsize, optional NODATA_value, then the rows from
    ''' the top). Row 0 is the top row.
    ''' </summary>
    Public Class Grid
        Private m_Header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Private m_Values As Double()

        Public Function Open(ByVal Filename As String, Optional ByVal DataType As GridDataType = GridDataType.UnknownDataType, Optional ByVal InRam As Boolean = True) As Boolean
            ' DataType and InRam are not used, so the whole file is always read into memory. A
            ' missing or unreadable file throws here, where MapWinGIS's Open returns False
            ' instead.
            Dim words As String() = IO.File.ReadAllText(Filename).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = 0
            m_Header.Clear()
            While i < words.Length AndAlso Char.IsLetter(words(i)(0))
                m_Header(words(i)) = Double.Parse(words(i + 1), Globalization.CultureInfo.InvariantCulture)
                i += 2
            End While
            m_Values = words.Skip(i).Select(Function(w) Double.Parse(w, Globalization.CultureInfo.InvariantCulture)).ToArray()
            Return True
        End Function

        Public Sub ProjToCell(ByVal x As Double, ByVal y As Double, ByRef Column As Integer, ByRef Row As Integer)
            Dim size As Double = m_Header("cellsize")
            Column = CInt(Math.Floor((x - m_Header("xllcorner")) / size))
            Row = CInt(Math.Floor((m_Header("yllcorner") + m_Header("nrows") * size - y) / size))
        End Sub

        Public ReadOnly Property Value(ByVal Column As Integer, ByVal Row As Integer) As Object
            Get
                Return m_Values(Row * CInt(m_Header("ncols")) + Column)
            End Get
        End Property

        Public Function Close() As Boolean
            m_Values = Nothing
            Return True
        End Function
    End Class

End Namespace
