''' <summary>
''' Loading the plug-in, the geographic operations window, About and project saving.
''' </summary>
Public Class PluginTests

    <Fact>
    Public Sub LoadAddsTheMenuAndTerminateRemovesIt()
        Using project As New TestProject
            ' The host's main menu must hold the plug-in's entry with exactly these three items,
            ' in this order.
            Dim menu As ToolStripMenuItem = project.FindMenu(project.Host.MainMenuStrip.Items, "MW Hydrogeios")
            Assert.Equal({"Geographic operations", "Voronoi", "About"}, menu.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray())
            Dim plugin As New mwHYDROGEIOSInterface
            Assert.Equal("MWHYDROGEIOS", plugin.Name)
            Assert.Equal("MapWindow Hydrogeios Interface", plugin.Description)
            ' The version must be three dot-separated numbers.
            Assert.Matches("^\d+\.\d+\.\d+$", plugin.Version)
            Assert.StartsWith("MapWindow HYDROGEIOS Interface Team", plugin.Author)
            Assert.NotEmpty(plugin.BuildDate)
            ' Closing the host unloads the plug-in, which must take its menu with it.
            project.Host.Close()
            Assert.Null(project.FindMenu(project.Host.MainMenuStrip.Items, "MW Hydrogeios"))
        End Using
    End Sub

    <Fact>
    Public Sub GeographicOperationsOpensOneWindowOnTheProjectWithOnlyTheCheckEnabled()
        Using project As New TestProject
            project.AddBasin()
            project.ClickMenu("Geographic operations")
            Dim first As HYDROGEIOSInterface = start
            Assert.True(first.Visible)
            ' The label shows the project folder with a trailing backslash.
            Assert.Equal("Project path: " & project.Folder & "\", first.Label3.Text)
            Assert.True(first.btnCheckGeo.Enabled)
            Assert.False(first.btnJunctions.Enabled Or first.btnAqueducts.Enabled Or first.btnNetwork.Enabled Or
                         first.btnIrrigation.Enabled Or first.btnHRU.Enabled Or first.btnGroundwater.Enabled)
            Assert.Empty(project.Shown)
            ' A second click while the window is open reuses it; only after it is closed does the
            ' next click make a new one.
            project.ClickMenu("Geographic operations")
            Assert.Same(first, start)
            first.Close()
            project.ClickMenu("Geographic operations")
            Assert.NotSame(first, start)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnsavedProjectIsRefused()
        Using project As New TestProject(Saved:=False)
            ' Clearing start means the Null assertion below proves no window was made here rather
            ' than one left by an earlier test.
            start = Nothing
            project.ClickMenu("Geographic operations")
            project.ClickMenu("Voronoi")
            ' Each menu item refuses once, in click order.
            Assert.Equal({"Please create a new project or open an existing.", "Please create a new project or open an existing."}, project.Shown)
            Assert.Null(start)
            Assert.False(Application.OpenForms.OfType(Of frmVoronoi)().Any())
        End Using
    End Sub

    <Fact>
    Public Sub LayersOutsideTheProjectFolderAreWarnedAbout()
        ' The plug-in serves the host that loaded it last.
        Using other As New TestProject, project As New TestProject
            ' The layer's file lies in the other project's folder, and the warning names the
            ' layer.
            other.AddLayer("Outside", ShpfileType.SHP_POINT, "id:I", {TestProject.Pt(1, 1)})
            project.Host.Layers.Add(other.Path("Outside.shp"))
            project.ClickMenu("Geographic operations")
            Assert.Equal({"Outside not inside project path!"}, project.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsThePluginAndOpensAgainOnceClosed()
        Using project As New TestProject
            project.ClickMenu("About")
            ' Single also asserts that exactly one About window is open.
            Dim about As frmAbout = Application.OpenForms.OfType(Of frmAbout)().Single()
            Assert.Contains("MapWindow Hydrogeios Interface", about.lblAbout.Text)
            Assert.Contains("Version " & New mwHYDROGEIOSInterface().Version, about.lblAbout.Text)
            project.ClickMenu("About")
            Assert.Same(about, Application.OpenForms.OfType(Of frmAbout)().Single())
            about.Close()
            project.ClickMenu("About")
            Assert.NotSame(about, Application.OpenForms.OfType(Of frmAbout)().Single())
        End Using
    End Sub

    <Fact>
    Public Sub SavingTheProjectKeepsTheAqueductLayerForTheNextWindow()
        Using project As New TestProject
            project.AddLayer("Canal", ShpfileType.SHP_POLYLINE, "id:I", {TestProject.Line(0, 0, 1, 1)})
            project.AddLayer("Ditch", ShpfileType.SHP_POLYLINE, "id:I", {TestProject.Line(0, 0, 1, 1)})
            project.ClickMenu("Geographic operations")
            ' The third entry, which the file written on save below shows to be Ditch.
            start.CmbAqueduct.SelectedIndex = 2
            project.Host.SaveProject()
            ' Saving writes only the selected layer's name to the configuration file.
            Assert.Equal("Ditch", IO.File.ReadAllText(project.Path("HYDROGEIOS.cfg")))
            start.Close()
            lastDem = ""
            ' The new window restores the selection from the saved file, not from the closed
            ' window.
            project.ClickMenu("Geographic operations")
            Assert.Equal("Ditch", start.CmbAqueduct.Text)
        End Using
    End Sub
End Class
