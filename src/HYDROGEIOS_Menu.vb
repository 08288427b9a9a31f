''' <summary>
''' Holds the state shared across the plugin and a MapWindow plugin class that adds a "MW
''' Hydrogeios" menu. On each menu click the class opens or refocuses a form. The host window handle
''' is stored in g_MW1 by Initialize, and every later call relies on it. Before the Geographic
''' operations or Voronoi forms open, ProjectPath is derived from the saved project file. The flags
''' and form variables in the module decide whether a click builds a new form or focuses the
''' existing one. On project save the open main form writes its configuration, and on Terminate the
''' menu is removed.
''' </summary>
Module mPublics
    Public g_MW1 As MapWindow.Interfaces.IMapWin
    Public start As HYDROGEIOSInterface
    Public Aboutfrm As Form
    Public HRUfrm As frmHRU
    Public Voronoifrm As frmVoronoi
    Public BoundList As New List(Of IdType)
    ''' <summary>
    ''' Voronoicreated is cleared when the Voronoi form closes, so the next click builds a fresh
    ''' form instead of focusing a closed one.
    ''' </summary>
    Public HRUcreated, Aboutcreated, Voronoicreated As Boolean
    Public lastDem As String
    Public basedem As String 'to hold dem path
    ''' <summary>
    ''' Pairs a cell id with the classification code described on its fields.
    ''' </summary>
    Public Structure IdType
        Dim cellid, type As Long  ' type = 0 for inner and type = 1 for border, type = 2 for channel
    End Structure
    ''' <summary>
    ''' Set to True each time the Geographic operations item is clicked, after the project check
    ''' passes.
    ''' </summary>
    Public EveryWentOK As Boolean
    ''' <summary>
    ''' Directory of the project file with a trailing backslash, for example "D:\data\" for a
    ''' project at "D:\data\basin.mwprj".
    ''' </summary>
    Public ProjectPath As String
End Module

