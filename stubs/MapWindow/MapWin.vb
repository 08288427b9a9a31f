' Stand-in for the MapWindow GIS desktop, a Windows host program that is not rebuilt here. It does
' the host's part and no more: loads a plug-in, shows its menus and the loaded layers, saves the
' project through the plug-in, and ends the plug-in when the window closes.
' Start: mono MapWindow.exe <plug-in dll> [project file] [shapefiles...]
Imports MapWindow.Interfaces

Namespace MapWindow

    ''' <summary>
    ''' Takes the map control's place: it lists the loaded layers in map order.
    ''' </summary>
    Public Class MapView
        Inherits ListBox
        Friend ReadOnly Loaded As New List(Of Layer)

        Public Function LayerPosition(ByVal Handle As Integer) As Integer
            Return Loaded.FindIndex(Function(l) l.Handle = Handle)
        End Function
    End Class

    Public Class MapWin
        Inherits Form
        Implements IMapWin

        Private ReadOnly m_Bar As New MenuStrip
        Private ReadOnly m_View As New MapView With {.Dock = DockStyle.Fill}
        Private ReadOnly m_Menus As Menus
        Private ReadOnly m_Layers As Layers
        Private ReadOnly m_Project As New Project
        Private ReadOnly m_Plugins As New List(Of IPlugin)

        ''' <summary>
        ''' An empty ProjectFile is a project that was never saved.
        ''' </summary>
        Public Sub New(ByVal ProjectFile As String)
            Text = "MapWindow (stand-in host)"
            Size = New Drawing.Size(640, 420)
            m_Project.FileName = ProjectFile
            m_Menus = New Menus(m_Bar, AddressOf PluginItemClicked)
            m_Layers = New Layers(m_View)
            Dim fileMenu As New ToolStripMenuItem("File")
            fileMenu.DropDownItems.Add("Save project", Nothing, Sub() SaveProject())
            m_Bar.Items.Add(fileMenu)
            Controls.Add(m_View)
            Controls.Add(m_Bar)
            MainMenuStrip = m_Bar
        End Sub

        Public ReadOnly Property Menus As Menus Implements IMapWin.Menus
            Get
                Return m_Menus
            End Get
        End Property

        Public ReadOnly Property Layers As Layers Implements IMapWin.Layers
            Get
                Return m_Layers
            End Get
        End Property

        Public ReadOnly Property Project As Project Implements IMapWin.Project
            Get
                Return m_Project
            End Get
        End Property

        Public ReadOnly Property GetOCX As MapView Implements IMapWin.GetOCX
            Get
                Return m_View
            End Get
        End Property

        ''' <summary>
        ''' Creates the class of the assembly that implements IPlugin and initializes it.
        ''' </summary>
        Public Function LoadPlugin(ByVal AssemblyPath As String) As IPlugin
            Dim pluginType As Type = Reflection.Assembly.LoadFrom(AssemblyPath).GetTypes().First(
                Function(t) GetType(IPlugin).IsAssignableFrom(t) AndAlso t.IsClass AndAlso Not t.IsAbstract)
            Dim plugin As IPlugin = CType(Activator.CreateInstance(pluginType), IPlugin)
            plugin.Initialize(Me, Handle.ToInt32())
            m_Plugins.Add(plugin)
            Return plugin
        End Function

        Private Sub PluginItemClicked(ByVal ItemName As String)
            Dim handled As Boolean
            For Each plugin As IPlugin In m_Plugins
                plugin.ItemClicked(ItemName, handled)
                If handled Then Exit For
            Next
        End Sub

        Public Sub SaveProject()
            Dim settings As String = ""
            For Each plugin As IPlugin In m_Plugins
                plugin.ProjectSaving(m_Project.FileName, settings)
            Next
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            For Each plugin As IPlugin In m_Plugins
                plugin.Terminate()
            Next
            m_Plugins.Clear()
            MyBase.OnFormClosed(e)
        End Sub

        Public Shared Sub Main(ByVal args As String())
            If args.Length = 0 Then
                Console.Error.WriteLine("usage: MapWindow.exe <plug-in dll> [project file] [shapefiles...]")
                Environment.Exit(2)
            End If
            Application.EnableVisualStyles()
            Dim rest As List(Of String) = args.Skip(1).ToList()
            Dim projectFile As String = ""
            If rest.Count > 0 AndAlso Not rest(0).EndsWith(".shp", StringComparison.OrdinalIgnoreCase) Then
                projectFile = IO.Path.GetFullPath(rest(0))
                rest.RemoveAt(0)
            End If
            Dim host As New MapWin(projectFile)
            For Each shp As String In rest
                host.Layers.Add(IO.Path.GetFullPath(shp))
            Next
            host.LoadPlugin(IO.Path.GetFullPath(args(0)))
            Application.Run(host)
        End Sub
    End Class

End Namespace
