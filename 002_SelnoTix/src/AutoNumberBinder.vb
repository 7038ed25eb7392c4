' Models a named binder that groups auto-number formats and can tie all their numbers to one
' shared counter. Every setter raises PropertyChanged for data binding. The linking setters also
' write to the AutoNumberBinders table and push the shared number into each format through
' UtilityMethods.UpdateJustNumberValue, but only once Loaded is True. Values assigned while Loaded
' is False stay in memory, so the object can be filled from storage before Loaded is set without
' writing those values back.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Friend Class AutoNumberBinder
    Implements ITopLevelObject
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Changed As EventHandler Implements ITopLevelObject.Changed
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Set only by New(uid); a binder made with the parameterless constructor keeps ID 0, so its
    ''' UPDATE statements target WHERE ID = 0.
    ''' </summary>
    Private Property _ID As Long = 0
    Public ReadOnly Property ID As Long Implements ITopLevelObject.ID
        Get
            Return Me._ID
        End Get
    End Property

    ''' <summary>
    ''' Gates every database write in LinkFormatNumbers and LinkedNumber; while False those setters
    ''' only change memory and raise notifications.
    ''' </summary>
    Friend Loaded As Boolean = False
    Private Property _name As String = ""
    Public Property Name As String Implements ITopLevelObject.name
        Get
            Return Me._name
        End Get
        Set(value As String)
            Me._name = value
            OnPropertyChanged("Name")
        End Set
    End Property
    Private Property _isFormat As Boolean = False
    Public Property IsFormat As Boolean Implements ITopLevelObject.IsFormat
        Get
            Return Me._isFormat
        End Get
        Set(value As Boolean)
            Me._isFormat = value
            OnPropertyChanged("IsFormat")
        End Set
    End Property
    Private Property _isBinder As Boolean = True
    Public Property IsBinder As Boolean Implements ITopLevelObject.IsBinder
        Get
            Return Me._isBinder
        End Get
        Set(value As Boolean)
            Me._isBinder = value
            OnPropertyChanged("IsBinder")
        End Set
    End Property
    Private Property _linkFormatNumbers As Boolean = False
    Public Property LinkFormatNumbers As Boolean
        Get
            Return Me._linkFormatNumbers
        End Get
        Set(value As Boolean)
            ' Reassigning the current value does nothing: no notification, no format flags, no
            ' database traffic.
            If Me._linkFormatNumbers <> value Then
                Me._linkFormatNumbers = value
                OnPropertyChanged("LinkFormatNumbers")
                ' Each format's ParentBinderIsNotLinked becomes the opposite of the new value;
                ' formats added to Formats afterwards are not touched here.
                If value Then
                    For Each fmt As AutoNumberFormat In Formats
                        fmt.ParentBinderIsNotLinked = False
                    Next
                Else
                    For Each fmt As AutoNumberFormat In Formats
                        fmt.ParentBinderIsNotLinked = True
                    Next
                End If
                If Loaded Then
                    ' Linking keeps the larger of the current LinkedNumber and the highest
                    ' NUMBERVAL stored for this binder's name. For example, LinkedNumber 40 and a
                    ' stored maximum of 57 gives 57, while a maximum of 30 keeps 40; an empty
                    ' result leaves it unchanged.
                    If value Then
                        ' Single quotes in Name are doubled so the name stays inside the SQL
                        ' string literal.
                        Dim str As String = String.Format("SELECT MAX(NUMBERVAL) FROM AUTONUMBER WHERE BINDER = '{0}'", Name.Replace("'", "''"))
                        Dim sql As String = SharedCode.DBConnection.GetValue(str)
                        If sql <> "" Then
                            Dim num As Long = Long.Parse(sql)
                            ' Assigning through the property, not the field, also persists
                            ' LinkedNumber and, since _linkFormatNumbers is already True, pushes
                            ' it to every format once before the loop below pushes it again.
                            If num > LinkedNumber Then
                                Me.LinkedNumber = num
                            End If
                        End If

                        str = "UPDATE AutoNumberBinders SET LinkFormatNumbers = 1 WHERE ID = " & Me.ID
                        SharedCode.DBConnection.ExecuteCommand(str)
                        For Each format As AutoNumberFormat In Formats
                            UtilityMethods.UpdateJustNumberValue(format, Me.LinkedNumber)
                        Next
                    Else
                        ' Unlinking only clears the stored flag; format numbers keep the value
                        ' they last received.
                        Dim str As String = "UPDATE AutoNumberBinders SET LinkFormatNumbers = 0 WHERE ID = " & Me.ID
                        SharedCode.DBConnection.ExecuteCommand(str)
                    End If
                End If
            End If
        End Set
    End Property
    Private Property _linkedNumber As Long = 0
    Public Property LinkedNumber As Long
        Get
            Return Me._linkedNumber
        End Get
        Set(value As Long)
            ' Negative values and repeats are ignored without error; an accepted value is also
            ' copied into PendingLinkedNumber.
            If Me._linkedNumber <> value And value >= 0 Then
                Me._linkedNumber = value
                OnPropertyChanged("LinkedNumber")
                PendingLinkedNumber = value
                If Loaded Then
                    Dim s As String = "UPDATE AutoNumberBinders SET LinkedNumber = " & value & " WHERE ID = " & Me.ID
                    SharedCode.DBConnection.ExecuteCommand(s)
                    If Me.LinkFormatNumbers Then
                        For Each fmt As AutoNumberFormat In Formats
                            UtilityMethods.UpdateJustNumberValue(fmt, value)
                        Next
                    End If
                End If
            End If
        End Set
    End Property
    Private Property _pendingLinkedNumber As Long = 0
    Public Property PendingLinkedNumber As Long
        Get
            Return Me._pendingLinkedNumber
        End Get
        Set(value As Long)
            ' Same guard as LinkedNumber; this value is not written to the database here.
            If Me._pendingLinkedNumber <> value And value >= 0 Then
                Me._pendingLinkedNumber = value
                OnPropertyChanged("PendingLinkedNumber")
            End If
        End Set
    End Property
    Private Property _formats As New ObservableCollection(Of AutoNumberFormat)
    Public Property Formats As ObservableCollection(Of AutoNumberFormat)
        Get
            Return Me._formats
        End Get
        Set(value As ObservableCollection(Of AutoNumberFormat))
            ' Replacing the collection does not update ParentBinderIsNotLinked on the new formats.
            Me._formats = value
            OnPropertyChanged("Formats")
        End Set
    End Property
    Private Property _myImage As String = ""
    Public Property Image As String
        Get
            Return Me._myImage
        End Get
        Set(value As String)
            Me._myImage = value
            OnPropertyChanged("Image")
        End Set
    End Property
    Private Property _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(value As Boolean)
            Me._isSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property
    Private Property _isExpanded As Boolean = False
    Public Property IsExpanded As Boolean
        Get
            Return Me._isExpanded
        End Get
        Set(value As Boolean)
            Me._isExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property
    Public Sub New()
    End Sub
    Public Sub New(uid As Long)
        Me._ID = uid
    End Sub
End Class
