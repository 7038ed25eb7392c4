Imports Xunit

''' <summary>
''' The reserved-number admin model on the database stand-in: the list it loads and the delete.
''' </summary>
Public Class ReservedNumbersAdminTests
    Private ReadOnly model As New ReservedNumbersAdminVM

    Public Sub New()
        SharedCodeFixture.NewHost()
        ' The formats get IDs 1 (Parts) and 2 (Assemblies) by insertion order. Amy holds a
        ' reservation in each format and bob one in Parts.
        SharedCodeFixture.NewDatabase(
            "INSERT INTO AUTONUMBER (DESCRIPTION, NUMBERVAL) VALUES ('Parts', '100'), ('Assemblies', '500');" &
            "INSERT INTO AutoNumber_Reserve (UserId, FormatId, StartNumber, EndNumber, CurrentNumber) VALUES " &
            "('bob', 1, 90, 95, 91), ('amy', 1, 95, 100, 95), ('amy', 2, 490, 500, 490)")
        model.Load()
    End Sub

    <Fact>
    Public Sub LoadListsTheReservationsWithFormatNamesByFormatThenUser()
        ' The rows are sorted by format name and then by user, so Assemblies comes first and,
        ' within Parts, amy comes before bob.
        Assert.Equal({"Assemblies/amy/490/500/490", "Parts/amy/95/100/95", "Parts/bob/90/95/91"},
                     model.ReservedNums.Select(Function(r) String.Join("/", r.FormatName, r.UserId, r.StartNumber, r.EndNumber, r.CurrentNumber)).ToArray)
    End Sub

    <Fact>
    Public Sub DeleteRemovesOnlyThatUsersReservationForThatFormat()
        ' Amy has two reservations; this picks only her Parts one.
        Dim amyParts = model.ReservedNums.First(Function(r) r.UserId = "amy" And r.FormatName = "Parts")
        ' The click names the user in DeleteMessage; the deletion itself happens in
        ' DeleteReservedNumbers.
        model.RnDeleteClicked(amyParts, EventArgs.Empty)
        Assert.Contains("amy", model.DeleteMessage)
        model.DeleteReservedNumbers()

        Assert.DoesNotContain(amyParts, model.ReservedNums)
        ' A fresh model reads the table again, which shows that the row is gone from the database,
        ' not just from the list, and that amy's Assemblies and bob's Parts reservations remain.
        Dim reloaded As New ReservedNumbersAdminVM
        reloaded.Load()
        Assert.Equal({"Assemblies/amy", "Parts/bob"}, reloaded.ReservedNums.Select(Function(r) r.FormatName & "/" & r.UserId).ToArray)
    End Sub
End Class
