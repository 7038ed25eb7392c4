''' <summary>
''' Lets the user pick the drawing of another CAD system, by its file extension, for a document.
''' DrwUid is the chosen drawing's unique id, 0 when cancelled.
''' </summary>
Friend Class PromptForUpgradeDrawing

    Friend Property DrwUid As Long = 0

    ''' <summary>
    ''' ext is the drawing extension with its dot (".DWG"); a drawing with the document's ID is
    ''' selected first.
    ''' </summary>
    Public Sub New(ByVal ext As String, ByVal docUid As Long)
        InitializeComponent()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ext & "|" & docUid.ToString)
        lblPrompt.Text = "Select the " & ext & " drawing to use:"
        Dim drawings As DataTable = UtilityMethods.GetOtherCadDrawings(ext)
        gridDrawings.ItemsSource = drawings.DefaultView
        Dim docId As String = If(docUid > 0, SharedCode.DBConnection.GetDocumentValue(docUid, SharedCode.Localizer.IdField), "")
        For i As Integer = 0 To drawings.Rows.Count - 1
            If docId <> "" AndAlso drawings.Rows(i)(SharedCode.Localizer.IdField).ToString.Equals(docId, StringComparison.OrdinalIgnoreCase) Then gridDrawings.SelectedIndex = i
        Next
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, ext & "|" & docUid.ToString)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        If Not IsNothing(gridDrawings.SelectedItem) Then
            DrwUid = CLng(CType(gridDrawings.SelectedItem, DataRowView)(SharedCode.Localizer.UidField))
            Close()
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, DrwUid.ToString)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
