/*
 * Contract for database access: running commands and SQL files, checking tables and fields, and
 * reading single values, value lists, recordsets or DataTables from queries. It also exposes the
 * SQL Server version and document lookups keyed by long document uids, such as linked models and
 * drawings, children and revision values.
 */
using System.Collections.Generic;
using System.Data;

public interface IDatabaseConnection
{
    int SqlServerMajorVersion { get; }
    int SqlServerMinorVersion { get; }
    string SqlVersionNumeric { get; }
    bool DocsMatchFilter(string docUids, string filter);
    bool ExecuteCommand(string cmd);
    bool ExecuteCommandFromSqlFile(string fullFileName);
    bool FieldExists(string tableName, string fieldName);
    bool FieldIsNullable(string tableName, string fieldName);
    List<string> GetAllValues(string query);
    List<string> GetAllValues(string query, bool usingTempTable);
    /// <summary>
    /// The GetDataTable overloads differ only in whether the caller passes a connection string and
    /// a timeout, and whether it gets back an error flag and a query time as out values.
    /// </summary>
    DataTable GetDataTable(string query);
    DataTable GetDataTable(string query, out bool error);
    DataTable GetDataTable(string query, int timeout, out bool error);
    DataTable GetDataTable(string query, int timeout, out decimal queryTime);
    DataTable GetDataTable(string query, int timeout, out decimal queryTime, out bool error);
    DataTable GetDataTable(string query, string ConnectionStr);
    DataTable GetDataTable(string query, string ConnectionStr, out bool error);
    DataTable GetDataTable(string query, string ConnectionStr, int timeout, out bool error);
    DataTable GetDataTable(string query, string ConnectionStr, int timeout, out decimal queryTime, out bool error);
    string GetDocumentValue(long docUid, string field);
    long GetLinkedChildModel(long docUid);
    long GetLinkedParentDrawing(long docUid);
    List<long> GetModelChildren(long docUid);
    List<List<string>> GetRecordset(string query);
    string GetRevisionValue(long docUid, string rev, string field);
    string GetTablesPrimaryKeyColumn(string tableName);
    long GetUidFromId(string id);
    string GetValue(string query);
    string GetValue(string query, bool usingTempTable);
    string GetValueAvoidGarbageCollectorWait(string query);
    /// <summary>
    /// These three checks each return a bool verdict on a command, query or document filter string.
    /// </summary>
    bool IsCommandSafe(string cmd);
    bool IsQuerySafe(string query);
    bool IsValidDocFilter(string query);
    bool TableExists(string tableName);
}
