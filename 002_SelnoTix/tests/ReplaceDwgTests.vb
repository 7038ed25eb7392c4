Imports System.IO
Imports Xunit

''' <summary>
''' Drawing replacement and check-out on the database and host stand-ins. The host stand-in logs
''' the commands it is sent and leaves the vault as it was.
''' </summary>
Public Class ReplaceDwgTests
    Public Sub New()
        SharedCodeFixture.NewHost()
        ' Revision.LST gives the order A, B, C that the revision comparisons in these tests rely
        ' on.
        File.WriteAllLines(Path.Combine(SharedCodeFixture.Lists, "Revision.LST"), {"A", "B", "C"})
    End Sub

    Private Shared Function LoadPair(modelState As String, modelRev As String, dwgState As String, dwgRev As String, Optional dwgCheckedOutBy As String = "") As ReplaceDwg
        ' The model row is inserted first and the drawing second, so they get uids 1 and 2. Both
        ' rows share ID 100 and differ only in type P or D.
        SharedCodeFixture.NewDatabase(String.Format(
            "INSERT INTO DOCUMENT (ID, T, STATE, REVISION, FILE_NAME) VALUES ('100', 'P', '{0}', '{1}', '100.SLDPRT');" &
            "INSERT INTO DOCUMENT (ID, T, STATE, REVISION, FILE_NAME, CHECK_OUT_BY) VALUES ('100', 'D', '{2}', '{3}', '100.SLDDRW', '{4}')",
            modelState, modelRev, dwgState, dwgRev, dwgCheckedOutBy))
        Dim replace As New ReplaceDwg With {.ModelUid = 1, .DwgUid = 2}
        replace.Load()
        Return replace
    End Function

    Private Shared Function SentCommands() As String()
        ' With no log file, the host has received no commands, which gives an empty array.
        Return If(File.Exists(SharedCodeFixture.CommandLog), File.ReadAllLines(SharedCodeFixture.CommandLog), {})
    End Function

    <Fact>
    Public Sub LoadRefusesADrawingCheckedOutToAnotherUserAndAnObsoleteModel()
        ' Both refusals are reported together, the drawing's first, one on each line.
        Dim replace = LoadPair("OBSOLETE", "A", "BEING_MODIFIED", "A", "Someone Else")

        Assert.True(replace.CannotReplace)
        Assert.Equal("DWG is checked out to another user." & Environment.NewLine & "Model is obsolete.", replace.CannotReplaceMsg)
    End Sub

    <Fact>
    Public Sub LoadAcceptsDifferentRevisionsAndAsksToBringTheLowerUp()
        ' Both rows are checked in; only the revisions differ, A on the drawing and B on the
        ' model.
        Dim replace = LoadPair("CHECKED_IN", "B", "CHECKED_IN", "A")

        Assert.False(replace.CannotReplace)
        Assert.True(replace.NeedsProcessing)
        ' The lower revision is brought up to the higher one, so the drawing at A is renamed to B.
        Assert.Contains("DWG's revision to be renamed to the model's revision (B)", replace.ProcessingMsg)
    End Sub

    <Fact>
    Public Sub ProcessRenamesTheLowerRevisionBetweenRequeryGuards()
        Dim replace = LoadPair("CHECKED_IN", "B", "CHECKED_IN", "A")
        replace.CurrentBackgroundProcess = ReplaceDwg.BackgroundProcessType.Process
        replace.BackgroundWorker_MainWork_BackgroundThread()

        ' The rename of the drawing (uid 2) to B is wrapped by NoRequery 1 and NoRequery 0, and a
        ' single Requery comes last.
        Assert.Equal({"NoRequery|1", "RenameCurrentRevision|B|2", "NoRequery|0", "Requery|"}, SentCommands())
    End Sub

    <Fact>
    Public Sub CheckThisOutRaisesAReleasedRevisionAndChecksOutACheckedInDocument()
        SharedCodeFixture.NewDatabase("INSERT INTO DOCUMENT (ID, T, STATE, REVISION) VALUES ('1', 'P', 'RELEASED', 'A'), ('2', 'P', 'CHECKED_IN', 'A')")

        UtilityMethods.CheckThisOut(New PartDoc(1))
        UtilityMethods.CheckThisOut(New PartDoc(2))

        ' The released document gets a revision raise instead of a check-out. The checked-in one
        ' is checked out with NOOPEN.
        Assert.Equal({"IncrementRevisionState|1", "CheckOut|2|NOOPEN"}, SentCommands())
        ' The checkouts leave the host's NO_INPUT_ON_CHECKOUT option empty.
        Assert.Equal("", SharedCode.MyMwPdmApi.GetOption("NO_INPUT_ON_CHECKOUT"))
    End Sub
    <Fact>
    Public Sub OtherCadDrawingsAreTheDrawingsWithThatExtension()
        ' Among these rows, only 100 and 200 are drawings (type D) with a .dwg extension in either
        ' case; 300 has another extension and 400 is of type P.
        SharedCodeFixture.NewDatabase("INSERT INTO DOCUMENT (ID, T, FILE_NAME) VALUES ('200', 'D', '200.dwg'), ('100', 'D', '100.DWG'), ('300', 'D', '300.SLDDRW'), ('400', 'P', '400.DWG')")

        Dim drawings = UtilityMethods.GetOtherCadDrawings(".DWG")

        ' The result is ordered by ID, so 100 comes before 200 even though it was inserted after.
        Assert.Equal({"100", "200"}, drawings.Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString).ToArray)
    End Sub
End Class
