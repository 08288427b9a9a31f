' Helpers for a MapWindow plug-in: find layers by name, fill layer combo boxes, write or read
' numeric attribute columns in shapefiles and standalone dbf tables, back up or rename a
' shapefile's component files, and do small geometry sums. The routines that rewrite a shapefile
' first call UnloadLayer so the map no longer holds the layer, then work on the files, and re-add
' the layer only if it had been loaded. The full-rewrite routines also call BackupShapefile, which
' moves any existing .shp, .shx, .dbf and .prj files to .bak names before a new file is created.
' The combo helpers share the value lastDem, which decides the item that starts selected.
Option Strict Off
Option Explicit On

Imports MapWinGIS
Module Auxiliary

    ''' <summary>
    ''' Returns the file path of the layer whose display name matches strName, or an empty string.
    ''' An exact name match wins. Failing that, it offers each layer whose name occurs inside
    ''' strName and asks the user to confirm it. Layers are visited in map position order, so the
    ''' lowest position wins when several layers qualify.
    ''' </summary>
    Function getPathByName(ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByVal strName As String) As String

        ' Slot p holds the layer that the map control reports at position p, so the later loops
        ' walk layers in drawing order rather than handle order.
        Dim Layers(g_MapWin.Layers.NumLayers - 1) As MapWindow.Interfaces.Layer

        For i As Integer = 0 To g_MapWin.Layers.NumLayers - 1
            Dim lyr As MapWindow.Interfaces.Layer = g_MapWin.Layers.Item(g_MapWin.Layers.GetHandle(i))
            Layers(g_MapWin.GetOCX.LayerPosition(lyr.Handle)) = lyr
        Next

        For i As Integer = 0 To Layers.Length - 1
            Dim lyr As MapWindow.Interfaces.Layer = Layers(i)
            ' A slot stays Nothing if no layer reported that position, so empty slots are skipped.
            If Not lyr Is Nothing Then
                If lyr.Name = strName Then
                    Return lyr.FileName
                End If
            End If
        Next
        ' Fallback pass: strName.IndexOf(lyr.Name) matches when the layer name is a substring of
        ' the requested name. For example, a layer "roads" matches a request for "roads_clip".
        ' Answering No moves on to the next candidate, and any other answer accepts this one.
        For i As Integer = 0 To Layers.Length - 1
            Dim lyr As MapWindow.Interfaces.Layer = Layers(i)
            If Not lyr Is Nothing Then
                If strName.IndexOf(lyr.Name) <> -1 Then
                    If MsgBox("Closest layer found is:" & lyr.Name, vbYesNo, strName & ": Not exact match!") <> vbNo Then Return lyr.FileName
                End If
            End If
        Next
        ' Reached when there is no exact match and the user declines every partial one; callers
        ' must handle the empty path.
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the combo with IniStrng as item 0, followed by the names of the layers of the
    ''' requested type in map position order. It then lets loadCombosToLast pick the starting
    ''' selection.
    ''' </summary>
    Sub fillCombos(ByRef cmbx As ComboBox, ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByVal layertype As MapWindow.Interfaces.eLayerType, ByRef IniStrng As String)
        Dim lyr As MapWindow.Interfaces.Layer
        cmbx.Items.Clear()
        ' Keeping IniStrng at index 0 gives loadCombosToLast a fallback item that always exists,
        ' even when no layer matches or the map is empty.
        cmbx.Items.Add(IniStrng)
        If g_MapWin.Layers.NumLayers > 0 Then
            Dim Layers(g_MapWin.Layers.NumLayers - 1) As MapWindow.Interfaces.Layer

            For i As Integer = 0 To g_MapWin.Layers.NumLayers - 1
                lyr = g_MapWin.Layers.Item(g_MapWin.Layers.GetHandle(i))
                Layers(g_MapWin.GetOCX.LayerPosition(lyr.Handle)) = lyr
            Next

            For i As Integer = 0 To Layers.Length - 1
                lyr = Layers(i)
                If (lyr.LayerType = layertype) Then
                    cmbx.Items.Add(lyr.Name())
                End If
            Next
        End If
        loadCombosToLast(cmbx)
    End Sub
    Sub fillCombos_pol(ByRef cmbx As ComboBox, ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByRef IniStrng As String)
        fillCombos(cmbx, g_MapWin, MapWindow.Interfaces.eLayerType.PolygonShapefile, IniStrng)
    End Sub

    Sub fillCombos_lin(ByRef cmbx As ComboBox, ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByRef IniStrng As String)
        fillCombos(cmbx, g_MapWin, MapWindow.Interfaces.eLayerType.LineShapefile, IniStrng)
    End Sub

    Sub fillCombos_pnt(ByRef cmbx As ComboBox, ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByRef IniStrng As String)
        fillCombos(cmbx, g_MapWin, MapWindow.Interfaces.eLayerType.PointShapefile, IniStrng)
    End Sub

    ''' <summary>
    ''' Selects the item whose text equals lastDem when lastDem is set and present in the list.
    ''' Otherwise it selects index 0, the initial string that fillCombos put there.
    ''' </summary>
    Private Sub loadCombosToLast(ByRef cmbx As ComboBox)
        If lastDem <> "" Then
            cmbx.SelectedIndex = cmbx.Items.IndexOf(lastDem)
            If cmbx.SelectedIndex = -1 Then cmbx.SelectedIndex = 0
        Else
            cmbx.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Replaces the shapefile at SFfileName with the given shapes plus one double attribute named
    ''' FieldName. It unloads any matching map layer, backs up the old files to .bak, creates the
    ''' new file, inserts each shape with its value, and saves. On any library error it shows the
    ''' error text and returns at once; on that path OutSF is not closed and the unloaded layer is
    ''' not re-added.
    ''' </summary>
    Sub WriteToSF(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByVal SFfileName As String, ByVal SFtype As ShpfileType, ByRef Shapes() As Shape, _
                  ByRef FieldName As String, ByRef Values() As Double)

        Dim Idx As Long
        Dim OutSF As Shapefile = New Shapefile
        Dim NewField As Field = New Field
        Dim pfield As Long
        Dim basefic As String = System.IO.Path.GetFileNameWithoutExtension(SFfileName)

        ' Directory plus base name without extension. For example, "C:\data\roads.shp" gives
        ' "C:\data\roads", to which the routine appends ".shp" for CreateNew.
        Dim SFDirBase As String = System.IO.Path.GetDirectoryName(SFfileName) & "\" & basefic
        Dim ShapeIdx As Long

        ' Removing the layer first keeps the map from holding the files that BackupShapefile
        ' renames. The returned flag decides whether the layer is reloaded at the end.
        Dim WasLoaded As Boolean = UnloadLayer(MapWinInt, basefic)

        ' BackupShapefile expects the directory plus base name with no extension, which is why
        ' SFDirBase is built from GetDirectoryName and the base name.
        BackupShapefile(SFDirBase)

        If Not OutSF.CreateNew(SFDirBase & ".shp", SFtype) Then
            MsgBox("Error creating new shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        If Not OutSF.StartEditingShapes(True) Then
            MsgBox("Error start-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        NewField.Width = 20
        NewField.Name = FieldName
        NewField.Type = FieldType.DOUBLE_FIELD
        pfield = 1
        If Not OutSF.EditInsertField(NewField, pfield) Then
            MsgBox("Error adding lst field:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        ' Values is indexed with the same Idx as Shapes, so it needs at least as many elements as
        ' Shapes; each shape is inserted at index Idx and its value written to that row.
        For Idx = 0 To UBound(Shapes)

            ShapeIdx = Idx
            OutSF.EditInsertShape(Shapes(Idx), ShapeIdx)

            If Not OutSF.EditCellValue(0, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutSF.StopEditingShapes(True, True) Then
            MsgBox("Error stop-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        OutSF.Close()
        ' Reloads from the full original path, but only if UnloadLayer had found and removed a
        ' layer.
        If WasLoaded Then MapWinInt.Layers.Add(SFfileName)
    End Sub

    ''' <summary>
    ''' Same flow as WriteToSF, but it builds a single-vertex point shape for each entry of Points
    ''' and always creates a point shapefile. Points and Values are paired by index.
    ''' </summary>
    Sub WriteToSF_Pt(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByVal SFfileName As String, ByRef Points() As Point, _
    ByRef FieldName As String, ByRef Values() As Double)

        Dim Idx As Long
        Dim OutSF As Shapefile = New Shapefile
        Dim NewField As Field = New Field
        Dim pfield As Long
        Dim Shape As Shape
        Dim basefic As String = System.IO.Path.GetFileNameWithoutExtension(SFfileName)

        Dim SFDirBase As String = System.IO.Path.GetDirectoryName(SFfileName) & "\" & basefic
        Dim ShapeIdx As Long

        Dim WasLoaded As Boolean = UnloadLayer(MapWinInt, basefic)

        BackupShapefile(SFDirBase)

        If Not OutSF.CreateNew(SFDirBase & ".shp", MapWinGIS.ShpfileType.SHP_POINT) Then
            MsgBox("Error creating new shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        If Not OutSF.StartEditingShapes(True) Then
            MsgBox("Error start-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        NewField.Width = 20
        NewField.Name = FieldName
        NewField.Type = FieldType.DOUBLE_FIELD
        pfield = 1
        If Not OutSF.EditInsertField(NewField, pfield) Then
            MsgBox("Error adding lst field:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        For Idx = 0 To UBound(Points)

            ShapeIdx = Idx
            ' A new Shape object is created for every point, so each inserted shape is its own
            ' object.
            Shape = New Shape
            Shape.Create(ShpfileType.SHP_POINT)
            Shape.InsertPoint(Points(Idx), 0)
            OutSF.EditInsertShape(Shape, ShapeIdx)

            If Not OutSF.EditCellValue(0, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutSF.StopEditingShapes(True, True) Then
            MsgBox("Error stop-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        OutSF.Close()
        If WasLoaded Then MapWinInt.Layers.Add(SFfileName)
    End Sub


    ''' <summary>
    ''' Writes Values into a double column of a standalone dbf table, creating the table if the file
    ''' does not exist. If the column already exists its cells are overwritten; otherwise a 20-wide
    ''' double field is appended after the last field. Rows are updated in place and extended as
    ''' needed.
    ''' </summary>
    Sub AddFieldDbf(ByRef DBFname As String, ByRef FieldName As String, ByRef Values() As Double)

        Dim Opened As Boolean
        Dim Idx As Long
        Dim OutTable As Table = New Table
        Dim NewField As Field = New Field
        Dim CurField As Long
        Dim Found As Boolean
        Dim UB As Long

        If My.Computer.FileSystem.FileExists(DBFname) Then
            OutTable.Open(DBFname)
            Opened = True
        Else
            OutTable.CreateNew(DBFname)
        End If

        If Not OutTable.StartEditingTable() Then
            MsgBox("Error start-editing shapefile:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
            Exit Sub
        End If

        ' The loop does not stop at the first hit, so if several fields match case-insensitively,
        ' the last one is used.
        For Idx = 0 To OutTable.NumFields - 1
            If String.Compare(OutTable.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        If Not Found Then
            NewField.Width = 20
            NewField.Name = FieldName
            NewField.Type = FieldType.DOUBLE_FIELD
            CurField = OutTable.NumFields
            If Not OutTable.EditInsertField(NewField, CurField) Then
                MsgBox("Error adding field:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
                Exit Sub
            End If
        End If

        UB = UBound(Values)

        For Idx = 0 To UB

            ' A new table gets a row for every value. An opened table only gets rows beyond its
            ' current count. For example, with 3 existing rows and 5 values, rows 0 to 2 are
            ' overwritten and rows 3 and 4 are inserted.
            If Not Opened Or Idx > OutTable.NumRows - 1 Then
                OutTable.EditInsertRow(Idx)
            End If

            If Not OutTable.EditCellValue(CurField, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutTable.StopEditingTable() Then
            MsgBox("Error stop-editing shapefile:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
            Exit Sub
        End If

        ' A table read from disk is closed after editing stops, while a table built with CreateNew
        ' is written out with SaveAs to DBFname.
        If Opened Then
            OutTable.Close()
        Else
            OutTable.SaveAs(DBFname)
        End If

    End Sub

    ''' <summary>
    ''' Integer counterpart of AddFieldDbf. It uses the same open-or-create, find-or-append and
    ''' row-extension rules, but appends an INTEGER_FIELD when the column is missing.
    ''' </summary>
    Sub AddFieldDbf_Int(ByRef DBFname As String, ByRef FieldName As String, ByRef Values() As Long)

        Dim Opened As Boolean
        Dim Idx As Long
        Dim OutTable As Table = New Table
        Dim NewField As Field = New Field
        Dim CurField As Long
        Dim Found As Boolean
        Dim UB As Long

        If My.Computer.FileSystem.FileExists(DBFname) Then
            OutTable.Open(DBFname)
            Opened = True
        Else
            OutTable.CreateNew(DBFname)
        End If

        If Not OutTable.StartEditingTable() Then
            MsgBox("Error start-editing shapefile:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
            Exit Sub
        End If

        For Idx = 0 To OutTable.NumFields - 1
            If String.Compare(OutTable.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        If Not Found Then
            NewField.Width = 20
            NewField.Name = FieldName
            NewField.Type = FieldType.INTEGER_FIELD
            CurField = OutTable.NumFields
            If Not OutTable.EditInsertField(NewField, CurField) Then
                MsgBox("Error adding field:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
                Exit Sub
            End If
        End If

        UB = UBound(Values)

        For Idx = 0 To UB

            If Not Opened Or Idx > OutTable.NumRows - 1 Then
                OutTable.EditInsertRow(Idx)
            End If

            If Not OutTable.EditCellValue(CurField, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutTable.StopEditingTable() Then
            MsgBox("Error stop-editing shapefile:" & OutTable.ErrorMsg(OutTable.LastErrorCode))
            Exit Sub
        End If

        If Opened Then
            OutTable.Close()
        Else
            OutTable.SaveAs(DBFname)
        End If

    End Sub

    ''' <summary>
    ''' Ensures the shapefile has a 100-wide string field named FieldNam, appended after the last
    ''' field, and writes an empty string into it for every shape. If a field with that name already
    ''' exists (compared case-insensitively), nothing is edited; the file is closed and the layer
    ''' reloaded.
    ''' </summary>
    Sub AddDescr(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByRef SFname As String, ByRef FieldNam As String)

        Dim Idx As Long
        Dim OutSF As Shapefile = New Shapefile
        Dim NewField As Field = New Field
        Dim pfield As Long
        Dim basefic As String = System.IO.Path.GetFileNameWithoutExtension(SFname)

        Dim WasLoaded As Boolean = UnloadLayer(MapWinInt, basefic)

        OutSF.Open(SFname)

        ' Early exit path: it still re-adds the layer that UnloadLayer removed, so the map looks
        ' the same as before the call.
        For Idx = 0 To OutSF.NumFields - 1
            If String.Compare(OutSF.Field(Idx).Name, FieldNam, True) = 0 Then
                OutSF.Close()
                If WasLoaded Then MapWinInt.Layers.Add(SFname)
                Exit Sub
            End If
        Next Idx

        If Not OutSF.StartEditingShapes(True) Then
            MsgBox("Error start-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        NewField.Width = 100
        NewField.Name = FieldNam
        NewField.Type = FieldType.STRING_FIELD
        pfield = OutSF.NumFields
        If Not OutSF.EditInsertField(NewField, pfield) Then
            MsgBox("Error adding field:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        ' Table editing is started as well before the cell loop writes into the new column.
        ' StopEditingShapes(True, True) then saves both.
        OutSF.StartEditingTable()

        For Idx = 0 To OutSF.NumShapes - 1

            If Not OutSF.EditCellValue(pfield, Idx, "") Then
                MsgBox("Error adding shapes:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutSF.StopEditingShapes(True, True) Then
            MsgBox("Error stop-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        OutSF.Close()
        If WasLoaded Then MapWinInt.Layers.Add(SFname)
    End Sub

    ''' <summary>
    ''' Writes Values into a double column of an existing shapefile's attribute table, reusing a
    ''' case-insensitive match or appending a 20-wide field. Only the table is edited, so shapes and
    ''' row count stay the same.
    ''' </summary>
    Sub AddField(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByRef SFname As String, ByRef FieldName As String, ByRef Values() As Double)

        Dim Idx As Long
        Dim OutSF As Shapefile = New Shapefile
        Dim NewField As Field = New Field
        Dim CurField As Long
        Dim Found As Boolean
        Dim basefic As String = System.IO.Path.GetFileNameWithoutExtension(SFname)
        Dim WasLoaded As Boolean = UnloadLayer(MapWinInt, basefic)

        OutSF.Open(SFname)

        If Not OutSF.StartEditingTable() Then
            MsgBox("Error start-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        For Idx = 0 To OutSF.NumFields - 1
            If String.Compare(OutSF.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        If Not Found Then
            NewField.Width = 20
            NewField.Name = FieldName
            NewField.Type = FieldType.DOUBLE_FIELD
            CurField = OutSF.NumFields
            If Not OutSF.EditInsertField(NewField, CurField) Then
                MsgBox("Error adding field:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        End If

        ' No rows are inserted here; Values(Idx) goes to the row of shape Idx, so Values is
        ' expected to have no more entries than the file has shapes.
        For Idx = 0 To UBound(Values)

            If Not OutSF.EditCellValue(CurField, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutSF.StopEditingTable() Then
            MsgBox("Error stop-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        OutSF.Close()
        If WasLoaded Then MapWinInt.Layers.Add(SFname)
    End Sub

    ''' <summary>
    ''' Fills Values with one entry per shape from the named column, matched case-insensitively; if
    ''' several fields match, the last one is used. Any previous contents of Values are discarded.
    ''' </summary>
    Sub ReadField(ByRef SFname As String, ByRef FieldName As String, ByRef Values() As Double, ByVal defaultval As Double)

        Dim Idx As Long
        Dim InpSF As Shapefile = New Shapefile
        Dim CurField As Long
        Dim Found As Boolean

        InpSF.Open(SFname)

        For Idx = 0 To InpSF.NumFields - 1
            If String.Compare(InpSF.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        ' Sized before the field check. If the field is missing, every entry stays 0 rather than
        ' defaultval; for example, 4 shapes and no such field gives {0, 0, 0, 0}. With no shapes
        ' the array is empty.
        ReDim Values(InpSF.NumShapes - 1)

        If Found Then
            For Idx = 0 To InpSF.NumShapes - 1
                Try
                    ' With Option Strict Off the cell object is converted to Double at run time. A
                    ' cell that cannot convert raises InvalidCastException, and that row gets
                    ' defaultval.
                    Values(Idx) = InpSF.CellValue(CurField, Idx)
                Catch ex As InvalidCastException
                    Values(Idx) = defaultval
                End Try
            Next Idx
        End If

        InpSF.Close()
    End Sub

    ''' <summary>
    ''' Integer counterpart of AddField: it finds or appends an INTEGER_FIELD and writes Values by
    ''' shape index, without adding rows.
    ''' </summary>
    Sub AddField_Int(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByRef SFname As String, ByRef FieldName As String, ByRef Values() As Long)

        Dim Idx As Long
        Dim OutSF As Shapefile = New Shapefile
        Dim NewField As Field = New Field
        Dim CurField As Long
        Dim Found As Boolean
        Dim basefic As String = System.IO.Path.GetFileNameWithoutExtension(SFname)
        Dim WasLoaded As Boolean = UnloadLayer(MapWinInt, basefic)

        OutSF.Open(SFname)

        If Not OutSF.StartEditingTable() Then
            MsgBox("Error start-editing shapefile:" & OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        For Idx = 0 To OutSF.NumFields - 1
            If String.Compare(OutSF.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        If Not Found Then
            NewField.Width = 20
            NewField.Name = FieldName
            NewField.Type = FieldType.INTEGER_FIELD
            CurField = OutSF.NumFields
            If Not OutSF.EditInsertField(NewField, CurField) Then
                ' In this routine's message boxes the library error text is passed as the box
                ' title, and the fixed text is the message.
                MsgBox("Error adding field:", MsgBoxStyle.Critical, OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        End If

        For Idx = 0 To UBound(Values)

            If Not OutSF.EditCellValue(CurField, Idx, Values(Idx)) Then
                MsgBox("Error adding shapes:", MsgBoxStyle.Critical, OutSF.ErrorMsg(OutSF.LastErrorCode))
                Exit Sub
            End If
        Next

        If Not OutSF.StopEditingTable() Then
            MsgBox("Error stop-editing shapefile:", MsgBoxStyle.Critical, OutSF.ErrorMsg(OutSF.LastErrorCode))
            Exit Sub
        End If

        OutSF.Close()
        If WasLoaded Then MapWinInt.Layers.Add(SFname)
    End Sub

    ''' <summary>
    ''' Long counterpart of ReadField. The array has one entry per shape, stays 0 when the column is
    ''' missing, and uses defaultval for cells that fail conversion.
    ''' </summary>
    Sub ReadField_Int(ByRef SFname As String, ByRef FieldName As String, ByRef Values() As Long, ByVal defaultval As Long)

        Dim Idx As Long
        Dim InpSF As Shapefile = New Shapefile
        Dim CurField As Long
        Dim Found As Boolean

        InpSF.Open(SFname)

        For Idx = 0 To InpSF.NumFields - 1
            If String.Compare(InpSF.Field(Idx).Name, FieldName, True) = 0 Then
                CurField = Idx
                Found = True
            End If
        Next Idx

        ReDim Values(InpSF.NumShapes - 1)

        If Found Then
            For Idx = 0 To InpSF.NumShapes - 1
                Try
                    Values(Idx) = InpSF.CellValue(CurField, Idx)
                Catch ex As InvalidCastException
                    Values(Idx) = defaultval
                End Try
            Next Idx
        End If

        InpSF.Close()
    End Sub

    ''' <summary>
    ''' Adds SFname to the map unless a layer already has a display name equal to the file's base
    ''' name. The comparison is exact and case-sensitive. Any exception is reported in a message box
    ''' titled with the path instead of being thrown.
    ''' </summary>
    Sub LoadIfNotThere(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByVal SFname As String)

        Dim Idx As Long
        Dim Notfound As Boolean
        Dim tmp As String
        Try
            tmp = System.IO.Path.GetFileNameWithoutExtension(SFname)
            Notfound = True
            For Idx = 0 To MapWinInt.Layers.NumLayers - 1
                If MapWinInt.Layers.Item(MapWinInt.Layers.GetHandle(Idx)).Name = tmp Then
                    Notfound = False
                    Exit For
                End If
            Next Idx

            If Notfound Then MapWinInt.Layers.Add(SFname)
        Catch ex As Exception
            MsgBox(vbCrLf & ex.Message, , "Load if not there " & SFname)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the shape objects returned by SF.Shape into a new array in index order. A file with
    ''' no shapes yields an empty array.
    ''' </summary>
    Sub ExtractShapes(ByRef SF As Shapefile, ByRef Shapes() As Shape)

        Dim Idx As Long

        ReDim Shapes(SF.NumShapes - 1)
        For Idx = 0 To SF.NumShapes - 1
            Shapes(Idx) = SF.Shape(Idx)
        Next

    End Sub

    ''' <summary>
    ''' Builds one Long per shape: the row index when column is -1 (for example {0, 1, 2} for three
    ''' shapes), or else the cell in that column, with 0 for cells that fail conversion.
    ''' </summary>
    Sub ExtractIds(ByRef SF As Shapefile, ByRef Ids() As Long, Optional column As Long = -1)

        Dim Idx As Long

        ' With no shapes the caller's array is left exactly as it was passed in, not emptied.
        If SF.NumShapes() < 1 Then
            Exit Sub
        Else
            ReDim Ids(SF.NumShapes - 1)
            For Idx = 0 To SF.NumShapes - 1

                If column > -1 Then
                    Try
                        Ids(Idx) = SF.CellValue(column, Idx)
                    Catch ex As InvalidCastException
                        Ids(Idx) = 0
                    End Try
                Else
                    Ids(Idx) = Idx
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Like ExtractIds, but the column is located by name with FindColumn (ignoring case). If the
    ''' name is not found, it returns before touching Ids.
    ''' </summary>
    Sub ExtractIds_Txt(ByRef SF As Shapefile, ByRef Ids() As Long, ByRef ColName As String)

        Dim Idx As Long
        Dim column As Long

        If SF.NumShapes() < 1 Then
            Exit Sub
        Else

            column = FindColumn(SF, ColName, True)
            If column = -1 Then Exit Sub

            ReDim Ids(SF.NumShapes - 1)
            For Idx = 0 To SF.NumShapes - 1

                If column > -1 Then
                    Try
                        Ids(Idx) = SF.CellValue(column, Idx)
                    Catch ex As InvalidCastException
                        Ids(Idx) = 0
                    End Try
                Else
                    Ids(Idx) = Idx
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Length of a polyline, measured as the sum of straight distances between consecutive vertices
    ''' in index order. For example, (0,0), (3,4), (3,10) gives 5 + 6 = 11.
    ''' </summary>
    Function SegLength(ByVal LnSeg As Shape) As Double

        ' Any other shape type leaves the function before the loop, so the result is the default
        ' 0.
        If LnSeg.ShapeType <> ShpfileType.SHP_POLYLINE Then Exit Function

        Dim Idx As Long
        Dim Retour As Double

        For Idx = 0 To LnSeg.numPoints - 2
            Retour = Retour + System.Math.Sqrt((LnSeg.Point(Idx).x _
                  - LnSeg.Point(Idx + 1).x) ^ 2 _
                  + (LnSeg.Point(Idx).y _
                  - LnSeg.Point(Idx + 1).y) ^ 2)
        Next
        SegLength = Retour

    End Function

    ''' <summary>
    ''' Removes one layer from the map and reports whether it did. It tries an exact name match
    ''' first, then the first layer whose name contains SFbaseName. For example, "roads" would
    ''' remove a layer named "roads_2000" if no layer is named exactly "roads".
    ''' </summary>
    Function UnloadLayer(ByRef MapWinInt As MapWindow.Interfaces.IMapWin, ByRef SFbaseName As String) As Boolean

        Dim lyr As MapWindow.Interfaces.Layer
        Dim idx As Long
        Dim Found As Boolean

        Found = False

        For idx = 0 To MapWinInt.Layers.NumLayers - 1
            lyr = MapWinInt.Layers.Item(MapWinInt.Layers.GetHandle(idx))
            If lyr.Name = SFbaseName Then
                ' Stopping right after Remove avoids walking indices that shifted when the layer
                ' was taken out.
                MapWinInt.Layers.Remove(MapWinInt.Layers.GetHandle(idx))
                Found = True
                Exit For
            End If
        Next

        If Not Found Then
            For idx = 0 To MapWinInt.Layers.NumLayers - 1
                lyr = MapWinInt.Layers.Item(MapWinInt.Layers.GetHandle(idx))
                If lyr.Name.IndexOf(SFbaseName) <> -1 Then
                    MapWinInt.Layers.Remove(MapWinInt.Layers.GetHandle(idx))
                    Found = True
                    Exit For
                End If
            Next
        End If
        UnloadLayer = Found

    End Function

    ''' <summary>
    ''' True when a lies strictly within b plus or minus 10^-precision. With precision 3 the
    ''' tolerance is 0.001, so 1.0005 equals 1 but 1.002 does not.
    ''' </summary>
    Function AreEqual(ByVal a As Double, ByVal b As Double, ByVal precision As Long) As Boolean
        Dim vraipetit As Double = 1 / 10 ^ precision
        If a < b + vraipetit And a > b - vraipetit Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Arithmetic mean of the vertices, not the area centroid. For example, (0,0), (2,0), (2,2)
    ''' gives (4/3, 2/3).
    ''' </summary>
    Function GetGravCenter(ByRef Points() As Point) As Point

        Dim Idx As Long
        Dim XC As Double
        Dim YC As Double
        Dim RetPt As Point = New Point

        For Idx = 0 To UBound(Points)
            XC = XC + Points(Idx).x
            YC = YC + Points(Idx).y
        Next
        ' An empty array skips the loop and divides 0 by 0, so both coordinates come out NaN.
        RetPt.x = XC / Points.Length
        RetPt.y = YC / Points.Length
        GetGravCenter = RetPt

    End Function

    ''' <summary>
    ''' Moves DbfDirBase.dbf to DbfDirBase.dbf.bak in the same folder, first deleting any older
    ''' .bak. The path is given without extension, and the file-name part is found the same way as
    ''' in BackupShapefile.
    ''' </summary>
    Sub BackupDbf(ByRef DbfDirBase As String)
        Dim fic As String
        Dim inverse As String = ReverseString(DbfDirBase)
        Dim idx As Integer = InStr(inverse, "\")
        fic = Right(DbfDirBase, idx - 1)

        Try
            If My.Computer.FileSystem.FileExists(DbfDirBase & ".dbf" & ".bak") Then
                My.Computer.FileSystem.DeleteFile(DbfDirBase & ".dbf" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(DbfDirBase & ".dbf") Then
                My.Computer.FileSystem.RenameFile(DbfDirBase & ".dbf", fic & ".dbf" & ".bak")
            End If
        Catch ex As Exception
            MsgBox(vbCrLf & ex.Message, MsgBoxStyle.Critical, "Backup " & fic)
        End Try
    End Sub

    ''' <summary>
    ''' For each of .shx, .shp, .dbf and .prj, it deletes any old .bak and renames the current file
    ''' to name.ext.bak. Missing files are skipped. Any exception is shown in a message box rather
    ''' than thrown, and the components after the failing one are left as they are.
    ''' </summary>
    Sub BackupShapefile(ByRef SFDirBase As String)
        Dim idx As Integer
        Dim inverse As String = ReverseString(SFDirBase)
        Dim fic As String

        ' The first backslash in the reversed string marks the last one in the path. For example,
        ' "C:\data\roads" reversed is "sdaor\atad\:C", idx is 6, and Right takes 5 characters,
        ' giving "roads". The path must contain a backslash: with none, idx is 0 and Right
        ' receives -1.
        idx = InStr(inverse, "\")
        fic = Right(SFDirBase, idx - 1)

        Try
            If My.Computer.FileSystem.FileExists(SFDirBase & ".shx" & ".bak") Then
                My.Computer.FileSystem.DeleteFile(SFDirBase & ".shx" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".shx") Then
                ' RenameFile takes only a new file name, so the .bak file stays in the same folder
                ' as the original.
                My.Computer.FileSystem.RenameFile(SFDirBase & ".shx", fic & ".shx" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".shp" & ".bak") Then
                My.Computer.FileSystem.DeleteFile(SFDirBase & ".shp" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".shp") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".shp", fic & ".shp" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".dbf" & ".bak") Then
                My.Computer.FileSystem.DeleteFile(SFDirBase & ".dbf" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".dbf") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".dbf", fic & ".dbf" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".prj" & ".bak") Then
                My.Computer.FileSystem.DeleteFile(SFDirBase & ".prj" & ".bak")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".prj") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".prj", fic & ".prj" & ".bak")
            End If
        Catch ex As Exception
            MsgBox(vbCrLf & ex.Message, MsgBoxStyle.Critical, "Backup " & fic)
        End Try
    End Sub
    ''' <summary>
    ''' Renames the four component files from SFDirBase to NewBaseName in the same folder. SFDirBase
    ''' has no extension, and NewBaseName is a bare name.
    ''' </summary>
    Sub RenameShapefile(ByRef SFDirBase As String, ByRef NewBaseName As String)
        Dim path As String = System.IO.Path.GetDirectoryName(SFDirBase) & "\" & NewBaseName
        ' Existing files already using the target name are moved to .bak first, so the renames do
        ' not collide with them.
        BackupShapefile(path)
        Try

            If My.Computer.FileSystem.FileExists(SFDirBase & ".shx") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".shx", NewBaseName & ".shx")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".shp") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".shp", NewBaseName & ".shp")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".dbf") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".dbf", NewBaseName & ".dbf")
            End If

            If My.Computer.FileSystem.FileExists(SFDirBase & ".prj") Then
                My.Computer.FileSystem.RenameFile(SFDirBase & ".prj", NewBaseName & ".prj")
            End If
        Catch ex As Exception
            MsgBox(vbCrLf & ex.Message, MsgBoxStyle.Critical, "Rename to " & NewBaseName)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the reversed string one character at a time from the end. For example, "abc" becomes
    ''' "cba", and an empty input returns an empty string. The function's own name serves as the
    ''' per-character temporary until the final assignment.
    ''' </summary>
    Function ReverseString(ByVal InputString As String) As String
        Dim TempString As String = ""
        For i As Long = Len(InputString) To 1 Step -1
            ReverseString = Mid(InputString, i, 1)
            TempString = TempString & ReverseString
        Next
        ReverseString = TempString

    End Function

    ''' <summary>
    ''' Warns once for each map layer whose folder, plus a trailing backslash, is not exactly
    ''' ProjectPath as a case-sensitive string. So "C:\proj\a.shp" passes for "C:\proj\" but is
    ''' flagged for "C:\proj" or "c:\proj\".
    ''' </summary>
    Sub AreAllInsidePath(ByRef g_MapWin As MapWindow.Interfaces.IMapWin, ByRef ProjectPath As String)
        Dim path As String
        For i As Long = 0 To g_MapWin.Layers.NumLayers - 1
            Dim lyr As MapWindow.Interfaces.Layer = g_MapWin.Layers.Item(g_MapWin.Layers.GetHandle(i))
            path = System.IO.Path.GetDirectoryName(lyr.FileName) & "\"
            If path <> ProjectPath Then MsgBox(lyr.Name & " not inside project path!", MsgBoxStyle.Exclamation, "Warning!")
        Next
    End Sub


    ''' <summary>
    ''' Returns the index of the first field whose name matches, or -1. Unlike the inline search
    ''' loops above, which keep the last match, this one stops at the first.
    ''' </summary>
    Function FindColumn(ByRef SF As Shapefile, ByRef FieldName As String, ByVal ignorecase As Boolean) As Long
        Dim Column As Long = -1
        For Idx As Long = 0 To SF.NumFields - 1
            If String.Compare(SF.Field(Idx).Name, FieldName, ignorecase) = 0 Then
                Column = Idx
                Exit For
            End If
        Next Idx
        FindColumn = Column
    End Function

End Module
