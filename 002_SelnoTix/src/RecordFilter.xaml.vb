''' <summary>
''' One condition of an advanced filter: the word joining it to the condition before, a field of
''' the table, an operator and a value.
''' </summary>
Friend Class RecordFilter

    ''' <summary>
    ''' The fields offered are the columns of tbl; defaultFld is chosen first when the table has it.
    ''' </summary>
    Public Sub New(ByVal tbl As String, ByVal parent As AdvancedFilter, Optional ByVal defaultFld As String = "")
        InitializeComponent()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, tbl & "|" & defaultFld)
        For Each col As DataColumn In SharedCode.DBConnection.GetDataTable("SELECT * FROM " & tbl & " WHERE 1 = 0").Columns
            comboField.Items.Add(col.ColumnName)
            If col.ColumnName.Equals(defaultFld, StringComparison.OrdinalIgnoreCase) Then comboField.SelectedItem = col.ColumnName
        Next
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, tbl & "|" & defaultFld)
    End Sub

    ''' <summary>
    ''' The condition as SQL text, such as "AND ID LIKE 'A%'"; the joining word is left out while it
    ''' is hidden (the first condition). "" until a field is chosen.
    ''' </summary>
    Friend Function GetMyFilter() As String
        If IsNothing(comboField.SelectedItem) Then Return ""
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim condition As String = comboField.SelectedItem.ToString & " " & CType(comboOperator.SelectedItem, ComboBoxItem).Content.ToString & " '" & txtValue.Text.Replace("'", "''") & "'"
        If comboAndOr.Visibility = Visibility.Visible Then condition = CType(comboAndOr.SelectedItem, ComboBoxItem).Content.ToString & " " & condition
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, condition)
        Return condition
    End Function
End Class
