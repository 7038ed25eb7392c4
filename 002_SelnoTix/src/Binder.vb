' Holds one auto-number binder row from AutoNumberBinders together with the AUTONUMBER formats
' filed under its name, and keeps the database, those formats and the WPF editors in step. The
' constructor loads the row and the formats, then raises the linked number to the highest number
' found. Setters act only on real changes: they write LinkFormatNumbers and LinkedNumber straight
' to the database, raise PropertyChanged, and push a new linked number to every format while
' linking is on. HasChanged drives the label's changed flag, the editor's Apply and Cancel buttons
' and the option window's changed count. SaveProperties inserts or updates the row and picks up a
' new row's ID.
Imports System.Windows
Imports System.Windows.Controls

Public Class Binder
    Implements ComponentModel.INotifyPropertyChanged
    Public WithEvents MyLabel As BinderLabel
    Public WithEvents MyProperty As BinderProperties
    Public WithEvents MyTreeITem As TreeViewItem
#Region "Public Properties"
    ''' <summary>
    ''' Set only by the constructor and by SaveProperties after an insert. An ID of 0 or less means
    ''' the binder has no row yet.
    ''' </summary>
    Private Property _ID As Int64
    Public ReadOnly Property ID As Int64
        Get
            Return _ID
        End Get
    End Property
    Private Property _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            Dim hasNameChanged As Boolean = False
            Dim hasChangesBeenMade As Boolean = False
            If IsNothing(_name) Then
                hasNameChanged = True
            Else
                ' The comparison ignores case, so renaming "abc" to "ABC" keeps the old text and
                ' raises no event.
                If _name.ToUpper <> value.ToUpper Then
                    hasNameChanged = True
                End If
            End If
            If hasNameChanged Then
                SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value)
                _name = value
                hasChangesBeenMade = True
            End If
            If hasChangesBeenMade Then
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Name"))
                SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value)
            End If
        End Set
    End Property
    Private Property _linkFormatNumbers As Boolean
    Public Property LinkFormatNumbers As Boolean
        Get
            Return _linkFormatNumbers
        End Get
        Set(value As Boolean)
            Dim isChanged As Boolean = False
            Dim hasChangesBeenMade As Boolean = False
            If IsNothing(_linkFormatNumbers) Then
                isChanged = True
            Else
                If _linkFormatNumbers <> value Then
                    isChanged = True
                End If
            End If
            If isChanged Then
                SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
                _linkFormatNumbers = value
                hasChangesBeenMade = True
            End If
            If hasChangesBeenMade Then
                If value Then
                    ' Written as 1 or 0 against the current ID on every real change, so the row is
                    ' updated before SaveProperties runs.
                    Dim command As String = "UPDATE AutoNumberBinders SET LinkFormatNumbers = 1 WHERE ID = " & ID
                    SharedCode.DBConnection.ExecuteCommand(command)
                Else
                    Dim command As String = "UPDATE AutoNumberBinders SET LinkFormatNumbers = 0 WHERE ID = " & ID
                    SharedCode.DBConnection.ExecuteCommand(command)
                End If

                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("LinkFormatNumbers"))
                If Not IsNothing(MyProperty) Then
                    If MyProperty.ILoaded Then
                    End If
                End If
                SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
            End If

        End Set
    End Property
    Private Property _linkedNumber As Int64
    Public Property LinkedNumber As Int64
        Get
            Return _linkedNumber
        End Get
        Set(value As Int64)
            Dim isChanged As Boolean = False
            ' Zero, negative values and the same number again are ignored, so nothing is written
            ' or propagated for them.
            If Me._linkedNumber <> value And value > 0 Then
                isChanged = True
            End If
            If isChanged Then
                SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
                _linkedNumber = value
                Dim command As String = "UPDATE AutoNumberBinders SET LinkedNumber = " & value & " WHERE ID = " & ID
                SharedCode.DBConnection.ExecuteCommand(command)
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("LinkedNumber"))
                If Not IsNothing(MyProperty) Then
                    If MyProperty.ILoaded Then
                    End If
                End If
                ' While linking is on, every loaded format is moved to the binder's number.
                ' Formats added to MyFormats later are not touched until the next change.
                If LinkFormatNumbers Then
                    For Each fmt As Format In MyFormats
                        fmt.SetNumberToBinderNumber(value)
                    Next
                End If
                SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
            End If
        End Set
    End Property
    Private Property _hasChanged As Boolean = False
    Public Property HasChanged As Boolean
        Get
            Return _hasChanged
        End Get
        Set(value As Boolean)
            Dim isChanged As Boolean = False
            Dim hasChangesBeenMade As Boolean = False
            If IsNothing(_hasChanged) Then
                isChanged = True
            Else
                If _hasChanged <> value Then
                    isChanged = True
                End If
            End If
            If isChanged Then
                SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
                _hasChanged = value
                hasChangesBeenMade = True
            End If
            If hasChangesBeenMade Then
                ' Only a real transition gets here, so each AddToChangedCount on becoming True is
                ' paired with one SubtractFromChangedCount on going back to False.
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("HasChanged"))
                If value Then
                    ' MyLabel is read without a check, so a label must be attached before
                    ' HasChanged is changed.
                    Me.MyLabel.FlagHasChanged.Visibility = Visibility.Visible
                    If Not IsNothing(MyProperty) Then
                        MyProperty.btnApply.IsEnabled = True
                        MyProperty.btnCancel.IsEnabled = True
                    End If
                    If Not IsNothing(Me.MyLabel.ParentOptionWindow) Then
                        Me.MyLabel.ParentOptionWindow.btnSaveAll.IsEnabled = True
                        Me.MyLabel.ParentOptionWindow.AddToChangedCount()
                    End If
                Else
                    Me.MyLabel.FlagHasChanged.Visibility = Visibility.Collapsed
                    If Not IsNothing(MyProperty) Then
                        MyProperty.btnApply.IsEnabled = False
                        MyProperty.btnCancel.IsEnabled = False
                    End If
                    If Not IsNothing(Me.MyLabel.ParentOptionWindow) Then
                        ' Going back to False leaves btnSaveAll as it is; only the count is
                        ' lowered.
                        Me.MyLabel.ParentOptionWindow.SubtractFromChangedCount()
                    End If
                End If
                SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, value.ToString)
            End If

        End Set
    End Property
    ''' <summary>
    ''' A VB Collection keyed by each format's Id, so a second format with the same Id would make
    ''' Add throw.
    ''' </summary>
    Public Property MyFormats As New Collection

