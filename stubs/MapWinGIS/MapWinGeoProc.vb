' Stand-in for MapWindow's MapWinGeoProc geoprocessing library, which cannot be had here. It holds
' only the members the plug-in calls and hands the geometry to NetTopologySuite.
Imports G = NetTopologySuite.Geometries
Imports MapWinGIS

Namespace MapWinGeoProc

    Public Class Utils
        ' The area centroid, the same point as Shape.Centroid.
        Public Shared Function Centroid(ByVal Shape As Shape) As Point
            Return Shape.Centroid
        End Function

        ' A point on the polygon's boundary counts as inside.
        Public Shared Function PointInPolygon(ByVal Polygon As Shape, ByVal Point As Point) As Boolean
            Return Polygon.ToGeometry().Covers(G.GeometryFactory.Default.CreatePoint(New G.Coordinate(Point.x, Point.y)))
        End Function
    End Class

    Public Class SpatialOperations
        ''' <summary>
        ''' Fills ResultSF, in memory, with each connected piece of each line that lies inside the
        ''' polygon, one polyline shape a piece, carrying its line's attributes when CopyAttributes
        ''' is True. The fifth argument is accepted and not used.
        ''' </summary>
        Public Shared Function ClipShapesWithPolygon(ByRef InputSF As Shapefile, ByVal PolygonShape As Shape, ByRef ResultSF As Shapefile,
                                                     Optional ByVal CopyAttributes As Boolean = True, Optional ByVal Flag As Boolean = False) As Boolean
            Dim source As Table = InputSF.Attributes()
            Dim attributes As New Table
            Dim pieces As New List(Of Shape)
            Dim polygon As G.Geometry = PolygonShape.ToGeometry()
            Dim col As Integer

            attributes.StartEditingTable()
            If CopyAttributes Then
                For col = 0 To source.NumFields - 1
                    attributes.EditInsertField(source.Field(col), col)
                Next
            End If
            For i As Integer = 0 To InputSF.NumShapes - 1
                Dim merger As New NetTopologySuite.Operation.Linemerge.LineMerger
                merger.Add(NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(InputSF.Shape(i).ToGeometry(), polygon,
                                                                                      NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection))
                For Each line As G.Geometry In merger.GetMergedLineStrings()
                    Dim row As Integer = pieces.Count
                    pieces.Add(Shape.FromGeometry(line, ShpfileType.SHP_POLYLINE))
                    attributes.EditInsertRow(row)
                    For col = 0 To attributes.NumFields - 1
                        attributes.EditCellValue(col, row, source.CellValue(col, i))
                    Next
                Next
            Next
            attributes.EndEditing()
            ResultSF.Fill(ShpfileType.SHP_POLYLINE, pieces, attributes)
            Return True
        End Function
    End Class

End Namespace
