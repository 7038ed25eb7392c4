' Holds the program's global options, reads them from SelnoTix.PAR in the folder given by
' MyMwPdmApi.GlobalParametersPath when constructed, and rewrites that file whenever an option
' changes. LoadOptions parses the file line by line and assigns each known keyword, mostly through
' the public setters, while ILoading is set so those setters raise PropertyChanged but skip
' SaveOptions. After loading, a setter that sees a real change raises PropertyChanged and calls
' SaveOptions, which writes every option back in a fixed order. When the file gives no root
' folder, SetInitialRootFolder derives one from MyMwPdmApi options or the database. Some setters
' change other options, so one assignment can cascade into several events and saves.
Imports System.ComponentModel
Imports SharedCode

Public Class GlobalOpts
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Guard flag, True while LoadOptions runs, so setters called during parsing do not rewrite the
    ''' file that is being read; SaveOptions checks it too.
    ''' </summary>
    Private Property ILoading As Boolean = False

#Region "Options"

    Private Property _optionsFile As String = ""
    ''' <summary>
    ''' Built once and cached in _optionsFile. When GlobalParametersPath is empty it returns ""
    ''' without caching, so the lookup is repeated on the next access, and the FileExists check in
    ''' LoadOptions then sends loading down the defaults path.
    ''' </summary>
    Private ReadOnly Property OptionsFile As String
        Get
            If _optionsFile = "" Then
                Dim folder As String = MyMwPdmApi.GlobalParametersPath
                If folder = "" Then
                    Return ""
                End If
                _optionsFile = IO.Path.Combine(folder, "SelnoTix.PAR")
            End If

            Return _optionsFile
        End Get

    End Property
    Private Property _alwaysShowFormatsFirst As Boolean = False
    Public Property AlwaysShowFormatsFirst As Boolean
        Get
            Return _alwaysShowFormatsFirst
        End Get
        Set(ByVal value As Boolean)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            ' IsNothing on a Boolean value is False, so only inequality counts as a change;
            ' assigning the current value raises no event and writes nothing.
            If IsNothing(_alwaysShowFormatsFirst) Then
                bRaiseChange = True
            ElseIf _alwaysShowFormatsFirst <> value Then
                bRaiseChange = True
            End If

            If bRaiseChange Then
                Me._alwaysShowFormatsFirst = value

                bSave = True
            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlwaysShowFormatsFirst"))
                If Not ILoading Then SaveOptions()
            End If
        End Set
    End Property

    Private Property _alwaysShowFormatsWhenSavingADrawing As Boolean = False
    ''' <summary>
    ''' Turning this on clears ShowFormatsForSecondDrawing through its setter, so that property's
    ''' event (and its save, outside loading) fires before this one's own; turning it off leaves the
    ''' other option as it is.
    ''' </summary>
    Public Property AlwaysShowFormatsWhenSavingADrawing As Boolean
        Get
            Return _alwaysShowFormatsWhenSavingADrawing
        End Get
        Set(ByVal value As Boolean)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_alwaysShowFormatsWhenSavingADrawing) Then
                bRaiseChange = True
            ElseIf _alwaysShowFormatsWhenSavingADrawing <> value Then
                bRaiseChange = True
            End If

            If bRaiseChange Then
                Me._alwaysShowFormatsWhenSavingADrawing = value

                bSave = True
                ' The rule runs one way only: setting ShowFormatsForSecondDrawing to True later
                ' does not clear this option.
                If value = True Then
                    Me.ShowFormatsForSecondDrawing = False
                End If
            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlwaysShowFormatsWhenSavingADrawing"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    Private Property _showFormatsForSecondDrawing As Boolean = False
    ''' <summary>
    ''' Turning this on clears AddSuffixToFirstDrawing, which rebuilds the drawing examples, so
    ''' setting AlwaysShowFormatsWhenSavingADrawing to True can reach through both properties.
    ''' </summary>
    Public Property ShowFormatsForSecondDrawing As Boolean
        Get
            Return _showFormatsForSecondDrawing
        End Get
        Set(ByVal value As Boolean)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_showFormatsForSecondDrawing) Then
                bRaiseChange = True
            ElseIf _showFormatsForSecondDrawing <> value Then
                bRaiseChange = True
            End If

            If bRaiseChange Then
                Me._showFormatsForSecondDrawing = value

                bSave = True
                If value = True Then
                    Me.AddSuffixToFirstDrawing = False
                End If
            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowFormatsForSecondDrawing"))
                If Not ILoading Then SaveOptions()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled only by FORMAT_FILTER lines in LoadOptions, one entry per line in file order with
    ''' duplicates kept. Adding to it raises no event and does not save; SaveOptions writes back
    ''' only entries whose IsAcceptable is True.
    ''' </summary>
    Public Property FormatFilters As Collection = New Collection

    ''' <summary>
    ''' Where a drawing's part number comes from; the values of DrawingPartNumberOption.
    ''' </summary>
    Public Enum eDrawingPartNumberOption
        FromID = 0
        FromFileName = 1
        FromPrompt = 2
    End Enum

    Private Property _DrawingPartNumberOption As Short = 0
    ''' <summary>
    ''' Stored as a Short whose values mirror eDrawingPartNumberOption.
    ''' </summary>
    Public Property DrawingPartNumberOption As Short
        Get
            Return _DrawingPartNumberOption
        End Get
        Set(ByVal value As Short)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_DrawingPartNumberOption) Then
                bRaiseChange = True
            ElseIf _DrawingPartNumberOption <> value Then
                bRaiseChange = True
            End If

            If bRaiseChange Then

                ' Only 0, 1 and 2 pass; any other value is dropped silently with no event and no
                ' save, so the old value stays.
                Select Case value
                    Case 0, 1, 2
                        ' these are good options
                    Case Else
                        bRaiseChange = False
                End Select
            End If

            If bRaiseChange Then
                Me._DrawingPartNumberOption = value

                bSave = True
            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingPartNumberOption"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    Private Property _DrawingSuffixSeparator As String = "-"
    Public Property DrawingSuffixSeparator As String
        Get
            Return _DrawingSuffixSeparator
        End Get
        Set(ByVal value As String)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_DrawingSuffixSeparator) Then
                bRaiseChange = True
            ElseIf _DrawingSuffixSeparator <> value Then
                bRaiseChange = True
            End If

            ' Changing the separator rebuilds both example names, and each example setter saves on
            ' its own, so outside loading one change here writes the file three times.
            If bRaiseChange Then
                Me._DrawingSuffixSeparator = value

                bSave = True

                ResetDrawingExamples()

            End If

            If bSave Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingSuffixSeparator"))

            If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    Private Property _addSuffixToFirstDrawing As Boolean = False
    Public Property AddSuffixToFirstDrawing As Boolean
        Get
            Return _addSuffixToFirstDrawing
        End Get
        Set(ByVal value As Boolean)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_addSuffixToFirstDrawing) Then
                bRaiseChange = True
            ElseIf _addSuffixToFirstDrawing <> value Then
                bRaiseChange = True
            End If

            ' Like the separator, a change here rebuilds the examples, since this flag decides
            ' whether the first drawing gets the "01" suffix.
            If bRaiseChange Then
                Me._addSuffixToFirstDrawing = value

                bSave = True

                ResetDrawingExamples()

            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AddSuffixToFirstDrawing"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    Private Property _drawingOneExample As String = ""
    ''' <summary>
    ''' Display text built by ResetDrawingExamples. The setter has no change check, so every
    ''' assignment raises PropertyChanged and, outside loading, saves, though SaveOptions never
    ''' writes this value.
    ''' </summary>
    Public Property DrawingOneExample As String
        Get
            Return _drawingOneExample
        End Get
        Set(value As String)
            Me._drawingOneExample = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingOneExample"))

            If Not ILoading Then SaveOptions()
        End Set
    End Property

    Private Property _drawingTwoExample As String = ""
    ''' <summary>
    ''' Same behaviour as DrawingOneExample: always raises and saves, and is never written to the
    ''' file.
    ''' </summary>
    Public Property DrawingTwoExample As String
        Get
            Return _drawingTwoExample
        End Get
        Set(value As String)
            Me._drawingTwoExample = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DrawingTwoExample"))

            If Not ILoading Then SaveOptions()

        End Set
    End Property

    Private Property _defaultRootFolder As String = ""
    ''' <summary>
    ''' Comes from DEFAULT_ROOT_FOLDER or from SetInitialRootFolder; nothing here checks that the
    ''' folder exists.
    ''' </summary>
    Public Property DefaultRootFolder As String
        Get
            Return _defaultRootFolder
        End Get
        Set(ByVal value As String)
            Dim bRaiseChange As Boolean = False
            Dim bSave As Boolean = False
            If IsNothing(_defaultRootFolder) Then
                bRaiseChange = True
            ElseIf _defaultRootFolder <> value Then
                bRaiseChange = True
            End If

            If bRaiseChange Then
                Me._defaultRootFolder = value

                bSave = True
            End If

            If bSave Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DefaultRootFolder"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    ''' <summary>
    ''' The four assembly-duplication settings share one pattern: compare, store, raise, save.
    ''' LoadOptions and SetAsmDupOptions write the backing fields directly from integers, so those
    ''' values raise no event and are not checked against the enum's members.
    ''' </summary>
    Private Property _asmDupDefaultOption As AssemblyDuplicationFallBackOptions = AssemblyDuplicationFallBackOptions.PromptForFormat
    Public Property AsmDupDefaultOption As AssemblyDuplicationFallBackOptions
        Get
            Return _asmDupDefaultOption
        End Get
        Set(ByVal value As AssemblyDuplicationFallBackOptions)

            If _asmDupDefaultOption <> value Then

                _asmDupDefaultOption = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AsmDupDefaultOption"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

    Private Property _asmDupOpt1 As AssemblyDuplicationFallBackOptions = AssemblyDuplicationFallBackOptions.NotSet
    Public Property AsmDupOpt1 As AssemblyDuplicationFallBackOptions
        Get
            Return _asmDupOpt1
        End Get
        Set(ByVal value As AssemblyDuplicationFallBackOptions)

            If _asmDupOpt1 <> value Then

                _asmDupOpt1 = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AsmDupOpt1"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property


    Private Property _asmDupOpt2 As AssemblyDuplicationFallBackOptions = AssemblyDuplicationFallBackOptions.NotSet
    Public Property AsmDupOpt2 As AssemblyDuplicationFallBackOptions
        Get
            Return _asmDupOpt2
        End Get
        Set(ByVal value As AssemblyDuplicationFallBackOptions)

            If _asmDupOpt2 <> value Then

                _asmDupOpt2 = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AsmDupOpt2"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property
    Private Property _asmDupOpt3 As AssemblyDuplicationFallBackOptions = AssemblyDuplicationFallBackOptions.NotSet
    Public Property AsmDupOpt3 As AssemblyDuplicationFallBackOptions
        Get
            Return _asmDupOpt3
        End Get
        Set(ByVal value As AssemblyDuplicationFallBackOptions)

            If _asmDupOpt3 <> value Then

                _asmDupOpt3 = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AsmDupOpt3"))

                If Not ILoading Then SaveOptions()
            End If

        End Set
    End Property

