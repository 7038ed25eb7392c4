' Property panel for one Binder, whose DataContext is that Binder so the XAML bindings edit it
' directly. Apply calls the Binder's SaveProperties and, when it reports success, clears
' HasChanged and asks the hosting Options window to re-check its save state. The link-numbers
' checkbox asks that window to link or unlink format numbers for this binder. The window is
' reached through the Binder's label, and each call is skipped when that lookup returns Nothing.
Imports System.ComponentModel
Imports System.Windows
Imports SharedCode

Public Class BinderProperties
    Implements INotifyPropertyChanged

    'NotifyPropertyChanged message
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    'List of property
    Public Property ILoaded As Boolean = False

    'Binder to update
    Public Property MyBinder As Binder

    'Constructor
    Public Sub New(bind As Binder)
        If IsNothing(bind) Then
            Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Else
            Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, bind.ID.ToString)
        End If

        InitializeComponent()

        MyBinder = bind

        Me.DataContext = MyBinder

        If IsNothing(bind) Then
            Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Else
            Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, bind.ID.ToString)
        End If

    End Sub

    Private Sub BinderProperties_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Marks the panel as shown, which enables the checkbox handlers below.
        ILoaded = True
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' HasChanged is cleared only when SaveProperties returns True, so a failed save leaves the
        ' binder marked as changed.
        If MyBinder.SaveProperties Then
            MyBinder.HasChanged = False
            ' ParentOptionWindow returns Nothing when the label is not in the expected tree
            ' layout, so the window call is skipped then.
            If Not IsNothing(MyBinder.MyLabel.ParentOptionWindow) Then
                MyBinder.MyLabel.ParentOptionWindow.CheckSaveAll()
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub checkLinkNumbers_Checked(sender As Object, e As RoutedEventArgs) Handles checkLinkNumbers.Checked
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Checked can fire while the initial IsChecked value is applied, before Loaded, and the
        ' guard keeps that from being treated as a user link request.
        If ILoaded Then
            If Not IsNothing(MyBinder.MyLabel.ParentOptionWindow) Then
                MyBinder.MyLabel.ParentOptionWindow.LinkFormatNumbersThisBinder(MyBinder)
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub

    Private Sub checkLinkNumbers_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkLinkNumbers.Unchecked
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Same guard as the Checked handler, so only unchecks after loading unlink the numbers.
        If ILoaded Then
            If Not IsNothing(MyBinder.MyLabel.ParentOptionWindow) Then
                MyBinder.MyLabel.ParentOptionWindow.UnlinkFormatNumbersThisBinder(MyBinder)
            End If
        End If
        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub


End Class
