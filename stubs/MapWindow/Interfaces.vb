' Stand-in for the MapWindow GIS desktop's plug-in interfaces (MapWindow.Interfaces). The real host
' is a Windows program that is not rebuilt here; these types hold only what the plug-in uses.
Namespace MapWindow.Interfaces

    Public Enum eLayerType
        Invalid
        PointShapefile
        LineShapefile
        PolygonShapefile
    End Enum

    Public Enum ClickLocation
        None
    End Enum

    Public Class SelectInfo
    End Class

    Public Interface IPlugin
        ReadOnly Property Author As String
        ReadOnly Property BuildDate As String
        ReadOnly Property Description As String
        ReadOnly Property Name As String
        ReadOnly Property SerialNumber As String
        ReadOnly Property Version As String
        Sub Initialize(ByVal MapWin As IMapWin, ByVal ParentHandle As Integer)
        Sub ItemClicked(ByVal ItemName As String, ByRef Handled As Boolean)
        Sub LayerRemoved(ByVal Handle As Integer)
        Sub LayersAdded(ByVal Layers() As Layer)
        Sub LayersCleared()
        Sub LayerSelected(ByVal Handle As Integer)
        Sub LegendDoubleClick(ByVal Handle As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub LegendMouseDown(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub LegendMouseUp(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub MapDragFinished(ByVal Bounds As System.Drawing.Rectangle, ByRef Handled As Boolean)
        Sub MapExtentsChanged()
        Sub MapMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean)
        Sub MapMouseMove(ByVal ScreenX As Integer, ByVal ScreenY As Integer, ByRef Handled As Boolean)
        Sub MapMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean)
        Sub Message(ByVal msg As String, ByRef Handled As Boolean)
        Sub ProjectLoading(ByVal ProjectFile As String, ByVal SettingsString As String)
        Sub ProjectSaving(ByVal ProjectFile As String, ByRef SettingsString As String)
        Sub ShapesSelected(ByVal Handle As Integer, ByVal SelectInfo As SelectInfo)
        Sub Terminate()
    End Interface

    Public Interface IMapWin
        ReadOnly Property Menus As Menus
        ReadOnly Property Layers As Layers
        ReadOnly Property Project As Project
        ReadOnly Property GetOCX As MapView
    End Interface

    Public Class Project
        Public Property FileName As String = ""
    End Class

    Public Class Layer
        Public Property Handle As Integer
        Public Property Name As String
        Public Property FileName As String
        Public Property LayerType As eLayerType
    End Class

    ''' <summary>
    ''' The host's menu bar. A click on an item that has no sub-items goes to the plug-ins.
    ''' </summary>
    Public Class Menus
        Private ReadOnly m_Bar As MenuStrip
        Private ReadOnly m_Items As New Dictionary(Of String, ToolStripMenuItem)
        Private ReadOnly m_Clicked As Action(Of String)

        Friend Sub New(ByVal Bar As MenuStrip, ByVal Clicked As Action(Of String))
            m_Bar = Bar
            m_Clicked = Clicked
        End Sub

        Public Function AddMenu(ByVal Name As String) As ToolStripMenuItem
            Return AddMenu(Name, "")
        End Function

        Public Function AddMenu(ByVal Name As String, ByVal ParentMenu As String) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(Name)
            AddHandler item.Click, Sub() If item.DropDownItems.Count = 0 Then m_Clicked(Name)
            If ParentMenu = "" Then
                m_Bar.Items.Add(item)
            Else
                m_Items(ParentMenu).DropDownItems.Add(item)
            End If
            m_Items(Name) = item
            Return item
        End Function

        ' Removes the item with everything under it.
        Public Function Remove(ByVal Name As String) As Boolean
            Dim item As ToolStripMenuItem = Nothing
            If Not m_Items.TryGetValue(Name, item) Then Return False
            For Each child As ToolStripMenuItem In item.DropDownItems.OfType(Of ToolStripMenuItem)().ToList()
                Remove(child.Text)
            Next
            item.Owner.Items.Remove(item)
            m_Items.Remove(Name)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The loaded layers. Positions are 0..NumLayers-1 in the order layers were added; a handle stays
    ''' fixed while its layer is loaded. Paths are stored with forward slashes.
    ''' </summary>
    Public Class Layers
        Private ReadOnly m_View As MapView
        Private m_NextHandle As Integer

        Friend Sub New(ByVal View As MapView)
            m_View = View
        End Sub

        Public ReadOnly Property NumLayers As Integer
            Get
                Return m_View.Loaded.Count
            End Get
        End Property

        Public Function GetHandle(ByVal Position As Integer) As Integer
            Return m_View.Loaded(Position).Handle
        End Function

        Default Public ReadOnly Property Item(ByVal Handle As Integer) As Layer
            Get
                Return m_View.Loaded.Find(Function(l) l.Handle = Handle)
            End Get
        End Property

        ' A file that cannot be read as a shapefile is not added, and Nothing is returned.
        Public Function Add(ByVal Path As String) As Layer
            Dim sf As New MapWinGIS.Shapefile
            Path = Path.Replace("\", "/")
            ' Only shapefiles are loaded in this stub, whereas MapWindow's Layers.Add also loads
            ' grid and image files.
            If Not sf.Open(Path) Then Return Nothing
            Dim lyr As New Layer With {.Handle = m_NextHandle, .Name = IO.Path.GetFileNameWithoutExtension(Path), .FileName = Path}
            Select Case sf.ShapefileType
                Case MapWinGIS.ShpfileType.SHP_POINT : lyr.LayerType = eLayerType.PointShapefile
                Case MapWinGIS.ShpfileType.SHP_POLYLINE : lyr.LayerType = eLayerType.LineShapefile
                Case MapWinGIS.ShpfileType.SHP_POLYGON : lyr.LayerType = eLayerType.PolygonShapefile
            End Select
            m_NextHandle += 1
            ' This stub adds the layer without calling any plug-in's LayersAdded, whereas
            ' MapWindow passes the new layers to each loaded plug-in through that method.
            m_View.Loaded.Add(lyr)
            m_View.Items.Add(lyr.Name)
            Return lyr
        End Function

        Public Function Remove(ByVal Handle As Integer) As Boolean
            Dim position As Integer = m_View.LayerPosition(Handle)
            If position < 0 Then Return False
            ' This stub removes the layer without calling any plug-in's LayerRemoved, whereas
            ' MapWindow calls that method on each plug-in when a layer is removed.
            m_View.Loaded.RemoveAt(position)
            m_View.Items.RemoveAt(position)
            Return True
        End Function
    End Class

End Namespace
