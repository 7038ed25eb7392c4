Imports System.IO


''' <summary>
''' Sets the properties to access any additional dll code from within this adapter.
''' </summary>
Public Class Shared_Code
    ''' <summary>
    ''' This flag ensures the AssemblyResolve handler is attached only once, whichever shared
    ''' property is used first.
    ''' </summary>
    Private Shared eventsHandled As Boolean = False

    Private Shared WithEvents _asmResolveHelp As AssemblyResolverHelper
    Private Shared ReadOnly Property AsmResolveHelp() As AssemblyResolverHelper
        Get
            If IsNothing(_asmResolveHelp) Then
                ' The resolver is attached before the helper is built, so anything the helper
                ' loads can already be resolved.
                If Not eventsHandled Then SetEvents()
                _asmResolveHelp = New AssemblyResolverHelper()
            End If
            Return _asmResolveHelp
        End Get
    End Property

    ''' <summary>
    ''' Resolves the dlls allowing them to be called by other dll files
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function MyResolveEventHandler(sender As Object, args As System.ResolveEventArgs) As Reflection.Assembly
        ' args.Name is the full display name, such as "NLog, Version=..., Culture=...". The part
        ' before the first comma, or the whole name when it has none, is the plain assembly name.
        Dim requestingDLL As String = args.Name.Split(","c)(0)

        Dim LogThis As Boolean = True
        ' NLog is resolved without logging, because writing a log entry while NLog itself is still
        ' being loaded could call back into this handler.
        If requestingDLL.ToUpper = "NLOG" Then LogThis = False

        If LogThis Then
            Log.TraceMethodStart("Shared_Code", System.Reflection.MethodBase.GetCurrentMethod.ToString(), requestingDLL)
        End If

        Dim result As Reflection.Assembly = AsmResolveHelp.ResolveThis(requestingDLL, LogThis)

        If LogThis Then
            If IsNothing(result) Then
                Log.TraceMethodEnd("Shared_Code", System.Reflection.MethodBase.GetCurrentMethod.ToString(), requestingDLL & "|Not Resolved")
            Else
                Log.TraceMethodEnd("Shared_Code", System.Reflection.MethodBase.GetCurrentMethod.ToString(), requestingDLL & "|Resolved")
            End If
        End If

        ' Returning Nothing lets the runtime carry on with its normal load failure.
        Return result
    End Function

    ' pass all shared functions/properties through here
    Private Shared WithEvents _log As Logger_Base
    ''' <summary>
    ''' Creates a shared log file for all classes within the VB.NET code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property Log() As Logger_Base
        Get
            If IsNothing(_log) Then
                ' Each lazy property attaches the resolver before constructing its object, so
                ' dependent DLLs needed by the constructor can be found.
                If Not eventsHandled Then SetEvents()
                ' Both sides are upper-cased, so the host name is matched regardless of case. The
                ' DBInventor host gets the plain-text logger.
                If MyMwPdmApi.RunningApplication.ToUpper = "DBInventor".ToUpper Then
                    _log = New GARVAREN_Logger_PlainText
                Else
                    _log = New GARVAREN_Logger_NLOG
                End If
                _log.SetLogOptionsFile(_myMwPdmApi.MyUsersFolder)
                _log.SetInitialLogDays()
                _log.RemoveOldLogs()
            End If
            Return _log
        End Get
    End Property

    Private Shared WithEvents _licManager As RepriseLicenseManager
    ''' <summary>
    ''' There is one shared instance per AppDomain, so the cached licence result and the checked-out
    ''' licence are shared by every caller.
    ''' </summary>
    Friend Shared ReadOnly Property LicManager() As RepriseLicenseManager
        Get
            If _licManager Is Nothing Then
                _licManager = New RepriseLicenseManager
            End If
            Return _licManager
        End Get
    End Property

    ''' <summary>
    ''' Sets the global MW_PDM_API for the dll
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents _myMwPdmApi As DaldeRioPdmApi
    Friend Shared ReadOnly Property MyMwPdmApi() As DaldeRioPdmApi
        Get
            If IsNothing(_myMwPdmApi) Then
                If Not eventsHandled Then SetEvents()
                _myMwPdmApi = New DaldeRioPdmApi
            End If
            Return _myMwPdmApi
        End Get
    End Property

    ''' <summary>
    ''' Creates a global database connection to be used within the dll
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents _dbConnection As DatabaseConnection
    Friend Shared ReadOnly Property DBConnection() As DatabaseConnection
        Get
            If IsNothing(_dbConnection) Then
                If Not eventsHandled Then SetEvents()
                _dbConnection = New DatabaseConnection
            End If
            Return _dbConnection
        End Get
    End Property

    ''' <summary>
    ''' Returns a Localization class for the entire Add-in
    ''' </summary>
    Private Shared WithEvents _localize As Localization
    Friend Shared ReadOnly Property Localize() As Localization
        Get
            If IsNothing(_localize) Then
                If Not eventsHandled Then SetEvents()
                _localize = New Localization
            End If
            Return _localize
        End Get
    End Property

    ''' <summary>
    ''' Creates a general library object/database 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared WithEvents _genLib As GeneralLibrary
    Friend Shared ReadOnly Property General_Library() As GeneralLibrary
        Get
            If IsNothing(_genLib) Then
                If Not eventsHandled Then SetEvents()
                _genLib = New GeneralLibrary
            End If
            Return _genLib
        End Get
    End Property

    Private Shared WithEvents _winPositions As WindowPositions
    ''' <summary>
    ''' Gets the window positions and stores it within the application
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared ReadOnly Property WinPositions() As WindowPositions
        Get
            If IsNothing(_winPositions) Then
                If Not eventsHandled Then SetEvents()
                _winPositions = New WindowPositions()
            End If
            Return _winPositions
        End Get
    End Property

    ''' <summary>
    ''' obj is cleared even when the release throws, for example for a non-COM object. A full
    ''' garbage collection is forced on every call.
    ''' </summary>
    Friend Shared Sub releaseObject(ByRef obj As Object)
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' This must run before any dependent assembly is requested, or that load fails without this
    ''' handler.
    ''' </summary>
    Private Shared Sub SetEvents()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        eventsHandled = True
    End Sub

End Class
