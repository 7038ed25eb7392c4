' Lists every reserved number range, joined to its format description, and deletes one on request.
' Load rebuilds the collection from the database and subscribes to each row's DeleteClicked.
' RnDeleteClicked records the clicked row, builds the confirmation text in DeleteMessage and
' raises this class's own DeleteClicked. DeleteReservedNumbers then removes the recorded row from
' the database and, if that succeeds, from the collection, so it has to follow a RnDeleteClicked.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class ReservedNumbersAdminVM
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

#Region "Properties"
    Public Property ReservedNums As ObservableCollection(Of ReservedNumberVM)
    Private Property _deleteMessage As String = ""
    Property DeleteMessage As String
        Get
            Return _deleteMessage
        End Get
        Set(value As String)
            _deleteMessage = value
            OnPropertyChanged("DeleteMessage")
        End Set
    End Property

#End Region

#Region "Events"
    Friend Event DeleteClicked As EventHandler
    Private Sub OnDeleteClicked()
        Try
            RaiseEvent DeleteClicked(Me, EventArgs.Empty)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Constructor"
#End Region

#Region "Methods"
    Private Property selectedRN As ReservedNumberVM
    Friend Sub Load()
        ' A new collection replaces the old one, so the closing OnPropertyChanged is what makes
        ' bindings pick it up.
        ReservedNums = New ObservableCollection(Of ReservedNumberVM)
        Dim q = "SELECT R.FormatId, A.Description, R.UserId, R.StartNumber, R.EndNumber, R.CurrentNumber " &
                "FROM AutoNumber_Reserve AS R " &
                "INNER JOIN AutoNumber AS A ON R.FormatId = A.ID " &
                "ORDER BY A.Description, R.UserId"
        Dim dt = SharedCode.DBConnection.GetDataTable(q)
        For Each row As DataRow In dt.Rows
            ' Columns are read by position, matching the SELECT list. Each numeric value goes
            ' through ToString and then Long.Parse.
            Dim fId = Long.Parse(row(0).ToString)
            Dim fmt = row(1).ToString
            Dim usr = row(2).ToString
            Dim sNum = Long.Parse(row(3).ToString)
            Dim endNum = Long.Parse(row(4).ToString)
            Dim cNum = Long.Parse(row(5).ToString)

            Dim rac As New ReservedNumberVM(fId, fmt, usr, sNum, endNum, cNum)
            AddHandler rac.DeleteClicked, AddressOf RnDeleteClicked
            ReservedNums.Add(rac)
        Next

        OnPropertyChanged("ReservedNums")
    End Sub
    Public Sub RnDeleteClicked(sender As Object, e As System.EventArgs)
        ' The sender is the ReservedNumberVM whose delete command fired.
        selectedRN = sender
        DeleteMessage = String.Format("Are you sure you want to delete reserved numbers for user {0} and format {1}?", selectedRN.UserId, selectedRN.FormatName)
        OnDeleteClicked()
    End Sub
    Friend Sub DeleteReservedNumbers()
        ' Single quotes in the user id are doubled so the value stays inside the SQL string
        ' literal.
        Dim q = String.Format("DELETE FROM AutoNumber_Reserve WHERE FormatId = {0} AND UserId = '{1}'", selectedRN.FormatId, selectedRN.UserId.Replace("'", "''"))
        Dim res = SharedCode.DBConnection.ExecuteCommand(q)
        If res Then
            ' The handler is detached before the row leaves the list, so the removed row no longer
            ' calls back here.
            RemoveHandler selectedRN.DeleteClicked, AddressOf RnDeleteClicked
            ReservedNums.Remove(selectedRN)
            OnPropertyChanged("ReservedNums")
        End If
    End Sub
#End Region
End Class
