' Shows a binder's name as an item in a tree view and finds the Options window that hosts that
' tree. The constructor binds the control to its Binder and copies the name into txtname.
' ParentOptionWindow climbs the WPF Parent chain: one or two tree items, the TreeView, two Grids,
' then the window. It caches the result, and BinderProperties uses it to reach the window's save
' and link-numbering methods.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports SharedCode

Public Class BinderLabel
    Implements INotifyPropertyChanged

    'Parent Window
    Public ReadOnly Property ParentOptionWindow As Options
        Get
            ' The climb runs only while nothing is cached, so a failed lookup, which returns
            ' Nothing without caching, is retried on the next read.
            If IsNothing(_parentOptionWindow) Then
                Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
                Dim trView As TreeViewItem
                Dim tree As TreeView
                Dim gr As Grid
                Dim gr2 As Grid

                ' Each Parent is converted to the expected element type by assignment, so a parent
                ' of another type throws and is caught here rather than giving a wrongly typed
                ' reference.
                Try
                    trView = Me.Parent
                Catch ex As Exception
                    Log.WriteError("Unable to set trView", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    Return Nothing
                End Try

                Try
                    ' A label inside a nested item has a TreeViewItem, not a TreeView, as its
                    ' item's parent, so the conversion fails and tree is left Nothing to try one
                    ' level higher.
                    tree = trView.Parent
                Catch ex As Exception
                    tree = Nothing
                End Try

                If IsNothing(tree) Then
                    ' Only two tree levels are handled: a label nested deeper fails at the
                    ' conversion below, and the property returns Nothing.
                    Dim trView2 As TreeViewItem
                    Try
                        trView2 = trView.Parent
                    Catch ex As Exception
                        Log.WriteError("Unable to set trView2", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Return Nothing
                    End Try
                    Try
                        tree = trView2.Parent
                    Catch ex As Exception
                        Log.WriteError("Unable to set tree", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                        Return Nothing
                    End Try
                End If
                ' The TreeView is expected to sit in a Grid inside another Grid whose parent is
                ' the Options window, and any other layout ends the lookup with Nothing.
                Try
                    gr = tree.Parent
                Catch ex As Exception
                    Log.WriteError("Unable to set gr", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    Return Nothing
                End Try
                Try
                    gr2 = gr.Parent
                Catch ex As Exception
                    Log.WriteError("Unable to set gr2", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    Return Nothing
                End Try

                Try
                    _parentOptionWindow = gr2.Parent
                Catch ex As Exception
                    Log.WriteError("Unable to set _parentOptionWindow", ex, Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString)
                    Return Nothing
                End Try

                Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "Object returned")
            End If
            Return _parentOptionWindow
        End Get
    End Property
    ''' <summary>
    ''' Backing store for ParentOptionWindow, set only once the full chain has been walked.
    ''' </summary>
    Private Property _parentOptionWindow As Options

    'INotify Parent
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    'Property to Binder
    Public Property MyBinder As Binder

    'Constuctor
    Public Sub New(Optional bin As Binder = Nothing)
        If IsNothing(bin) Then
            Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Else
            Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, bin.ID.ToString)
        End If
        InitializeComponent()
        ' Without a Binder the control keeps its default text and DataContext, and MyBinder stays
        ' Nothing.
        If Not IsNothing(bin) Then
            MyBinder = bin
            txtname.Text = MyBinder.Name
            Me.DataContext = MyBinder
        End If


        If IsNothing(bin) Then
            Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Else
            Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodBase.GetCurrentMethod.ToString, bin.ID.ToString)
        End If
    End Sub

End Class