#Region "Constructor"

    ''' <summary>
    ''' Loading runs inside the constructor, before any caller can attach a PropertyChanged handler,
    ''' so events raised while loading have no listeners.
    ''' </summary>
    Public Sub New()
        LoadOptions()
    End Sub

#End Region ' Constructor
#End Region ' Options

#Region "Constructor Functions"

    ''' <summary>
    ''' Tries three sources in order and keeps the first that names an existing directory: the
    ''' NO_DB_DIRECTORY list when ONLY_DB_DIRECTORIES_MODE is "1", then the ROOT category's SUBDIR,
    ''' then the folder of the newest document. If none qualifies, DefaultRootFolder keeps its
    ''' value.
    ''' </summary>
    Private Sub SetInitialRootFolder()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")

        'If we have ONLY_DB_DIRECTORIES_MODE set to true and NO_DB_DIRECTORY options set
        ' use that as our root project folder
        Dim onlyDbDirectoriesMode As String = MyMwPdmApi.GetOption("ONLY_DB_DIRECTORIES_MODE")
        Dim noDbDirectories As List(Of String) = MyMwPdmApi.GetOptionList("NO_DB_DIRECTORY")
        ' And evaluates both operands; entries are tried in list order and the first existing
        ' directory wins.
        If onlyDbDirectoriesMode = "1" And noDbDirectories.Count > 0 Then
            For Each s As String In noDbDirectories
                If My.Computer.FileSystem.DirectoryExists(s) Then
                    Me.DefaultRootFolder = s
                    Exit Sub
                End If
            Next
        End If

        'If None Found, look for Top Level or First Level of Directory Tree
        Dim sql As String = "SELECT SUBDIR FROM TblCategories WHERE NAME = 'ROOT'"
        ' An empty result or a folder missing on disk falls through to the next source.
        Dim sRootFolder As String = DBConnection.GetValue(sql, True)
        If sRootFolder <> "" Then
            If My.Computer.FileSystem.DirectoryExists(sRootFolder) Then
                Me.DefaultRootFolder = sRootFolder
                Exit Sub
            End If
        End If

        'look for the directory of the last part
        sql = "SELECT " & Localizer.FileDirectoryField & " FROM " & Localizer.DocTable &
                 " WHERE " & Localizer.FileDirectoryField & " IS NOT NULL" &
                     " AND " & Localizer.FileDirectoryField & " <> ''" &
                     " AND " & Localizer.TField & " <> '0'" &
                " ORDER BY " & Localizer.CreationDateField & " DESC"

        ' The query sorts newest first on the creation date and skips rows with an empty directory
        ' or a TField of '0'.
        sRootFolder = DBConnection.GetValue(sql)
        If sRootFolder <> "" Then
            If My.Computer.FileSystem.DirectoryExists(sRootFolder) Then
                Me.DefaultRootFolder = sRootFolder
                Exit Sub
            End If
        End If

        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")
    End Sub

