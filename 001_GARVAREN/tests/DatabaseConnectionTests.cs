using System.Collections.Generic;
using System.Data;
using Xunit;

/// <summary>
/// SharedCode.DBConnection on a fresh database per test, built from the shipped schema, with the
/// kinds of T-SQL the add-in sends.
/// </summary>
public class DatabaseConnectionTests
{
    private readonly DatabaseConnection db;

    public DatabaseConnectionTests()
    {
        SharedCodeFixture.Use();
        SharedCodeFixture.NewDatabase(
            "INSERT INTO DOCUMENT (ID, DESCRIPTION, T, STATE, FILE_NAME, FILE_DIRECTORY, CREATION_DATE) VALUES " +
            "('P-1', 'Old part', 'P', 'RELEASED', 'P-1.SLDPRT', 'C:\\Vault\\Parts', '2024-01-01 10:00:00'), " +
            "('P-2', 'New part', 'P', NULL, 'P-2.SLDPRT', 'C:\\Vault\\Parts', '2024-06-01 10:00:00'), " +
            "('D-1', 'Drawing', 'D', 'NEW', 'A.B.SLDDRW', '\\\\server\\share\\Drawings', '2024-03-01 10:00:00'), " +
            "('D-2', 'Drawing', 'D', 'NEW', 'D-2.SLDDRW', 'relative\\Drawings', '2024-03-02 10:00:00'), " +
            "('D-3', 'Drawing', 'D', 'NEW', 'D-3.DWG', 'C:\\Vault\\Drawings', '2024-03-03 10:00:00')",
            "INSERT INTO TblCategories (NAME, PARENT, SUBDIR) VALUES ('ROOT', NULL, 'C:\\Vault'), ('Pumps', 1, 'Pumps')");
        db = SharedCode.DBConnection;
    }

    [Fact]
    public void TopOneWithOrderByGivesTheNewestRow()
    {
        Assert.Equal("P-2", db.GetValue("SELECT TOP 1 ID FROM DOCUMENT WHERE T = 'P' ORDER BY CREATION_DATE DESC"));
        Assert.Equal("", db.GetValue("SELECT TOP 1 ID FROM DOCUMENT WHERE T = 'G' ORDER BY CREATION_DATE DESC"));
    }

    [Fact]
    public void CharIndexReverseAndRightGiveTheMostCommonExtension()
    {
        string f = "FILE_NAME";
        string ext = "RIGHT(" + f + ", CHARINDEX('.', REVERSE(" + f + "), 1))";
        Assert.Equal(".SLDDRW", db.GetValue("SELECT " + ext + ", COUNT(" + ext + ") FROM DOCUMENT WHERE T = 'D' AND " + f +
            " IS NOT NULL AND CHARINDEX('.', REVERSE(" + f + "), 1) > 0 GROUP BY " + ext + " ORDER BY COUNT(" + ext + ") DESC"));
    }

    [Fact]
    public void LikeTakesCharacterClassesAndLeftCutsTheDriveFolder()
    {
        List<string> folders = db.GetAllValues("SELECT DISTINCT LEFT(FILE_DIRECTORY, 3) FROM [DBO].[DOCUMENT] WHERE FILE_DIRECTORY LIKE '[A-Z]:\\%' ORDER BY 1");
        Assert.Equal(new List<string> { "C:\\" }, folders);
        Assert.Equal("D-1", db.GetValue("SELECT ID FROM DOCUMENT WHERE FILE_DIRECTORY LIKE '\\\\%'"));
    }

    [Fact]
    public void TextComparesWithoutCaseAndNullReadsAsEmpty()
    {
        Assert.Equal("P-1", db.GetValue("SELECT ID FROM DOCUMENT WHERE description = 'OLD PART'"));
        Assert.Equal("", db.GetValue("SELECT STATE FROM DOCUMENT WHERE ID = 'P-2'"));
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
    public void SchemaQueriesGoThroughInformationSchema()
    {
        Assert.True(db.TableExists("AutoNumber_Reserve"));
        Assert.False(db.TableExists("NO_SUCH_TABLE"));
        Assert.True(db.FieldExists("AutoNumber", "NumberVal"));
        Assert.False(db.FieldExists("AutoNumber", "NoSuchField"));
        Assert.Equal("255", db.GetValue("SELECT CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'AUTONUMBER' AND COLUMN_NAME = 'DESCRIPTION'"));
    }

    [Fact]
    public void GetDocumentValueReadsOneFieldOfOneDocument()
    {
        long uid = long.Parse(db.GetValue("SELECT UNIQUE_ID FROM DOCUMENT WHERE ID = 'P-1'"));
        Assert.Equal("RELEASED", db.GetDocumentValue(uid, "STATE"));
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
    public void FailingStatementsAnswerWithTheEmptyResult()
    {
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
    }
}
