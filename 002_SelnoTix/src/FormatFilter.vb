Imports System.ComponentModel
Imports System.Windows
Imports SharedCode

''' <summary>
''' Pairs a format name with a SQL WHERE fragment and paints the fragment red whenever a test query
''' built from it does not pass.
''' </summary>
Public Class FormatFilter : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Property _formatName As String = ""
    Property FormatName As String
        Get
            Return _formatName
        End Get
        Set(value As String)
            _formatName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FormatName"))
        End Set
    End Property

    Private Property _formatFilter As String = ""
    Property FFilter As String
        Get
            Return _formatFilter
        End Get
        Set(value As String)
            _formatFilter = value
            ' Revalidates before raising its own event, so a FilterColor notification arrives
            ' ahead of the FFilter one.
            UpdateFilterColor()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FFilter"))
        End Set
    End Property

    Private Property _fColor As System.Windows.Media.Brush = Media.Brushes.Black
    Property FilterColor As System.Windows.Media.Brush
        Get
            Return _fColor
        End Get
        Set(value As System.Windows.Media.Brush)
            ' Reference comparison; because Media.Brushes hands back the same cached brush each
            ' time, revalidating to the same outcome raises nothing.
            If _fColor IsNot value Then
                _fColor = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilterColor"))
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal fName As String, ByVal formFilter As String)
        ' Backing fields are written directly, so construction raises no event for name or filter;
        ' the colour is still computed, and a red result does notify FilterColor.
        _formatName = fName
        _formatFilter = formFilter
        UpdateFilterColor()
    End Sub

    Private Sub UpdateFilterColor()
        Dim sqlOk As Boolean = True

        Dim filter As String = Me.FFilter
        ' The filter is wrapped in parentheses, e.g. filter "STATE = 3" becomes SELECT <uid field>
        ' FROM <doc table> WHERE (STATE = 3).
        Dim testSQLstatement As String = $"SELECT {Localizer.UidField} FROM {Localizer.DocTable} WHERE (" & filter & ")"
        If DBConnection.IsQuerySafe(testSQLstatement) Then
            ' Only a True result from ExecuteCommand gives black; a rejected or failing statement
            ' gives red.
            sqlOk = DBConnection.ExecuteCommand(testSQLstatement)
        Else
            'Not a legit SQL statement, filter expression is corrupt
            sqlOk = False
        End If

        If sqlOk = True Then
            Me.FilterColor = Media.Brushes.Black
        Else
            Me.FilterColor = Media.Brushes.Red
        End If
    End Sub

    Friend Function IsAcceptable() As Boolean
        Dim ok As Boolean = False
        ' And does not short-circuit, so FilterOk runs its query even when the name check has
        ' already failed.
        If Me.NameOk() And Me.FilterOk() Then
            ok = True
        End If

        Return ok
    End Function

    Friend Function NameOk() As Boolean
        Dim ok As Boolean = True
        ' An empty name always fails; otherwise the name must be a known format or one of two
        ' literal command entries, compared case-sensitively here, unlike the check in
        ' FormatFilterUI.
        If Me.FormatName = "" _
            Or (Not Application.FormatExists(Me.FormatName) _
                And Me.FormatName <> "Show Category Wizard" _
                And Me.FormatName <> "Show Format List") Then
            ok = False
        End If
        Return ok
    End Function

    Friend Function FilterOk() As Boolean
        Dim ok As Boolean = True
        ' Builds the same test query as UpdateFilterColor but runs it afresh instead of reading
        ' FilterColor.
        Dim sqlCmd As String = $"SELECT {Localizer.UidField} FROM {Localizer.DocTable} WHERE ({Me.FFilter})"
        If Not DBConnection.IsQuerySafe(sqlCmd) Then
            ok = False
        End If

        If ok = True Then
            ok = DBConnection.ExecuteCommand(sqlCmd)
        End If
        Return ok
    End Function

End Class
