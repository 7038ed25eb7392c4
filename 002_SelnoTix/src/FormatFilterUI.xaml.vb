Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports SharedCode
''' <summary>
''' Interaction logic for FormatFilterUI.xaml
''' </summary>
Partial Public Class FormatFilterUI
    Inherits UserControl


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub RefreshDropDownList()
        ' Keeps the typed text to restore it after the list is rebuilt and to use it as a
        ' substring filter.
        Dim val As String = Me.cmbBox.Text
        Me.cmbBox.Items.Clear()
        Dim sqlCommand As String = $"SELECT DESCRIPTION FROM AUTONUMBER"
        If val <> "" Then
            ' Single quotes are doubled so the text stays inside the literal, e.g. ab'c becomes
            ' LIKE '%ab''c%'.
            sqlCommand = sqlCommand & $" WHERE DESCRIPTION LIKE '%{val.Replace("'", "''")}%'"
        End If
        sqlCommand = sqlCommand & " ORDER BY DESCRIPTION"

        For Each s As String In DBConnection.GetAllValues(sqlCommand)
            Me.cmbBox.Items.Add(s)
        Next
        Me.cmbBox.Text = val
    End Sub

    Private Sub cmbBox_DropDownOpened(sender As Object, e As EventArgs) Handles cmbBox.DropDownOpened
        ' The list is rebuilt on every open, so it reflects the current table and the current
        ' text.
        RefreshDropDownList()
    End Sub

    Private Sub cmbBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles cmbBox.LostFocus
        Dim txt As String = Me.cmbBox.Text
        Dim ok As Boolean = Application.FormatExists(Me.cmbBox.Text)

        ' The two command entries are accepted regardless of case here; any other unknown text
        ' leaves the box red until focus returns.
        If Not ok AndAlso (txt.ToUpper = "Show Category Wizard".ToUpper _
            Or txt.ToUpper = "Show Format List".ToUpper) Then
            ok = True
        End If

        If Not ok Then
            Me.cmbBox.Foreground = Media.Brushes.Red
        Else
            Me.cmbBox.Foreground = Media.Brushes.Black
        End If
    End Sub

    Private Sub cmbBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles cmbBox.GotFocus
        ' Clears the red marking while the user edits; LostFocus evaluates the text again.
        Me.cmbBox.Foreground = Media.Brushes.Black
    End Sub
End Class
