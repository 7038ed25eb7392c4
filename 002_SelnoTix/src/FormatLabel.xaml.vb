' A WPF label control that displays a Format's description and binds to that Format as its
' DataContext. It also finds its owning Options window lazily by walking up the logical Parent
' chain: TreeViewItem, an optional group TreeViewItem, TreeView, two Grids, then Options.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class FormatLabel
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "properties"
    Public Property MyFormat As Format

    Private Property _parentOptionWindow As Options

    Public ReadOnly Property ParentOptionWindow As Options
        Get
            ' The window is cached only after a walk succeeds, so a failed or empty lookup is
            ' tried again on the next read.
            If IsNothing(_parentOptionWindow) Then
                Dim treeviewItem As TreeViewItem
                Try
                    ' Parent is assigned through implicit conversion, so a parent of another type
                    ' throws here and the catch returns Nothing.
                    treeviewItem = Me.Parent
                Catch ex As Exception
                    Return Nothing
                End Try
                Dim treeview As TreeView
                ' A format nested under a group TreeViewItem has a TreeViewItem parent, so the
                ' conversion fails and treeview is set to Nothing.
                Try
                    treeview = treeviewItem.Parent
                Catch ex As Exception
                    treeview = Nothing
                End Try

                ' A Nothing treeview means the item is nested, so the walk climbs one extra level
                ' through the group item.
                If IsNothing(treeview) Then
                    Dim formatGroupTreeviewItem As TreeViewItem
                    Try
                        formatGroupTreeviewItem = treeviewItem.Parent
                    Catch ex As Exception
                        Return Nothing
                    End Try

                    Try
                        treeview = formatGroupTreeviewItem.Parent
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If

                Dim treeviewGrid As Grid
                Try
                    treeviewGrid = treeview.Parent
                Catch ex As Exception
                    Return Nothing
                End Try

                Dim optionGrid As Grid
                Try
                    optionGrid = treeviewGrid.Parent
                Catch ex As Exception
                    Return Nothing
                End Try
                Try
                    ' If optionGrid has no parent, this stores Nothing, which triggers a fresh
                    ' walk next time.
                    _parentOptionWindow = optionGrid.Parent
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return _parentOptionWindow
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "constructors"
    ''' <summary>
    ''' Without a Format, the label keeps its designer text and gets no DataContext.
    ''' </summary>
    Public Sub New(Optional form As Format = Nothing)
        Me.InitializeComponent()
        If Not IsNothing(form) Then
            MyFormat = form
            txtName.Text = MyFormat.Description
            SharedCode.Log.Write("Setting DataContext for label for " & MyFormat.Id)
            DataContext = MyFormat
            SharedCode.Log.Write("END Setting DataContext for label for " & MyFormat.Id)
        End If
    End Sub
#End Region

End Class