''' <summary>
''' The host calls these IPlugin members, and only Initialize, ItemClicked, ProjectSaving and
''' Terminate carry any logic.
''' </summary>
Public Class mwHYDROGEIOSInterface
    Implements MapWindow.Interfaces.IPlugin

    Private m_Map As MapWindow.Interfaces.IMapWin

    Public ReadOnly Property Author() As String Implements MapWindow.Interfaces.IPlugin.Author
        Get
            Author = "MapWindow HYDROGEIOS Interface Team (Developer A, Developer B, Developer C)"
        End Get
    End Property

    Public ReadOnly Property BuildDate() As String Implements MapWindow.Interfaces.IPlugin.BuildDate
        Get
            ' Uses the assembly file's last write time, so the value follows the file on disk
            ' rather than a fixed stamp.
            BuildDate = IO.File.GetLastWriteTime(Me.GetType().Assembly.Location).ToString()
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements MapWindow.Interfaces.IPlugin.Description
        Get
            Return "MapWindow Hydrogeios Interface"
        End Get
    End Property

    ''' <summary>
    ''' The menu names registered here are the strings ItemClicked compares against, so renaming one
    ''' requires changing both places.
    ''' </summary>
    Public Sub Initialize(ByVal MapWin As MapWindow.Interfaces.IMapWin, ByVal ParentHandle As Integer) Implements MapWindow.Interfaces.IPlugin.Initialize
        g_MW1 = MapWin
        g_MW1.Menus.AddMenu("MW Hydrogeios")
        g_MW1.Menus.AddMenu("Geographic operations", "MW Hydrogeios")
        g_MW1.Menus.AddMenu("Voronoi", "MW Hydrogeios")
        g_MW1.Menus.AddMenu("About", "MW Hydrogeios")
    End Sub

    ''' <summary>
    ''' Dispatches on the exact caption of the clicked item, and unknown names fall through with no
    ''' effect.
    ''' </summary>
    Public Sub ItemClicked(ByVal ItemName As String, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.ItemClicked
        If (ItemName = "Geographic operations") Then
            ' Returns before any form is touched when the project has never been saved.
            If Not InitilizeProjPath() Then
                Return
            End If
            EveryWentOK = True
            ' There are three cases: no form yet, a form that was closed (Created is False after
            ' disposal) which gets rebuilt, or a live form whose buttons are disabled again before
            ' it is focused.
            If start Is Nothing Then
                start = New HYDROGEIOSInterface
                start.Label3.Text = "Project path: " & ProjectPath
                start.DisableButtons()
                start.Show()
            Else
                If Not start.Created Then
                    start = New HYDROGEIOSInterface
                    start.Label3.Text = "Project path: " & ProjectPath
                    start.DisableButtons()
                    start.Show()
                Else
                    start.DisableButtons()
                    start.Focus()
                End If
            End If
            ' Handled is set only in this branch, so the About and Voronoi branches leave it as
            ' the caller passed it.
            Handled = True
        ElseIf (ItemName = "About") Then
            If Not Aboutcreated Then
                Aboutfrm = New frmAbout
                Aboutcreated = True
                Aboutfrm.Show()
            Else
                Aboutfrm.Focus()
            End If
        ElseIf (ItemName = "Voronoi") Then
            If Not InitilizeProjPath() Then
                Return
            End If
            If Not Voronoicreated Then
                Voronoifrm = New frmVoronoi(g_MW1)
                ' The FormClosed handler resets Voronoicreated, which keeps the flag in step with
                ' the form's actual state.
                AddHandler Voronoifrm.FormClosed, AddressOf onVoronoifrmClosed
                Voronoicreated = True
                Voronoifrm.Show()
            Else
                Voronoifrm.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns False when the project's file name is empty, meaning the project has not been saved
    ''' anywhere yet.
    ''' </summary>
    Private Function InitilizeProjPath() As Boolean
        If g_MW1.Project.FileName = "" Then
            MsgBox("Please create a new project or open an existing.", MsgBoxStyle.Exclamation, "Project not defined!")
            Return False
        Else
            ' GetDirectoryName drops the trailing separator, so one is appended for later
            ' concatenation with file names.
            ProjectPath = IO.Path.GetDirectoryName(g_MW1.Project.FileName) & "\"
            Return True
        End If
    End Function
    Private Sub onVoronoifrmClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        ' Detaches itself so the closed form is not kept referenced by this handler.
        RemoveHandler Voronoifrm.FormClosed, AddressOf onVoronoifrmClosed
        Voronoicreated = False
    End Sub
    ''' <summary>
    ''' This and the other empty members below exist only because the interface requires them.
    ''' </summary>
    Public Sub LayerRemoved(ByVal Handle As Integer) Implements MapWindow.Interfaces.IPlugin.LayerRemoved
    End Sub

    Public Sub LayersAdded(ByVal Layers() As MapWindow.Interfaces.Layer) Implements MapWindow.Interfaces.IPlugin.LayersAdded
    End Sub

    Public Sub LayersCleared() Implements MapWindow.Interfaces.IPlugin.LayersCleared
    End Sub

    Public Sub LayerSelected(ByVal Handle As Integer) Implements MapWindow.Interfaces.IPlugin.LayerSelected
    End Sub

    Public Sub LegendDoubleClick(ByVal Handle As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendDoubleClick
    End Sub

    Public Sub LegendMouseDown(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendMouseDown
    End Sub

    Public Sub LegendMouseUp(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendMouseUp
    End Sub

    Public Sub MapDragFinished(ByVal Bounds As System.Drawing.Rectangle, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapDragFinished
    End Sub

    Public Sub MapExtentsChanged() Implements MapWindow.Interfaces.IPlugin.MapExtentsChanged
    End Sub

    Public Sub MapMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseDown
    End Sub

    Public Sub MapMouseMove(ByVal ScreenX As Integer, ByVal ScreenY As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseMove
    End Sub

    Public Sub MapMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseUp
    End Sub

    Public Sub Message(ByVal msg As String, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.Message
    End Sub

    Public ReadOnly Property Name() As String Implements MapWindow.Interfaces.IPlugin.Name
        Get
            Return "MWHYDROGEIOS"
        End Get
    End Property

    Public Sub ProjectLoading(ByVal ProjectFile As String, ByVal SettingsString As String) Implements MapWindow.Interfaces.IPlugin.ProjectLoading
    End Sub

    Public Sub ProjectSaving(ByVal ProjectFile As String, ByRef SettingsString As String) Implements MapWindow.Interfaces.IPlugin.ProjectSaving
        ' Writes the configuration only while the main form exists and is not disposed, and
        ' SettingsString is left unchanged.
        If start IsNot Nothing AndAlso Not start.IsDisposed Then
            start.write_cfg()
        End If
    End Sub

    Public ReadOnly Property SerialNumber() As String Implements MapWindow.Interfaces.IPlugin.SerialNumber
        Get
            Return ""
        End Get
    End Property

    Public Sub ShapesSelected(ByVal Handle As Integer, ByVal SelectInfo As MapWindow.Interfaces.SelectInfo) Implements MapWindow.Interfaces.IPlugin.ShapesSelected
    End Sub

    Public Sub Terminate() Implements MapWindow.Interfaces.IPlugin.Terminate
        ' Removes the root menu by the same name used in Initialize.
        g_MW1.Menus.Remove("MW Hydrogeios")
    End Sub

    Public ReadOnly Property Version() As String Implements MapWindow.Interfaces.IPlugin.Version
        Get
            Dim major, minor, buildno As String
            major = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart.ToString
            minor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart.ToString
            buildno = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart.ToString
            Return major & "." & minor & "." & buildno
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub
End Class
