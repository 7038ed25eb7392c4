Imports System.ComponentModel
Imports System.EventArgs


''' <summary>
''' This class is for displaying the category in the category-tree.
''' The instance of this class has relationships with other instances via shared-property
''' </summary>
Friend Class AutoNumberCategory
    Implements ICategory


#Region "Properties"

    Private Property _id As Long = 0
    ''' <summary>
    ''' Gets or sets the ID of the category - corresponding to the column-title in the INV-table.
    ''' </summary>
    Public Property Id As Long
        Get
            Return _id
        End Get
        Set(ByVal value As Long)
            _id = value
            OnPropertyChanged("Id")
        End Set
    End Property

    Private Property _name As String = ""
    Public Property Name As String Implements ICategory.Name
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property
    Private Property _subTree As Long = 0
    Public Property SubTree As Long Implements ICategory.SubTree
        Get
            Return _subTree
        End Get
        Set(value As Long)
            _subTree = value
            OnPropertyChanged("SubTree")
        End Set
    End Property
    Private Property _myChildren As New ObjectModel.ObservableCollection(Of AutoNumberCategory)

    ''' <summary>
    ''' Gets or sets the collection with the children of the category
    ''' </summary>
    Public Property MyChildren() As ObjectModel.ObservableCollection(Of AutoNumberCategory)
        Get
            Return _myChildren
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of AutoNumberCategory))
            ' IsExpanded and IsChecked walk whichever collection is set at the time, so a replaced
            ' collection takes over propagation.
            _myChildren = value
            OnPropertyChanged("MyChildren")


        End Set
    End Property

    Private Property _myParent As AutoNumberCategory = Nothing
    ''' <summary>
    ''' Gets or sets the parent of this category
    ''' </summary>
    Public Property MyParent() As AutoNumberCategory
        Get
            Return _myParent
        End Get
        Set(ByVal value As AutoNumberCategory)
            _myParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property

    Private Property _childrenLoaded As Boolean = False
    Public Property ChildrenLoaded() As Boolean
        Get
            Return _childrenLoaded
        End Get
        Set(ByVal value As Boolean)
            ' Unlike Id, Name and the other unguarded setters, this raises PropertyChanged only on
            ' an actual change.
            If _childrenLoaded <> value Then
                _childrenLoaded = value
                OnPropertyChanged("ChildrenLoaded")
            End If
        End Set
    End Property

    Private Property _isSelected As Boolean = False
    ''' <summary>
    ''' Gets or sets the corresponding value of the TreeNode
    ''' </summary>
    ''' <returns>Boolean TRUE or FALSE</returns>
    Public Property IsSelected() As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property
    Private Property _isExpanded As Boolean = False
    ''' <summary>
    ''' Gets or sets the corresponding value of the TreeNode
    ''' </summary>
    ''' <returns>Boolean TRUE or FALSE</returns>
    Public Property IsExpanded() As Boolean
        Get
            Return _isExpanded
        End Get
        Set(ByVal value As Boolean)
            ' No equality guard, so setting the same value still raises PropertyChanged and can
            ' raise the expansion event again.
            _isExpanded = value
            ' The event is raised whenever the node is expanded while any child still has
            ' ChildrenLoaded False, so it can fire on every expansion, not only the first. It
            ' never fires for a node without children.
            If value Then
                Dim fc As Boolean = False
                For Each child In MyChildren
                    If child.ChildrenLoaded = False Then
                        fc = True
                        Exit For
                    End If
                Next
                ' This runs before PropertyChanged for IsExpanded, so handlers that load children
                ' finish before bindings hear of the expansion.
                If fc Then OnExpandedForTheFirstTime(Empty)
            End If
            OnPropertyChanged("IsExpanded")
        End Set
    End Property

    Private Property _isChecked As Boolean = False
    ''' <summary>
    ''' Gets or sets the corresponding value of the CheckBox
    ''' </summary>
    ''' <returns>Boolean TRUE or FALSE</returns>
    Public Property IsChecked() As Boolean
        Get
            Return _isChecked
        End Get
        Set(ByVal value As Boolean)
            ' The equality guard is what stops the recursion. Checking climbs the parent chain
            ' until it reaches the root or an already checked parent, and unchecking descends
            ' until the children are already unchecked.
            If _isChecked <> value Then
                _isChecked = value

                If _isChecked Then
                    ' The parent is checked before this node raises Checked, so handlers see the
                    ' ancestors' Checked events first. Checking never touches the children.
                    If Not IsNothing(MyParent) Then MyParent.IsChecked() = True
                    OnChecked(Empty)
                Else
                    ' Every descendant is unchecked, and raises UnChecked, before this node raises
                    ' its own UnChecked. Unchecking never touches the parent.
                    For Each child In MyChildren
                        child.IsChecked = False
                    Next
                    OnUnChecked(Empty)
                End If

                OnPropertyChanged("IsChecked")
            End If
        End Set
    End Property


    Private Property _numberOfGrandChildren As Long = 0
    ''' <summary>
    ''' Gets or sets the number of GrandChildren
    ''' </summary>
    ''' <returns>Long</returns>
    Public Property NumberOfGrandChildren() As Long
        Get
            Return _numberOfGrandChildren
        End Get
        Set(ByVal value As Long)
            If _numberOfGrandChildren <> value Then
                _numberOfGrandChildren = value
                OnPropertyChanged("NumberOfGrandChildren")
            End If

        End Set
    End Property

    Private Property _linkedCategoryString As String = ""
    ''' <summary>
    ''' Gets or sets the string for Sql-usage linking to the Id of the related categories
    ''' </summary>
    Public Property LinkedCategoryString() As String
        Get
            Return _linkedCategoryString
        End Get
        Set(ByVal value As String)
            _linkedCategoryString = value
            OnPropertyChanged("LinkedCategoryString")
        End Set
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Raises PropertyChangedEvent
    ''' </summary>
    ''' <param name="PropertyName">The name of the property</param>
    Public Sub OnPropertyChanged(ByVal PropertyName As String) Implements ICategory.OnPropertyChanged
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements ICategory.PropertyChanged

    Public Event ExpandedForTheFirstTime As EventHandler
    Private Sub OnExpandedForTheFirstTime(e As EventArgs)
        ' If a handler throws, the raise ends there: later handlers are not called, and the
        ' calling setter still goes on.
        Try
            RaiseEvent ExpandedForTheFirstTime(Me, e)
        Catch ex As Exception
            Return
        End Try
    End Sub
    Public Event Checked As EventHandler
    Private Sub OnChecked(e As EventArgs)
        Try
            RaiseEvent Checked(Me, e)
        Catch ex As Exception
            Return
        End Try
    End Sub
    Public Event UnChecked As EventHandler
    Private Sub OnUnChecked(e As EventArgs)
        Try
            RaiseEvent UnChecked(Me, e)
        Catch ex As Exception
            Return
        End Try
    End Sub
#End Region

End Class
