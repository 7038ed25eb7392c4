''' <summary>
''' Loads the autonumber formats on a background thread and preselects one for the current save
''' type, then records the user's choice. StartBackgroundLoad hands off to BackgroundProcessing,
''' which calls back into BackgroundWorker_MainWork_BackgroundThread on the worker thread. That
''' method fills TopLevelObjects through LoadAll. It then tries the existing document's format, then
''' the last format used for MySaveType, then the first format, stopping at the first that succeeds.
''' SaveSelectedFormat writes the selected Id back to the Application setting for MySaveType, and
''' MySaveType also drives JustVisible.
''' </summary>
Friend Class DC_FormatList
    Inherits DC_Base
    Implements IBackgroundWorkerHelper
    Private Property _justVisible As Boolean = False
    Public Property JustVisible As Boolean
        Get
            Return _justVisible
        End Get
        Set(value As Boolean)
            _justVisible = value
            OnPropertyChanged("JustVisible")
        End Set
    End Property
    Private Property _mySaveType As SaveType
    Public Property MySaveType As SaveType
        Get
            Return _mySaveType
        End Get
        Set(value As SaveType)
            _mySaveType = value
            OnPropertyChanged("MySaveType")
            ' Every assignment to MySaveType overwrites JustVisible, so any JustVisible value set
            ' before MySaveType is lost.
            If value = SaveType.Adw Then
                'Disable formats to maintain collections
                JustVisible = True
            Else
                JustVisible = False
            End If
        End Set
    End Property
    Private Property _existingUid As Long = 0
    Public Property ExistingUid As Long
        Get
            Return _existingUid
        End Get
        Set(value As Long)
            _existingUid = value
            OnPropertyChanged("ExistingUid")
        End Set
    End Property
    ''' <summary>
    ''' The processor is created with Me so it can call this class's IBackgroundWorkerHelper
    ''' implementation when StartProcessing runs.
    ''' </summary>
    Private Property _myBackgroundProcessor As New BackgroundProcessing(Me)
    Public ReadOnly Property MyBackgroundProcessor As BackgroundProcessing
        Get
            Return _myBackgroundProcessor
        End Get
    End Property
    Public Sub StartBackgroundLoad()
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        MyBackgroundProcessor.StartProcessing("Loading", "Please wait", "", -1, "", -2, "")
    End Sub
    Public Sub BackgroundWorker_MainWork_BackgroundThread() Implements IBackgroundWorkerHelper.BackgroundWorker_MainWork_BackgroundThread
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        LoadAll()
        ' The three selection attempts below are chained: each runs only while selected is still
        ' False, so an earlier match takes priority.
        FormatInCollection = IsFormatInCollection()
        If FormatInCollection Then
            Dim selected As Boolean = False
            ' ExistingUid defaults to 0, so the existing-document lookup runs only when a caller
            ' has set a positive uid.
            If ExistingUid > 0 Then
                selected = SelectFormatForExistingUid()
            End If
            If Not selected Then
                ' SaveType.JustShow and any other value match no case here, so selection falls
                ' through to SelectFirstFormat.
                Select Case MySaveType
                    Case SaveType.SaveAs
                        selected = SelectThisFormat(Application.LastSaveAsFormat)
                    Case SaveType.Rename
                        selected = SelectThisFormat(Application.LastRenameFormat)
                    Case SaveType.Adw
                        selected = SelectThisFormat(Application.LastAdwFormat)
                End Select
            End If
            If Not selected Then
                SelectFirstFormat()
            End If
        Else
            ' Going through the MySaveType setter also sets JustVisible to False and raises both
            ' change notifications.
            MySaveType = SaveType.JustShow
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub
    Friend Function SelectFormatForExistingUid() As Boolean
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        Dim result As Boolean = False
        Dim uid As Long = 0
        'Need to check if there is a template on the existing object, and if there is whether the format is in the collection
        'Get the existing template format
        Dim eSql As String = String.Format("SELECT AUTONUMBER_INITIAL_FORMAT FROM {0} WHERE {1} = {2}", SharedCode.Localizer.DocTable, SharedCode.Localizer.UidField, ExistingUid.ToString)
        ' An empty result covers both a missing row and an empty AUTONUMBER_INITIAL_FORMAT column;
        ' either way uid stays 0 and the method returns False.
        Dim existingFormat As String = SharedCode.DBConnection.GetValue(eSql)
        If Not existingFormat = "" Then
            'If there is a format, it is the number and not the uid of the row
            'Need to check if there is a row with that number
            Dim formatNumber As Long = 0
            ' Non-numeric text fails TryParse and leaves uid at 0. For example, "17" queries
            ' AUTONUMBER for ID 17, and if that returns "17", SelectThisFormat(17) is called.
            If Long.TryParse(existingFormat, formatNumber) Then
                eSql = String.Format("SELECT ID FROM AUTONUMBER WHERE ID = {0}", formatNumber.ToString)
                Dim value As String = SharedCode.DBConnection.GetValue(eSql)
                If Not value = "" Then
                    If Not Long.TryParse(value, uid) Then
                        uid = 0
                    End If
                End If
            End If
        End If
        ' The value is used only if the AUTONUMBER row exists. A stored number with no matching
        ' row selects nothing, and the caller falls back to the last-used format.
        If uid > 0 Then
            result = SelectThisFormat(uid)
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, result.ToString)
        Return result
    End Function
    Friend Function SelectThisFormat(uid As Long) As Boolean
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, uid.ToString)
        Dim result As Boolean = False
        ' A uid of 0 or less skips both searches and returns False, so unset Last*Format values
        ' fall through to the next attempt.
        If uid > 0 Then
            For Each obj As Object In TopLevelObjects
                ' GetType Is compares the exact runtime type, so an object of a type derived from
                ' AutoNumberFormat is not matched here.
                If obj.GetType Is GetType(AutoNumberFormat) Then
                    Dim aFormat As AutoNumberFormat = obj
                    If aFormat.Id = uid Then
                        result = True
                        SelectedObject = obj
                        aFormat.IsSelected = True
                        Exit For
                    End If
                End If
            Next
            ' Top-level formats are searched first. A format with the same Id inside a binder is
            ' reached only when no top-level match exists.
            If Not result Then
                'If not found, look through all formats under book binders
                For Each obj As Object In TopLevelObjects
                    If obj.GetType Is GetType(AutoNumberBinder) Then
                        Dim aBinder As AutoNumberBinder = obj
                        For Each aFormat As AutoNumberFormat In aBinder.Formats
                            If aFormat.Id = uid Then
                                'If found, set binder to Expanded
                                aBinder.IsExpanded = True
                                result = True
                                SelectedObject = aFormat
                                aFormat.IsSelected = True
                                Exit For
                            End If
                        Next
                        ' The inner Exit For leaves only the Formats loop, so this check is needed
                        ' to stop scanning further binders.
                        If result Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, uid.ToString & "|" & result.ToString)
        Return result
    End Function
    Friend Sub LoadAll()
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        UtilityMethods.LoadTopLevelObjects(TopLevelObjects, False)
        SharedCode.Log.WriteDebug("After load Top Level Objects")
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub
    Friend Sub SaveSelectedFormat(continueUse As Boolean)
        SharedCode.Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
        ' With nothing selected, no setting is written and the stored formats stay as they were.
        If Not IsNothing(SelectedFormat) Then
            Select Case MySaveType
                Case SaveType.SaveAs
                    ' The Last*Format value is always updated for the matching type and is what
                    ' the next load preselects. The non-Last setting is written only when
                    ' continueUse is True. JustShow writes nothing.
                    Application.LastSaveAsFormat = SelectedFormat.Id
                    If continueUse Then
                        Application.SaveAsFormat = SelectedFormat.Id
                    End If
                Case SaveType.Rename
                    Application.LastRenameFormat = SelectedFormat.Id
                    If continueUse Then
                        Application.RenameFormat = SelectedFormat.Id
                    End If
                Case SaveType.Adw
                    Application.LastAdwFormat = SelectedFormat.Id
                    If continueUse Then
                        Application.AdwFormat = SelectedFormat.Id
                    End If
            End Select
        End If
        SharedCode.Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.ToString, "")
    End Sub
End Class
