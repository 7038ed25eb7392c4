Imports Xunit

''' <summary>
''' The binder operations of the format options view model, and binder number linking, on the
''' database stand-in. Formats themselves can't be built under Mono (they read the global options),
''' so the data here holds format rows but the tree only binders.
''' </summary>
Public Class FormatOptionsTests
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test starts with an unloaded
    ''' model.
    ''' </summary>
    Private ReadOnly model As New DC_Options

    Public Sub New()
        ' Each test gets its own settings folder and an empty database; the tests then replace
        ' that database with their own rows.
        SharedCodeFixture.NewHost()
    End Sub

    ''' <summary>
    ''' The query's values, in row order, as text, so they can be compared directly with string
    ''' arrays.
    ''' </summary>
    Private Shared Function Db(query As String) As List(Of String)
        Return SharedCode.DBConnection.GetAllValues(query)
    End Function

    <Fact>
    Public Sub NewBinderIsSavedAndJoinsTheTreeAfterTheLoadedBinders()
        ' The category rows give ROOT, then Pumps under ROOT, then Valves under Pumps; the asserts
        ' below expect Pumps as the one top category and Valves as its child.
        SharedCodeFixture.NewDatabase("INSERT INTO AUTONUMBERBINDERS (NAME, LINKFORMATNUMBERS) VALUES ('Mechanical', 0)",
                                      "INSERT INTO TblCategories (NAME, PARENT) VALUES ('ROOT', NULL), ('Pumps', 1), ('Valves', 2)")
        model.CurrentBackgroundProcess = BackgroundProcessType.Load
        ' The load work is called directly, so it runs on the test thread with no background
        ' worker.
        model.BackgroundWorker_MainWork_BackgroundThread()
        Dim message As String = ""
        ' The check ignores case: "MECHANICAL" clashes with the loaded "Mechanical".
        Assert.False(model.OkNameForNewBinder("MECHANICAL", message))
        Assert.Contains("already exists", message)
        ' An apostrophe is allowed, and the database assert below shows that it is stored
        ' unchanged.
        Assert.True(model.OkNameForNewBinder("It's new", message))

        model.CreateNewBinder("It's new")

        ' The names are sorted by NAME here, so "It's new" comes before "Mechanical".
        Assert.Equal({"It's new", "Mechanical"}, Db("SELECT NAME FROM AUTONUMBERBINDERS ORDER BY NAME"))
        ' The tree keeps its load order and adds the new binder at the end, without sorting.
        Assert.Equal({"Mechanical", "It's new"}, model.TopLevelObjects.Cast(Of AutoNumberBinder).Select(Function(b) b.Name).ToArray)
        ' AllBinders starts with a NONE entry that has no row in the table.
        Assert.Equal({"NONE", "Mechanical", "It's new"}, model.AllBinders.Select(Function(b) b.Name).ToArray)
        Assert.Same(model.SelectedBinder, model.TopLevelObjects(1))
        Assert.True(model.BinderIsSelected And Not model.FormatIsSelected)
        Assert.Equal("Pumps", model.TopCategories.Single.Name)
        ' A linked category string names the path from the top category down, joined by commas.
        Assert.Equal("Pumps,Valves", model.TopCategories.Single.MyChildren.Single.LinkedCategoryString)
    End Sub

    <Fact>
    Public Sub RenamedOrDeletedBinderTakesItsFormatsAlong()
        SharedCodeFixture.NewDatabase(
            "INSERT INTO AUTONUMBERBINDERS (NAME, LINKFORMATNUMBERS) VALUES ('Old''s', 0), ('Other', 0);" &
            "INSERT INTO AUTONUMBER (DESCRIPTION, BINDER) VALUES ('Parts', 'Old''s'), ('Cables', 'Other')")
        ' Only the ID and the old name are given. The apostrophe in the old name checks that it is
        ' quoted when formats are matched by binder name.
        Dim renamed As New AutoNumberBinder(1) With {.Name = "Old's"}
        model.RenameBinder(renamed, "New")
        Assert.Equal({"New", "Other"}, Db("SELECT NAME FROM AUTONUMBERBINDERS ORDER BY ID"))
        Assert.Equal({"New", "Other"}, Db("SELECT BINDER FROM AUTONUMBER ORDER BY ID"))

        model.DeleteBinder(New AutoNumberBinder(2) With {.Name = "Other"})
        Assert.Equal({"New"}, Db("SELECT NAME FROM AUTONUMBERBINDERS"))
        ' The deleted binder's format is kept, and its binder reads back as empty.
        Assert.Equal({"New", ""}, Db("SELECT BINDER FROM AUTONUMBER ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub LinkingABinderRaisesItsNumberToItsHighestFormat()
        SharedCodeFixture.NewDatabase(
            "INSERT INTO AUTONUMBERBINDERS (NAME, LINKFORMATNUMBERS, LINKEDNUMBER) VALUES ('Mechanical', 0, 12);" &
            "INSERT INTO AUTONUMBER (DESCRIPTION, BINDER, NUMBERVAL) VALUES ('Parts', 'Mechanical', 40), ('Cables', 'Other', 90)")
        Dim bind As New AutoNumberBinder(1)
        UtilityMethods.LoadBinder(bind, False, True)

        ' Once linking is on, a number below the binder's highest format number is raised to it.
        ' Here 40 comes from Parts, and Cables at 90 is ignored because it belongs to another
        ' binder.
        bind.LinkFormatNumbers = True
        bind.LinkedNumber = -5

        Assert.Equal(40, bind.LinkedNumber)
        ' Both property changes are already saved, with the flag stored as 1.
        Assert.Equal({"Mechanical", "1", "40"}, SharedCode.DBConnection.GetRecordset("SELECT NAME, LINKFORMATNUMBERS, LINKEDNUMBER FROM AUTONUMBERBINDERS").Single)
    End Sub
End Class