#Region "Options"

    ''' <summary>
    ''' Each recognised line overwrites earlier ones for the same scalar keyword, so the last
    ''' occurrence wins; unknown keywords are ignored. Root folder fallback and the example names
    ''' are settled after the whole file is read.
    ''' </summary>
    Private Sub LoadOptions()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")

        Me.ILoading = True

        ' A missing file keeps the initial values apart from the root folder, which is still
        ' derived.
        If Not My.Computer.FileSystem.FileExists(Me.OptionsFile) Then
            Log.Write("GlobalOpts.LoadOptions: Using default settings - file does not exist: " & Me.OptionsFile)
            SetInitialRootFolder()
            Me.ILoading = False
            Exit Sub
        End If

        Dim sr As System.IO.StreamReader
        Try
            sr = My.Computer.FileSystem.OpenTextFileReader(Me.OptionsFile, System.Text.Encoding.ASCII)
        Catch ex As Exception
            Log.Write("ERROR: GlobalOpts.LoadOptions: Unable to read file: " & Me.OptionsFile)
            Log.Write("Microsoft Returns: " & ex.Message)
            SetInitialRootFolder()
            Exit Sub
        End Try

        Dim rootFolderLoaded As Boolean = False

        Do Until sr.EndOfStream
            Dim sLine As String = sr.ReadLine()
            If sLine.Length > 0 Then
                ' Tabs become spaces so a tab between keyword and value splits the same way as a
                ' space.
                sLine = Replace(sLine, vbTab, " ")
                sLine = sLine.Trim

                If sLine.Length > 0 Then
                    Dim sFirstLetter As String = sLine.Substring(0, 1)

                    If sFirstLetter <> ";" Then ' not commented out
                        ' InStr is 1-based. Example: "DRAWING_SUFFIX_SEPARATOR -" gives iSpace 25,
                        ' keyword = first 24 characters, directive = "-".
                        Dim iSpace As Long = InStr(sLine, " ")

                        ' After trimming, a line needs an inner space; a keyword standing alone
                        ' has no value and is skipped, so the property keeps its current value.
                        If iSpace > 0 And iSpace < sLine.Length Then
                            Dim sOption As String = sLine.Substring(0, iSpace - 1)
                            Dim sDirective As String = sLine.Substring(iSpace)
                            sOption = sOption.Trim
                            sDirective = sDirective.Trim
                            ' Keywords are case-insensitive.
                            Select Case sOption.ToUpper

                                Case "ALWAYS_SHOW_FORMAT_LIST_FIRST"
                                    Select Case sDirective.ToUpper
                                        ' "1", "TRUE", "T", "YES" or "Y" in any case mean True;
                                        ' any other text means False.
                                        Case "1", "TRUE", "T", "YES", "Y"
                                            Me.AlwaysShowFormatsFirst = True
                                        Case Else
                                            Me.AlwaysShowFormatsFirst = False
                                    End Select

                                ' Because setters cross-clear during loading too, line order
                                ' matters: SaveOptions writes SHOW_FORMATS_FOR_SECOND_DRAWING
                                ' before this line, so a True here clears it after it was read.
                                Case "ALWAYS_SHOW_FORMATS_FOR_DRAWINGS"
                                    Select Case sDirective.ToUpper
                                        Case "1", "TRUE", "T", "YES", "Y"
                                            Me.AlwaysShowFormatsWhenSavingADrawing = True
                                        Case Else
                                            Me.AlwaysShowFormatsWhenSavingADrawing = False
                                    End Select

                                Case "SHOW_FORMATS_FOR_SECOND_DRAWING"
                                    Select Case sDirective.ToUpper
                                        Case "1", "TRUE", "T", "YES", "Y"
                                            Me.ShowFormatsForSecondDrawing = True
                                        Case Else
                                            Me.ShowFormatsForSecondDrawing = False
                                    End Select

                                Case "DRAWING_SUFFIX_SEPARATOR"
                                    Me.DrawingSuffixSeparator = sDirective

                                Case "ADD_SUFFIX_TO_FIRST_DRAWING"
                                    Select Case sDirective.ToUpper
                                        Case "1", "TRUE", "T", "YES", "Y"
                                            Me.AddSuffixToFirstDrawing = True
                                        Case Else
                                            Me.AddSuffixToFirstDrawing = False
                                    End Select

                                ' The directive is everything after the first space, so a path
                                ' containing spaces survives. Setting the flag stops
                                ' SetInitialRootFolder from replacing it after the loop.
                                Case "DEFAULT_ROOT_FOLDER"
                                    If sDirective <> "" Then
                                        Me.DefaultRootFolder = sDirective
                                        rootFolderLoaded = True
                                    End If

                                Case "DRAWING_PART_NUMBER"
                                    ' Matched exactly against "0", "1" or "2" and stored in the
                                    ' backing field, so no event is raised; other text leaves the
                                    ' option unchanged.
                                    Select Case sDirective
                                        Case "0"
                                            Me._DrawingPartNumberOption = 0
                                        Case "1"
                                            Me._DrawingPartNumberOption = 1
                                        Case "2"
                                            Me._DrawingPartNumberOption = 2
                                    End Select

                                Case "ASM_DUPLICATION_DEFAULT"
                                    Dim val As Integer
                                    ' Text that does not parse as an integer is ignored and the
                                    ' current value stays.
                                    If Int32.TryParse(sDirective, val) Then
                                        Me._asmDupDefaultOption = val
                                    End If

                                Case "ASM_DUPLICATION_1"
                                    Dim val As Integer
                                    If Int32.TryParse(sDirective, val) Then
                                        Me._asmDupOpt1 = val
                                    End If

                                Case "ASM_DUPLICATION_2"
                                    Dim val As Integer
                                    If Int32.TryParse(sDirective, val) Then
                                        Me._asmDupOpt2 = val
                                    End If

                                Case "ASM_DUPLICATION_3"
                                    Dim val As Integer
                                    If Int32.TryParse(sDirective, val) Then
                                        Me._asmDupOpt3 = val
                                    End If

                                Case "FORMAT_FILTER"
                                    ' example:
                                    ' FORMAT_FILTER DRAWING|%d%d%.%d%d%d%d%d%d%n
                                    ' FORMAT_FILTER DRAWING(UPPER>0)|%a%d%d%d%d%d%d%d%n

                                    Dim iPipe As Integer = sDirective.IndexOf("|")
                                    ' The pipe must be neither first nor last. Example:
                                    ' "DRAWING|%d%d" gives iPipe 7, formatName "DRAWING", filter
                                    ' "%d%d"; "|x" or "DRAWING|" is skipped.
                                    If iPipe > 0 And iPipe < sDirective.Length - 1 Then
                                        Dim formatName As String = sDirective.Substring(0, iPipe)
                                        Dim filter As String = sDirective.Substring(iPipe + 1)


                                        Dim ff As New FormatFilter(formatName, filter)
                                        Me.FormatFilters.Add(ff)
                                    End If

                            End Select
                        End If
                    End If
                End If
            End If
        Loop

        sr.Close()
        sr = Nothing

        ' Only when no non-empty DEFAULT_ROOT_FOLDER line was read.
        If Not rootFolderLoaded Then
            SetInitialRootFolder()
        End If

        ' Done while ILoading is still True, so building the examples triggers no save.
        ResetDrawingExamples()

        ' From here on every setter change saves.
        Me.ILoading = False

        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")
    End Sub

    ''' <summary>
    ''' Opens with append False, so every call replaces the whole file with the current values;
    ''' options not listed here do not survive a save.
    ''' </summary>
    Friend Sub SaveOptions()
        Log.TraceStart(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")
        If Me.ILoading Then
            Exit Sub
        End If

        Dim sw As System.IO.StreamWriter
        Try
            sw = My.Computer.FileSystem.OpenTextFileWriter(Me.OptionsFile, False, System.Text.Encoding.ASCII)
        Catch ex As Exception
            Log.Write("ERROR: GlobalOpts.SaveOptions: Unable to open file for writing: " & Me.OptionsFile)
            Log.Write("Microsoft Returns: " & ex.Message)
            Exit Sub
        End Try

        ' Write order also controls how cross-clearing setters resolve on the next load.
        If Me.AlwaysShowFormatsFirst Then
            sw.WriteLine("ALWAYS_SHOW_FORMAT_LIST_FIRST 1")
        Else
            sw.WriteLine("ALWAYS_SHOW_FORMAT_LIST_FIRST 0")
        End If

        If Me.ShowFormatsForSecondDrawing Then
            sw.WriteLine("SHOW_FORMATS_FOR_SECOND_DRAWING 1")
        Else
            sw.WriteLine("SHOW_FORMATS_FOR_SECOND_DRAWING 0")
        End If

        If Me.AlwaysShowFormatsWhenSavingADrawing Then
            sw.WriteLine("ALWAYS_SHOW_FORMATS_FOR_DRAWINGS 1")
        Else
            sw.WriteLine("ALWAYS_SHOW_FORMATS_FOR_DRAWINGS 0")
        End If

        ' The separator is written raw after one space, so LoadOptions reads back only what
        ' remains after trimming.
        sw.WriteLine("DRAWING_SUFFIX_SEPARATOR " & Me.DrawingSuffixSeparator)
        If Me.AddSuffixToFirstDrawing Then
            sw.WriteLine("ADD_SUFFIX_TO_FIRST_DRAWING 1")
        Else
            sw.WriteLine("ADD_SUFFIX_TO_FIRST_DRAWING 0")
        End If

        sw.WriteLine("DEFAULT_ROOT_FOLDER " & Me.DefaultRootFolder)


        sw.WriteLine("DRAWING_PART_NUMBER " & Me.DrawingPartNumberOption.ToString())
        ' Each enum value is written as a whole number so LoadOptions can read it back with
        ' Int32.TryParse.
        sw.WriteLine("ASM_DUPLICATION_DEFAULT " & Int32.Parse(Me.AsmDupDefaultOption).ToString)
        sw.WriteLine("ASM_DUPLICATION_1 " & Int32.Parse(Me.AsmDupOpt1).ToString)
        sw.WriteLine("ASM_DUPLICATION_2 " & Int32.Parse(Me.AsmDupOpt2).ToString)
        sw.WriteLine("ASM_DUPLICATION_3 " & Int32.Parse(Me.AsmDupOpt3).ToString)

        ' Entries failing IsAcceptable stay in memory but are left out of the file, so they are
        ' gone after the next load.
        For Each ff As FormatFilter In Me.FormatFilters
            If ff.IsAcceptable Then
                sw.WriteLine("FORMAT_FILTER " & ff.FormatName & "|" & ff.FFilter)
            End If
        Next

        sw.Close()
        sw = Nothing

        Log.TraceEnd(Me.GetType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().ToString, "")
    End Sub
#End Region ' Options

#End Region ' Constructor Functions


    ''' <summary>
    ''' Sets all four fields at once, bypassing the setters, so no PropertyChanged is raised and
    ''' nothing is saved; a caller must call SaveOptions to persist them.
    ''' </summary>
    Friend Sub SetAsmDupOptions(optDefault As Integer, opt1 As Integer, opt2 As Integer, opt3 As Integer)
        _asmDupDefaultOption = optDefault
        _asmDupOpt1 = opt1
        _asmDupOpt2 = opt2
        _asmDupOpt3 = opt3
    End Sub

    ''' <summary>
    ''' Example with IdOfLastPart "P100" and separator "-": with the suffix flag on, the names are
    ''' "P100-01" and "P100-02" plus DrawingExt; with it off, "P100" and "P100-01" plus DrawingExt.
    ''' </summary>
    Private Sub ResetDrawingExamples()
        If Me.AddSuffixToFirstDrawing Then
            Me.DrawingOneExample = Application.IdOfLastPart & Me.DrawingSuffixSeparator & "01" & Application.DrawingExt
            Me.DrawingTwoExample = Application.IdOfLastPart & Me.DrawingSuffixSeparator & "02" & Application.DrawingExt
        Else
            Me.DrawingOneExample = Application.IdOfLastPart & Application.DrawingExt
            Me.DrawingTwoExample = Application.IdOfLastPart & Me.DrawingSuffixSeparator & "01" & Application.DrawingExt
        End If
    End Sub

    ''' <summary>
    ''' Raised by setters with the property name; the example setters raise it on every assignment,
    ''' the other setters only on a change.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
