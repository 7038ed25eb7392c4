''' <summary>
''' Loads autonumber binders and formats from the AUTONUMBER tables into objects for a tree view,
''' writes formats back, and builds the sample part numbers, folders and file names shown for a
''' format. LoadTopLevelObjects calls LoadTopBinders and then LoadTopFormats, and both of those call
''' LoadBinder and LoadFormat for each row. A full LoadFormat also refreshes the linked categories
''' and the configuration preview. The document helpers re-read the document's state from the
''' database, temporarily set options through MyMwPdmApi around each command-shell call, and re-read
''' the state afterwards. Revision comparison and validation branch on whether
''' UtilityProperties.RevSchema is exactly an AdvancedRevSchema or otherwise a SimpleRevisionSchema.
''' </summary>
Friend Class UtilityMethods

    ''' <summary>
    ''' Builds the tree's top level in two passes: every binder first, then the formats whose binder
    ''' is missing or does not exist. TopObjects is ByRef because the method gives the caller a new
    ''' collection instead of clearing the old one. ShowHiddenItems is passed down to both passes.
    ''' Formats with HiddenInUI = 1 are left out only when it is False.
    ''' </summary>
    Friend Shared Sub LoadTopLevelObjects(ByRef TopObjects As ObjectModel.ObservableCollection(Of Object), Optional ShowHiddenItems As Boolean = True)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)

        Try
            ' If creating the collection throws, the method returns before any loading and the
            ' caller's reference is left as it was.
            TopObjects = New ObjectModel.ObservableCollection(Of Object)
        Catch ex As Exception
            Log.WriteError("Unble to clear top objects", ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
            Exit Sub
        End Try

        ' The call order fixes the display order: binders come first, sorted by name, and then
        ' loose formats sorted by description.
        LoadTopBinders(TopObjects, ShowHiddenItems)
        LoadTopFormats(TopObjects, ShowHiddenItems)

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)
    End Sub
    ''' <summary>
    ''' Fetches every binder ID sorted by name, then runs a separate LoadBinder query per ID. The
    ''' number of queries therefore grows with the number of binders and their formats. Binders
    ''' themselves are never filtered by the hidden flag; only their child formats are.
    ''' </summary>
    Private Shared Sub LoadTopBinders(ByRef TopObjects As ObjectModel.ObservableCollection(Of Object), ShowHiddenItems As Boolean)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)

        Dim sqlCmd As String = "SELECT ID FROM AUTONUMBERBINDERS ORDER BY NAME"
        Dim LoadList As List(Of String) = DBConnection.GetAllValues(sqlCmd)

        For Each l As String In LoadList
            ' CLng throws if an ID value is not numeric, which aborts the whole top-level load.
            Dim tmpBind As New AutoNumberBinder(CLng(l))

            'Lightly load the binder
            LoadBinder(tmpBind, True, ShowHiddenItems)
            ' GetBitMap only builds a resource path string; nothing checks whether the image
            ' exists.
            tmpBind.Image = GetBitMap("BinderObect.png")

            ' LoadBinder does not set images, so the child formats it added receive their icon
            ' here, after the binder has loaded.
            For Each af As AutoNumberFormat In tmpBind.Formats
                af.Image = GetBitMap("Format.png")
            Next
            TopObjects.Add(tmpBind)
        Next

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)
    End Sub
    Private Shared Sub LoadTopFormats(ByRef TopObjects As ObjectModel.ObservableCollection(Of Object), ShowHiddenItems As Boolean)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)

        ' Picks the orphaned formats: those whose BINDER is NULL, empty, or names no row in
        ' AutoNumberBinders. For example, a format with BINDER = 'Old', when no binder is named
        ' 'Old', shows up at the top level. It does not disappear from the tree.
        Dim sqlCmd As String = "SELECT ID FROM AUTONUMBER WHERE (BINDER IS NULL OR BINDER = '' OR NOT EXISTS (SELECT NAME FROM AutoNumberBinders WHERE NAME = AUTONUMBER.BINDER))"
        ' The hidden filter is added with AND before ORDER BY. A NULL HiddenInUI counts as
        ' visible.
        If ShowHiddenItems = False Then
            sqlCmd &= " AND (HiddenInUI IS NULL OR HiddenInUI <> 1)"
        End If
        sqlCmd &= " ORDER BY Description"
        Dim LoadList As List(Of String) = DBConnection.GetAllValues(sqlCmd)

        For Each l As String In LoadList
            Dim tmpFrm As New AutoNumberFormat(CLng(l))
            ' A lightweight load reads only DESCRIPTION, so a top-level format carries just its ID
            ' and name until a full LoadFormat runs later.
            LoadFormat(tmpFrm, True)
            tmpFrm.Image = GetBitMap("Format.png")
            TopObjects.Add(tmpFrm)
        Next

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ShowHiddenItems.ToString)
    End Sub
    ''' <summary>
    ''' Reads the binder row by ID and copies NAME, LINKFORMATNUMBERS and LINKEDNUMBER, matching
    ''' column names in any case. Child formats are queried only when LightWeight is True. Loaded is
    ''' set only when LightWeight is False. If no row matches, every binder field is left untouched.
    ''' </summary>
    Friend Shared Sub LoadBinder(bind As AutoNumberBinder, LightWeight As Boolean, ShowHiddenItems As Boolean)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, bind.ID.ToString & "|" & LightWeight.ToString & "|" & ShowHiddenItems.ToString)

        Dim sqlCmd As String = ""
        Dim bindVals As DataTable

        ' The ID is a numeric value concatenated straight into the SQL text.
        sqlCmd = "SELECT * FROM AUTONUMBERBINDERS WHERE ID = " & bind.ID.ToString
        bindVals = DBConnection.GetDataTable(sqlCmd)

        If bindVals.Rows.Count > 0 Then
            Dim bindvalsRow As DataRow = bindVals.Rows(0)
            For i As Integer = 0 To bindVals.Columns.Count - 1
                Dim FldName As String = bindVals.Columns(i).ColumnName
                Dim fldVal As String = ""
                ' A DBNull value becomes "", so every parse below sees an empty string instead of
                ' a null.
                If Not IsDBNull(bindvalsRow(i)) Then
                    fldVal = bindvalsRow(i).ToString
                End If

                Select Case FldName.ToUpper
                    Case "NAME"
                        bind.Name = fldVal

                    Case "LINKFORMATNUMBERS"
                        Select Case fldVal.ToUpper
                            ' The accepted spellings are TRUE, T, 1, YES and Y in any case.
                            ' Anything else, including "" and "0", gives False.
                            Case "TRUE", "T", "1", "YES", "Y"
                                bind.LinkFormatNumbers = True
                            Case Else
                                bind.LinkFormatNumbers = False
                        End Select

                    Case "LINKEDNUMBER"
                        ' A property passed ByRef in VB is copied back after the call, and
                        ' TryParse writes 0 when it fails. An empty or non-numeric LINKEDNUMBER
                        ' therefore leaves LinkedNumber at 0.
                        Int64.TryParse(fldVal, bind.LinkedNumber)

                End Select
            Next

            'Load up all child formats
            If LightWeight = True Then
                ' Children are matched by binder name, not ID. The name was just read from the row
                ' above, and apostrophes in it are doubled so they do not end the SQL string
                ' literal early.
                sqlCmd = "SELECT ID FROM AUTONUMBER WHERE BINDER = '" & bind.Name.Replace("'", "''") & "'"

                If ShowHiddenItems = False Then
                    sqlCmd &= " AND (HiddenInUI IS NULL OR HiddenInUI <> 1)"
                End If
                sqlCmd &= " ORDER BY DESCRIPTION"

                ' Each child ID found here triggers its own LoadFormat query.
                Dim tmpDt As DataTable = DBConnection.GetDataTable(sqlCmd)
                For Each r As DataRow In tmpDt.Rows
                    Dim chTmp As Int64 = 0
                    ' Rows whose ID is not a valid Int64 are skipped without any log entry.
                    If Int64.TryParse(r(0).ToString, chTmp) = True Then
                        Dim tmpFrm As New AutoNumberFormat(chTmp)
                        ' Inside this branch LightWeight is always True, so each child is loaded
                        ' with its description only.
                        LoadFormat(tmpFrm, LightWeight)
                        ' A lightweight LoadFormat does not read the BINDER column, so the
                        ' binder's own name is copied onto the child here.
                        tmpFrm.BinderName = bind.Name
                        bind.Formats.Add(tmpFrm)
                        ' ParentBinderIsNotLinked is only ever set to False here. For an unlinked
                        ' binder it keeps whatever value AutoNumberFormat gives it on creation.
                        If bind.LinkFormatNumbers = True Then
                            tmpFrm.ParentBinderIsNotLinked = False
                        End If
                    End If
                Next
            End If
        End If

        ' Loaded is set only after a full (non-lightweight) load, so a lightweight load still
        ' leaves a full load to be done.
        If LightWeight = False Then
            bind.Loaded = True
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, bind.ID.ToString & "|" & LightWeight.ToString & "|" & ShowHiddenItems.ToString)
    End Sub
    ''' <summary>
    ''' Maps one AUTONUMBER row onto the format, matching upper-cased column names against the Case
    ''' labels below. Unknown columns are ignored, and properties for columns the table lacks keep
    ''' their current values. A lightweight load selects only DESCRIPTION, so only the name changes.
    ''' A full load then reloads LinkedCategories, rebuilds the configuration preview, and marks the
    ''' format loaded and unchanged.
    ''' </summary>
    Friend Shared Sub LoadFormat(frm As AutoNumberFormat, Optional LightWeight As Boolean = False)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & LightWeight.ToString)

        Dim sqlCmd As String = ""
        If LightWeight = True Then
            sqlCmd = "SELECT DESCRIPTION FROM AUTONUMBER WHERE ID = " & frm.Id.ToString
        Else
            sqlCmd = "SELECT * FROM AUTONUMBER WHERE ID = " & frm.Id.ToString
        End If

        Dim formatVals As DataTable = DBConnection.GetDataTable(sqlCmd)

        ' If the ID has no row, no property is touched. A full load still clears and reloads the
        ' categories and sets Loaded afterwards.
        If formatVals.Rows.Count > 0 Then
            Dim formatValsRow As DataRow = formatVals.Rows(0)
            For i As Integer = 0 To formatVals.Columns.Count - 1
                Dim FldName As String = formatVals.Columns(i).ColumnName
                Dim fldVal As String = ""
                Dim TmpLng As Int64 = 0
                Dim tmpInt As Integer = 0
                ' A DBNull becomes "". For the integer columns below that makes TryParse fail, so
                ' NULL logs an error and keeps the property's previous value.
                If Not IsDBNull(formatValsRow(i)) Then
                    fldVal = formatValsRow(i).ToString
                End If

                ' Each Case label is upper-cased, like FldName, so labels written in mixed case
                ' still match the column names.
                Select Case FldName.ToUpper
                    Case "DESCRIPTION"
                        frm.Name = fldVal

                    Case "NumberVal".ToUpper
                        ' On a parse failure the error is logged and NumberVal keeps its earlier
                        ' value. For example, "12a" logs and leaves NumberVal unchanged; "1200"
                        ' sets it to 1200.
                        If Not Int64.TryParse(fldVal, TmpLng) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert NumberVal to Int64 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.NumberVal = TmpLng
                        End If

                    Case "NumberFormat".ToUpper
                        ' Surrounding spaces are trimmed from the stored pattern, so " 00000 "
                        ' becomes "00000".
                        frm.NumberFormat = fldVal.Trim

                    Case "MatchFolderType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert MatchFolderType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.MatchFolderType = tmpInt
                        End If

                    Case "FolderNumber".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert MatchFolderType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.FolderNumber = tmpInt
                        End If

                    Case "FolderNumberFormat".ToUpper
                        ' An empty column keeps the existing FolderNumberFormat instead of
                        ' clearing it. BasePath, DrawingSuffixSeparator and RevToOutput below
                        ' follow the same rule.
                        If fldVal <> "" Then
                            frm.FolderNumberFormat = fldVal
                        End If

                    Case "BasePath".ToUpper
                        If fldVal <> "" Then
                            frm.BasePath = fldVal
                        End If

                    Case "MaxFileCount".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert MaxFileCount to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.MaxFileCount = tmpInt
                        End If

                    Case "UseGenericFileName".ToUpper
                        ' Both "1" and "-1" count as True here. Text such as "True" or "Y" gives
                        ' False for this and the other 1/-1 flags.
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.UseGenericFileName = True
                        Else
                            frm.UseGenericFileName = False
                        End If

                    Case "AllowNumberChange".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.AllowNumberChange = True
                        Else
                            frm.AllowNumberChange = False
                        End If

                    Case "NumberChangedAllowed".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert NumberChangeAllowed to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.NumberChangeAllowed = tmpInt
                        End If

                    Case "Categorize".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.Categorize = True
                        Else
                            frm.Categorize = False
                        End If

                    Case "DrawingFollowsComponent".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.DrawingFollowsComponent = True
                        Else
                            frm.DrawingFollowsComponent = False
                        End If

                    ' Unlike DrawingFollowsComponent, this flag also accepts textual spellings
                    ' such as "TRUE", "YES", "Y" and "T".
                    Case "DrawingFollowsComponent2".ToUpper
                        Select Case fldVal.ToUpper
                            Case "1", "TRUE", "YES", "Y", "T"
                                frm.DrawingFollowsComponent2 = True
                            Case Else
                                frm.DrawingFollowsComponent2 = False
                        End Select

                    Case "DrawingSuffixType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert DrawingSuffixType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.DrawingSuffixType = tmpInt
                        End If

                    Case "ConfigurationType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert ConfigurationType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.ConfigurationType = tmpInt
                        End If

                    Case "ConfigurationPrefix".ToUpper
                        frm.ConfigurationPrefix = fldVal

                    Case "ConfigurationSuffix".ToUpper
                        frm.ConfigurationSuffix = fldVal

                    Case "RenameType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert RenameType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.RenameType = tmpInt
                        End If

                    Case "AutomaticRenameType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert AutomaticRenameType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.AutomaticRenameType = tmpInt
                        End If

                    Case "ConfigSaveAsType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert ConfigSaveAsType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.ConfigSaveAsType = tmpInt
                        End If

                    Case "AutomaticConfigSaveAsType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert AutomaticConfigSaveAsType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.AutomaticConfigSaveAsType = tmpInt
                        End If

                    Case "DrawingSuffixSeparator".ToUpper
                        If fldVal <> "" Then
                            frm.DrawingSuffixSeparator = fldVal
                        End If

                    Case "PromptUserForDrawingFormat".ToUpper
                        If fldVal = "1" Or fldVal = "0" Then
                            frm.PromptUserForDrawingFormat = True
                        Else
                            frm.PromptUserForDrawingFormat = False
                        End If

                    Case "UseParentCategory".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.UseParentCategory = True
                        Else
                            frm.UseParentCategory = False
                        End If

                    Case "Binder".ToUpper
                        frm.BinderName = fldVal

                    Case "IsEcFormat".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.IsEcFormat = True
                        Else
                            frm.IsEcFormat = False
                        End If

                    Case "HiddenInUI".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.HiddenInUi = True
                        Else
                            frm.HiddenInUi = False
                        End If

                    Case "EcFormats".ToUpper
                        ' The list is filled afresh; entries are not trimmed, so "A, B" yields
                        ' "A" and " B".
                        frm.EcFormats.Clear()
                        ' After the Clear, an empty column leaves the list empty.
                        If fldVal <> "" Then
                            Dim tmpAry() As String = {}
                            Try
                                tmpAry = Split(fldVal, ",")
                            Catch ex As Exception
                                Log.WriteError("Format(" & frm.Id & ").EcFormats: Unable to split value: " & fldVal, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                                ' Continue For moves on to the next column, so a split failure
                                ' leaves EcFormats empty but still loads the remaining fields.
                                Continue For
                            End Try

                            Try
                                For Each s As String In tmpAry
                                    frm.EcFormats.Add(s)
                                Next
                            Catch ex As Exception
                                Log.WriteError("Format(" & frm.Id.ToString & ").EcForamts - Unable to add to collection", ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                            End Try
                        End If

                    Case "UpdateConfigBOMNumber".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert UpdateConfigBomNumber to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.UpdateConfigBomNumber = tmpInt
                        End If

                    Case "FolderNumberDigits".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert FolderNumberDigits to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.FolderNumberDigits = tmpInt
                        End If

                    Case "DontCategorizeAlignedConfigurations".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.DontCategorizeAlignedConfiguration = True
                        Else
                            frm.DontCategorizeAlignedConfiguration = False
                        End If

                    Case "Lock".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.Lock = True
                        Else
                            frm.Lock = False
                        End If

                    Case "EnableSkippedNumbers".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.EnableSkippedNumbers = True
                        Else
                            frm.EnableSkippedNumbers = False
                        End If

                    Case "RenameReplaceIdAllConfigs".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.RenameReplaceIdAllConfigs = True
                        Else
                            frm.RenameReplaceIdAllConfigs = False
                        End If

                    Case "FolderHiddenInUi".ToUpper
                        If fldVal = "1" Or fldVal = "-1" Then
                            frm.FolderHiddenInUi = True
                        Else
                            frm.FolderHiddenInUi = False
                        End If

                    Case "NumberAssignmentType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert NumberAssignmentType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.NumberAssignmentType = tmpInt
                        End If

                    Case "OutputRevision".ToUpper
                        ' Only "1" counts as True for OutputRevision; "-1" gives False, unlike
                        ' most flags above.
                        If fldVal = "1" Then
                            frm.OutputRevision = True
                        Else
                            frm.OutputRevision = False
                        End If

                    Case "RevToOutput".ToUpper
                        If fldVal <> "" Then
                            frm.RevToOutput = fldVal
                        End If
                    ' The CategorizeOnRename column is stored in the RecategorizeOnRename
                    ' property, which has a different name.
                    Case "CategorizeOnRename".ToUpper
                        Select Case fldVal.ToUpper
                            Case "1", "TRUE", "YES", "Y", "T"
                                frm.RecategorizeOnRename = True
                            Case Else
                                frm.RecategorizeOnRename = False
                        End Select

                    Case "UpdateDescOnRecategorize".ToUpper
                        Select Case fldVal.ToUpper
                            Case "1", "TRUE", "YES", "Y", "T"
                                frm.UpdateDescriptionOnRenameRecategorize = True
                            Case Else
                                frm.UpdateDescriptionOnRenameRecategorize = False
                        End Select

                    Case "ConfigNameType".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert ConfigNameType to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.ConfigNameType = tmpInt
                        End If

                    Case "DrawNameType".ToUpper
                        ' Only "0", "1" and "2" are accepted. Any other value, including empty,
                        ' leaves DrawingPartNumberOption unchanged and logs nothing.
                        If fldVal = "0" OrElse fldVal = "1" OrElse fldVal = "2" Then
                            frm.DrawingPartNumberOption = Convert.ToInt16(fldVal)
                        End If

                    Case "DefaultConfigJustPN".ToUpper
                        Select Case fldVal.ToUpper
                            Case "1", "TRUE", "T", "YES", "Y"
                                frm.DefaultConfigJustPn = True
                            Case Else
                                frm.DefaultConfigJustPn = False
                        End Select

                    Case "AllowReservation".ToUpper
                        Select Case fldVal.ToUpper
                            Case "1", "TRUE", "T", "YES", "Y"
                                frm.AllowNumberReservation = True
                            Case Else
                                frm.AllowNumberReservation = False
                        End Select

                    Case "MinReservation".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert MinReservation to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.MinimumNumberReserved = tmpInt
                        End If

                    Case "MaxReservation".ToUpper
                        If Not Integer.TryParse(fldVal, tmpInt) Then
                            Log.WriteError("Format.SetProperties(" & frm.Id & "): Unable to convert MaxReservation to Int32 [" & fldVal & "]", "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Else
                            frm.MaxmimumNumberReserved = tmpInt
                        End If

                End Select
            Next
        End If

        If LightWeight = False Then
            'Now grab the categories
            frm.LinkedCategories.Clear()
            ' A full load replaces the category list. Only non-NULL, non-empty rows for this
            ' FORMATID are added, each through AddToLinkedCategories, which does not remove
            ' duplicates.
            sqlCmd = "SELECT LinkedCategories FROM AutoNumberLinkedCategories WHERE FORMATID = " & frm.Id & " AND LinkedCategories IS NOT NULL AND LinkedCategories <> ''"
            Dim LinkedDt As DataTable = DBConnection.GetDataTable(sqlCmd)
            For Each lR As DataRow In LinkedDt.Rows
                AddToLinkedCategories(frm, lR(0).ToString)
            Next lR

            ' The preview is rebuilt here because ConfigurationPrefix and ConfigurationSuffix have
            ' just been loaded.
            ResetConfigPreview(frm)
        End If

        ' UnsavedChanges is cleared only after every property has been assigned, so the values
        ' just read count as the saved baseline.
        If LightWeight = False Then
            frm.Loaded = True
            frm.UnsavedChanges = False
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & LightWeight.ToString)
    End Sub
    ''' <summary>
    ''' Builds one SQL command from the AutoNumberFields enum. Each member's name is used as the
    ''' column name and also picks the property to write. An existing format (Id &gt; 0) is updated;
    ''' any other Id produces an INSERT. The linked categories are then replaced. The result is True
    ''' only when every command succeeded.
    ''' </summary>
    Friend Shared Function SaveFormat(frm As AutoNumberFormat) As Boolean
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)

        Dim SuccessfulSave As Boolean = True
        Dim sqlCmd As New Text.StringBuilder("")
        Dim insertCols As New List(Of String)
        Dim insertVals As New List(Of String)

        ' Adding a column to the save means adding an enum member named exactly like the column
        ' and a matching Case below. Without a Case, nrVal stays "" and the update writes NULL.
        For Each nr As AutoNumberFields In [Enum].GetValues(GetType(AutoNumberFields))
            ' The enum member whose value is 0 is never written.
            If Not nr = 0 Then
                ' The member name, such as "NumberVal", is used verbatim as the AUTONUMBER column
                ' name in the SQL.
                Dim nrName As String = nr.ToString
                Dim nrVal As String = ""

                Select Case nr
                    Case AutoNumberFields.NumberAssignmentType
                        nrVal = frm.NumberAssignmentType

                    Case AutoNumberFields.Description
                        nrVal = frm.Name

                    Case AutoNumberFields.NumberVal
                        nrVal = frm.NumberVal.ToString

                    Case AutoNumberFields.NumberFormat
                        nrVal = frm.NumberFormat.ToString

                    Case AutoNumberFields.MatchFolderType
                        nrVal = frm.MatchFolderType.ToString

                    Case AutoNumberFields.FolderNumber
                        nrVal = frm.FolderNumber.ToString

                    Case AutoNumberFields.FolderNumberFormat
                        nrVal = frm.FolderNumberFormat.ToString

                    Case AutoNumberFields.BasePath
                        nrVal = frm.BasePath.ToString

                    Case AutoNumberFields.MaxFileCount
                        nrVal = frm.MaxFileCount.ToString

                    Case AutoNumberFields.UseGenericFileName
                        If frm.UseGenericFileName = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.AllowNumberChange
                        If frm.AllowNumberChange = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.NumberChangedAllowed
                        nrVal = frm.NumberChangeAllowed.ToString

                    Case AutoNumberFields.Categorize
                        If frm.Categorize = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.DrawingFollowsComponent
                        If frm.DrawingFollowsComponent = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.DrawingFollowsComponent2
                        If frm.DrawingFollowsComponent2 = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.DrawingSuffixType
                        nrVal = frm.DrawingSuffixType.ToString

                    Case AutoNumberFields.ConfigurationType
                        nrVal = frm.ConfigurationType.ToString

                    Case AutoNumberFields.ConfigurationPrefix
                        nrVal = frm.ConfigurationPrefix

                    Case AutoNumberFields.ConfigurationSuffix
                        nrVal = frm.ConfigurationSuffix

                    Case AutoNumberFields.RenameType
                        nrVal = frm.RenameType.ToString

                    Case AutoNumberFields.AutomaticRenameType
                        nrVal = frm.AutomaticRenameType.ToString

                    Case AutoNumberFields.ConfigSaveAsType
                        nrVal = frm.ConfigSaveAsType.ToString

                    Case AutoNumberFields.AutomaticConfigSaveAsType
                        nrVal = frm.AutomaticConfigSaveAsType.ToString

                    Case AutoNumberFields.DrawingSuffixSeparator
                        nrVal = frm.DrawingSuffixSeparator

                    Case AutoNumberFields.PromptUserForDrawingFormat
                        If frm.PromptUserForDrawingFormat = True Then
                            nrVal = "0"
                        Else
                            nrVal = "-1"
                        End If

                    Case AutoNumberFields.UseParentCategory
                        If frm.UseParentCategory = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.Binder
                        nrVal = frm.BinderName

                    Case AutoNumberFields.IsEcFormat
                        If frm.IsEcFormat = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.HiddenInUI
                        If frm.HiddenInUi = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    ' The list is joined with commas, the reverse of the Split in LoadFormat.
                    ' {"A","B"} is saved as "A,B", and an entry that itself contains a comma
                    ' reloads as two entries.
                    Case AutoNumberFields.EcFormats
                        For Each s As String In frm.EcFormats
                            If nrVal = "" Then
                                nrVal = s
                            Else
                                nrVal &= "," & s
                            End If
                        Next

                    Case AutoNumberFields.UpdateConfigBOMNumber
                        nrVal = frm.UpdateConfigBomNumber.ToString

                    Case AutoNumberFields.DontCategorizeAlignedConfigurations
                        If frm.DontCategorizeAlignedConfiguration = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.Lock
                        If frm.Lock = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.EnableSkippedNumbers
                        If frm.EnableSkippedNumbers = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.RenameReplaceIdAllConfigs
                        If frm.RenameReplaceIdAllConfigs = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.FolderHiddenInUi
                        If frm.FolderHiddenInUi = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.FolderNumberDigits
                        nrVal = frm.FolderNumberDigits

                    Case AutoNumberFields.OutputRevision
                        If frm.OutputRevision = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.RevToOutput
                        nrVal = frm.RevToOutput

                    Case AutoNumberFields.CategorizeOnRename
                        If frm.RecategorizeOnRename = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.UpdateDescOnRecategorize
                        If frm.UpdateDescriptionOnRenameRecategorize = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.ConfigNameType
                        nrVal = frm.ConfigNameType.ToString

                    Case AutoNumberFields.DrawNameType
                        nrVal = frm.DrawingPartNumberOption.ToString

                    Case AutoNumberFields.DefaultConfigJustPN
                        If frm.DefaultConfigJustPn = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.AllowReservation
                        If frm.AllowNumberReservation = True Then
                            nrVal = "1"
                        Else
                            nrVal = "0"
                        End If

                    Case AutoNumberFields.MaxReservation
                        nrVal = frm.MaxmimumNumberReserved.ToString

                    Case AutoNumberFields.MinReservation
                        nrVal = frm.MinimumNumberReserved.ToString

                End Select

                ' FieldExists is checked for every member on every save. An enum member with no
                ' matching column is skipped, so the enum may list columns a given database lacks.
                If DBConnection.FieldExists("AutoNumber", nrName) = True Then
                    'Is ths a new format?  If so we'll build a list of columns there aren't empty, and a list of corresponding values
                    If frm.Id > 0 Then
                        Dim FieldValCmd As String = ""
                        ' Empty values are written as NULL except ConfigurationPrefix, which stays
                        ' ''. For example, an empty Name gives "Description = NULL", and an empty
                        ' prefix gives "ConfigurationPrefix = ''".
                        If nrVal = "" And Not nr = AutoNumberFields.ConfigurationPrefix Then
                            FieldValCmd = nrName & " = NULL"
                        Else
                            ' Every value, numeric ones included, is written as a quoted string
                            ' literal, and embedded apostrophes are doubled.
                            FieldValCmd = nrName & " = '" & Replace(nrVal, "'", "''") & "'"
                        End If
                        If sqlCmd.ToString = "" Then
                            sqlCmd.Append(FieldValCmd)
                        Else
                            sqlCmd.Append(", " & FieldValCmd)
                        End If
                    Else
                        ' A new format inserts only non-empty columns, plus ConfigurationPrefix
                        ' even when it is empty. Omitted columns get the table's defaults.
                        If Not nrVal = "" Or nr = AutoNumberFields.ConfigurationPrefix Then
                            insertCols.Add(nrName)
                            insertVals.Add(nrVal)
                        End If
                    End If
                End If

            End If
        Next nr

        'We should now have everything to build our SQL Command
        Dim E As String = ""
        ' For an update, sqlCmd already holds "Col = 'val', Col2 = NULL, ..." from the loop.
        If frm.Id > 0 Then
            E = String.Format("UPDATE AUTONUMBER SET {0} WHERE ID = {1}", sqlCmd.ToString, frm.Id.ToString)
        Else
            Dim sqlCmdVals As New Text.StringBuilder("")
            'Create sqlCmdVals - we already created insertCols and insertVals lists while building sqlCmd
            For Each si As String In insertCols
                ' On the insert path nothing was appended to sqlCmd in the loop, so it is empty
                ' and is reused to hold the column list.
                If sqlCmd.ToString = "" Then
                    sqlCmd.Append(si)
                Else
                    sqlCmd.Append("," & si)
                End If
            Next

            Dim firstVal As Boolean = True
            ' Values are appended in the same order as insertCols, so the i-th column pairs with
            ' the i-th value.
            For Each si As String In insertVals
                If firstVal = True Then
                    sqlCmdVals.Append("'" & si.Replace("'", "''") & "'")
                Else
                    sqlCmdVals.Append(", '" & si.Replace("'", "''") & "'")
                End If
                firstVal = False
            Next

            E = String.Format("INSERT INTO AUTONUMBER ({0}) VALUES ({1})", sqlCmd.ToString, sqlCmdVals.ToString)
        End If

        'Update/Insert autonumber
        Dim tmpRes As Boolean = DBConnection.ExecuteCommand(E)

        ' A new row's ID is found by description, taking the highest ID. If two formats share a
        ' description, the most recently inserted one is taken. If nothing is found, the save
        ' reports failure even though the row was inserted.
        If tmpRes = True And frm.Id = 0 Then
            E = String.Format("SELECT ID FROM AUTONUMBER WHERE DESCRIPTION = '{0}' ORDER BY ID DESC", frm.Name.Replace("'", "''"))
            Dim tmpID As String = DBConnection.GetValue(E)
            If Not tmpID = "" Then
                ' Int64.Parse throws if the returned value is not numeric.
                frm.Id = Int64.Parse(tmpID)
            Else
                tmpRes = False
            End If
        End If

        'Store the linked categories
        If tmpRes = True Then
            'Start by deleting all existing categories.
            E = "DELETE FROM AutoNumberLinkedCategories WHERE FORMATID = " & frm.Id.ToString
            ' Deleting first and then re-inserting replaces the whole category set. If the delete
            ' fails, nothing is re-added and the save fails.
            tmpRes = DBConnection.ExecuteCommand(E)

            If tmpRes = True Then
                'Now re-add
                For Each tLc As String In frm.LinkedCategories
                    E = String.Format("INSERT INTO AutoNumberLinkedCategories (FORMATID, LinkedCategories) VALUES ({0}, '{1}')", frm.Id.ToString, tLc.Replace("'", "''"))
                    tmpRes = DBConnection.ExecuteCommand(E)

                    ' A failed insert marks the save as failed, but the loop still tries the
                    ' remaining categories.
                    If tmpRes = False Then SuccessfulSave = False
                Next
            Else
                SuccessfulSave = False
            End If
        Else
            SuccessfulSave = False
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & SuccessfulSave.ToString)
        Return SuccessfulSave
    End Function
    ''' <summary>
    ''' Fills the sample full path, the modified sample path and the folder-mode description shown
    ''' for a format. Only NumberAssignmentType 0 produces file samples; any other type clears them
    ''' and uses one fixed description. FileExt defaults to Application.SampleFileExt when empty.
    ''' </summary>
    Friend Shared Sub LoadExampleInfo(frm As AutoNumberFormat, Optional FileExt As String = "")
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & FileExt)

        If frm.NumberAssignmentType = 0 Then
            Dim nPart As String = ""
            'Set Examples
            If frm.ReservedNumber.HasReservedNumbers Then
                ' GetPartNumber adds one to the number it is given. With reserved numbers and
                ' CurrentNumber = 100, the sample therefore shows the formatted 101.
                nPart = GetPartNumber(frm.NumberFormat, frm.ReservedNumber.CurrentNumber)
            Else
                nPart = GetPartNumber(frm)
            End If

            Dim ext As String = FileExt
            If FileExt = "" Then
                ext = SelnoTix.Application.SampleFileExt
            End If

            ' GetFileDirectory always returns a path ending in "\". For example, "D:\Parts\007\"
            ' with part "00042" and ext ".prt" gives "D:\Parts\007\00042.prt".
            frm.NextFullFileNameSample = IO.Path.Combine(GetFileDirectory(frm), nPart & ext)

            ' When the folder is hidden in the UI, the modified sample uses the short "...\" form
            ' from GetModifiedFileDirectory. Otherwise it repeats the full sample.
            If frm.FolderHiddenInUi = True Then
                frm.ModifiedFullFileNameSample = IO.Path.Combine(GetModifiedFileDirectory(frm), nPart & ext)
            Else
                frm.ModifiedFullFileNameSample = frm.NextFullFileNameSample
            End If


            'Set example description
            Select Case frm.MatchFolderType
                ' Only MatchFolderType values 0 to 5 have text. Any other value leaves
                ' ExampleDescription as it was.
                Case 0
                    frm.ExampleDescription = "File Count In Folder (Creates a new folder when the number of files [registered in DaldeRio PDM] exceeds the limit)."

                Case 1
                    frm.ExampleDescription = "Match AutoNumber (Places files in a sub-folder based on the file number)."

                Case 2
                    frm.ExampleDescription = "Match DBWorks Project Tree (Places files in a folder based on the DBWorks project)."

                Case 3
                    frm.ExampleDescription = "Match Category Maker Path (Places files in a folder based on the categories selected)."

                Case 4
                    frm.ExampleDescription = "Prompt User For Path (Allows the user to select a folder and change the default autonumber)."

                Case 5
                    frm.ExampleDescription = "File Count and Match AutoNumber (Creates a new sub folder based on the AutoNumber when the number of files [registered in DaldeRio PDM] exceeds the limit)."

            End Select
        Else
            frm.NextFullFileNameSample = ""
            frm.ModifiedFullFileNameSample = ""
            frm.ExampleDescription = "Replaces an existing 2D DWG file with a 3D CAD model and drawing.  Part number is driven by existing DWG file."
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & FileExt)
    End Sub
    ''' <summary>
    ''' Works out the folder the next file of this format would go to, based on MatchFolderType. The
    ''' file-count modes build a numbered folder name and join it to BasePath, or to the default
    ''' directory when BasePath is blank. That default comes from MyMwPdmApi and falls back to
    ''' "C:\TEMP\". Modes 2 to 4 return fixed sample folders. The result always ends in "\".
    ''' </summary>
    Friend Shared Function GetFileDirectory(frm As AutoNumberFormat) As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)

        Dim tmpFld As String = ""
        Dim tmpCreatedFld As String = ""

        Select Case frm.MatchFolderType
            Case 0  'File Count
                ' Only | / : ? < > are removed. Unlike GetPartNumber, "\" is kept here, so a
                ' pattern can produce nested folders.
                Dim tmpFormattingPattern As String = GeneralLibrary.RemoveCharactersInString(frm.FolderNumberFormat.Trim, {"|", "/", ":", "?", "<", ">"})
                ' "*" becomes "#", the digit placeholder of Strings.Format. For example, "F***"
                ' becomes "F###".
                tmpFormattingPattern = Replace(tmpFormattingPattern, "*", "#")
                If tmpFormattingPattern = "" Then
                    tmpCreatedFld = frm.FolderNumber
                Else
                    ' A pattern with no "0" or "#" uses the bare folder number. For example,
                    ' pattern "ABC" with FolderNumber 7 gives folder "7".
                    If InStr(tmpFormattingPattern, "0") <= 0 And InStr(tmpFormattingPattern, "#") <= 0 Then
                        tmpCreatedFld = frm.FolderNumber
                    Else
                        Try
                            ' FolderNumber 7 with pattern "000" gives "007". If formatting throws,
                            ' the bare number is used and the error is logged.
                            tmpCreatedFld = Strings.Format(frm.FolderNumber, tmpFormattingPattern)
                        Catch ex As Exception
                            tmpCreatedFld = frm.FolderNumber
                            Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & frm.FolderNumber.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        End Try
                    End If
                End If

                If frm.BasePath.Trim = "" Then
                    'Use default dir
                    tmpFld = MyMwPdmApi.GetDefaultDirectory
                    If tmpFld.Length = 0 Then
                        tmpFld = "C:\TEMP\"
                    End If
                    tmpFld = IO.Path.Combine(tmpFld, tmpCreatedFld)
                Else
                    'Use Base Dir
                    tmpFld = IO.Path.Combine(frm.BasePath, tmpCreatedFld)
                End If

                ' The number goes up one at a time until a folder has fewer registered files than
                ' MaxFileCount. For example, with a limit of 100, if 007 holds 100 and 008 holds
                ' 40, the result is 008. The loop ends only once a count is below MaxFileCount, so
                ' MaxFileCount must be above zero for it to finish.
                Dim tmpCreatePath As Integer = frm.FolderNumber

                ' Each pass asks Application.GetRegisteredFileCount for the candidate path, so a
                ' long run of full folders means many lookups.
                While (Application.GetRegisteredFileCount(tmpFld) >= frm.MaxFileCount)
                    tmpCreatePath += 1
                    If tmpFormattingPattern = "" Then
                        tmpCreatedFld = tmpCreatePath
                    Else
                        If InStr(tmpFormattingPattern, "0") <= 0 And InStr(tmpFormattingPattern, "#") <= 0 Then
                            tmpCreatedFld = tmpCreatePath
                        Else
                            Try
                                tmpCreatedFld = Strings.Format(tmpCreatePath, tmpFormattingPattern)
                            Catch ex As Exception
                                tmpCreatedFld = tmpCreatePath
                                Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & frm.FolderNumber.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                            End Try
                        End If
                    End If

                    If frm.BasePath.Trim = "" Then
                        'Use default dir
                        tmpFld = MyMwPdmApi.GetDefaultDirectory
                        If tmpFld.Length = 0 Then
                            tmpFld = "C:\TEMP\"
                        End If
                        tmpFld = IO.Path.Combine(tmpFld, tmpCreatedFld)
                    Else
                        'Use Base Dir
                        tmpFld = IO.Path.Combine(frm.BasePath, tmpCreatedFld)
                    End If
                End While

            Case 1  'MatchAutonumberFolder
                ' Counts the "0" characters, scanning from the right and stopping at the first
                ' "*". Other characters are skipped without stopping the scan. For example,
                ' "**000" gives 3 and "A-0" gives 1.
                Dim tmpFormattingPattern As String = GeneralLibrary.RemoveCharactersInString(frm.FolderNumberFormat.Trim, {"|", "/", ":", "?", "<", ">"})
                Dim tmpFormattingPattern_NumDigits As Integer = 0
                'For Each folder... how many 0 digits at end of forder string
                Dim strCount As Integer = tmpFormattingPattern.Length
                While strCount > 0
                    If Mid(tmpFormattingPattern, strCount, 1) = "0" Then
                        tmpFormattingPattern_NumDigits += 1
                    ElseIf Mid(tmpFormattingPattern, strCount, 1) = "*" Then
                        strCount = 0
                    End If
                    strCount -= 1
                End While

                Dim tmpFrmNumString As String = ""
                ' Works on the next number, NumberVal + 1, rounded down to a multiple of 10 to the
                ' power of that digit count. With 3 digits, 12345 gives "12000". A next number
                ' with no more characters than the digit count, such as 999, gives "0". With 0
                ' digits the number is used unchanged.
                Dim tmpFrmNextNum As Long = frm.NumberVal + 1
                If tmpFrmNextNum.ToString.Length < tmpFormattingPattern_NumDigits + 1 Then
                    tmpFrmNumString = "0"
                ElseIf tmpFrmNextNum.ToString.Length > tmpFormattingPattern_NumDigits Then
                    tmpFrmNumString = Left(tmpFrmNextNum.ToString, tmpFrmNextNum.ToString.Length - tmpFormattingPattern_NumDigits)
                    tmpFrmNumString = tmpFrmNumString.PadRight(tmpFrmNextNum.ToString.Length, "0")
                Else
                    tmpFrmNumString = 1 & tmpFrmNumString.PadRight(tmpFormattingPattern_NumDigits, "0")
                End If

                tmpFormattingPattern = Replace(tmpFormattingPattern, "*", "#")

                Try
                    ' With pattern "**000" becoming "##000", 12000 formats as "12000" and 0
                    ' formats as "000". If formatting throws, the unformatted string is used.
                    tmpCreatedFld = Strings.Format(Convert.ToInt64(tmpFrmNumString), tmpFormattingPattern)
                Catch ex As Exception
                    tmpCreatedFld = tmpFrmNumString
                    Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & tmpFrmNumString.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try

                Log.WriteDebug("Formatting results in: " & tmpCreatedFld, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)

                If frm.BasePath.Trim = "" Then
                    'Use default dir
                    tmpFld = MyMwPdmApi.GetDefaultDirectory
                    If tmpFld.Length = 0 Then
                        tmpFld = "C:\TEMP\"
                    End If
                    tmpFld = IO.Path.Combine(tmpFld, tmpCreatedFld)
                Else
                    'Use Base Dir
                    tmpFld = IO.Path.Combine(frm.BasePath, tmpCreatedFld)
                End If

            Case 2  'MatchProjFolder
                ' Project mode returns a fixed sample folder under BasePath or the default
                ' directory.
                tmpCreatedFld = "PROJECT1\SUB-PROJECT1"
                If frm.BasePath.Trim = "" Then
                    'Use default dir
                    tmpFld = MyMwPdmApi.GetDefaultDirectory
                    If tmpFld.Length = 0 Then
                        tmpFld = "C:\TEMP\"
                    End If
                    tmpFld = IO.Path.Combine(tmpFld, tmpCreatedFld)
                Else
                    'Use Base Dir
                    tmpFld = IO.Path.Combine(frm.BasePath, tmpCreatedFld)
                End If
            Case 3  'MatchCategory
                ' The first ROOT category's SubDir, by ID, is the base. If it is empty,
                ' GetDefaultExampleFolder picks one, and BasePath is not consulted in this mode.
                tmpFld = DBConnection.GetValue("SELECT SubDir FROM TblCategories WHERE NAME = 'ROOT' ORDER BY ID", True)
                If tmpFld = "" Then
                    'we don't have a root folder, get oone
                    tmpFld = GetDefaultExampleFolder()
                End If
                ' A fixed sample subfolder name is added to show where category-driven folders
                ' would go.
                tmpFld = IO.Path.Combine(tmpFld, "CATEGORY CONTROLLED FOLDERS")
            Case 4  'UserPath
                ' User-path mode ignores BasePath and shows the default example folder.
                tmpFld = GetDefaultExampleFolder()
            Case 5  'FileCountAndMatchAutonumberFolder
                Dim tmpFldStr As String = ""
                Dim tmpPrevFld As String = ""
                ' Groups numbers into ranges of MaxFileCount. mT becomes the smallest multiple of
                ' MaxFileCount not below the next number. For example, limit 500 and NumberVal
                ' 1234 give next 1235, mT 1500 and folder "1000-1500". A next number of 500 or
                ' less gives "0-500". The limit must be above zero for the loop to end.
                Dim mT As Integer = frm.MaxFileCount
                Dim nVal As Long = frm.NumberVal + 1

                While nVal > mT
                    mT += frm.MaxFileCount
                End While

                ' Both ends are left-padded with zeros to FolderNumberDigits. With 5 digits,
                ' "1000-1500" becomes "01000-01500"; a digit count below the length adds nothing.
                tmpPrevFld = (mT - frm.MaxFileCount).ToString
                tmpFldStr = mT.ToString

                While tmpPrevFld.Length < frm.FolderNumberDigits
                    tmpPrevFld = "0" & tmpPrevFld
                End While

                While tmpFldStr.Length < frm.FolderNumberDigits
                    tmpFldStr = "0" & tmpFldStr
                End While

                tmpCreatedFld = tmpPrevFld & "-" & tmpFldStr

                If frm.BasePath.Trim = "" Then
                    'Use default dir
                    tmpFld = MyMwPdmApi.GetDefaultDirectory
                    If tmpFld.Length = 0 Then
                        tmpFld = "C:\TEMP\"
                    End If
                    tmpFld = IO.Path.Combine(tmpFld, tmpCreatedFld)
                Else
                    'Use Base Dir
                    tmpFld = IO.Path.Combine(frm.BasePath, tmpCreatedFld)
                End If

        End Select

        ' The trailing "\" lets callers append a file name directly. An unrecognised
        ' MatchFolderType leaves tmpFld empty, so the result is just "\".
        If Not Microsoft.VisualBasic.Right(tmpFld, 1) = "\" Then
            tmpFld &= "\"
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & tmpFld)
        Return tmpFld
    End Function
    ''' <summary>
    ''' Chooses a sample base folder in this order: the global DefaultRootFolder option; then, when
    ''' ONLY_DB_DIRECTORIES_MODE is "1", the first NO_DB_DIRECTORY entry; then the directory holding
    ''' the most documents; and finally "C:\". The result always ends in "\".
    ''' </summary>
    Private Shared Function GetDefaultExampleFolder() As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, "")

        Dim DefaultFolder As String = ""

        ' IsNullOrWhiteSpace also covers null and empty, so a whitespace-only option counts as
        ' unset.
        If Not (String.IsNullOrEmpty(Application.MyGlobalOpts.DefaultRootFolder) Or String.IsNullOrWhiteSpace(Application.MyGlobalOpts.DefaultRootFolder)) Then
            DefaultFolder = Application.MyGlobalOpts.DefaultRootFolder
        End If

        If DefaultFolder = "" Then
            'no defined default folder, choose one from the drive
            If Not MyMwPdmApi.GetOption("ONLY_DB_DIRECTORIES_MODE") = "1" Then
                'we can use any folder
            Else
                ' An empty option list leaves DefaultFolder empty, so the database query below
                ' decides.
                Dim tmpList As List(Of String) = MyMwPdmApi.GetOptionList("NO_DB_DIRECTORY")
                If tmpList.Count > 0 Then
                    DefaultFolder = tmpList(0)
                End If
            End If
        End If

        If DefaultFolder = "" Then
            ' Groups the document table by directory and takes the directory with the most rows.
            ' The table and column names come from Localizer.
            Dim sqlCmd As String = String.Format("SELECT TOP 1 {0} FROM {1} GROUP BY {2} ORDER BY COUNT({3}) DESC",
                                                 Localizer.FileDirectoryField, Localizer.DocTable, Localizer.FileDirectoryField, Localizer.FileDirectoryField)
            DefaultFolder = DBConnection.GetValue(sqlCmd)
        End If

        ' A blank query result falls back to the literal "C:\".
        If DefaultFolder = "" Then DefaultFolder = "C:\"
        If Not DefaultFolder.EndsWith("\") Then DefaultFolder &= "\"

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, DefaultFolder)
        Return DefaultFolder
    End Function
    ''' <summary>
    ''' Produces the same folder modes in a short display form that starts with "...\" and has no
    ''' base directory. Unlike GetFileDirectory, modes 1 and 5 work from NumberVal itself rather
    ''' than NumberVal + 1. Modes 3 and 4 return fixed sample text. The result always ends in "\".
    ''' </summary>
    Friend Shared Function GetModifiedFileDirectory(frm As AutoNumberFormat) As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)

        Dim tmpFld As String = ""
        Dim tmpCreatedFld As String = ""

        Select Case frm.MatchFolderType
            Case 0  'File Count
                Dim tmpFormattingPattern As String = GeneralLibrary.RemoveCharactersInString(frm.FolderNumberFormat.Trim, {"|", "/", ":", "?", "<", ">"})
                tmpFormattingPattern = Replace(tmpFormattingPattern, "*", "#")
                If tmpFormattingPattern = "" Then
                    tmpCreatedFld = frm.FolderNumber
                Else
                    If InStr(tmpFormattingPattern, "0") <= 0 And InStr(tmpFormattingPattern, "#") <= 0 Then
                        tmpCreatedFld = frm.FolderNumber
                    Else
                        Try
                            tmpCreatedFld = Strings.Format(frm.FolderNumber, tmpFormattingPattern)
                        Catch ex As Exception
                            tmpCreatedFld = frm.FolderNumber
                            Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & frm.FolderNumber.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        End Try
                    End If
                End If

                ' The relative "...\" string is what GetRegisteredFileCount receives in the loop
                ' below.
                tmpFld = "...\" & tmpCreatedFld

                Dim tmpCreatePath As Integer = frm.FolderNumber

                While (Application.GetRegisteredFileCount(tmpFld) >= frm.MaxFileCount)
                    tmpCreatePath += 1
                    If tmpFormattingPattern = "" Then
                        tmpCreatedFld = tmpCreatePath
                    Else
                        If InStr(tmpFormattingPattern, "0") <= 0 And InStr(tmpFormattingPattern, "#") <= 0 Then
                            tmpCreatedFld = tmpCreatePath
                        Else
                            Try
                                tmpCreatedFld = Strings.Format(frm.FolderNumber, tmpFormattingPattern)
                            Catch ex As Exception
                                tmpCreatedFld = frm.FolderNumber
                                Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & frm.FolderNumber.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                            End Try
                        End If
                    End If

                    tmpFld = "...\" & tmpCreatedFld
                End While

            Case 1  'MatchAutonumberFolder
                Dim tmpFormattingPattern As String = GeneralLibrary.RemoveCharactersInString(frm.FolderNumberFormat.Trim, {"|", "/", ":", "?", "<", ">"})
                Dim tmpFormattingPattern_NumDigits As Integer = 0
                'For Each folder... how many 0 digits at end of forder string
                Dim strCount As Integer = tmpFormattingPattern.Length
                While strCount > 0
                    If Mid(tmpFormattingPattern, strCount, 1) = "0" Then
                        tmpFormattingPattern_NumDigits += 1
                    ElseIf Mid(tmpFormattingPattern, strCount, 1) = "*" Then
                        strCount = 0
                    End If
                    strCount -= 1
                End While

                Dim tmpFrmNumString As String = ""
                ' This uses the same rounding as GetFileDirectory but on NumberVal. With 2 digits,
                ' 4567 gives "4500"; 99 gives "0".
                If frm.NumberVal.ToString.Length < tmpFormattingPattern_NumDigits + 1 Then
                    tmpFrmNumString = "0"
                ElseIf frm.NumberVal.ToString.Length > tmpFormattingPattern_NumDigits Then
                    tmpFrmNumString = Left(frm.NumberVal.ToString, frm.NumberVal.ToString.Length - tmpFormattingPattern_NumDigits)
                    tmpFrmNumString = tmpFrmNumString.PadRight(frm.NumberVal.ToString.Length, "0")
                Else
                    tmpFrmNumString = 1 & tmpFrmNumString.PadRight(tmpFormattingPattern_NumDigits, "0")
                End If

                tmpFormattingPattern = Replace(tmpFormattingPattern, "*", "#")


                Try
                    ' Convert.ToInt32 throws for values beyond Int32. The catch then uses the
                    ' unformatted string as the folder name.
                    tmpCreatedFld = Strings.Format(Convert.ToInt32(tmpFrmNumString), tmpFormattingPattern)
                Catch ex As Exception
                    tmpCreatedFld = tmpFrmNumString
                    Log.WriteError("Format(" & frm.Id.ToString & ") could not format: " & tmpFrmNumString.ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
                End Try


                tmpFld = "...\" & tmpCreatedFld

            Case 2  'MatchProjFolder
                tmpCreatedFld = "Project1\Sub-Project1"
                tmpFld = "...\" & tmpCreatedFld
            Case 3  'MatchCategory
                ' Category and user-path modes show fixed illustrative folders instead of looking
                ' anything up.
                tmpFld = "...\Brackets\L-Brackets\"
            Case 4  'UserPath
                tmpFld = "...\User Files\"
            Case 5  'FileCountAndMatchAutonumberFolder
                Dim tmpFldStr As String = ""
                Dim tmpPrevFld As String = ""
                Dim mT As Integer = frm.MaxFileCount
                ' Limit 100 and NumberVal 250 give mT 300 and folder "200-300", or "0200-0300"
                ' with 4 digits. At a boundary it differs from GetFileDirectory: NumberVal 300
                ' gives "200-300" here, but "300-400" there, because that method uses 301.
                While frm.NumberVal > mT
                    mT += frm.MaxFileCount
                End While

                tmpPrevFld = (mT - frm.MaxFileCount).ToString
                tmpFldStr = mT.ToString

                While tmpPrevFld.Length < frm.FolderNumberDigits
                    tmpPrevFld = "0" & tmpPrevFld
                End While

                While tmpFldStr.Length < frm.FolderNumberDigits
                    tmpFldStr = "0" & tmpFldStr
                End While

                tmpCreatedFld = tmpPrevFld & "-" & tmpFldStr

                tmpFld = "...\" & tmpCreatedFld

        End Select

        If Not Microsoft.VisualBasic.Right(tmpFld, 1) = "\" Then
            tmpFld &= "\"
        End If
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & tmpFld)
        Return tmpFld

    End Function
    ''' <summary>
    ''' Returns the format's next part number: NumberVal + 1 run through NumberFormat.
    ''' </summary>
    Friend Shared Function GetPartNumber(frm As AutoNumberFormat) As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)
        Dim partNumb As String = GetPartNumber(frm.NumberFormat, frm.NumberVal)

        Return partNumb
    End Function
    ''' <summary>
    ''' Builds a WPF pack-style resource path into the SelnoTix assembly's Images folder. For
    ''' example, "Format.png" gives "/SelnoTix;component/Images/Format.png".
    ''' </summary>
    Friend Shared Function GetBitMap(Name As String) As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, Name)
        Dim tmp As String = String.Format("/SelnoTix;component/Images/{0}", Name)
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, Name & "|" & tmp)
        Return tmp
    End Function
    ''' <summary>
    ''' Appends without checking for duplicates. Both LoadFormat and callers that edit categories go
    ''' through this method.
    ''' </summary>
    Friend Shared Sub AddToLinkedCategories(frm As AutoNumberFormat, linkedCat As String)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & linkedCat)

        frm.LinkedCategories.Add(linkedCat)

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString & "|" & linkedCat)
    End Sub
    ''' <summary>
    ''' Walks the category tree recursively. A category is checked when its LinkedCategoryString
    ''' appears in frm.LinkedCategories, ignoring case. Only checked categories have their children
    ''' visited. Children of an unchecked category keep whatever IsChecked they already had.
    ''' </summary>
    Friend Shared Sub LoadLinkedCategories(frm As AutoNumberFormat, TopCats As ObjectModel.ObservableCollection(Of AutoNumberCategory))
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)

        If Not IsNothing(frm) Then
            For Each cAutoNumberCat As AutoNumberCategory In TopCats
                ' This Contains overload with a comparer is the LINQ Enumerable extension, so it
                ' scans the list linearly.
                If frm.LinkedCategories.Contains(cAutoNumberCat.LinkedCategoryString, StringComparer.OrdinalIgnoreCase) Then
                    cAutoNumberCat.IsChecked = True 'we found it, so evaluate it's children
                    LoadLinkedCategories(frm, cAutoNumberCat.MyChildren)
                Else
                    cAutoNumberCat.IsChecked = False
                End If
            Next
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id.ToString)
    End Sub
    ''' <summary>
    ''' Expects dr to hold the ID in column 0, the name in column 1 and a nullable SubTree in column
    ''' 2. Unparsable IDs or SubTree values are ignored, leaving the category's previous values. The
    ''' grandchild count costs two database queries before the category is added.
    ''' </summary>
    Friend Shared Sub AddCategoryToCollection(col As ObjectModel.ObservableCollection(Of AutoNumberCategory), dr As DataRow, ByRef cat As AutoNumberCategory)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim sid As String = dr(0).ToString
        Dim sval As String = dr(1).ToString

        Try
            cat.Id = Int64.Parse(sid)
        Catch ex As Exception
        End Try

        cat.Name = sval

        If Not IsDBNull(dr(2)) Then
            Try
                cat.SubTree = Int64.Parse(dr(2).ToString)
            Catch ex As Exception

            End Try
        End If

        ' Runs before col.Add, so the category already has its count when the collection notifies
        ' listeners.
        SetNumberOfGrandChildren(cat)

        col.Add(cat)
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Counts the category's grandchildren as the sum of two queries: the children of its direct
    ''' children, and the children of any subtrees its direct children point to. For example, two
    ''' children with 3 children each, plus one child whose SubTree has 4 children, gives 6 + 4 =
    ''' 10.
    ''' </summary>
    Friend Shared Sub SetNumberOfGrandChildren(cat As AutoNumberCategory)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, cat.Name)

        Dim tmpNum As Int64 = 0
        Dim testId As String = cat.Id.ToString
        ' A category that points to a subtree is counted through the subtree's ID instead of its
        ' own.
        If cat.SubTree > 0 Then testId = cat.SubTree.ToString

        'Get number of non-subtree grandchildren
        Dim sqlCmd As String = String.Format("SELECT COUNT(*) FROM TblCategories WHERE PARENT IN (SELECT ID FROM TblCategories WHERE PARENT = {0})", testId)
        Dim testGC As String = DBConnection.GetValue(sqlCmd, True)
        'Get number of subtree grandchildren
        sqlCmd = String.Format("SELECT COUNT(*) FROM TblCategories WHERE PARENT IN (SELECT SubTree FROM TblCategories WHERE PARENT = {0} AND SUBTREE IS NOT NULL)", testId)
        Dim testSTGC As String = DBConnection.GetValue(sqlCmd, True)

        If Not testGC = "" Then
            If Not testSTGC = "" Then
                ' The starting value 9 never reaches the result, because TryParse always
                ' overwrites its out argument and writes 0 on failure.
                Dim tmpGC As Int64 = 9
                Dim tmpSTGC As Int64 = 0
                Dim parsedGC As Boolean = Int64.TryParse(testGC, tmpGC)
                Dim parsedSTGC As Boolean = Int64.TryParse(testSTGC, tmpSTGC)
                If parsedGC And parsedSTGC Then
                    ' The ToString-and-CLng round trip gives back the same number. When only one
                    ' count parses, only that count is used.
                    tmpNum = CLng((tmpGC + tmpSTGC).ToString)
                ElseIf parsedGC Then
                    tmpNum = CLng(tmpGC.ToString)
                ElseIf parsedSTGC Then
                    tmpNum = CLng(tmpSTGC.ToString)
                End If
            Else
                tmpNum = CLng(testGC)
            End If
        Else
            If Not testSTGC = "" Then
                tmpNum = CLng(testSTGC)
            End If
        End If

        cat.NumberOfGrandChildren = tmpNum

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, cat.Name)
    End Sub
    ''' <summary>
    ''' Sets ConfigPreview to "PartNumber", then the prefix, "ConfigName" and the suffix. A blank or
    ''' whitespace-only prefix or suffix is left out. For example, prefix "-" with no suffix gives
    ''' "PartNumber-ConfigName".
    ''' </summary>
    Friend Shared Sub ResetConfigPreview(frm As AutoNumberFormat)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id)
        Dim cPrefix As String = ""
        Dim cSuffix As String = ""

        If Not (String.IsNullOrEmpty(frm.ConfigurationPrefix) Or String.IsNullOrWhiteSpace(frm.ConfigurationPrefix)) Then
            cPrefix = frm.ConfigurationPrefix
        End If

        If Not (String.IsNullOrEmpty(frm.ConfigurationSuffix) Or String.IsNullOrWhiteSpace(frm.ConfigurationSuffix)) Then
            cSuffix = frm.ConfigurationSuffix
        End If

        frm.ConfigPreview = "PartNumber" & cPrefix & "ConfigName" & cSuffix

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id)
    End Sub
    ''' <summary>
    ''' Fills the three drawing-name samples from the next part number and Application.DrawingExt.
    ''' With DrawingSuffixType 0, even the first drawing gets "01" and the second "02". Any other
    ''' type leaves the first drawing without a suffix and gives the second "01". For example, part
    ''' "00042" with separator "-" gives "00042-01" then "00042-02", or "00042" then "00042-01".
    ''' </summary>
    Friend Shared Sub ResetDrawingExamples(frm As AutoNumberFormat)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id)

        Dim sPartNumb As String = GetPartNumber(frm)

        frm.ExampleOnlyDrawing = sPartNumb & Application.DrawingExt
        If frm.DrawingSuffixType = 0 Then
            frm.ExampleFirstDrawing = sPartNumb & frm.DrawingSuffixSeparator & "01" & Application.DrawingExt
            frm.ExampleSecondDrawing = sPartNumb & frm.DrawingSuffixSeparator & "02" & Application.DrawingExt
        Else
            frm.ExampleFirstDrawing = sPartNumb & Application.DrawingExt
            frm.ExampleSecondDrawing = sPartNumb & frm.DrawingSuffixSeparator & "01" & Application.DrawingExt
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id)
    End Sub
    Friend Shared Sub UpdateJustNumberValue(frm As AutoNumberFormat, nVal As Long)
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id & "|" & nVal.ToString)

        ' The flag is saved first so the NumberVal assignment below does not count as an unsaved
        ' edit of the format.
        Dim OrigChangedValue As Boolean = frm.UnsavedChanges
        Dim SqlCmd As String = String.Format("UPDATE AUTONUMBER SET NUMBERVAL = {0} WHERE ID = {1}", nVal.ToString, frm.Id)
        If DBConnection.ExecuteCommand(SqlCmd) Then
            frm.NumberVal = nVal
            ' Restored only when the update succeeded. On failure neither NumberVal nor the flag
            ' changes.
            frm.UnsavedChanges = OrigChangedValue
        End If

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, frm.Id & "|" & nVal.ToString)
    End Sub
    ''' <summary>
    ''' The drawings (type D) whose file has the extension ext (with its dot), by ID: unique id, ID,
    ''' description, revision, file name and folder.
    ''' </summary>
    Friend Shared Function GetOtherCadDrawings(ext As String) As DataTable
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ext)
        ' "?" is a positional parameter filled with "%" & ext, so LIKE matches file names ending
        ' in ext. For example, ".dat" becomes "%.dat". Only rows whose type field is 'D' are
        ' returned, sorted by ID.
        Dim sql As String = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5} FROM {6} WHERE {7} = 'D' AND {4} LIKE ? ORDER BY {1}",
            Localizer.UidField, Localizer.IdField, Localizer.Description, Localizer.RevField, Localizer.FileNameField, Localizer.FileDirectoryField, Localizer.DocTable, Localizer.TField)
        Dim drawings As DataTable = DBConnection.GetDataTable(sql, MyMwPdmApi.ConnStr, "%" & ext)
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, ext & "|" & drawings.Rows.Count.ToString)
        Return drawings
    End Function
    ''' <summary>
    ''' Reads state, revision, file name and checked-out user in four separate lookups. The state
    ''' text is matched case-insensitively against the localized names, and anything unmatched
    ''' becomes Invalid.
    ''' </summary>
    Friend Shared Sub LoadAllProperties(doc As IDocument)
        doc.SState = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.StateField)
        doc.Revision = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.RevField)
        doc.FileName = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.FileNameField)
        doc.CheckedOutBy = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.CheckOutBy)

        ' This mapping is repeated in LoadState, so a change to one must be made to the other.
        Select Case doc.SState.ToUpper
            Case Localizer.NewState.ToUpper
                doc.State = DocState._New
            Case Localizer.CheckedOutString.ToUpper
                doc.State = DocState.CheckedOut
            Case Localizer.CheckedInState.ToUpper
                doc.State = DocState.CheckedIn
            Case Localizer.ReleasedState.ToUpper
                doc.State = DocState.Released
            Case Localizer.ObsoleteState.ToUpper
                doc.State = DocState.Obsolete
            Case Else
                doc.State = DocState.Invalid
        End Select
    End Sub
    ''' <summary>
    ''' Refreshes only the revision, with a single lookup.
    ''' </summary>
    Friend Shared Sub LoadRevision(doc As IDocument)
        doc.Revision = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.RevField)
    End Sub
    ''' <summary>
    ''' Refreshes the state text and maps it to DocState, comparing against Localizer's state names
    ''' in upper case. Unmatched text becomes Invalid. Every document helper below calls this first,
    ''' so decisions use the database's current state instead of a cached one.
    ''' </summary>
    Friend Shared Sub LoadState(doc As IDocument)
        doc.SState = DBConnection.GetDocumentValue(doc.Unique_Id, Localizer.StateField)

        Select Case doc.SState.ToUpper
            Case Localizer.NewState.ToUpper
                doc.State = DocState._New
            Case Localizer.CheckedOutString.ToUpper
                doc.State = DocState.CheckedOut
            Case Localizer.CheckedInState.ToUpper
                doc.State = DocState.CheckedIn
            Case Localizer.ReleasedState.ToUpper
                doc.State = DocState.Released
            Case Localizer.ObsoleteState.ToUpper
                doc.State = DocState.Obsolete
            Case Else
                doc.State = DocState.Invalid
        End Select
    End Sub
    ''' <summary>
    ''' Checks a document in only when it is checked out, and reports an already checked-in document
    ''' as success without doing anything. Any other state fails.
    ''' </summary>
    Friend Shared Function CheckInDoc(doc As IDocument) As Boolean
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id)
        Dim Success As Boolean = True
        LoadState(doc)
        ' SILENT_MODE and NO_INPUT_ON_CHECKIN are saved, forced to "1" for the command, and then
        ' put back to their saved values.
        If doc.State = DocState.CheckedOut Then
            Dim origSilentMode As String = MyMwPdmApi.GetOption("SILENT_MODE")
            Dim OrigNoInCheckIN As String = MyMwPdmApi.GetOption("NO_INPUT_ON_CHECKIN")
            MyMwPdmApi.SetOption("SILENT_MODE", "1")
            MyMwPdmApi.SetOption("NO_INPUT_ON_CHECKIN", "1")
            ' The returned result is the command's own result. The state reload below only
            ' refreshes doc; it does not change Success.
            Success = MyMwPdmApi.CallCommandShell("CheckIn", doc.Unique_Id.ToString)
            LoadState(doc)
            MyMwPdmApi.SetOption("SILENT_MODE", origSilentMode)
            MyMwPdmApi.SetOption("NO_INPUT_ON_CHECKIN", OrigNoInCheckIN)
        ElseIf doc.State = DocState.CheckedIn Then
            Success = True
        Else
            Success = False
        End If
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id & "|" & Success.ToString)
        Return Success
    End Function
    ''' <summary>
    ''' Renames the current revision to rev and succeeds at once if the revision already matches,
    ''' ignoring case. Only checked-in or checked-out documents can be renamed; a checked-out one is
    ''' checked in first.
    ''' </summary>
    Friend Shared Function RenameRevision(doc As IDocument, rev As String) As Boolean
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id)
        Dim Success As Boolean = True
        LoadState(doc)
        LoadRevision(doc)

        If Not doc.Revision.ToUpper = rev.ToUpper Then
            If doc.State = DocState.CheckedIn Or doc.State = DocState.CheckedOut Then
                Dim OrigSilentMode As String = MyMwPdmApi.GetOption("SILENT_MODE")
                MyMwPdmApi.SetOption("SILENT_MODE", "1")
                ' CheckInDoc changes and restores its own options inside this block, while
                ' SILENT_MODE is already "1".
                If doc.State = DocState.CheckedOut Then
                    Success = CheckInDoc(doc)
                End If
                If Success = True Then
                    ' The new revision comes before the document ID in the command arguments. The
                    ' command is skipped if the check-in failed.
                    Success = MyMwPdmApi.CallCommandShell("RenameCurrentRevision", rev, doc.Unique_Id.ToString)
                End If
                MyMwPdmApi.SetOption("SILENT_MODE", "0")
            Else
                Success = False
            End If
        End If
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id & "|" & Success.ToString)
        Return Success
    End Function
    ''' <summary>
    ''' Increments the revision state only for New or Released documents; other states return False
    ''' without a call. AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE is turned off for the call and
    ''' restored afterwards, so the document is not checked out by the command.
    ''' </summary>
    Friend Shared Function IncrementRevision(doc As IDocument) As Boolean
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id)
        Dim Success As Boolean = True
        LoadState(doc)

        If doc.State = DocState.Released Or doc.State = DocState._New Then
            Dim OrigAutoCheckOut As String = MyMwPdmApi.GetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE")
            Dim OrigSilent As String = MyMwPdmApi.GetOption("SILENT_MODE")
            MyMwPdmApi.SetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE", "0")
            MyMwPdmApi.SetOption("SILENT_MODE", "1")
            Success = MyMwPdmApi.CallCommandShell("IncrementRevisionState", doc.Unique_Id.ToString)
            MyMwPdmApi.SetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE", OrigAutoCheckOut)
            MyMwPdmApi.SetOption("SILENT_MODE", "0")
        Else
            Success = False
        End If
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id & "|" & Success.ToString)
        Return Success
    End Function
    ''' <summary>
    ''' Moves a document to revision rev. A New or Released document gets the NewRevision command
    ''' unless it is Released and already at rev. A checked-in or checked-out document only succeeds
    ''' if it is already at rev, and no command runs. For example, checked out at "B" gives True for
    ''' "B" and False for "C".
    ''' </summary>
    Friend Shared Function NewRevision(doc As IDocument, rev As String) As Boolean
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id)
        Dim Success As Boolean = True
        LoadState(doc)
        LoadRevision(doc)
        If doc.State = DocState.Released Or doc.State = DocState._New Then
            If doc.State = DocState.Released And doc.Revision.ToUpper = rev.ToUpper Then
                'already at the target revision
                Success = False
            End If
            If Success = True Then
                Dim OrigAutoCheckOut As String = MyMwPdmApi.GetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE")
                Dim OrigSilent As String = MyMwPdmApi.GetOption("SILENT_MODE")
                MyMwPdmApi.SetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE", "0")
                MyMwPdmApi.SetOption("SILENT_MODE", "1")
                Success = MyMwPdmApi.CallCommandShell("NewRevision", rev, doc.Unique_Id.ToString)
                MyMwPdmApi.SetOption("AUTOCHECKOUT_AFTER_INCREMENT_REVISION_STATE", OrigAutoCheckOut)
                MyMwPdmApi.SetOption("SILENT_MODE", "0")
            End If
        ElseIf doc.State = DocState.CheckedIn Or doc.State = DocState.CheckedOut Then
            'already at next rev
            If Not doc.Revision.ToUpper = rev.ToUpper Then Success = False
        Else
            Success = False
        End If
        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id & "|" & Success.ToString)
        Return Success
    End Function
    ''' <summary>
    ''' Ensures the document ends up checked out, suppressing input prompts during the process. New
    ''' or Released documents have their revision incremented first and are then checked out without
    ''' opening. Obsolete and unknown states fail. An already checked-out document is accepted as it
    ''' is.
    ''' </summary>
    Friend Shared Function CheckThisOut(doc As IDocument) As Boolean

        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id)
        Dim Success As Boolean = True

        ' The saved option is restored at the end, and no branch returns early, so every path goes
        ' through that restore.
        Dim OrigNoInCheckOut As String = MyMwPdmApi.GetOption("NO_INPUT_ON_CHECKOUT")
        MyMwPdmApi.SetOption("NO_INPUT_ON_CHECKOUT", "1")
        LoadState(doc)

        If Not doc.State = DocState.CheckedOut Then
            Select Case doc.State
                Case DocState._New, DocState.Released
                    'Increment the revision
                    Success = IncrementRevision(doc)
                    If Success Then
                        'Reload state
                        LoadState(doc)
                        ' If the increment leaves any state other than CheckedIn, no checkout is
                        ' attempted. The final check below then decides the result.
                        If doc.State = DocState.CheckedIn Then
                            'Check it out
                            Success = MyMwPdmApi.CallCommandShell("CheckOut", doc.Unique_Id.ToString, "NOOPEN")
                        End If
                    End If
                Case DocState.CheckedIn
                    Success = MyMwPdmApi.CallCommandShell("CheckOut", doc.Unique_Id.ToString, "NOOPEN")

                Case DocState.Obsolete
                    Success = False
                Case Else
                    Success = False
            End Select
        End If

        ' Success is confirmed by reloading the state, not by trusting the command's return value.
        If Success Then
            LoadState(doc)
            If Not doc.State = DocState.CheckedOut Then Success = False
        End If

        MyMwPdmApi.SetOption("NO_INPUT_ON_CHECKOUT", OrigNoInCheckOut)

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, doc.Unique_Id & "|" & Success.ToString)
        Return Success
    End Function
    ''' <summary>
    ''' The result is a Boolean boxed as Object. TRUE, 1, T, YES and Y in any case give True, and
    ''' anything else gives False. A Nothing argument throws on ToUpper.
    ''' </summary>
    Friend Shared Function ConvertStringToBool(s As String) As Object
        Dim tmpResult As Boolean = False
        Select Case s.ToUpper
            Case "TRUE", "1", "T", "YES", "Y"
                tmpResult = True
        End Select
        Return tmpResult
    End Function

    Friend Shared Function ReleaseIsPreRelease(rev As String) As Boolean
        Dim tmpResult As Boolean = False

        ' The type must be exactly AdvancedRevSchema; a derived type does not match. Any other
        ' schema type gives False.
        If UtilityProperties.RevSchema.GetType = GetType(AdvancedRevSchema) Then
            Dim tmpRevSchema As AdvancedRevSchema = DirectCast(UtilityProperties.RevSchema, AdvancedRevSchema)
            If tmpRevSchema.PreReleaseEnabled = True AndAlso tmpRevSchema.PreReleaseList.Contains(rev) Then
                tmpResult = True
            End If
        End If

        Return tmpResult
    End Function
    ''' <summary>
    ''' Same rule as ReleaseIsPreRelease, using the major-release switch and list.
    ''' </summary>
    Friend Shared Function ReleaseIsMajorRelease(rev As String) As Boolean
        Dim tmpResult As Boolean = False

        If UtilityProperties.RevSchema.GetType = GetType(AdvancedRevSchema) Then
            Dim tmpRevSchema As AdvancedRevSchema = DirectCast(UtilityProperties.RevSchema, AdvancedRevSchema)
            If tmpRevSchema.MajorReleaseEnabled = True AndAlso tmpRevSchema.MajorReleaseList.Contains(rev) Then
                tmpResult = True
            End If
        End If

        Return tmpResult
    End Function
    ''' <summary>
    ''' Splits rev at the schema's separator into a major and a minor part. It returns True only
    ''' when both parts appear in their lists and both major and minor releases are enabled. For
    ''' example, with separator ".", "2.3" gives major "2" and minor "3".
    ''' </summary>
    Friend Shared Function ReleaseIsMinorRelease(rev As String, ByRef majorRev As String, ByRef minorRev As String) As Boolean
        Dim tmpResult As Boolean = False
        majorRev = ""
        minorRev = ""

        If UtilityProperties.RevSchema.GetType = GetType(AdvancedRevSchema) Then
            Dim tmpRevSchema As AdvancedRevSchema = DirectCast(UtilityProperties.RevSchema, AdvancedRevSchema)
            If tmpRevSchema.MajorReleaseEnabled = True And tmpRevSchema.MinorReleaseEnabled = True And
                Not (String.IsNullOrEmpty(tmpRevSchema.SeparatorCharacter) Or String.IsNullOrWhiteSpace(tmpRevSchema.SeparatorCharacter)) Then

                ' The separator must sit after the first character and before the last, so ".3"
                ' and "2." are rejected before splitting.
                Dim intChar As Integer = rev.IndexOf(tmpRevSchema.SeparatorCharacter)
                If intChar > 0 And intChar < rev.Length - 1 Then
                    Dim tmpAry() As String = rev.Split(tmpRevSchema.SeparatorCharacter)
                    ' Only the first two pieces are used: "1.2.3" gives major "1" and minor "2".
                    ' The ByRef outputs stay filled even when the list check below fails.
                    If tmpAry.Count > 1 Then
                        majorRev = tmpAry(0)
                        minorRev = tmpAry(1)
                        If tmpRevSchema.MajorReleaseList.Contains(majorRev) And tmpRevSchema.MinorReleaseList.Contains(minorRev) Then
                            tmpResult = True
                        End If
                    End If
                End If
            End If
        End If

        Return tmpResult

    End Function
    ''' <summary>
    ''' Returns True and sets higherRev when one revision ranks above the other. It returns False
    ''' when they are equal ignoring case, both blank, or cannot be ranked. A non-blank revision
    ''' always beats a blank one. The rest of the ranking is set by the active schema's lists or
    ''' counter type.
    ''' </summary>
    Friend Shared Function GetHigherRev(revA As String, revB As String, ByRef higherRev As String) As Boolean
        Dim tmpResult As Boolean = False
        higherRev = ""

        ' Equal revisions, ignoring case, return False and leave higherRev empty.
        If Not revA.ToUpper = revB.ToUpper Then
            If (String.IsNullOrEmpty(revA) Or String.IsNullOrWhiteSpace(revA)) And Not (String.IsNullOrEmpty(revB) Or String.IsNullOrWhiteSpace(revB)) Then
                tmpResult = True
                higherRev = revB
            End If

            If tmpResult = False AndAlso (String.IsNullOrEmpty(revB) Or String.IsNullOrWhiteSpace(revB)) And Not (String.IsNullOrEmpty(revA) Or String.IsNullOrWhiteSpace(revA)) Then
                tmpResult = True
                higherRev = revA
            End If

            If tmpResult = False Then
                ' Advanced ranking: a pre-release is below any major or minor release. Majors are
                ' compared by list position, and a minor is ranked by its major's position.
                If UtilityProperties.RevSchema.GetType = GetType(AdvancedRevSchema) Then
                    Dim tmpRevSchema As AdvancedRevSchema = DirectCast(UtilityProperties.RevSchema, AdvancedRevSchema)
                    Dim revA_Major As String = ""
                    Dim revB_Major As String = ""
                    Dim revA_Minor As String = ""
                    Dim revB_Minor As String = ""

                    'check if both are major releases
                    If ReleaseIsMajorRelease(revA) Then
                        If ReleaseIsMajorRelease(revB) Then
                            ' A later position in MajorReleaseList ranks higher. Equal positions
                            ' set nothing.
                            Dim iA As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revA)
                            Dim iB As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revB)
                            If iA > iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB > iA Then
                                tmpResult = True
                                higherRev = revB
                            End If

                            'check if revA is a major release and revB is a prerelease
                        ElseIf ReleaseIsPreRelease(revB) Then
                            tmpResult = True
                            higherRev = revA

                            'check if revA is a major release and revB is a minor release
                        ElseIf ReleaseIsMinorRelease(revB, revB_Major, revB_Minor) Then
                            ' When the major part matches, the minor release wins. For example,
                            ' "B" against "B.1" gives "B.1".
                            Dim iA As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revA)
                            Dim iB As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revB_Major)
                            If iA > iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB >= iA Then
                                tmpResult = True
                                higherRev = revB
                            End If
                        End If
                    ElseIf ReleaseIsPreRelease(revA) Then
                        'check if revA is a prerelease and revB is a major release
                        If ReleaseIsMajorRelease(revB) Then
                            tmpResult = True
                            higherRev = revB

                            'check if revA and revB are both prereleases
                        ElseIf ReleaseIsPreRelease(revB) Then
                            Dim iA As Integer = tmpRevSchema.PreReleaseList.IndexOf(revA)
                            Dim iB As Integer = tmpRevSchema.PreReleaseList.IndexOf(revB)
                            If iA > iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB > iA Then
                                tmpResult = True
                                higherRev = revB
                            End If

                            'check if revA is a prerelease and revB is a minor release
                        ElseIf ReleaseIsMinorRelease(revB, revB_Major, revB_Minor) Then
                            tmpResult = True
                            higherRev = revB
                        End If
                    ElseIf ReleaseIsMinorRelease(revA, revA_Major, revA_Minor) Then
                        'check if revA is a minor release and revB is a major release
                        If ReleaseIsMajorRelease(revB) Then
                            ' This mirrors the case above: a minor release whose major equals
                            ' revB's major wins, so "B.1" beats "B".
                            Dim iA As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revA_Major)
                            Dim iB As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revB)
                            If iA >= iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB > iA Then
                                tmpResult = True
                                higherRev = revB
                            End If

                            'check if revA is a minor release and revB is a prerelease
                        ElseIf ReleaseIsPreRelease(revB) Then
                            tmpResult = True
                            higherRev = revA

                            'check if revA and revB are both minor releases
                        ElseIf ReleaseIsMinorRelease(revB, revB_Major, revB_Minor) Then
                            ' Two minor releases are compared by major position first, and by
                            ' minor position only when the majors tie. For example, "B.2" beats
                            ' "B.1", and "C.1" beats "B.9".
                            Dim iA As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revA_Major)
                            Dim iB As Integer = tmpRevSchema.MajorReleaseList.IndexOf(revB_Major)
                            If iA > iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB > iA Then
                                tmpResult = True
                                higherRev = revB

                                'check the two minor releases if the major releases are the same
                            ElseIf iA = iB Then
                                ' Minor releases with identical positions set nothing, so the
                                ' method returns False.
                                Dim iAM As Integer = tmpRevSchema.MinorReleaseList.IndexOf(revA_Minor)
                                Dim iBM As Integer = tmpRevSchema.MinorReleaseList.IndexOf(revB_Minor)
                                If iAM > iBM Then
                                    tmpResult = True
                                    higherRev = revA
                                ElseIf iBM > iAM Then
                                    tmpResult = True
                                    higherRev = revB
                                End If
                            End If
                        End If

                    End If
                Else
                    'Simple Revision Schema
                    Dim tmpRevSchema As SimpleRevisionSchema = DirectCast(UtilityProperties.RevSchema, SimpleRevisionSchema)
                    ' Any schema that is not exactly AdvancedRevSchema is cast to
                    ' SimpleRevisionSchema here. DirectCast throws InvalidCastException if it is
                    ' neither.
                    If tmpRevSchema.IsNumericCounter = True Then
                        'compare as integers
                        Dim iA As Integer = -1
                        Dim iB As Integer = -1
                        ' Both values must parse as Integer and be zero or more. For example, "10"
                        ' beats "9", while "-1" or "A" cannot be ranked.
                        If Integer.TryParse(revA, iA) AndAlso Integer.TryParse(revB, iB) Then
                            If iA >= 0 And iB >= 0 Then
                                If iA > iB Then
                                    tmpResult = True
                                    higherRev = revA
                                ElseIf iB > iA Then
                                    tmpResult = True
                                    higherRev = revB
                                End If
                            End If
                        End If
                    ElseIf tmpRevSchema.IsAlphaCounter = True Then
                        'Compare as str
                        Dim revAisAllAlpha As Boolean = AllAlphaCharacters(revA)
                        Dim revBisAllAlpha As Boolean = AllAlphaCharacters(revB)
                        ' For alphabetic counters, length decides first and then the upper-cased
                        ' text. For example, "AA" beats "Z", and "AC" beats "AB".
                        If revAisAllAlpha = True And revBisAllAlpha = True Then
                            'need to determine higher rev
                            If revA.Length > revB.Length Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf revB.Length > revA.Length Then
                                tmpResult = True
                                higherRev = revB
                            Else
                                ' String.CompareTo is culture-sensitive, but that makes no
                                ' difference for the plain A–Z letters the check above allows.
                                Dim tmp As Integer = revA.ToUpper.CompareTo(revB.ToUpper)
                                If tmp > 0 Then
                                    tmpResult = True
                                    higherRev = revA
                                ElseIf tmp < 0 Then
                                    tmpResult = True
                                    higherRev = revB
                                End If
                            End If
                        End If
                    Else
                        'must be a user defined revision schema
                        If tmpRevSchema.RevList.Contains(revA) And tmpRevSchema.RevList.Contains(revB) Then
                            ' User-defined schemas rank by position in RevList. Both revisions
                            ' must be in the list, otherwise nothing is set.
                            Dim iA As Integer = tmpRevSchema.RevList.IndexOf(revA)
                            Dim iB As Integer = tmpRevSchema.RevList.IndexOf(revB)
                            If iA > iB Then
                                tmpResult = True
                                higherRev = revA
                            ElseIf iB > iA Then
                                tmpResult = True
                                higherRev = revB
                            End If
                        End If
                    End If

                End If
            End If
        End If

        Return tmpResult
    End Function
    ''' <summary>
    ''' True only if every character is an ASCII letter A–Z in either case. An empty string returns
    ''' True, and an accented letter counts as non-alphabetic.
    ''' </summary>
    Friend Shared Function AllAlphaCharacters(s As String) As Boolean
        Dim tmpResult As Boolean = True
        For i As Integer = 0 To s.Length - 1
            Select Case s.Substring(i, 1).ToUpper
                Case "A"
                Case "B"
                Case "C"
                Case "D"
                Case "E"
                Case "F"
                Case "G"
                Case "H"
                Case "I"
                Case "J"
                Case "K"
                Case "L"
                Case "M"
                Case "N"
                Case "O"
                Case "P"
                Case "Q"
                Case "R"
                Case "S"
                Case "T"
                Case "U"
                Case "V"
                Case "W"
                Case "X"
                Case "Y"
                Case "Z"
                Case Else
                    'found a non-Alpha character
                    tmpResult = False
                    Exit For
            End Select
        Next

        Return tmpResult
    End Function
    ''' <summary>
    ''' Checks rev against the active schema using the same classification as GetHigherRev. With an
    ''' advanced schema it must be a pre-release, a major release or a valid minor release. With a
    ''' simple schema it must parse as Int64, be all letters, or appear in RevList, depending on the
    ''' counter type.
    ''' </summary>
    Friend Shared Function RevIsValid(rev As String) As Boolean
        Dim tmpResult As Boolean = False

        If UtilityProperties.RevSchema.GetType = GetType(AdvancedRevSchema) Then
            If ReleaseIsPreRelease(rev) Then
                tmpResult = True
            ElseIf ReleaseIsMajorRelease(rev) Then
                tmpResult = True
            Else
                Dim tA As String = ""
                Dim tB As String = ""
                If ReleaseIsMinorRelease(rev, tA, tB) Then
                    tmpResult = True
                End If
            End If
        Else
            'SimpleRevisionSchema
            Dim tmpRevSchema As SimpleRevisionSchema = DirectCast(UtilityProperties.RevSchema, SimpleRevisionSchema)

            If tmpRevSchema.IsNumericCounter Then
                Dim tmpVal As Int64 = 0
                ' Any Int64, negatives included, is valid here, although GetHigherRev ranks only
                ' values of zero or more.
                If Int64.TryParse(rev, tmpVal) Then
                    tmpResult = True
                End If
            ElseIf tmpRevSchema.IsAlphaCounter Then
                ' AllAlphaCharacters returns True for an empty string, so "" counts as valid for
                ' an alphabetic counter.
                If AllAlphaCharacters(rev) = True Then
                    tmpResult = True
                End If
            Else
                'User defined rev schema
                If tmpRevSchema.RevList.Contains(rev) Then
                    tmpResult = True
                End If
            End If

        End If

        Return tmpResult
    End Function
    ''' <summary>
    ''' Formats the number after aNumber with the format pattern. For example, pattern "00000" with
    ''' aNumber 41 gives "00042". If formatting throws, the plain number is returned, such as "42".
    ''' </summary>
    Friend Shared Function GetPartNumber(aFormat As String, aNumber As Long) As String
        Log.TraceStart("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, {aFormat, aNumber})

        Dim partNumb As String = ""
        ' Unlike the folder helpers, "\" is also removed, so a part number cannot contain a path
        ' separator.
        Dim tmpFormattingPattern As String = GeneralLibrary.RemoveCharactersInString(aFormat, {"|", "\", "/", ":", "?", "<", ">"})
        tmpFormattingPattern = Replace(tmpFormattingPattern, "*", "#")
        Try
            ' The + 1 here is why every caller passes the last used number, not the next one.
            partNumb = Strings.Format(aNumber + 1, tmpFormattingPattern)
        Catch ex As Exception
            Log.WriteError(String.Format("Format({0}) could not format: ", aFormat) & (aNumber + 1).ToString & ", " & tmpFormattingPattern, ex, "UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString)
            partNumb = (aNumber + 1).ToString
        End Try

        Log.TraceEnd("UtilityMethods", System.Reflection.MethodBase.GetCurrentMethod.ToString, {aFormat, aNumber})
        Return partNumb
    End Function
    ''' <summary>
    ''' Reserves a block of numbers with one command text holding two statements. The first records
    ''' a reservation row for the current user that starts and ends at the format's current
    ''' NumberVal and NumberVal + count. The second advances NumberVal by the count. For example,
    ''' NumberVal 100 and a count of 10 give a row with start 100, end 110 and current 100, and
    ''' NumberVal becomes 110.
    ''' </summary>
    Friend Shared Function ReserveNumbers(aFormat As AutoNumberFormat, numberToReserve As Integer) As Boolean
        ' The INSERT reads NumberVal before the UPDATE in the same batch, so the reservation row
        ' records the block's starting value.
        Dim sqlCmd As String = String.Format("INSERT INTO AutoNumber_Reserve (UserId, FormatId, StartNumber, EndNumber, CurrentNumber) " &
                                         "SELECT '{0}', {1}, NumberVal, NumberVal + {2}, NumberVal FROM AUTONUMBER WHERE ID = {3} " &
                                         "UPDATE AUTONUMBER SET NUMBERVAL = NUMBERVAL + {4} WHERE ID = {5}",
                                         MyMwPdmApi.MyUserId.Replace("'", "''"), aFormat.Id, numberToReserve, aFormat.Id, numberToReserve, aFormat.Id)

        Return DBConnection.ExecuteCommand(sqlCmd)
    End Function

End Class
