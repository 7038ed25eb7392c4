/*
 * Maps fixed tokens to localized database table, field, state and value names, and loads localized
 * message text for the application and for UI aliases. Each public name property looks its token
 * up once through SharedCode.MyMwPdmApi.LookUp, falls back to the token when the reply is blank,
 * and keeps the answer in its backing field. Application messages come from a separator-delimited
 * file chosen by SharedCode.MyMwPdmApi.Lang and are read into a dictionary on first use or on
 * ResetApplicationLocalizationProperties. Aliases come from DBWUI.MSG in a language folder and are
 * read only when the OK_DATABASE_USER_INTERFACE_LOCALIZATION option is "1".
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

/// <summary>
/// All caches are per instance, so each object queries the lookup API and reads its files on its
/// own. The constructor only records the application subfolder; nothing is looked up or read until
/// a property or method first asks for it.
/// </summary>
public class Localization
{
    #region Private Members

    /// <summary>
    /// Backing caches for table names. Null or empty means not yet resolved, and the matching
    /// property fills the cache on its first read.
    /// </summary>
    private string _docTable;
    private string _revTable;
    private string _pcTable;
    private string _prjTable;
    private string _partTable;
    private string _asmTable;
    private string _drwTable;
    private string _genericTable;

    /// <summary>
    /// Backing caches for field names. Most are filled from the lookup API, while a few properties
    /// assign a fixed literal instead of looking anything up.
    /// </summary>
    private string _uidField;
    private string _docUidField;
    private string _childUidField;
    private string _parentUidField;
    private string _idField;
    private string _description;
    private string _revField;
    private string _stateField;
    private string _tField;
    private string _checkOutBy;
    private string _checkOutDate;
    private string _configurationField;
    private string _configRevField;
    private string _fileDirectoryField;
    private string _fileNameField;
    private string _createdByField;
    private string _creationDateField;
    private string _frozenByField;
    private string _frozenDateField;
    private string _lastModifiedDate;
    private string _lastModifiedBy;
    private string _approvedByField;
    private string _approvalDateField;
    private string _pcIndexField;
    private string _makeBuyField;
    private string _notesField;
    private string _activeRevField;
    private string _adwTimeStampField;
    private string _cadUpdateStampField;
    private string _companyId;
    private string _configStateField;
    private string _copiedFromIdField;
    private string _copiedFromUidField;
    private string _dbwTaskUidField;
    private string _dbwarmClassField;
    private string _docCadUpdateStampField;
    private string _lastCheckInByField;
    private string _lastCheckInDateField;
    private string _lastModifiedFileDateField;
    private string _noOfSheetsField;
    private string _ownerCompanyIdField;
    private string _replicationDirtyField;
    private string _replicationPartnersField;
    private string _scaleField;
    private string _sheetFormatField;
    private string _dbwRevUidField;
    private string _docUpdateStampField;

    /// <summary>
    /// Backing caches for lifecycle state names, each resolved through GetLocalizedState on its
    /// first read.
    /// </summary>
    private string _newState;
    private string _checkedOutState;
    private string _checkedInState;
    private string _releasedState;
    private string _obsoleteState;

    /// <summary>
    /// Backing caches for make/buy and BOM values, each resolved through GetLocalizedString on its
    /// first read.
    /// </summary>
    private string _makeValue;
    private string _buyValue;
    private string _bomValue;
    private string _noBomValue;
    private string _bomNoExpandValue;
    private string _bomGroupValue;

    /// <summary>
    /// Message dictionary for this application. Keys are stored trimmed and upper-cased, and values
    /// are stored as read. It is created lazily and cleared at the start of each reload.
    /// </summary>
    private Dictionary<string, string> applicationLocalizationDictionary;
    /// <summary>
    /// Set at the end of every load, even when no file was found. After that,
    /// GetLocalizedValueForThisApplication does not load again after a miss; only
    /// ResetApplicationLocalizationProperties rereads the file.
    /// </summary>
    private bool ApplicationLocalizationLoaded;

    #endregion Private Members

    #region Public Properties

    /// <summary>
    /// Resolves through the lookup key NAME_DOCUMENT_TABLE, and yields DOCUMENT when the API reply
    /// is blank. The cache test is IsNullOrEmpty and the fallback is never empty, so the lookup
    /// runs once per instance. The other table properties follow the same pattern with their own
    /// tokens.
    /// </summary>
    public string DocTable
    {
        get
        {
            // Every lazy property below uses this test. A cached non-empty string short-circuits
            // the lookup, so a resolved name is not refreshed if the API's mapping changes later.
            if (string.IsNullOrEmpty(_docTable) == true)
            {
                _docTable = GetLocalizedTable("DOCUMENT");
            }
            return _docTable;
        }
    }

    public string RevTable
    {
        get
        {
            if (string.IsNullOrEmpty(_revTable) == true)
            {
                _revTable = GetLocalizedTable("REVISIONS");
            }
            return _revTable;
        }
    }

    public string PcTable
    {
        get
        {
            if (string.IsNullOrEmpty(_pcTable) == true)
            {
                _pcTable = GetLocalizedTable("PARENT_CHILD");
            }
            return _pcTable;
        }
    }

    public string ProjectTable
    {
        get
        {
            if (string.IsNullOrEmpty(_prjTable) == true)
            {
                _prjTable = GetLocalizedTable("PROJECT");
            }
            return _prjTable;
        }
    }

    public string PartTable
    {
        get
        {
            if (string.IsNullOrEmpty(_partTable) == true)
            {
                _partTable = GetLocalizedTable("PART");
            }
            return _partTable;
        }
    }

    public string AsmTable
    {
        get
        {
            if (string.IsNullOrEmpty(_asmTable) == true)
            {
                _asmTable = GetLocalizedTable("ASSEMBLY");
            }
            return _asmTable;
        }
    }

    public string DrawingTable
    {
        get
        {
            if (string.IsNullOrEmpty(_drwTable) == true)
            {
                _drwTable = GetLocalizedTable("DRAWING");
            }
            return _drwTable;
        }
    }

    public string GenericTable
    {
        get
        {
            if (string.IsNullOrEmpty(_genericTable) == true)
            {
                _genericTable = GetLocalizedTable("GENERIC");
            }
            return _genericTable;
        }
    }

    /// <summary>
    /// Field properties build the key NAME_FIELD_ plus the token. This one asks for
    /// NAME_FIELD_UNIQUE_ID and falls back to UNIQUE_ID.
    /// </summary>
    public string UidField
    {
        get
        {
            if (string.IsNullOrEmpty(_uidField) == true)
            {
                _uidField = GetLocalizedField("UNIQUE_ID");
            }
            return _uidField;

        }
    }

    public string DocUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_docUidField) == true)
            {
                _docUidField = GetLocalizedField("DOCUMENT_UNIQUE_ID");
            }
            return _docUidField;

        }
    }

    public string ChildUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_childUidField) == true)
            {
                _childUidField = GetLocalizedField("CHILD_UNIQUE_ID");
            }
            return _childUidField;

        }
    }

    public string ParentUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_parentUidField) == true)
            {
                _parentUidField = GetLocalizedField("PARENT_UNIQUE_ID");
            }
            return _parentUidField;

        }
    }

    public string IdField
    {
        get
        {
            if (string.IsNullOrEmpty(_idField) == true)
            {
                _idField = GetLocalizedField("ID");
            }
            return _idField;

        }
    }

    public string Description
    {
        get
        {
            if (string.IsNullOrEmpty(_description) == true)
            {
                _description = GetLocalizedField("DESCRIPTION");
            }
            return _description;

        }
    }

    public string RevField
    {
        get
        {
            if (string.IsNullOrEmpty(_revField) == true)
            {
                _revField = GetLocalizedField("REVISION");
            }
            return _revField;

        }
    }

    public string StateField
    {
        get
        {
            if (string.IsNullOrEmpty(_stateField) == true)
            {
                _stateField = GetLocalizedField("STATE");
            }
            return _stateField;

        }
    }

    public string TField
    {
        get
        {
            if (string.IsNullOrEmpty(_tField) == true)
            {
                _tField = GetLocalizedField("T");
            }
            return _tField;

        }
    }

    public string CheckOutBy
    {
        get
        {
            if (string.IsNullOrEmpty(_checkOutBy) == true)
            {
                _checkOutBy = GetLocalizedField("CHECK_OUT_BY");
            }
            return _checkOutBy;

        }
    }

    public string CheckOutDate
    {
        get
        {
            if (string.IsNullOrEmpty(_checkOutDate) == true)
            {
                _checkOutDate = GetLocalizedField("CHECK_OUT_DATE");
            }
            return _checkOutDate;

        }
    }

    public string ConfigurationField
    {
        get
        {
            if (string.IsNullOrEmpty(_configurationField) == true)
            {
                _configurationField = GetLocalizedField("CONFIGURATION");
            }
            return _configurationField;

        }
    }

    public string ConfigRevField
    {
        get
        {
            if (string.IsNullOrEmpty(_configRevField) == true)
            {
                _configRevField = GetLocalizedField("CONFIGURATION_REVISION");
            }
            return _configRevField;

        }
    }

    public string FileDirectoryField
    {
        get
        {
            if (string.IsNullOrEmpty(_fileDirectoryField) == true)
            {
                _fileDirectoryField = GetLocalizedField("FILE_DIRECTORY");
            }
            return _fileDirectoryField;

        }
    }

    public string FileNameField
    {
        get
        {
            if (string.IsNullOrEmpty(_fileNameField) == true)
            {
                _fileNameField = GetLocalizedField("FILE_NAME");
            }
            return _fileNameField;

        }
    }

    public string CreatedByField
    {
        get
        {
            if (string.IsNullOrEmpty(_createdByField) == true)
            {
                _createdByField = GetLocalizedField("CREATED_BY");
            }
            return _createdByField;

        }
    }

    public string CreationDateField
    {
        get
        {
            if (string.IsNullOrEmpty(_creationDateField) == true)
            {
                _creationDateField = GetLocalizedField("CREATION_DATE");
            }
            return _creationDateField;

        }
    }

    public string FrozenByField
    {
        get
        {
            if (string.IsNullOrEmpty(_frozenByField) == true)
            {
                _frozenByField = GetLocalizedField("FROZEN_BY");
            }
            return _frozenByField;

        }
    }

    public string FrozenDateField
    {
        get
        {
            if (string.IsNullOrEmpty(_frozenDateField) == true)
            {
                _frozenDateField = GetLocalizedField("FROZEN_DATE");
            }
            return _frozenDateField;

        }
    }

    public string LastModifiedDate
    {
        get
        {
            if (string.IsNullOrEmpty(_lastModifiedDate) == true)
            {
                _lastModifiedDate = GetLocalizedField("LAST_MODIFIED_DATE");
            }
            return _lastModifiedDate;

        }
    }

    public string LastModifiedBy
    {
        get
        {
            if (string.IsNullOrEmpty(_lastModifiedBy) == true)
            {
                _lastModifiedBy = GetLocalizedField("LAST_MODIFIED_BY");
            }
            return _lastModifiedBy;

        }
    }

    public string ApprovedByField
    {
        get
        {
            if (string.IsNullOrEmpty(_approvedByField) == true)
            {
                _approvedByField = GetLocalizedField("APPROVED_BY");
            }
            return _approvedByField;

        }
    }

    public string ApprovalDateField
    {
        get
        {
            if (string.IsNullOrEmpty(_approvalDateField) == true)
            {
                _approvalDateField = GetLocalizedField("APPROVAL_DATE");
            }
            return _approvalDateField;

        }
    }

    public string PcIndexField
    {
        get
        {
            if (string.IsNullOrEmpty(_pcIndexField) == true)
            {
                _pcIndexField = GetLocalizedField("PARENT_CHILD_INDEX");
            }
            return _pcIndexField;

        }
    }

    public string MakeBuyField
    {
        get
        {
            if (string.IsNullOrEmpty(_makeBuyField) == true)
            {
                _makeBuyField = GetLocalizedField("MAKE_BUY");
            }
            return _makeBuyField;

        }
    }

    public string NotesField
    {
        get
        {
            if (string.IsNullOrEmpty(_notesField) == true)
            {
                _notesField = GetLocalizedField("NOTES");
            }
            return _notesField;

        }
    }

    public string ActiveRevField
    {
        get
        {
            if (string.IsNullOrEmpty(_activeRevField) == true)
            {
                _activeRevField = GetLocalizedField("ACTIVE_REVISION");
            }
            return _activeRevField;

        }
    }

    public string AdwTimeStampField
    {
        get
        {
            if (string.IsNullOrEmpty(_adwTimeStampField) == true)
            {
                _adwTimeStampField = GetLocalizedField("ADW_TIME_STAMP");
            }
            return _adwTimeStampField;

        }
    }

    public string CadUpdateStampField
    {
        get
        {
            if (string.IsNullOrEmpty(_cadUpdateStampField) == true)
            {
                _cadUpdateStampField = GetLocalizedField("CAD_UPDATE_STAMP");
            }
            return _cadUpdateStampField;

        }
    }

    /// <summary>
    /// Unlike most field properties, this one never consults the lookup API and always yields the
    /// literal COMPANY_ID. DbwarmClassField, OwnerCompanyIdField, ReplicationDirtyField,
    /// ReplicationPartnersField and DbwRevUidField do the same with their own literals.
    /// </summary>
    public string CompanyId
    {
        get
        {
            if (string.IsNullOrEmpty(_companyId) == true)
            {
                _companyId = "COMPANY_ID";
            }
            return _companyId;

        }
    }

    /// <summary>
    /// Backed by _configStateField and resolved from NAME_FIELD_CONFIGURATION_STATE, falling back
    /// to CONFIGURATION_STATE.
    /// </summary>
    public string ConFigStateField
    {
        get
        {
            if (string.IsNullOrEmpty(_configStateField) == true)
            {
                _configStateField = GetLocalizedField("CONFIGURATION_STATE");
            }
            return _configStateField;

        }
    }

    public string CopiedFromIdField
    {
        get
        {
            if (string.IsNullOrEmpty(_copiedFromIdField) == true)
            {
                _copiedFromIdField = GetLocalizedField("COPIED_FROM_ID");
            }
            return _copiedFromIdField;

        }
    }

    public string CopiedFromUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_copiedFromUidField) == true)
            {
                _copiedFromUidField = GetLocalizedField("COPIED_FROM_UNIQUE_ID");
            }
            return _copiedFromUidField;

        }
    }

    /// <summary>
    /// The token is DBW_TASKS_UNIQUE_ID, with TASKS in the plural, so the lookup key is
    /// NAME_FIELD_DBW_TASKS_UNIQUE_ID.
    /// </summary>
    public string DbwTaskUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_dbwTaskUidField) == true)
            {
                _dbwTaskUidField = GetLocalizedField("DBW_TASKS_UNIQUE_ID");
            }
            return _dbwTaskUidField;

        }
    }

    public string DbwarmClassField
    {
        get
        {
            if (string.IsNullOrEmpty(_dbwarmClassField) == true)
            {
                _dbwarmClassField = "DBWARM_CLASS";
            }
            return _dbwarmClassField;

        }
    }

    public string DocCadUpdateStampField
    {
        get
        {
            if (string.IsNullOrEmpty(_docCadUpdateStampField) == true)
            {
                _docCadUpdateStampField = GetLocalizedField("DOCUMENT_CAD_UPDATE_STAMP");
            }
            return _docCadUpdateStampField;

        }
    }

    public string LastCheckInByField
    {
        get
        {
            if (string.IsNullOrEmpty(_lastCheckInByField) == true)
            {
                _lastCheckInByField = GetLocalizedField("LAST_CHECK_IN_BY");
            }
            return _lastCheckInByField;

        }
    }

    public string LastCheckInDateField
    {
        get
        {
            if (string.IsNullOrEmpty(_lastCheckInDateField) == true)
            {
                _lastCheckInDateField = GetLocalizedField("LAST_CHECK_IN_DATE");
            }
            return _lastCheckInDateField;

        }
    }

    public string LastModifiedFileDateField
    {
        get
        {
            if (string.IsNullOrEmpty(_lastModifiedFileDateField) == true)
            {
                _lastModifiedFileDateField = GetLocalizedField("LAST_MODIFIED_FILE_DATE");
            }
            return _lastModifiedFileDateField;

        }
    }

    public string NoOfSheetsField
    {
        get
        {
            if (string.IsNullOrEmpty(_noOfSheetsField) == true)
            {
                _noOfSheetsField = GetLocalizedField("NUMBER_OF_SHEETS");
            }
            return _noOfSheetsField;

        }
    }

    public string OwnerCompanyIdField
    {
        get
        {
            if (string.IsNullOrEmpty(_ownerCompanyIdField) == true)
            {
                _ownerCompanyIdField = "OWNER_COMPANY_ID";
            }
            return _ownerCompanyIdField;

        }
    }

    public string ReplicationDirtyField
    {
        get
        {
            if (string.IsNullOrEmpty(_replicationDirtyField) == true)
            {
                _replicationDirtyField = "REPLICATION_DIRTY";
            }
            return _replicationDirtyField;

        }
    }

    public string ReplicationPartnersField
    {
        get
        {
            if (string.IsNullOrEmpty(_replicationPartnersField) == true)
            {
                _replicationPartnersField = "REPLICATION_PARTNERS";
            }
            return _replicationPartnersField;

        }
    }

    public string ScaleField
    {
        get
        {
            if (string.IsNullOrEmpty(_scaleField) == true)
            {
                _scaleField = GetLocalizedField("SCALE");
            }
            return _scaleField;

        }
    }

    public string SheetFormatField
    {
        get
        {
            if (string.IsNullOrEmpty(_sheetFormatField) == true)
            {
                _sheetFormatField = GetLocalizedField("SHEET_FORMAT");
            }
            return _sheetFormatField;

        }
    }

    public string DbwRevUidField
    {
        get
        {
            if (string.IsNullOrEmpty(_dbwRevUidField) == true)
            {
                _dbwRevUidField = "DBW_REVISIONS_UNIQUE_ID";
            }
            return _dbwRevUidField;

        }
    }

    public string DocUpdateStampField
    {
        get
        {
            if (string.IsNullOrEmpty(_docUpdateStampField) == true)
            {
                _docUpdateStampField = GetLocalizedField("DOCUMENT_UPDATE_STAMP");
            }
            return _docUpdateStampField;

        }
    }

    /// <summary>
    /// State properties build NAME_STATE_ plus the token plus _STRING. Here that is
    /// NAME_STATE_NEW_STRING, with NEW as the fallback.
    /// </summary>
    public string NewState
    {
        get
        {
            if (string.IsNullOrEmpty(_newState) == true)
            {
                _newState = GetLocalizedState("NEW");
            }
            return _newState;

        }
    }

    /// <summary>
    /// Resolves the BEING_MODIFIED state token, so the lookup key is
    /// NAME_STATE_BEING_MODIFIED_STRING, and the result is cached in _checkedOutState.
    /// </summary>
    public string CheckedOutString
    {
        get
        {
            if (string.IsNullOrEmpty(_checkedOutState) == true)
            {
                _checkedOutState = GetLocalizedState("BEING_MODIFIED");
            }
            return _checkedOutState;

        }
    }

    public string CheckedInState
    {
        get
        {
            if (string.IsNullOrEmpty(_checkedInState) == true)
            {
                _checkedInState = GetLocalizedState("CHECKED_IN");
            }
            return _checkedInState;

        }
    }

    public string ReleasedState
    {
        get
        {
            if (string.IsNullOrEmpty(_releasedState) == true)
            {
                _releasedState = GetLocalizedState("RELEASED");
            }
            return _releasedState;

        }
    }

    public string ObsoleteState
    {
        get
        {
            if (string.IsNullOrEmpty(_obsoleteState) == true)
            {
                _obsoleteState = GetLocalizedState("OBSOLETE");
            }
            return _obsoleteState;

        }
    }

    /// <summary>
    /// Value properties build NAME_ plus the token plus _STRING. Here that is NAME_MAKE_STRING with
    /// MAKE as the fallback; the BOM values use the same form, for example
    /// NAME_BOM_NO_EXPAND_STRING.
    /// </summary>
    public string MakeValue
    {
        get
        {
            if (string.IsNullOrEmpty(_makeValue) == true)
            {
                _makeValue = GetLocalizedString("MAKE");
            }
            return _makeValue;

        }
    }

    public string BuyValue
    {
        get
        {
            if (string.IsNullOrEmpty(_buyValue) == true)
            {
                _buyValue = GetLocalizedString("BUY");
            }
            return _buyValue;

        }
    }

    public string BomValue
    {
        get
        {
            if (string.IsNullOrEmpty(_bomValue) == true)
            {
                _bomValue = GetLocalizedString("BOM");
            }
            return _bomValue;

        }
    }

    public string NoBomValue
    {
        get
        {
            if (string.IsNullOrEmpty(_noBomValue) == true)
            {
                _noBomValue = GetLocalizedString("NO_BOM");
            }
            return _noBomValue;

        }
    }

    public string BomNoExpandValue
    {
        get
        {
            if (string.IsNullOrEmpty(_bomNoExpandValue) == true)
            {
                _bomNoExpandValue = GetLocalizedString("BOM_NO_EXPAND");
            }
            return _bomNoExpandValue;

        }
    }

    public string BomGroupValue
    {
        get
        {
            if (string.IsNullOrEmpty(_bomGroupValue) == true)
            {
                _bomGroupValue = GetLocalizedString("BOM_GROUP");
            }
            return _bomGroupValue;

        }
    }
    #endregion Public Properties

    #region Localize DaldeRio

    /// <summary>
    /// Returns the API's name for a field token, or the token itself when the API reply is null,
    /// empty or whitespace. Example: field STATE queries NAME_FIELD_STATE; a blank reply returns
    /// STATE, and the trace end entry reads STATE|STATE.
    /// </summary>
    private string GetLocalizedField(string field)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), field);
        string localizedField = SharedCode.MyMwPdmApi.LookUp("NAME_FIELD_" + field);
        // Any null, empty or all-whitespace reply from LookUp is treated as no mapping, so callers
        // never receive a blank name for a non-blank token.
        if (string.IsNullOrEmpty(localizedField) == true || string.IsNullOrWhiteSpace(localizedField) == true)
        { localizedField = field; }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), field + "|" + localizedField);
        return localizedField;
    }

    /// <summary>
    /// Uses the same fallback as GetLocalizedField, with keys of the form NAME_ plus table plus
    /// _TABLE. For example, PARENT_CHILD gives NAME_PARENT_CHILD_TABLE.
    /// </summary>
    private string GetLocalizedTable(string table)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), table);
        string localizedTable = SharedCode.MyMwPdmApi.LookUp("NAME_" + table + "_TABLE");
        if (string.IsNullOrEmpty(localizedTable) == true || string.IsNullOrWhiteSpace(localizedTable) == true)
        { localizedTable = table; }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), table + "|" + localizedTable);
        return localizedTable;
    }

    /// <summary>
    /// State keys wrap the token as NAME_STATE_ token _STRING. For example, RELEASED gives
    /// NAME_STATE_RELEASED_STRING and falls back to RELEASED.
    /// </summary>
    private string GetLocalizedState(string state)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), state);
        string localizedState = SharedCode.MyMwPdmApi.LookUp("NAME_STATE_" + state + "_STRING");
        if (string.IsNullOrEmpty(localizedState) == true || string.IsNullOrWhiteSpace(localizedState) == true)
        { localizedState = state; }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), state + "|" + localizedState);
        return localizedState;
    }

    /// <summary>
    /// Value keys are NAME_ token _STRING. For example, BOM_GROUP gives NAME_BOM_GROUP_STRING;
    /// unlike state keys, there is no STATE_ segment.
    /// </summary>
    private string GetLocalizedString(string str)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), str);
        string localizedString = SharedCode.MyMwPdmApi.LookUp("NAME_" + str + "_STRING");
        if (string.IsNullOrEmpty(localizedString) == true || string.IsNullOrWhiteSpace(localizedString) == true)
        { localizedString = str; }
        SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), str + "|" + localizedString);
        return localizedString;
    }

    #endregion Localize DaldeRio

    #region Localize This Application

    /// <summary>
    /// AppFolder names the subfolder under lang that is used for the default folder. The folder and
    /// file stay empty until ResetApplicationLocalizationProperties sets them or a load fills in
    /// defaults. The separator starts as =.
    /// </summary>
    private string AppFolder = "";
    private string ApplicationLocalizationFolder = "";
    private string ApplicationLocalizationFile = "";
    private string DictionarySeparator = "=";


    /// <summary>
    /// Class used to localize this application's user interface.
    /// </summary>
    /// <param name="appFldr">Subfolder under the globalparameters lang folder containing the localization files for the language this software is being used in.</param>
    public Localization(string appFldr)
    {
        // Only the subfolder is stored here; no path is built and no file is read until the first
        // load.
        AppFolder = appFldr;
    }

    /// <summary>
    /// Readonly (public getter) key-value dictionary of all localized values for this tool as defined in its message file.
    /// </summary>
    public Dictionary<string, string> ApplicationLocalizationDictionary
    {
        // Loading happens only while the field is null. Later reads return the same instance,
        // which any reload clears and refills in place.
        get
        {
            if (applicationLocalizationDictionary == null)
            {
                applicationLocalizationDictionary = new Dictionary<string, string>();
                LoadApplicationLocalizationDictionary();
            }
            return applicationLocalizationDictionary;
        }
    }

    /// <summary>
    /// Fully qualifed pathname of the localization file if it exists.
    /// </summary>
    private string FullLocalizationFile
    {
        get
        {
            // With both parts empty this yields an empty path, for which File.Exists returns
            // false, so the load falls through to the defaults.
            return Path.Combine(ApplicationLocalizationFolder, ApplicationLocalizationFile);
        }
    }

    /// <summary>
    /// Get the localized value for the passed key defined for this specific tool.
    /// </summary>
    /// <param name="key">string value of the key to get the localized value for</param>
    /// <returns>string value of localized value or key if nothing is in the file</returns>
    public string GetLocalizedValueForThisApplication(string key)
    {
        // The key is trimmed and upper-cased to match how the loader stores keys; a null key
        // throws here. Example: "  title " looks up TITLE.
        string k = key.Trim().ToUpper();
        string value = "";

        // The first call triggers the load. Afterwards the flag stays true even if no file was
        // found, so later misses return the key without rereading.
        if (ApplicationLocalizationLoaded == false) { LoadApplicationLocalizationDictionary(); }

        if (applicationLocalizationDictionary.ContainsKey(k))
        {
            value = applicationLocalizationDictionary[k];
        }
        else
        {
            // On a miss the original key is returned, not the trimmed upper-case form, so " title
            // " comes back unchanged.
            value = key;
        }
        return value;
    }

    /// <summary>
    /// Resets the class properties possible at design time.
    /// </summary>
    /// <param name="folder">The fully qualified file path to the localization directory.</param>
    public void ResetApplicationLocalizationProperties(string folder)
    {
        // Passing empty file and separator values keeps whatever file and separator were set
        // before, because the three-argument overload ignores blank arguments.
        ResetApplicationLocalizationProperties(folder, "", "");
    }

    /// <summary>
    /// Resets the class properties possible at design time.
    /// </summary>
    /// <param name="folder">The fully qualified file path to the localization directory.</param>
    /// <param name="file">The optional file to read localized values from.  Typically ENGLISH.MSG, FRENCH.MSG, GERMAN.MSG, or SPANISH.MSG.  The class handles getting the correct typical file for the database.  If it is not one of those files that you are using then you must set it here.</param>
    public void ResetApplicationLocalizationProperties(string folder, string file)
    {
        ResetApplicationLocalizationProperties(folder, file, "");
    }

    /// <summary>
    /// Resets the class properties possible at design time.
    /// </summary>
    /// <param name="folder">The fully qualified file path to the localization directory.</param>
    /// <param name="file">The optional file to read localized values from.  Typically ENGLISH.MSG, FRENCH.MSG, GERMAN.MSG, or SPANISH.MSG.  The class handles getting the correct typical file for the database.  If it is not one of those files that you are using then you need to set it here.</param>
    /// <param name="sepChar">The optional character that separates keys from values in the file specified.  If one is not provided then a default = is assumed.</param>
    public void ResetApplicationLocalizationProperties(string folder, string file, string sepChar)
    {
        // A blank argument leaves the current setting untouched rather than clearing it. A folder
        // set here can still be replaced by the default during the load if it does not exist on
        // disk.
        if (string.IsNullOrEmpty(folder) == false && string.IsNullOrWhiteSpace(folder) == false)
        {
            ApplicationLocalizationFolder = folder;
        }

        if (string.IsNullOrEmpty(file) == false && string.IsNullOrWhiteSpace(file) == false)
        {
            ApplicationLocalizationFile = file;
        }

        if (string.IsNullOrEmpty(sepChar) == false && string.IsNullOrWhiteSpace(sepChar) == false)
        {
            DictionarySeparator = sepChar;
        }

        // Reloads unconditionally, so calling this with all-blank arguments rereads the current
        // file.
        LoadApplicationLocalizationDictionary();
    }

    /// <summary>
    /// Loads the localized values from the file specified or the default file.
    /// First checks to see if the localized value file exists, if not then it checks to see if it is a possible one of the defaults
    /// defined in the DaldeRio API and sets it correctly otherwise it uses English.
    /// </summary>
    /// <remarks>
    /// Default folder is {DaldeRioGlobalParametersPath}\lang\{ApplicationFolder}\ENGLISH.MSG, FRENCH.MSG, GERMAN.MSG, etc.
    /// You can override the folder, file and separator by calling ResetApplicationLocalizationProperties.
    /// The file will be read into the ApplicationLocalizationDictionary.
    /// </remarks>
    private void LoadApplicationLocalizationDictionary()
    {
        // Make sure the object is instantiated and clear it of any pre-existing messages.
        if (applicationLocalizationDictionary == null)
        {
            applicationLocalizationDictionary = new Dictionary<string, string>();
        }
        applicationLocalizationDictionary.Clear();

        // If the localization file and or folder is set to empty or the file or folders do not exist then set it to the default values.
        if (string.IsNullOrEmpty(ApplicationLocalizationFolder) || string.IsNullOrWhiteSpace(ApplicationLocalizationFolder) || Directory.Exists(ApplicationLocalizationFolder) == false)
        {
            // The folder is resolved first because the file check below tests the combined folder
            // and file path.
            SetDefaultApplicationLocalizationFolder();
        }

        // A file set explicitly but not found in the chosen folder is replaced by the language
        // default. A custom file name therefore survives only if it exists.
        if (string.IsNullOrEmpty(ApplicationLocalizationFile) || string.IsNullOrWhiteSpace(ApplicationLocalizationFile) || File.Exists(FullLocalizationFile) == false)
        {
            SetDefaultApplicationLocalizationFile();
        }

        // Load each message in the file into the dictionary; valid files have key/value pairs each on their own line with the separator between.
        // Lines starting with ; are skipped.  Make sure no duplicate keys are added because the Dictionary object does not like duplicates.
        if (File.Exists(FullLocalizationFile))
        {
            // Only opening the reader is guarded. A failed open is logged and leaves the
            // dictionary empty, while the loaded flag is still set at the end.
            StreamReader srIn = null;
            try
            {
                srIn = new StreamReader(FullLocalizationFile);
            }
            catch (Exception ex)
            {
                SharedCode.Log.WriteError(ex, "Unable to read application localization file " + FullLocalizationFile);
                srIn = null;
            }

            if (srIn != null)
            {
                // The whole file is read at once, as UTF-8 unless a byte order mark indicates
                // another encoding. The reader is closed before parsing, and all later work uses
                // the in-memory string.
                string data = srIn.ReadToEnd();
                srIn.Close();

                // A blank file leaves the dictionary empty.
                if (string.IsNullOrEmpty(data) == false && string.IsNullOrWhiteSpace(data) == false)
                {
                    // A line ends at each occurrence of the Environment.NewLine sequence.
                    foreach (string line in data.Split(new string[] { Environment.NewLine }, StringSplitOptions.None))
                    {
                        // Lines are tested in trimmed form, so whitespace-only lines and lines
                        // whose first non-space character is ; are skipped. The untrimmed line is
                        // still what gets split.
                        if (string.IsNullOrEmpty(line.Trim()) == false && string.IsNullOrWhiteSpace(line.Trim()) == false)
                        {
                            if (line.Trim().StartsWith(";") == false)
                            {
                                // The first occurrence of the separator splits key from value, so
                                // later separators stay in the value. Example with =: "TITLE =
                                // Save = Yes" gives key TITLE and value " Save = Yes", keeping the
                                // leading space because the value is not trimmed.
                                int i = line.IndexOf(DictionarySeparator);
                                // The separator may be neither the first nor the last character of
                                // the line, and the key must not be blank. So "=Hello", "KEY=" and
                                // "  =x" are all skipped.
                                if (i > 0 && i < line.Length - 1 && line.Substring(0, i).Trim().Length > 0)
                                {
                                    string key = line.Substring(0, i).Trim().ToUpper();
                                    string value = line.Substring(i + 1);
                                    // Keys are compared after upper-casing, so title and TITLE
                                    // collide and the first line wins; later duplicates are
                                    // dropped.
                                    if (applicationLocalizationDictionary.ContainsKey(key) == false)
                                    {
                                        applicationLocalizationDictionary.Add(key, value);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        ApplicationLocalizationLoaded = true;
    }

    /// <summary>
    /// Sets the folder to where the file will be default value.
    /// </summary>
    private void SetDefaultApplicationLocalizationFolder()
    {
        // The default folder is the API's global parameters path, then lang, then the
        // constructor's subfolder. An empty subfolder leaves the lang folder itself.
        ApplicationLocalizationFolder = Path.Combine(SharedCode.MyMwPdmApi.GlobalParametersPath, "lang", AppFolder);
    }

    /// <summary>
    /// Sets the file name to the default for the database language, English if the language is not a known one.
    /// </summary>
    private void SetDefaultApplicationLocalizationFile()
    {
        // ENGLISH.MSG is set first, so any Lang value other than IT, ES, FR or DE, including null,
        // keeps it. Example: Lang FR selects FRENCH.MSG.
        ApplicationLocalizationFile = "ENGLISH.MSG";
        switch (SharedCode.MyMwPdmApi.Lang)
        {
            case "IT":
                ApplicationLocalizationFile = "ITALIAN.MSG";
                break;

            case "ES":
                ApplicationLocalizationFile = "SPANISH.MSG";
                break;

            case "FR":
                ApplicationLocalizationFile = "FRENCH.MSG";
                break;

            case "DE":
                ApplicationLocalizationFile = "GERMAN.MSG";
                break;

            default:
                break;
        }
    }
    #endregion Localize This Application

    #region Localize DaldeRio DB Export Aliases

    /// <summary>
    /// Alias keys are compared without regard to case. The dictionary is filled by
    /// LoadDaldeRioAliasDictionary and is never cleared.
    /// </summary>
    private Dictionary<string, string> DaldeRioAliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
    private string _aliasFolder;
    private string _aliasFullFile;
    private const string AliasFile = "DBWUI.MSG";

    /// <summary>
    /// Gets the string value for the passed token string.  If it is not nor cannot be read from the alias file then it just returns the 
    /// passed string.
    /// </summary>
    public string GetDaldeRioAlias(string key)
    {
        // Starts as the passed key, so every path that finds nothing, including localization
        // switched off, returns the key unchanged.
        string returnValue = key;

        if(LocalizationOn == true)
        {
            // An empty dictionary triggers a load. If the file is missing or yields no entries,
            // the count stays zero and the next call tries again.
            if (DaldeRioAliases.Count == 0)
            {
                LoadDaldeRioAliasDictionary();
            }


            //Check to see if this key exists as a field name first.
            if (DaldeRioAliases.ContainsKey("UI_NAME_FIELD_" + key.ToUpper()))
            {
                // Lookups try the field key, then the table key, then the script key, and stop at
                // the first hit. Example: key Notes checks UI_NAME_FIELD_NOTES, then
                // UI_NAME_NOTES_TABLE, then UI_SCRIPT_NOTES. A null key throws at ToUpper while
                // localization is on.
                returnValue = DaldeRioAliases["UI_NAME_FIELD_" + key.ToUpper()];
            }

            //Check to see if this key exists as a table name next.
            else if (DaldeRioAliases.ContainsKey("UI_NAME_" + key.ToUpper() + "_TABLE"))
            {
                returnValue = DaldeRioAliases["UI_NAME_" + key.ToUpper() + "_TABLE"];
            }

            //Check to see if this key exists as a script file name last.
            else if (DaldeRioAliases.ContainsKey("UI_SCRIPT_" + key.ToUpper()))
            {
                returnValue = DaldeRioAliases["UI_SCRIPT_" + key.ToUpper()];
            }
        }
        
        return returnValue;
    }



    /// <summary>
    /// Gets the folder full path to the language folder.
    /// Example:  {GlobalParametersPath}\lang\{language} folder return value includes the {language} folder.
    /// </summary>
    private string AliasFolder
    {
        get
        {
            // The language folder is cached on first use, so a later change in Lang does not move
            // it. Example: Lang DE gives GlobalParametersPath\lang\GERMAN; any unlisted value
            // gives ENGLISH.
            if (string.IsNullOrEmpty(_aliasFolder) == true)
            {
                string languageFolder = "ENGLISH";

                switch (SharedCode.MyMwPdmApi.Lang)
                {
                    case "IT":
                        languageFolder = "ITALIAN";
                        break;

                    case "ES":
                        languageFolder = "SPANISH";
                        break;

                    case "FR":
                        languageFolder = "FRENCH";
                        break;

                    case "DE":
                        languageFolder = "GERMAN";
                        break;

                    default:
                        break;
                }
                _aliasFolder = Path.Combine(SharedCode.MyMwPdmApi.GlobalParametersPath, "lang", languageFolder);
            }
            return _aliasFolder;
        }
    }

    /// <summary>
    /// Gets the pathname to the alias file using the default alias file name and the AliasFolder path.
    /// </summary>
    private string AliasFullFile
    {
        get
        {
            if (string.IsNullOrEmpty(_aliasFullFile) == true)
            {
                // Cached like AliasFolder, and always the fixed DBWUI.MSG name inside that folder.
                _aliasFullFile = Path.Combine(AliasFolder, AliasFile);
            }
            return _aliasFullFile;
        }
    }

    private bool? _localizationOn;

    private bool? LocalizationOn
    {
        get
        {
            // The option is read once per instance. Only the exact string "1" turns localization
            // on; any other reply, including null, leaves it off for the life of the object.
            if(_localizationOn == null)
            {
                if(SharedCode.MyMwPdmApi.GetOption("OK_DATABASE_USER_INTERFACE_LOCALIZATION") == "1")
                {
                    _localizationOn = true;
                }
                else
                {
                    _localizationOn = false;
                }
            }
            return _localizationOn;
        }
    }

    /// <summary>
    /// Loads all the aliases for fields, tables, and DbExport config file keys.
    /// Each line of the file holds a key, then whitespace, then the value; double quotes are removed from the value.
    /// Some active tokens are:
    /// --------------------------------
    /// UI_NAME_FIELD_Activerev
    /// UI_NAME_FIELD_ApprovedBy
    /// UI_NAME_FIELD_ApprovedDate
    /// UI_NAME_FIELD_Notes
    /// UI_NAME_FIELD_UNIQUE_ID
    /// UI_NAME_FIELD_DOCUMENT_UNIQUE_ID
    /// UI_NAME_FIELD_CHILD_UNIQUE_ID
    /// UI_NAME_FIELD_PARENT_UNIQUE_ID
    /// UI_NAME_FIELD_ID
    /// UI_NAME_FIELD_DESCRIPTION
    /// UI_NAME_FIELD_REVISION
    /// UI_NAME_FIELD_STATE
    /// UI_NAME_FIELD_T
    /// UI_NAME_FIELD_CHECK_OUT_BY
    /// UI_NAME_FIELD_CHECK_OUT_DATE
    /// UI_NAME_FIELD_CONFIGURATION
    /// UI_NAME_FIELD_CONFIGURATION_REVISION
    /// UI_NAME_FIELD_FILE_DIRECTORY
    /// UI_NAME_FIELD_FILE_NAME
    /// UI_NAME_FIELD_CREATED_BY
    /// UI_NAME_FIELD_CREATION_DATE
    /// UI_NAME_FIELD_FROZEN_BY
    /// UI_NAME_FIELD_FROZEN_DATE
    /// UI_NAME_FIELD_LAST_MODIFIED_BY
    /// UI_NAME_FIELD_LAST_MODIFIED_DATE
    /// UI_NAME_FIELD_APPROVED_BY
    /// UI_NAME_FIELD_APPROVAL_DATE
    /// UI_NAME_FIELD_PARENT_CHILD_INDEX
    /// UI_NAME_FIELD_MAKE_BUY
    /// UI_NAME_FIELD_NOTES
    /// UI_NAME_FIELD_ACTIVE_REVISION
    /// UI_NAME_FIELD_ADW_TIME_STAMP
    /// UI_NAME_FIELD_CAD_UPDATE_STAMP
    /// UI_NAME_FIELD_COMPANY_ID
    /// UI_NAME_FIELD_CONFIGURATION_STATE
    /// UI_NAME_FIELD_COPIED_FROM_ID
    /// UI_NAME_FIELD_COPIED_FROM_UNIQUE_ID
    /// UI_NAME_FIELD_DBW_TASKS_UNIQUE_ID
    /// UI_NAME_FIELD_DBWARM_CLASS
    /// UI_NAME_FIELD_DOCUMENT_CAD_UPDATE_STAMP
    /// UI_NAME_FIELD_LAST_CHECK_IN_BY
    /// UI_NAME_FIELD_LAST_CHECK_IN_DATE
    /// UI_NAME_FIELD_LAST_MODIFIED_FILE_DATE
    /// UI_NAME_FIELD_NUMBER_OF_SHEETS
    /// UI_NAME_FIELD_OWNER_COMPANY_ID
    /// UI_NAME_FIELD_REPLICATION_DIRTY
    /// UI_NAME_FIELD_REPLICATION_PARTNERS
    /// UI_NAME_FIELD_SCALE
    /// UI_NAME_FIELD_SHEET_FORMAT
    /// UI_NAME_FIELD_DBW_REVISIONS_UNIQUE_ID
    /// UI_NAME_FIELD_DOCUMENT_UPDATE_STAMP
    /// UI_NAME_FIELD_NAME_ACTION_REQUEST_FILE
    /// UI_NAME_FIELD_NAME_CATALOG_ENTRIES_FILE
    /// UI_NAME_FIELD_NAME_DBW_NODES_FILE
    /// UI_NAME_FIELD_NAME_DOCUMENT_FILE
    /// UI_NAME_FIELD_NAME_PARENT_COUNT_FILE
    /// UI_NAME_FIELD_NAME_PARENT_CHILD_FILE
    /// UI_NAME_FIELD_NAME_REVISIONS_FILE
    /// -----------------------------------------
    /// DbExport.txt alias keys examples:
    /// UI_SCRIPT_Standard_Export
    /// UI_SCRIPT_Export_ALL    "Export All"
    /// </summary>
    private void LoadDaldeRioAliasDictionary()
    {
        // A missing file is skipped without logging, and the alias dictionary stays empty.
        if (File.Exists(AliasFullFile) == true)
        {
            try
            {
                using (StreamReader sr = new StreamReader(AliasFullFile, Encoding.Default))
                {
                    // Reads line by line in the system default code page; a line counts only if,
                    // after tabs become spaces and the ends are trimmed, it has text on both sides
                    // of its first space.
                    // Example: "UI_SCRIPT_Export_ALL\t\"Export All\"" gives key
                    // UI_SCRIPT_Export_ALL and value Export All.
                    while (sr.EndOfStream == false)
                    {
                        string s = sr.ReadLine();
                        if (s.Length > 0)
                        {
                            s = s.Replace("\t", " ");
                            s = s.Trim();
                            if (s.Length > 0)
                            {
                                int indexOfSpace = s.IndexOf(" ");
                                if (indexOfSpace > 0 && indexOfSpace < s.Length - 1)
                                {
                                    string key = s.Substring(0, indexOfSpace);
                                    string value = s.Substring(indexOfSpace + 1);
                                    key = key.Trim();
                                    // After trimming, every double quote in the value is removed,
                                    // not only the surrounding pair.
                                    value = value.Trim().Replace(((char)(34)).ToString(), "");
                                    // Duplicate detection ignores case because of the dictionary's
                                    // comparer, so the first line for a key wins.
                                    if (DaldeRioAliases.ContainsKey(key) == false)
                                    {
                                        DaldeRioAliases.Add(key, value);
                                    }
                                }
                            }
                        }

                    }
                    sr.Close();
                }
            }
            catch (Exception ex)
            {
                // Any read error is logged. Entries added before the failure stay in the
                // dictionary, so a partial load keeps the count above zero and is not retried.
                SharedCode.Log.WriteError(ex, "Unable to read file: " + AliasFullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }
    }
    #endregion Localize DaldeRio DB Export Aliases
}
