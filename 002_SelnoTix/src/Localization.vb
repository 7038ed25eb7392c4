''' <summary>
''' Resolves the display names of database tables, fields and document states through the message
''' catalogue of Shared_Code.MyMwPdmApi.MwPdmApp, so other code can refer to them by a fixed
''' internal key. Each read-only property has a private backing property that starts as Nothing. On
''' its first read, the property calls one of three lookup functions with a literal key and stores
''' the answer; later reads return the stored string without asking the catalogue again. The three
''' functions differ only in how they wrap the key into a message id, and each falls back to the
''' bare key when the catalogue gives no text.
''' </summary>
Friend Class Localization


    ''' <summary>
    ''' Backing store for DocTable, where Nothing means not yet resolved. GetLocalizedTable always
    ''' returns either catalogue text or its non-empty key, so after the first read this never holds
    ''' Nothing again, and the catalogue is asked once per Localization instance.
    ''' </summary>
    Private Property _docTable As String

    ''' <summary>
    ''' Resolves message id NAME_DOCUMENT_TABLE. If the catalogue has no text for it, callers get
    ''' the literal DOCUMENT instead of an empty name.
    ''' </summary>
    Friend ReadOnly Property DocTable As String
        Get
            ' The IsNothing test, not an empty-string test, decides whether to look up. A cached
            ' result is therefore reused even if it is the fallback key.
            If IsNothing(_docTable) Then
                _docTable = GetLocalizedTable("DOCUMENT")
            End If
            Return _docTable
        End Get
    End Property
    Private Property _revTable As String
    ''' <summary>
    ''' Resolves NAME_REVISIONS_TABLE, or REVISIONS when no text is defined. The result is cached in
    ''' _revTable under the same Nothing-means-unresolved rule.
    ''' </summary>
    Friend ReadOnly Property RevTAble As String
        Get
            If IsNothing(_revTable) Then
                _revTable = GetLocalizedTable("REVISIONS")
            End If
            Return _revTable
        End Get
    End Property

    Private Property _pcTable As String
    ''' <summary>
    ''' Resolves NAME_PARENT_CHILD_TABLE, falling back to PARENT_CHILD.
    ''' </summary>
    Friend ReadOnly Property PcTable As String
        Get
            If IsNothing(_pcTable) Then
                _pcTable = GetLocalizedTable("PARENT_CHILD")
            End If
            Return _pcTable
        End Get
    End Property

    ''' <summary>
    ''' From here to the state properties, every key goes through GetLocalizedField, which looks it
    ''' up as NAME_FIELD_ followed by the key.
    ''' </summary>
    Private Property _uidField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_UNIQUE_ID. The result lives in _uidField for the life of this instance,
    ''' so a catalogue changed later is not seen here.
    ''' </summary>
    Friend ReadOnly Property UidField As String
        Get
            If IsNothing(_uidField) Then
                _uidField = GetLocalizedField("UNIQUE_ID")
            End If
            Return _uidField
        End Get
    End Property

    Private Property _docUidField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_DOCUMENT_UNIQUE_ID, or DOCUMENT_UNIQUE_ID when no text exists.
    ''' </summary>
    Friend ReadOnly Property DocUidField As String
        Get
            If IsNothing(_docUidField) Then
                _docUidField = GetLocalizedField("DOCUMENT_UNIQUE_ID")
            End If
            Return _docUidField
        End Get
    End Property

    Private Property _childUidField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_CHILD_UNIQUE_ID. It is paired with ParentUidField below, and each is
    ''' resolved and cached separately.
    ''' </summary>
    Friend ReadOnly Property ChildUidField As String
        Get
            If IsNothing(_childUidField) Then
                _childUidField = GetLocalizedField("CHILD_UNIQUE_ID")
            End If
            Return _childUidField
        End Get
    End Property

    Private Property _parentUidField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_PARENT_UNIQUE_ID, falling back to PARENT_UNIQUE_ID.
    ''' </summary>
    Friend ReadOnly Property ParentUidField As String
        Get
            If IsNothing(_parentUidField) Then
                _parentUidField = GetLocalizedField("PARENT_UNIQUE_ID")
            End If
            Return _parentUidField
        End Get
    End Property

    Private Property _idField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_ID, which is a different message from the UNIQUE_ID one used by
    ''' UidField.
    ''' </summary>
    Friend ReadOnly Property IdField As String
        Get
            If IsNothing(_idField) Then
                _idField = GetLocalizedField("ID")
            End If
            Return _idField
        End Get
    End Property

    Private Property _descriptionField As String
    Friend ReadOnly Property DescriptionField As String
        Get
            If IsNothing(_descriptionField) Then
                _descriptionField = GetLocalizedField("DESCRIPTION")
            End If
            Return _descriptionField
        End Get
    End Property

    Private Property _revisionField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_REVISION, the field name, as opposed to RevTAble, which resolves the
    ''' table name.
    ''' </summary>
    Friend ReadOnly Property RevisionField As String
        Get
            If IsNothing(_revisionField) Then
                _revisionField = GetLocalizedField("REVISION")
            End If
            Return _revisionField
        End Get
    End Property

    Private Property _stateField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_STATE. The state values themselves come from the GetLocalizedState
    ''' properties further down.
    ''' </summary>
    Friend ReadOnly Property StateField As String
        Get
            If IsNothing(_stateField) Then
                _stateField = GetLocalizedField("STATE")
            End If
            Return _stateField
        End Get
    End Property

    Private Property _tField As String
    ''' <summary>
    ''' Looks up NAME_FIELD_T and falls back to the single letter T when no text is defined.
    ''' </summary>
    Friend ReadOnly Property TField As String
        Get
            If IsNothing(_tField) Then
                _tField = GetLocalizedField("T")
            End If
            Return _tField
        End Get
    End Property


    Private Property _checkedOutByField As String
    ''' <summary>
    ''' The key passed is CHECK_OUT_BY, not the property's own wording, so the message id is
    ''' NAME_FIELD_CHECK_OUT_BY.
    ''' </summary>
    Friend ReadOnly Property CheckedOutByField As String
        Get
            If IsNothing(_checkedOutByField) Then
                _checkedOutByField = GetLocalizedField("CHECK_OUT_BY")
            End If
            Return _checkedOutByField
        End Get
    End Property

    Private Property _checkedOutDateField As String
    ''' <summary>
    ''' Key CHECK_OUT_DATE, giving message id NAME_FIELD_CHECK_OUT_DATE.
    ''' </summary>
    Friend ReadOnly Property CheckedOutDateField As String
        Get
            If IsNothing(_checkedOutDateField) Then
                _checkedOutDateField = GetLocalizedField("CHECK_OUT_DATE")
            End If
            Return _checkedOutDateField
        End Get
    End Property

    Private Property _frozenBy As String
    ''' <summary>
    ''' This property has no Field suffix but resolves like the others, via NAME_FIELD_FROZEN_BY.
    ''' </summary>
    Friend ReadOnly Property FrozenBy As String
        Get
            If IsNothing(_frozenBy) Then
                _frozenBy = GetLocalizedField("FROZEN_BY")
            End If
            Return _frozenBy
        End Get
    End Property

    Private Property _frozenDate As String
    Friend ReadOnly Property FrozenDate As String
        Get
            If IsNothing(_frozenDate) Then
                _frozenDate = GetLocalizedField("FROZEN_DATE")
            End If
            Return _frozenDate
        End Get
    End Property

    Private Property _activeRev As String
    ''' <summary>
    ''' The key is ACTIVE_REVISION, spelled out in full, giving NAME_FIELD_ACTIVE_REVISION.
    ''' </summary>
    Friend ReadOnly Property ActiveRev As String
        Get
            If IsNothing(_activeRev) Then
                _activeRev = GetLocalizedField("ACTIVE_REVISION")
            End If
            Return _activeRev
        End Get
    End Property

    Private Property _adwTimeStamp As String
    Friend ReadOnly Property AdwTimeStamp As String
        Get
            If IsNothing(_adwTimeStamp) Then
                _adwTimeStamp = GetLocalizedField("ADW_TIME_STAMP")
            End If
            Return _adwTimeStamp
        End Get
    End Property

    Private Property _cadUpdateStamp As String
    ''' <summary>
    ''' Resolves NAME_FIELD_CAD_UPDATE_STAMP. DocCadUpdateStamp below uses a separate key with a
    ''' DOCUMENT_ prefix.
    ''' </summary>
    Friend ReadOnly Property CadUpdateStamp As String
        Get
            If IsNothing(_cadUpdateStamp) Then
                _cadUpdateStamp = GetLocalizedField("CAD_UPDATE_STAMP")
            End If
            Return _cadUpdateStamp
        End Get
    End Property

    Private Property _companyId As String
    Friend ReadOnly Property CompanyId As String
        Get
            If IsNothing(_companyId) Then
                _companyId = GetLocalizedField("COMPANY_ID")
            End If
            Return _companyId
        End Get
    End Property

    Private Property _configState As String
    Friend ReadOnly Property ConfigState As String
        Get
            If IsNothing(_configState) Then
                _configState = GetLocalizedField("CONFIGURATION_STATE")
            End If
            Return _configState
        End Get
    End Property

    Private Property _copiedFromId As String
    Friend ReadOnly Property CopiedFromId As String
        Get
            If IsNothing(_copiedFromId) Then
                _copiedFromId = GetLocalizedField("COPIED_FROM_ID")
            End If
            Return _copiedFromId
        End Get
    End Property

    Private Property _copiedFromUid As String
    Friend ReadOnly Property CopiedFromUid As String
        Get
            If IsNothing(_copiedFromUid) Then
                _copiedFromUid = GetLocalizedField("COPIED_FROM_UNIQUE_ID")
            End If
            Return _copiedFromUid
        End Get
    End Property

    Private Property _dbwTaskUid As String
    ''' <summary>
    ''' The key uses the plural TASKS, giving NAME_FIELD_DBW_TASKS_UNIQUE_ID, and falls back to
    ''' DBW_TASKS_UNIQUE_ID.
    ''' </summary>
    Friend ReadOnly Property DbwTaskUid As String
        Get
            If IsNothing(_dbwTaskUid) Then
                _dbwTaskUid = GetLocalizedField("DBW_TASKS_UNIQUE_ID")
            End If
            Return _dbwTaskUid
        End Get
    End Property

    Private Property _dbwarmClass As String
    Friend ReadOnly Property DbwarmClass As String
        Get
            If IsNothing(_dbwarmClass) Then
                _dbwarmClass = GetLocalizedField("DBWARM_CLASS")
            End If
            Return _dbwarmClass
        End Get
    End Property

    Private Property _docCadUpdateStamp As String
    ''' <summary>
    ''' Resolves NAME_FIELD_DOCUMENT_CAD_UPDATE_STAMP, which is distinct from the CadUpdateStamp
    ''' message.
    ''' </summary>
    Friend ReadOnly Property DocCadUpdateStamp As String
        Get
            If IsNothing(_docCadUpdateStamp) Then
                _docCadUpdateStamp = GetLocalizedField("DOCUMENT_CAD_UPDATE_STAMP")
            End If
            Return _docCadUpdateStamp
        End Get
    End Property

    Private Property _lastCheckInBy As String
    Friend ReadOnly Property LastCheckInBy As String
        Get
            If IsNothing(_lastCheckInBy) Then
                _lastCheckInBy = GetLocalizedField("LAST_CHECK_IN_BY")
            End If
            Return _lastCheckInBy
        End Get
    End Property

    Private Property _lastCheckInDate As String
    Friend ReadOnly Property LastCheckInDate As String
        Get
            If IsNothing(_lastCheckInDate) Then
                _lastCheckInDate = GetLocalizedField("LAST_CHECK_IN_DATE")
            End If
            Return _lastCheckInDate
        End Get
    End Property

    Private Property _lastModifiedBy As String
    Friend ReadOnly Property LastModifiedBy As String
        Get
            If IsNothing(_lastModifiedBy) Then
                _lastModifiedBy = GetLocalizedField("LAST_MODIFIED_BY")
            End If
            Return _lastModifiedBy
        End Get
    End Property

    Private Property _lastModifiedDate As String
    Friend ReadOnly Property LastModifiedDate As String
        Get
            If IsNothing(_lastModifiedDate) Then
                _lastModifiedDate = GetLocalizedField("LAST_MODIFIED_DATE")
            End If
            Return _lastModifiedDate
        End Get
    End Property

    Private Property _lastModifiedFileDate As String
    Friend ReadOnly Property LastModifiedFileDate As String
        Get
            If IsNothing(_lastModifiedFileDate) Then
                _lastModifiedFileDate = GetLocalizedField("LAST_MODIFIED_FILE_DATE")
            End If
            Return _lastModifiedFileDate
        End Get
    End Property

    Private Property _dbwRevUid As String
    ''' <summary>
    ''' The key uses the plural REVISIONS, giving NAME_FIELD_DBW_REVISIONS_UNIQUE_ID.
    ''' </summary>
    Friend ReadOnly Property DBWRevUid As String
        Get
            If IsNothing(_dbwRevUid) Then
                _dbwRevUid = GetLocalizedField("DBW_REVISIONS_UNIQUE_ID")
            End If
            Return _dbwRevUid
        End Get
    End Property

    Private Property _docUpdateStamp As String
    ''' <summary>
    ''' Resolves NAME_FIELD_DOCUMENT_UPDATE_STAMP, falling back to DOCUMENT_UPDATE_STAMP.
    ''' </summary>
    Friend ReadOnly Property DocUpdateStamp As String
        Get
            If IsNothing(_docUpdateStamp) Then
                _docUpdateStamp = GetLocalizedField("DOCUMENT_UPDATE_STAMP")
            End If
            Return _docUpdateStamp
        End Get
    End Property

    Private Property _noOfSheets As String
    ''' <summary>
    ''' The key is NUMBER_OF_SHEETS, giving NAME_FIELD_NUMBER_OF_SHEETS.
    ''' </summary>
    Friend ReadOnly Property NoOfSheets As String
        Get
            If IsNothing(_noOfSheets) Then
                _noOfSheets = GetLocalizedField("NUMBER_OF_SHEETS")
            End If
            Return _noOfSheets
        End Get
    End Property

    Private Property _ownerCompanyId As String
    Friend ReadOnly Property OwnerCompanyId As String
        Get
            If IsNothing(_ownerCompanyId) Then
                _ownerCompanyId = GetLocalizedField("OWNER_COMPANY_ID")
            End If
            Return _ownerCompanyId
        End Get
    End Property

    ''' <summary>
    ''' Backing store for ReplicationDirty. Only ReplicationDirty reads or writes it, so its name
    ''' does not affect the message key.
    ''' </summary>
    Private Property _repliationDirty As String
    ''' <summary>
    ''' Resolves NAME_FIELD_REPLICATION_DIRTY, falling back to REPLICATION_DIRTY.
    ''' </summary>
    Friend ReadOnly Property ReplicationDirty As String
        Get
            If IsNothing(_repliationDirty) Then
                _repliationDirty = GetLocalizedField("REPLICATION_DIRTY")
            End If
            Return _repliationDirty
        End Get
    End Property

    Private Property _replicationPartners As String
    Friend ReadOnly Property ReplicationPartners As String
        Get
            If IsNothing(_replicationPartners) Then
                _replicationPartners = GetLocalizedField("REPLICATION_PARTNERS")
            End If
            Return _replicationPartners
        End Get
    End Property

    Private Property _scale As String
    Friend ReadOnly Property Scale As String
        Get
            If IsNothing(_scale) Then
                _scale = GetLocalizedField("SCALE")
            End If
            Return _scale
        End Get
    End Property

    Private Property _sheetFormat As String
    Friend ReadOnly Property SheetFormat As String
        Get
            If IsNothing(_sheetFormat) Then
                _sheetFormat = GetLocalizedField("SHEET_FORMAT")
            End If
            Return _sheetFormat
        End Get
    End Property

    Private Property _taskStatus As String
    Friend ReadOnly Property TaskStatus As String
        Get
            If IsNothing(_taskStatus) Then
                _taskStatus = GetLocalizedField("TASK_STATUS")
            End If
            Return _taskStatus
        End Get
    End Property

    Private Property _configurationField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_CONFIGURATION. ConfigState uses CONFIGURATION_STATE and
    ''' ConfigurationRevisionField uses CONFIGURATION_REVISION, so the three are separate messages.
    ''' </summary>
    Friend ReadOnly Property ConfigurationField As String
        Get
            If IsNothing(_configurationField) Then
                _configurationField = GetLocalizedField("CONFIGURATION")
            End If
            Return _configurationField
        End Get
    End Property

    Private Property _ConfigurationRevisionField As String
    Friend ReadOnly Property ConfigurationRevisionField As String
        Get
            If IsNothing(_ConfigurationRevisionField) Then
                _ConfigurationRevisionField = GetLocalizedField("CONFIGURATION_REVISION")
            End If
            Return _ConfigurationRevisionField
        End Get
    End Property

    Private Property _fileNameField As String
    ''' <summary>
    ''' Resolves NAME_FIELD_FILE_NAME, paired with FileDirectoryField, which resolves
    ''' NAME_FIELD_FILE_DIRECTORY.
    ''' </summary>
    Friend ReadOnly Property FileNameField As String
        Get
            If IsNothing(_fileNameField) Then
                _fileNameField = GetLocalizedField("FILE_NAME")
            End If
            Return _fileNameField
        End Get
    End Property

    Private Property _fileDirectoryField As String
    Friend ReadOnly Property FileDirectoryField As String
        Get
            If IsNothing(_fileDirectoryField) Then
                _fileDirectoryField = GetLocalizedField("FILE_DIRECTORY")
            End If
            Return _fileDirectoryField
        End Get
    End Property

    Private Property _createdByField As String
    Friend ReadOnly Property CreatedByField As String
        Get
            If IsNothing(_createdByField) Then
                _createdByField = GetLocalizedField("CREATED_BY")
            End If
            Return _createdByField
        End Get
    End Property

    Private Property _creationDateField As String
    Friend ReadOnly Property CreationDateField As String
        Get
            If IsNothing(_creationDateField) Then
                _creationDateField = GetLocalizedField("CREATION_DATE")
            End If
            Return _creationDateField
        End Get
    End Property

    Private Property _approvedByField As String
    Friend ReadOnly Property ApprovedByField As String
        Get
            If IsNothing(_approvedByField) Then
                _approvedByField = GetLocalizedField("APPROVED_BY")
            End If
            Return _approvedByField
        End Get
    End Property

    Private Property _approvalDateField As String
    Friend ReadOnly Property ApprovalDateField As String
        Get
            If IsNothing(_approvalDateField) Then
                _approvalDateField = GetLocalizedField("APPROVAL_DATE")
            End If
            Return _approvalDateField
        End Get
    End Property

    Private Property _pcIndexField As String
    ''' <summary>
    ''' The key is PARENT_CHILD_INDEX, giving NAME_FIELD_PARENT_CHILD_INDEX.
    ''' </summary>
    Friend ReadOnly Property PcIndexField As String
        Get
            If IsNothing(_pcIndexField) Then
                _pcIndexField = GetLocalizedField("PARENT_CHILD_INDEX")
            End If
            Return _pcIndexField
        End Get
    End Property

    ''' <summary>
    ''' From here on, properties resolve state values through GetLocalizedState, which wraps each
    ''' key as NAME_STATE_ followed by the key and _STRING.
    ''' </summary>
    Private Property _newState As String
    ''' <summary>
    ''' Resolves NAME_STATE_NEW_STRING, or NEW when the catalogue has no text.
    ''' </summary>
    Friend ReadOnly Property NewState As String
        Get
            If IsNothing(_newState) Then
                _newState = GetLocalizedState("NEW")
            End If
            Return _newState
        End Get
    End Property

    Private Property _checkedOutState As String
    ''' <summary>
    ''' The key is BEING_MODIFIED, not CHECKED_OUT, so the message id is
    ''' NAME_STATE_BEING_MODIFIED_STRING, with fallback BEING_MODIFIED.
    ''' </summary>
    Friend ReadOnly Property CheckedOutState As String
        Get
            If IsNothing(_checkedOutState) Then
                _checkedOutState = GetLocalizedState("BEING_MODIFIED")
            End If
            Return _checkedOutState
        End Get
    End Property

    Private Property _checkedInState As String
    ''' <summary>
    ''' Resolves NAME_STATE_CHECKED_IN_STRING, falling back to CHECKED_IN.
    ''' </summary>
    Friend ReadOnly Property CheckedInState As String
        Get
            If IsNothing(_checkedInState) Then
                _checkedInState = GetLocalizedState("CHECKED_IN")
            End If
            Return _checkedInState
        End Get
    End Property

    Private Property _releasedState As String
    ''' <summary>
    ''' Resolves NAME_STATE_RELEASED_STRING, falling back to RELEASED.
    ''' </summary>
    Friend ReadOnly Property ReleasedState As String
        Get
            If IsNothing(_releasedState) Then
                _releasedState = GetLocalizedState("RELEASED")
            End If
            Return _releasedState
        End Get
    End Property

    Private Property _obsoleteState As String
    ''' <summary>
    ''' Resolves NAME_STATE_OBSOLETE_STRING, falling back to OBSOLETE.
    ''' </summary>
    Friend ReadOnly Property ObsoleteState As String
        Get
            If IsNothing(_obsoleteState) Then
                _obsoleteState = GetLocalizedState("OBSOLETE")
            End If
            Return _obsoleteState
        End Get
    End Property


    ''' <summary>
    ''' Turns a field key into a catalogue message id and returns the catalogue text, or the key
    ''' itself when there is none. It is Friend, so it can be called directly with any key, but such
    ''' calls bypass the per-property caching and query the catalogue every time.
    ''' </summary>
    Friend Function GetLocalizedField(field As String) As String

        ' Logs the start with the raw key as the argument, before any prefix is added.
        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field)
        ' Builds the id by prefixing the key. For example, SCALE becomes NAME_FIELD_SCALE.
        Dim localized = Shared_Code.MyMwPdmApi.MwPdmApp.Messages.LookUp("NAME_FIELD_" + field)
        ' In Visual Basic, comparing a string to "" with = is also true when the string is
        ' Nothing. So both an empty result and a Nothing result take the fallback.
        If localized = "" Then
            ' Returning the key keeps the result non-empty, so a caller's backing property is
            ' filled and the catalogue is not asked again. For example, if NAME_FIELD_SCALE has no
            ' text, Scale returns SCALE.
            localized = field
        End If
        ' Logs the key and the result joined by a pipe. With no catalogue text for SCALE, that is
        ' SCALE|SCALE, which shows in the trace when a fallback was used.
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, field + "|" + localized)
        Return localized
    End Function
    ''' <summary>
    ''' Same lookup and fallback as GetLocalizedField, but with a different id pattern: NAME_ before
    ''' the key and _TABLE after it.
    ''' </summary>
    Friend Function GetLocalizedTable(table As String) As String

        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, table)
        ' For example, PARENT_CHILD becomes NAME_PARENT_CHILD_TABLE.
        Dim localized = Shared_Code.MyMwPdmApi.MwPdmApp.Messages.LookUp("NAME_" + table + "_TABLE")
        If localized = "" Then
            ' Falls back to the bare table key, such as DOCUMENT or REVISIONS.
            localized = table
        End If
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, table + "|" + localized)
        Return localized
    End Function
    ''' <summary>
    ''' Same lookup and fallback pattern as the other two functions, but with ids of the form
    ''' NAME_STATE_ plus the key plus _STRING.
    ''' </summary>
    Friend Function GetLocalizedState(state As String) As String

        Shared_Code.Log.TraceMethodStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, state)
        ' For example, BEING_MODIFIED becomes NAME_STATE_BEING_MODIFIED_STRING.
        Dim localized = Shared_Code.MyMwPdmApi.MwPdmApp.Messages.LookUp("NAME_STATE_" + state + "_STRING")
        If localized = "" Then
            localized = state
        End If
        ' Logs the state key and the result joined by a pipe, just as the field and table lookups
        ' do.
        Shared_Code.Log.TraceMethodEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, state + "|" + localized)
        Return localized
    End Function

End Class
