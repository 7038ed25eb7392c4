' Shows one stored document as a small label: an icon picked by its file extension, plus its ID
' and description read from the database by uid. The constructor binds the control to itself,
' loads the fields in SetProperties, then fills the image and text boxes in UpdateMyUi. That order
' is needed, because UpdateMyUi copies ID and Description, which stay empty until SetProperties
' has run.
Imports System.ComponentModel
Imports System.Reflection
Imports SharedCode
Imports System.Windows.Media.Imaging

Public Class DrawingLabel
	Implements INotifyPropertyChanged

#Region "properties"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' Set only in the constructor; MyUid exposes it read-only and it keys every database query.
	''' </summary>
	Private Property _myUid As Long
	Public ReadOnly Property MyUid As Long
		Get
			Return _myUid
		End Get
	End Property
	Private Property MyExt As String
	Private Property _id As String
	Private Property [ID] As String
		Get
			Return _id
		End Get
		Set(value As String)
			_id = value
			' Raising PropertyChanged with the name "ID" lets anything bound to ID refresh.
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf([ID])))
		End Set
	End Property
	Private Property _description As String
	Private Property [Description] As String
		Get
			Return _description
		End Get
		Set(value As String)
			_description = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf([Description])))
		End Set
	End Property
#End Region

	Public Sub New(uid As Long, ext As String)
		Log.TraceStart(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, uid.ToString & "|" & ext)
		InitializeComponent()
		' Bindings in the control's markup resolve against this instance's own properties.
		DataContext = Me
		_myUid = uid
		MyExt = ext
		SetProperties()
		UpdateMyUi()
		Log.TraceEnd(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, uid.ToString & "|" & ext)
	End Sub

#Region "functions"
	Private Sub SetProperties()
		Log.TraceStart(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, MyUid)
		Dim cmd = "SELECT " & Localizer.FileNameField & " FROM " & Localizer.DocTable & " WHERE " & Localizer.UidField & " = " & MyUid
		Dim fname = DBConnection.GetValue(cmd)

		' Each field is read by its own query on the same uid, and the result goes straight into
		' the property.
		cmd = "SELECT " & Localizer.IdField & " FROM " & Localizer.DocTable & " WHERE " & Localizer.UidField & " = " & MyUid
		ID = DBConnection.GetValue(cmd)

		cmd = "SELECT " & Localizer.Description & " FROM " & Localizer.DocTable & " WHERE " & Localizer.UidField & " = " & MyUid
		Description = DBConnection.GetValue(cmd)


		Log.TraceEnd(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, MyUid)
	End Sub

	Private Sub UpdateMyUi()
		Log.TraceStart(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, MyUid)
		Dim Source = New BitmapImage()
		Source.BeginInit()
		' ToUpper makes the match case-insensitive, so ".dwg" loads the DWG bitmap.
		Select Case MyExt.ToUpper
			Case ".SLDDRW"
				Source.UriSource = New Uri("/SelnoTix;component/Images/.SLDDRW.BMP", UriKind.Relative)
			Case ".IDW"
				Source.UriSource = New Uri("/SelnoTix;component/Images/.IDW.BMP", UriKind.Relative)
			Case ".DFT"
				Source.UriSource = New Uri("/SelnoTix;component/Images/.DFT.BMP", UriKind.Relative)
			Case ".DWG"
				Source.UriSource = New Uri("/SelnoTix;component/Images/.DWG.BMP", UriKind.Relative)
		End Select
		' For any other extension no UriSource was set, so EndInit is skipped and img keeps
		' whatever source it had.
		If Source.UriSource IsNot Nothing Then
			Source.EndInit()
			img.Source = Source
		End If

		txtId.Text = [ID]
		txtDescription.Text = Description

		Log.TraceEnd(Me.GetType().FullName, MethodBase.GetCurrentMethod.ToString, MyUid)
	End Sub
#End Region

End Class
