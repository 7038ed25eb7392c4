' Code-behind for a WPF options view that edits the auto-number format held in the DataContext as
' DC_Options.SelectedFormat. It shows or collapses the Categories, Configurations, Drawing and
' Rename tabs according to the format's number assignment type, a configurations option read
' through MyMwPdmApi, and two global drawing options. When a tab is hidden, the tab control is
' moved to its first tab. Text handlers strip path characters from three format fields, and
' lost-focus handlers keep the minimum and maximum reserved numbers in order. The methods that
' read SelectedFormat do nothing when no format is selected.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GeneralLibrary
Imports GARVAREN.Entities
Imports SharedCode
Imports GARVAREN.Enums

Public Class AutoNumberFormatProperties
    ''' <summary>
    ''' Opens a folder picker that starts at the format's current base path; an empty returned
    ''' string leaves BasePath as it was.
    ''' </summary>
    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim MyDataContext As DC_Options = Me.DataContext
        Dim ReturnedPath As String
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            ReturnedPath = MyMwPdmApi.SelectAFolder(MyDataContext.SelectedFormat.BasePath, "Select the base path")
            If Not ReturnedPath = "" Then
                MyDataContext.SelectedFormat.BasePath = ReturnedPath
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    ''' <summary>
    ''' Only NormalNumber keeps tabs visible: Categories and Rename are shown outright, while
    ''' Configurations and Drawing are decided by their own reset methods. Any other assignment type
    ''' collapses and deselects all four tabs.
    ''' </summary>
    Friend Sub ResetAllTabsVisibilty()
        Dim MyDataContext As DC_Options = Me.DataContext
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            If MyDataContext.SelectedFormat.NumberAssignmentType = AutoNumberPad.NormalNumber Then
                tabCategories.Visibility = Visibility.Visible
                tabRename.Visibility = Visibility.Visible
                ResetConfigurationsTabVisibility()
                ResetDrawingTabVisibility()
            Else
                ' The first tab is selected before the others collapse, so the control is not left
                ' on a hidden tab.
                tabMain.SelectedIndex = 0
                tabCategories.Visibility = Visibility.Collapsed
                tabCategories.IsSelected = False
                tabConfigurations.Visibility = Visibility.Collapsed
                tabConfigurations.IsSelected = False
                tabDrawing.Visibility = Visibility.Collapsed
                tabDrawing.IsSelected = False
                tabRename.Visibility = Visibility.Collapsed
                tabRename.IsSelected = False
            End If
        End If
    End Sub

    Friend Sub ResetConfigurationsTabVisibility()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim MyDataContext As DC_Options = Me.DataContext
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            If MyDataContext.SelectedFormat.NumberAssignmentType = AutoNumberPad.NormalNumber Then
                ' The option is compared as the text "1"; any other returned value hides the
                ' Configurations tab.
                If MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS") = "1" Then
                    tabConfigurations.Visibility = Visibility.Visible
                Else
                    ' The index is reset only when this tab was the selected one, so a user on
                    ' another tab keeps their place.
                    If tabConfigurations.IsSelected Then tabMain.SelectedIndex = 0
                    tabConfigurations.IsSelected = False
                    tabConfigurations.Visibility = Visibility.Collapsed
                End If
            Else
                If tabConfigurations.IsSelected Then tabMain.SelectedIndex = 0
                tabConfigurations.IsSelected = False
                tabConfigurations.Visibility = Visibility.Collapsed
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Friend Sub ResetDrawingTabVisibility()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim MyDataContext As DC_Options = Me.DataContext
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            If MyDataContext.SelectedFormat.NumberAssignmentType = AutoNumberPad.NormalNumber Then
                ' Either global option is enough to show the Drawing tab. These options are read
                ' from the DataContext here, not from Application.MyGlobalOpts.
                If MyDataContext.GlobalOptions.AlwaysShowFormatsWhenSavingADrawing Or MyDataContext.GlobalOptions.ShowFormatsForSecondDrawing Then
                    tabDrawing.Visibility = Visibility.Visible
                Else
                    If tabDrawing.IsSelected Then tabMain.SelectedIndex = 0
                    tabDrawing.IsSelected = False
                    tabDrawing.Visibility = Visibility.Collapsed
                End If
            Else
                If tabDrawing.IsSelected Then tabMain.SelectedIndex = 0
                tabDrawing.IsSelected = False
                tabDrawing.Visibility = Visibility.Collapsed
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub txtDrawingSuffixSeparator_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDrawingSuffixSeparator.TextChanged
        ' The separator also loses "*", which the number and folder formats keep.
        Me.txtDrawingSuffixSeparator.Text = RemoveCharactersInString(Me.txtDrawingSuffixSeparator.Text, "|", "\", "/", ":", "*", "?", "<", ">")
    End Sub

    Private Sub txtNumberFormat_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNumberFormat.TextChanged
        Me.txtNumberFormat.Text = RemoveCharactersInString(Me.txtNumberFormat.Text, "|", "\", "/", ":", "?", "<", ">")
    End Sub

    Private Sub txtFolderFormat_KeyUp(sender As Object, e As KeyEventArgs) Handles txtFolderFormat.KeyUp
        ' This field is cleaned on key release rather than on text change, so text set without a
        ' key press is not filtered here.
        Me.txtFolderFormat.Text = RemoveCharactersInString(Me.txtFolderFormat.Text, "|", "\", "/", ":", "?", "<", ">")
    End Sub

    ''' <summary>
    ''' Sets tab visibility directly, without checking SelectedFormat and without changing the
    ''' selected tab, and takes the drawing options from Application.MyGlobalOpts.
    ''' </summary>
    Private Sub rdoNormalNumber_Checked(sender As Object, e As RoutedEventArgs)
        tabCategories.Visibility = Visibility.Visible
        tabRename.Visibility = Visibility.Visible
        If MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS") = "1" Then
            tabConfigurations.Visibility = Visibility.Visible
        Else
            tabConfigurations.Visibility = Visibility.Collapsed
        End If
        If Application.MyGlobalOpts.AlwaysShowFormatsWhenSavingADrawing Or Application.MyGlobalOpts.ShowFormatsForSecondDrawing Then
            tabDrawing.Visibility = Visibility.Visible
        Else
            tabDrawing.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Collapses the four tabs without moving the selection, unlike ResetAllTabsVisibilty.
    ''' </summary>
    Private Sub rdoReplaceDwg_Checked(sender As Object, e As RoutedEventArgs)
        tabCategories.Visibility = Visibility.Collapsed
        tabConfigurations.Visibility = Visibility.Collapsed
        tabDrawing.Visibility = Visibility.Collapsed
        tabRename.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The value just edited wins: with minimum 50 and a new maximum of 20, the minimum is lowered
    ''' to 20.
    ''' </summary>
    Private Sub MaxReserved_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim MyDataContext As DC_Options = Me.DataContext
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            If MyDataContext.SelectedFormat.MinimumNumberReserved > MyDataContext.SelectedFormat.MaxmimumNumberReserved Then
                MyDataContext.SelectedFormat.MinimumNumberReserved = MyDataContext.SelectedFormat.MaxmimumNumberReserved
            End If
        End If
    End Sub

    ''' <summary>
    ''' Here the minimum wins: with maximum 20 and a new minimum of 50, the maximum is raised to 50.
    ''' </summary>
    Private Sub MinReserved_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim MyDataContext As DC_Options = Me.DataContext
        If Not IsNothing(MyDataContext.SelectedFormat) Then
            If MyDataContext.SelectedFormat.MinimumNumberReserved > MyDataContext.SelectedFormat.MaxmimumNumberReserved Then
                MyDataContext.SelectedFormat.MaxmimumNumberReserved = MyDataContext.SelectedFormat.MinimumNumberReserved
            End If
        End If
    End Sub
End Class
