' Builds one combined filter string from a list of RecordFilter rows for a single table. Each
' added row gets the table, this window and the default field. The first row's and/or selector is
' hidden because no row comes before it. GetFullFilter joins each row's GetMyFilter text with
' single spaces.
Imports System.Windows

''' <summary>
''' Interaction logic for AdvancedFilter.xaml
''' </summary>
Friend Class AdvancedFilter

#Region "Class Variables"
    Private Property MyTable As String = ""
    Private Property DefaultField As String = ""
    Private Property iLoaded As Boolean = False
#End Region

    Public Sub New(ByVal tbl As String, Optional ByVal defaultFld As String = "")

        ' This call is required by the designer.
        InitializeComponent()
        Me.MyTable = tbl
        Me.DefaultField = defaultFld
    End Sub

#Region "Methods"
    Friend Sub AddNewFilter()
        Dim vFilter As New RecordFilter(Me.MyTable, Me, Me.DefaultField)
        Me.lstFilters.Items.Add(vFilter)
        ' Runs after every add so that the new row follows the first-row rule for the and/or box.
        Me.ResetAndOrVisibility()
    End Sub
    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Me.AddNewFilter()
    End Sub
    Friend Sub ResetAndOrVisibility()
        Dim i As Integer = 1
        For Each vFilter As RecordFilter In Me.lstFilters.Items
            If i = 1 Then
                vFilter.comboAndOr.Visibility = Visibility.Collapsed
            Else
                vFilter.comboAndOr.Visibility = Visibility.Visible
            End If
            i += 1
        Next
    End Sub
    Friend Function GetFullFilter() As String
        Dim vFilter As New Text.StringBuilder("")
        For Each stcl As RecordFilter In Me.lstFilters.Items
            ' The empty-builder check keeps a leading space off the result. No rows give an empty
            ' string, and rows returning "x" and "y" give "x y".
            If vFilter.ToString = "" Then
                vFilter.Append(stcl.GetMyFilter)
            Else
                vFilter.Append(" " & stcl.GetMyFilter)
            End If
        Next
        Return vFilter.ToString
    End Function
#End Region

End Class