#End Region

#Region "Methods"
    Public Sub New(ByVal MyId As Int64)
        SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, MyId.ToString)
        _ID = MyId
        'Loading existing property?
        If ID > 0 Then
            ' An existing ID must have a row, because the first row of the result is read without
            ' a check.
            Dim vCommand As String = "SELECT Name, LinkFormatNumbers, LinkedNumber FROM AutoNumberBinders WHERE ID = " & ID
            Dim vRecordset As List(Of String) = SharedCode.DBConnection.GetRecordset(vCommand)(0)
            Me.Name = vRecordset(0)

            ' Either "1" or "-1" is read as true, and any other text, including empty, gives
            ' false. Setting True here also writes the flag back to the row, since the field
            ' starts False.
            If vRecordset(1) = "1" OrElse vRecordset(1) = "-1" Then
                Me.LinkFormatNumbers = True
            Else
                Me.LinkFormatNumbers = False
            End If

            ' LinkedNumber may be absent or empty, and unparsable text is ignored, leaving the
            ' number at 0. MyFormats is still empty at this point, so no format is updated yet.
            If vRecordset.Count > 2 Then
                Dim vLinkedNumber As String = vRecordset(2)
                If vLinkedNumber <> "" Then
                    Try
                        Me.LinkedNumber = Convert.ToInt64(vLinkedNumber)
                    Catch ex As Exception

                    End Try

                End If
            End If

            ' Formats are found by binder name, not ID, with apostrophes doubled for the SQL
            ' literal.
            vCommand = "SELECT DISTINCT(ID), DESCRIPTION FROM AUTONUMBER WHERE BINDER = '" & Replace(Me.Name, "'", "''") & "' ORDER BY DESCRIPTION"
            Dim vFormats As List(Of String) = SharedCode.DBConnection.GetAllValues(vCommand)
            For Each formatId As String In vFormats
                Dim intId As Int64 = -999
                Try
                    intId = Convert.ToInt64(formatId)
                Catch ex As Exception
                    SharedCode.Log.WriteError("Unable to add format to Binder (" & Me.Name & ") - id is not an integer: " & formatId, ex, [GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
                    intId = -999
                End Try
                ' IDs that fail to parse are logged and left at -999, and like any ID of 0 or less
                ' they are skipped.
                If intId > 0 Then
                    Dim cFormat As New Format(intId)
                    cFormat.MyBinder = Me
                    cFormat.BinderName = Me.Name
                    MyFormats.Add(cFormat, cFormat.Id)
                End If
            Next
            ' Runs after MyFormats is filled, so a raised number reaches the formats when linking
            ' is on.
            Me.ResetLinkedNumberToHighestOfFormats()
        Else
            ' A new binder has no row to read, so it starts with an empty name, linking off and
            ' number 1.
            Me.Name = ""
            Me.LinkFormatNumbers = False
            Me.LinkedNumber = 1
        End If
        SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, MyId.ToString)
    End Sub
    Public Function SaveProperties() As Boolean
        SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        Dim linkId As String = ""
        If Me.LinkFormatNumbers Then
            linkId = "1"
        Else
            linkId = "0"
        End If
        Dim vCommand As String = ""
        ' Only the link flag is updated for an existing row. Name and LinkedNumber are not part of
        ' this save.
        If Me.ID > 0 Then
            vCommand = "UPDATE AutoNumberBinders SET LinkFormatNumbers = '" & linkId & "' WHERE ID = " & Me.ID
        Else
            vCommand = "INSERT INTO AutoNumberBinders (NAME, LinkFormatNumbers) VALUES ('" & Replace(Me.Name, "'", "''") & "', '" & linkId & "')"
        End If
        ' False is returned only when the insert or update fails. A new row whose ID can't be read
        ' back is logged but still returns True, with the ID left as it was.
        If Not SharedCode.DBConnection.ExecuteCommand(vCommand) Then
            SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "FALSE")
            Return False
        Else
            If Me.ID <= 0 Then
                ' The new row is found by name and flag with ORDER BY ID DESC, so among equal rows
                ' the highest ID comes first.
                vCommand = "SELECT ID FROM AutoNumberBinders WHERE NAME = '" & Replace(Me.Name, "'", "''") & "' AND LinkFormatNumbers = '" & linkId & "' ORDER BY ID DESC"
                Dim sID As String = SharedCode.DBConnection.GetValue(vCommand)
                If sID <> "" And IsNumeric(sID) Then
                    Dim iId As Int64 = -999
                    Try
                        iId = Convert.ToInt64(sID)
                    Catch ex As Exception
                        SharedCode.Log.WriteError("Unable to get new binder's id - id is not an integer: " & sID, ex, [GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
                        iId = -999
                    End Try
                    If iId > 0 Then
                        Me._ID = iId
                    End If
                Else
                    SharedCode.Log.WriteError("Unable to get new binder's id - id is not numeric: " & sID, [GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString)
                End If
            End If
            SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "TRUE")
            Return True
        End If

    End Function
    Public Sub ResetLinkedNumberToHighestOfFormats()
        SharedCode.Log.TraceStart([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
        ' Takes the larger of the table's MAX(NUMBERVAL) for this name and the highest NumberVal
        ' among loaded formats. With 42 in the table and formats at 40 and 45, the binder gets 45.
        ' An empty result gives 1.
        Dim vCommand As String = "SELECT MAX(NUMBERVAL) FROM AUTONUMBER WHERE BINDER = '" & Replace(Me.Name, "'", "''") & "'"
        Dim sID As String = SharedCode.DBConnection.GetValue(vCommand)
        If sID <> "" Then
            Dim iId As Int64 = Convert.ToInt64(sID)
            Dim linkId As Int64 = 0
            For Each fmt As Format In MyFormats
                If fmt.NumberVal > linkId Then
                    linkId = fmt.NumberVal
                End If
            Next
            If iId > linkId Then
                Me.LinkedNumber = iId
            Else
                Me.LinkedNumber = linkId
            End If
        Else
            Me.LinkedNumber = 1
        End If
        SharedCode.Log.TraceEnd([GetType].FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
#End Region

    ''' <summary>
    ''' Raised by the Name, LinkFormatNumbers, LinkedNumber and HasChanged setters, each with its
    ''' own property name.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
