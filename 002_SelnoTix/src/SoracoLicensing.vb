' Works out which license file, product definition and application name to check, then asks the
' shared licensing helper for a license and caches the result on the base class. Each overridden
' property computes its value on first read and keeps it in a private backing property.
' GetTheLicense reads LicFile before it picks the error text, so the fallback flag is set by then.
' On failure the user sees a blocking message box.
Imports System.IO
Imports GARVAREN.Soraco
Imports GARVAREN.Common
Class SoracoLicensing
    Inherits GARVAREN.QlmLicensor
    Private GlobalLicense As Boolean = False
#Region "For QLM Support"
    Private Property lFile As String
    Protected Overrides ReadOnly Property LicFile As String
        Get
            If String.IsNullOrEmpty(lFile) Or String.IsNullOrWhiteSpace(lFile) Then
                lFile = Path.Combine(SharedCode.MyMwPdmApi.GlobalParametersPath, "LICENSES", "SelnoTix.lic")
                ' If the parameters folder has no license, a fixed shared path is used instead,
                ' and GlobalLicense marks this so a purchase message replaces the helper's error.
                If Not File.Exists(lFile) Then
                    lFile = "C:\Program Files (x86)\Common Files\Dalderio\GARVAREN\Shared\SelnoTix.lic"
                    GlobalLicense = True
                End If
            End If
            Return lFile
        End Get
    End Property

    Private Property pDef As ProductDefinition
    Protected Overrides ReadOnly Property ProdDef As ProductDefinition
        Get
            If pDef Is Nothing Then
                pDef = New ProductDefinition("SelnoTix", "SelnoTix", 0, 0)
            End If
            Return pDef
        End Get
    End Property

    Private Property _appName As String
    Protected Overrides ReadOnly Property AppName As String
        Get
            If String.IsNullOrEmpty(Me._appName) Then
                Me._appName = SharedCode.MyMwPdmApi.RunningApp
            End If
            Return Me._appName
        End Get
    End Property
    Public Overrides Function GetTheLicense() As Boolean
        MyBase.PossiblyResetLicenseRetrieved()
        Dim rtn As Boolean
        ' A cached result skips the helper call, so rtn stays False here and is set from the
        ' cached value below.
        If MyBase.LicenseRetrieved Is Nothing Then
            rtn = GarvarenQlmLicensing.GetTheLicense(Me.LicFile, Me.AppName, Me.ProdDef, Me.ErrMsg)
            MyBase.LicenseRetrieved = rtn
            If Not MyBase.LicenseRetrieved Then
                If GlobalLicense Then Me.ErrMsg = $"You do not have a license for {ProdDef.ProductAlias}.  Please contact sales@vendor.example to purchase a license."
            End If
        End If


        If CBool(MyBase.LicenseRetrieved) Then
            rtn = True
        Else
            ' A cached failure shows whatever ErrMsg still holds.
            System.Windows.MessageBox.Show(Me.ErrMsg, $"{ProdDef.ProductAlias}: No License", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
        End If
        Return rtn
    End Function

#End Region


End Class
