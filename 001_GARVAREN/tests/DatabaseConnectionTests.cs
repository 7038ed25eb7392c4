using System.Collections.Generic;
using System.Data;
using Xunit;

/// <summary>
/// SharedCode.DBConnection's own rules on a fresh database per test, built from the shipped schema:
/// the DBWCust switch, schema checks, batches, recordsets and failures.
/// </summary>
public class DatabaseConnectionTests
{
    private readonly DatabaseConnection db;

    public DatabaseConnectionTests()
    {
        SharedCodeFixture.Use();
        SharedCodeFixture.NewDatabase(
            "INSERT INTO DOCUMENT (ID, DESCRIPTION, T, STATE) VALUES ('P-2', 'New part', 'P', NULL)",
            "INSERT INTO TblCategories (NAME, PARENT, SUBDIR) VALUES ('ROOT', NULL, 'C:\\Vault'), ('Pumps', 1, 'Pumps')");
        db = SharedCode.DBConnection;
    }

    [Fact]
    public void DbwCustQueriesReachTheCategoryDatabase()
    {
        Assert.Equal("C:\\Vault", db.GetValue("SELECT SubDir FROM TblCategories WHERE NAME = 'ROOT' ORDER BY ID", true));
        Assert.Equal("", db.GetValue("SELECT SubDir FROM TblCategories WHERE NAME = 'ROOT'"));
        DataTable dt = db.GetDataTable("SELECT DISTINCT(ID), NAME, SUBTREE FROM TblCategories WHERE PARENT = 1", SharedCode.MyMwPdmApi.DbwCustConnStr);
        Assert.Equal(1, dt.Rows.Count);
        Assert.Equal("Pumps", dt.Rows[0]["NAME"]);
    }

    [Fact]
    public void TableAndFieldExistAnswerForTheMainDatabase()
    {
        Assert.True(db.TableExists("AutoNumber_Reserve"));
        Assert.False(db.TableExists("NO_SUCH_TABLE"));
        Assert.True(db.FieldExists("AutoNumber", "NumberVal"));
        Assert.False(db.FieldExists("AutoNumber", "NoSuchField"));
    }

    [Fact]
    public void TwoStatementBatchRunsBothStatements()
    {
        Assert.True(db.ExecuteCommand("INSERT INTO AUTONUMBER (DESCRIPTION, NUMBERVAL) VALUES ('Parts', '10')"));
        Assert.True(db.ExecuteCommand(
            "INSERT INTO AutoNumber_Reserve (UserId, FormatId, StartNumber, EndNumber, CurrentNumber) " +
            "SELECT 'me', ID, NumberVal, NumberVal + 5, NumberVal FROM AUTONUMBER WHERE ID = 1 " +
            "UPDATE AUTONUMBER SET NUMBERVAL = NUMBERVAL + 5 WHERE ID = 1"));

        Assert.Equal("15", db.GetValue("SELECT NUMBERVAL FROM AUTONUMBER WHERE ID = 1"));
        List<List<string>> reserved = db.GetRecordset("SELECT UserId, StartNumber, EndNumber FROM AutoNumber_Reserve");
        Assert.Equal(new List<string> { "me", "10", "15" }, reserved[0]);
    }

    [Fact]
    public void FailingStatementsAndNullAnswerWithTheEmptyResult()
    {
        Assert.Equal("", db.GetValue("SELECT STATE FROM DOCUMENT WHERE ID = 'P-2'"));
        Assert.False(db.ExecuteCommand("UPDATE NO_SUCH_TABLE SET X = 1"));
        Assert.Equal("", db.GetValue("SELECT X FROM NO_SUCH_TABLE"));
        Assert.Empty(db.GetAllValues("SELECT X FROM NO_SUCH_TABLE"));
        Assert.Equal(0, db.GetDataTable("SELECT X FROM NO_SUCH_TABLE").Rows.Count);
    }

    [Fact]
    public void QueryIsUnsafeOnlyWhenAChangingKeywordStandsOutsideQuotes()
    {
        Assert.True(db.IsQuerySafe("DESCRIPTION = 'please delete me'"));
        Assert.False(db.IsQuerySafe("1 = 1) DELETE FROM DOCUMENT WHERE (1 = 1"));
        Assert.False(db.IsQuerySafe("X = 'a' OR 1=1; drop table DOCUMENT"));
        Assert.False(db.IsQuerySafe("1 = 1) INSERT INTO DOCUMENT (ID) VALUES (1"));
        Assert.False(db.IsQuerySafe("1 = 1) DELETE\rFROM DOCUMENT WHERE (1 = 1"));
    }
}
