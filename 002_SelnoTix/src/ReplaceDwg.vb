' Checks whether a model document and its DWG can be brought into step and then, on request,
' changes their revisions and checks both out, running each stage through a background processor.
' A caller sets ModelUid and DwgUid and starts the Load stage. Load builds MyModel and MyDwg,
' fills CannotReplace and CannotReplaceMsg from CanReplaceDwg, and fills NeedsProcessing and
' ProcessingMsg from NeedsLifeCycling. A later Process stage reuses the two loaded documents and
' walks the same decision tree as NeedsLifeCycling to create, increment or rename revisions, then
' ends in CheckOutModelAndDrawing, with the outcome in ProcessOk and ProcessingErrorMsg.
' CurrentBackgroundProcess is the only link between the stage requested and the work the
' background thread runs, and each settable property raises PropertyChanged so bound views can
' follow the results.
Imports System.ComponentModel
Imports SharedCode

Friend Class ReplaceDwg
    Implements INotifyPropertyChanged, IBackgroundWorkerHelper

#Region "Events"
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name unchanged. Callers pass string literals, so
    ''' renaming a property also means updating its literal, or bound views stop refreshing.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region 'Events

#Region "BackgroundWorker"
    ''' <summary>
    ''' Selects which stage the background thread runs: Load reads and checks the documents, and
    ''' Process changes revisions and checks them out.
    ''' </summary>
    Friend Enum BackgroundProcessType
        Load
        Process
    End Enum
    ''' <summary>
    ''' Shared between the starting call and the background work. StartABackgroundProcess writes it
    ''' and BackgroundWorker_MainWork_BackgroundThread reads it to dispatch, so it must be set
    ''' before processing starts. Defaults to Load.
    ''' </summary>
    Friend Property CurrentBackgroundProcess As BackgroundProcessType = BackgroundProcessType.Load
    ''' <summary>
    ''' Constructed with Me, the IBackgroundWorkerHelper instance. As a member initializer it is
    ''' created before the body of Sub New runs, so the AddHandler there has an object to attach to.
    ''' </summary>
    Private Property _myBackgroundProcessor As BackgroundProcessing = New BackgroundProcessing(Me)
    Public ReadOnly Property MyBackgroundProcessor As BackgroundProcessing
        Get
            Return _myBackgroundProcessor
        End Get
    End Property
    ''' <summary>
    ''' Records the requested stage, builds the display texts for it and hands them to the
    ''' background processor. Only the title and the first max value change from their defaults:
    ''' both stages set the first max value to -1, the second stays at -2, and all labels stay
    ''' empty.
    ''' </summary>
    Friend Sub StartABackgroundProcess(pType As BackgroundProcessType)

        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, pType.ToString)

        ' Must come before StartProcessing, because the background method switches on this value
        ' and would otherwise read the stage left from an earlier call.
        CurrentBackgroundProcess = pType

        Dim processingTitle As String = ""
        Dim processingInstructions As String = ""
        Dim processingLabel1 As String = ""
        Dim processingLabel2 As String = ""
        Dim processing1MaxValue As Long = -2
        Dim processing2Label As String = ""
        Dim processing2MaxValue As Long = -2

        ' An enum value outside the two cases leaves the title and instructions empty, but
        ' StartProcessing is still called.
        Select Case CurrentBackgroundProcess
            Case BackgroundProcessType.Load
                processingTitle = "Loading"
                processingInstructions = "Please wait"
                processing1MaxValue = -1
            Case BackgroundProcessType.Process
                processingTitle = "Processing"
                processingInstructions = "Please wait"
                processing1MaxValue = -1
        End Select

        ' The end trace is written before StartProcessing, so this trace pair brackets only the
        ' setup and not the background work.
        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, pType.ToString)

        ' Argument order matters here: processing2Label is passed last, after processing2MaxValue,
        ' not next to processingLabel2.
        MyBackgroundProcessor.StartProcessing(processingTitle, processingInstructions, processingLabel1, processing1MaxValue, processingLabel2, processing2MaxValue, processing2Label)
    End Sub
    ''' <summary>
    ''' Runs the stage chosen by CurrentBackgroundProcess, and an unmatched value runs nothing. Load
    ''' and Process set the bindable properties from here, so PropertyChanged is raised on whatever
    ''' thread this method runs on.
    ''' </summary>
    Sub BackgroundWorker_MainWork_BackgroundThread() Implements IBackgroundWorkerHelper.BackgroundWorker_MainWork_BackgroundThread

        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")

        Select Case CurrentBackgroundProcess
            Case BackgroundProcessType.Load
                Load()
            Case BackgroundProcessType.Process
                Process()
        End Select

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
    ''' <summary>
    ''' Attached in Sub New to the processor's completion event, and it writes only trace entries.
    ''' </summary>
    Private Sub OnBackgroundWorkerCompleted(sender As Object, e As EventArgs)

        Log.TraceStart(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")

        Log.TraceEnd(Me.GetType.FullName, Reflection.MethodBase.GetCurrentMethod.ToString, "")
    End Sub
#End Region 'BackgroundWorker

#Region "Properties"
    ''' <summary>
    ''' Database key of the model. Load reads its type field through this key, so it must be set
    ''' before the Load stage starts. The Long and Boolean setters in this region raise
    ''' PropertyChanged only when the value actually changes.
    ''' </summary>
    Private Property _modelUid As Long = 0
    Public Property ModelUid As Long
        Get
            Return _modelUid
        End Get
        Set(value As Long)
            If _modelUid <> value Then
                _modelUid = value
                OnPropertyChanged("ModelUid")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Database key of the DWG document, used the same way as ModelUid when Load picks the DWG's
    ''' document class.
    ''' </summary>
    Private Property _dwgUid As Long = 0
    Public Property DwgUid As Long
        Get
            Return _dwgUid
        End Get
        Set(value As Long)
            If _dwgUid <> value Then
                _dwgUid = value
                OnPropertyChanged("DwgUid")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Filled by Load and then read by every check and by Process. The object and string setters in
    ''' this region raise PropertyChanged on every assignment, even when the value is unchanged.
    ''' </summary>
    Private Property _myModel As IDocument
    Public Property MyModel As IDocument
        Get
            Return _myModel
        End Get
        Set(value As IDocument)
            _myModel = value
            OnPropertyChanged("MyModel")
        End Set
    End Property
    ''' <summary>
    ''' The DWG counterpart of MyModel. Process and CheckOutModelAndDrawing refresh its state and
    ''' revision in place rather than replacing the object.
    ''' </summary>
    Private Property _myDwg As IDocument
    Public Property MyDwg As IDocument
        Get
            Return _myDwg
        End Get
        Set(value As IDocument)
            _myDwg = value
            OnPropertyChanged("MyDwg")
        End Set
    End Property
    ''' <summary>
    ''' Set to True by Load when NeedsLifeCycling reports work to do. Nothing in this class sets it
    ''' back to False, so a reused instance keeps a True from an earlier load.
    ''' </summary>
    Private Property _needsProcessing As Boolean = False
    Public Property NeedsProcessing As Boolean
        Get
            Return _needsProcessing
        End Get
        Set(value As Boolean)
            If _needsProcessing <> value Then
                _needsProcessing = value
                OnPropertyChanged("NeedsProcessing")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the explanation text from NeedsLifeCycling. Load passes it by reference, so the setter
    ''' runs when that call returns.
    ''' </summary>
    Private Property _processingMsg As String = ""
    Public Property ProcessingMsg As String
        Get
            Return _processingMsg
        End Get
        Set(value As String)
            _processingMsg = value
            OnPropertyChanged("ProcessingMsg")
        End Set
    End Property
    ''' <summary>
    ''' Set to True by Load when CanReplaceDwg fails. Like NeedsProcessing, this class never resets
    ''' it.
    ''' </summary>
    Private Property _cannotReplace As Boolean = False
    Public Property CannotReplace As Boolean
        Get
            Return _cannotReplace
        End Get
        Set(value As Boolean)
            If _cannotReplace <> value Then
                _cannotReplace = value
                OnPropertyChanged("CannotReplace")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Receives the newline-separated reasons from CanReplaceDwg, and is empty when every check
    ''' passes.
    ''' </summary>
    Private Property _cannotReplaceMsg As String = ""
    Public Property CannotReplaceMsg As String
        Get
            Return _cannotReplaceMsg
        End Get
        Set(value As String)
            _cannotReplaceMsg = value
            OnPropertyChanged("CannotReplaceMsg")
        End Set
    End Property
    ''' <summary>
    ''' Starts True and is reset to True at the start of each Process run, so only a failure in the
    ''' current run shows as False.
    ''' </summary>
    Private Property _processOk As Boolean = True
    Public Property ProcessOk As Boolean
        Get
            Return _processOk
        End Get
        Set(value As Boolean)
            If _processOk <> value Then
                _processOk = value
                OnPropertyChanged("ProcessOk")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the failing step's error text only when Process fails. Process clears it at the start
    ''' of each run.
    ''' </summary>
    Private Property _processingErrorMsg As String = ""
    Public Property ProcessingErrorMsg As String
        Get
            Return _processingErrorMsg
        End Get
        Set(value As String)
            _processingErrorMsg = value
            OnPropertyChanged("ProcessingErrorMsg")
        End Set
    End Property
#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Subscribes the completion handler. This relies on _myBackgroundProcessor having already been
    ''' created by its initializer.
    ''' </summary>
    Sub New()
        AddHandler MyBackgroundProcessor.BackgroundWorker_Completed, AddressOf OnBackgroundWorkerCompleted
    End Sub
    ''' <summary>
    ''' Runs on the background thread for the Load stage and assumes ModelUid and DwgUid are already
    ''' set. It builds both documents and loads their properties, then sets CannotReplace if the
    ''' pair fails the checks. Only a pair that passes is examined for revision or checkout work.
    ''' </summary>
    Friend Sub Load()

        ' The type field decides the model's class: A in either case gives an AssemblyDoc and any
        ' other value gives a PartDoc. Because of ToUpper, 'a' also yields an assembly.
        If DBConnection.GetDocumentValue(ModelUid, Localizer.TField).ToUpper = "A" Then
            MyModel = New AssemblyDoc(ModelUid)
        Else
            MyModel = New PartDoc(ModelUid)
        End If

        ' Same test for the DWG: D or d gives a DrawingDoc, and anything else gives a GenericDoc.
        If DBConnection.GetDocumentValue(DwgUid, Localizer.TField).ToUpper = "D" Then
            MyDwg = New DrawingDoc(DwgUid)
        Else
            MyDwg = New GenericDoc(DwgUid)
        End If

        ' Properties must be loaded before the checks, because CanReplaceDwg and NeedsLifeCycling
        ' read State, CheckedOutBy and Revision from both documents.
        UtilityMethods.LoadAllProperties(MyModel)
        UtilityMethods.LoadAllProperties(MyDwg)

        ' CannotReplaceMsg is a property passed ByRef, so VB copies the function's final errMsg
        ' back through the setter after the call, and on success it becomes an empty string. Exit
        ' Sub keeps NeedsLifeCycling from running on a pair that cannot be replaced.
        If CanReplaceDwg(CannotReplaceMsg) = False Then
            CannotReplace = True
            Exit Sub
        End If

        ''Make the replacement
        If NeedsLifeCycling(ProcessingMsg) = True Then
            ' NeedsLifeCycling fills ProcessingMsg with the same copy-back. It returns False only
            ' when both documents are CheckedOut with matching revisions, and in that case
            ' NeedsProcessing keeps its previous value.
            NeedsProcessing = True
        End If

    End Sub
    ''' <summary>
    ''' Returns False, with the reasons in errMsg, when either document meets any of these
    ''' conditions: checked out to a user other than the current one, Obsolete, in the Invalid
    ''' state, or holding a revision that RevIsValid rejects. A document checked out to the current
    ''' user passes.
    ''' </summary>
    Private Function CanReplaceDwg(ByRef errMsg As String) As Boolean

        Dim functionReturnValue As Boolean = True
        ' Cleared first, so the caller gets an empty message whenever every check passes.
        errMsg = ""

        Dim modelCheckedOutByAnotherUser As Boolean = False
        Dim dwgCheckedOutByAnotherUser As Boolean = False
        Dim modelRevIsBlank As Boolean = False
        Dim dwgRevIsBlank As Boolean = False

        Dim modelIsObsolete As Boolean = False
        Dim dwgIsObsolete As Boolean = False
        Dim modelStateIsInvalid As Boolean = False
        Dim dwgStateIsInvalid As Boolean = False

        ' The state tests form one ElseIf chain per document, so a document raises at most one
        ' state flag. The revision test below is separate and can add a second reason for the same
        ' document.
        If MyModel.State = DocState.CheckedOut Then
            ' Compares upper-cased names, so a checkout recorded as 'abc' matches a current user
            ' name of 'ABC'.
            If MyModel.CheckedOutBy.ToUpper <> MyMwPdmApi.MyUserName.ToUpper Then
                modelCheckedOutByAnotherUser = True
            End If
        ElseIf MyModel.State = DocState.Obsolete Then
            modelIsObsolete = True
        ElseIf MyModel.State = DocState.Invalid Then
            modelStateIsInvalid = True
        End If

        If MyDwg.State = DocState.CheckedOut Then
            If MyDwg.CheckedOutBy.ToUpper <> MyMwPdmApi.MyUserName.ToUpper Then
                dwgCheckedOutByAnotherUser = True
            End If
        ElseIf MyDwg.State = DocState.Obsolete Then
            dwgIsObsolete = True
        ElseIf MyDwg.State = DocState.Invalid Then
            dwgStateIsInvalid = True
        End If

        ' Both revision flags come only from RevIsValid, and the message calls a rejected revision
        ' "not recognized".
        If Not UtilityMethods.RevIsValid(MyModel.Revision) Then
            modelRevIsBlank = True
        End If

        If Not UtilityMethods.RevIsValid(MyDwg.Revision) Then
            dwgRevIsBlank = True
        End If

        ' Any single flag fails the whole check. The reasons are then appended in a fixed order:
        ' checkout by another user, obsolete, unrecognized state, and unrecognized revision, model
        ' before DWG each time. This order differs from the order in which the flags are declared.
        If modelCheckedOutByAnotherUser Or dwgCheckedOutByAnotherUser Or modelRevIsBlank Or dwgRevIsBlank Or modelIsObsolete Or dwgIsObsolete Or modelStateIsInvalid Or dwgStateIsInvalid Then
            functionReturnValue = False
            ' Each block adds a newline only when the builder already holds text, so the message
            ' never starts with a newline. Example: an obsolete model plus a rejected DWG revision
            ' gives two lines, "Model is obsolete." first and the DWG revision line second.
            Dim errMsgBuilder As New Text.StringBuilder("")
            If modelCheckedOutByAnotherUser Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("Model is checked out to another user.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("Model is checked out to another user.")
                End If
            End If
            If dwgCheckedOutByAnotherUser Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("DWG is checked out to another user.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("DWG is checked out to another user.")
                End If
            End If
            If modelIsObsolete Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("Model is obsolete.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("Model is obsolete.")
                End If
            End If
            If dwgIsObsolete Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("DWG is obsolete.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("DWG is obsolete.")
                End If
            End If
            If modelStateIsInvalid Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("Model state is not recognized.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("Model state is not recognized.")
                End If
            End If
            If dwgStateIsInvalid Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("DWG state is not recognized.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("DWG state is not recognized.")
                End If
            End If
            If modelRevIsBlank Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("Model revision is not recognized.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("Model revision is not recognized.")
                End If
            End If
            If dwgRevIsBlank Then
                If errMsgBuilder.ToString = "" Then
                    errMsgBuilder.Append("DWG revision is not recognized.")
                Else
                    errMsgBuilder.Append(Environment.NewLine)
                    errMsgBuilder.Append("DWG revision is not recognized.")
                End If
            End If
            ' errMsg is written here only when a check failed; otherwise it keeps the empty string
            ' set at the top.
            errMsg = errMsgBuilder.ToString
        End If

        Return functionReturnValue

    End Function
    ''' <summary>
    ''' Decides whether Process has work to do and writes the text that describes that work. Any
    ''' state other than CheckedOut counts as checked in, so the only pair that returns False is two
    ''' CheckedOut documents with equal revisions. The branches mirror Process step for step, so a
    ''' change to one tree needs the same change in the other.
    ''' </summary>
    Private Function NeedsLifeCycling(ByRef msg As String) As Boolean

        Dim functionReturnValue As Boolean = False
        msg = ""

        Dim modelIsCheckedIn As Boolean = False
        Dim dwgIsCheckedIn As Boolean = False
        Dim revisionsAreNotTheSame As Boolean = False

        If MyModel.State <> DocState.CheckedOut Then
            modelIsCheckedIn = True
        End If

        If MyDwg.State <> DocState.CheckedOut Then
            dwgIsCheckedIn = True
        End If

        ' Revisions are compared upper-cased, so 'b' and 'B' count as equal and lead to the
        ' state-based branches further down.
        If MyModel.Revision.ToUpper <> MyDwg.Revision.ToUpper Then
            revisionsAreNotTheSame = True
        End If

        If modelIsCheckedIn Or dwgIsCheckedIn Or revisionsAreNotTheSame Then
            functionReturnValue = True

            ' Three cases follow: different revisions, equal revisions with equal states, and
            ' equal revisions with different states.
            If revisionsAreNotTheSame Then
                Dim higherRev As String = ""
                ' GetHigherRev reports success through its return value and puts the winning
                ' revision into higherRev. On failure msg gets an error text, but the function
                ' still returns True.
                If UtilityMethods.GetHigherRev(MyModel.Revision, MyDwg.Revision, higherRev) Then

                    Dim higherDoc As IDocument
                    Dim lowerDoc As IDocument
                    Dim higherRefder As Boolean = True
                    ' The model is the higher document only when higherRev matches its revision
                    ' case-insensitively. Any other value makes the DWG the higher one.
                    If higherRev.ToUpper = MyModel.Revision.ToUpper Then
                        higherDoc = MyModel
                        lowerDoc = MyDwg
                    Else
                        higherDoc = MyDwg
                        lowerDoc = MyModel
                        higherRefder = False
                    End If
                    ' While higherRefder is True, lowerStr reads 'model' and higherStr reads
                    ' 'DWG'. The block below swaps both when the DWG holds the higher revision,
                    ' and the format strings use these labels exactly as assigned.
                    Dim lowerStr As String = "model"
                    Dim higherStr As String = "DWG"
                    If Not higherRefder Then
                        lowerStr = "DWG"
                        higherStr = "model"
                    End If
                    ' The outer Select tests the higher document's state and the inner one tests
                    ' the lower document's state. A combination with no Case leaves msg as the
                    ' empty string set at the top. Obsolete and Invalid never arrive here, because
                    ' Load calls this only after CanReplaceDwg passed.
                    Select Case higherDoc.State
                        Case DocState._New
                            Select Case lowerDoc.State
                                Case DocState._New
                                    ' Example: if GetHigherRev returns C for a New model at C and
                                    ' a New DWG at B, higherRev is 'C' and the sentence includes
                                    ' '(C)'.
                                    msg = String.Format("Selecting 'Yes' will cause both the model and DWG to be incremented to the {0}'s revision ({1}), then both the model and DWG will be checked out to you.", lowerStr, higherRev)
                                Case DocState.CheckedIn
                                    msg = String.Format("Selecting 'Yes' will cause the {0}'s revision to be renamed to the {1}'s revision ({2}), then both the model and DWG will be checked out to you.", higherStr, lowerStr, higherRev)
                                Case DocState.CheckedOut
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to be checked in, then the {1}'s revision to be renamed to the {2}'s revision ({3}), then both the model and DWG will be checked out to you.", higherStr, higherStr, lowerStr, higherRev)
                                Case DocState.Released
                                    msg = String.Format("Selecting 'Yes' will cause both the model and DWG to be incremented to the {0}'s revision ({1}), then both the model and DWG will be checked out to you.", lowerStr, higherRev)
                            End Select
                        Case DocState.CheckedIn
                            Select Case lowerDoc.State
                                Case DocState._New
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to get incremented to the {1}'s revision ({2}), then both the model and DWG will be checked out to you.", higherStr, lowerStr, higherRev)
                                Case DocState.CheckedIn
                                    msg = String.Format("Selecting 'Yes' will cause the {0}'s revision to be renamed to the {1}'s revision ({2}), then both the model and DWG will be checked out to you.", higherStr, lowerStr, higherRev)
                                Case DocState.CheckedOut
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to be checked in, then the {1}'s revision to be renamed to the {2}'s revision ({3}), then both the model and DWG will be checked out to you.", higherStr, higherStr, lowerStr, higherRev)
                                Case DocState.Released
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to be incremented to the {1}'s revision ({2}), then both the model and DWG will be checked out to you.", higherStr, lowerStr, higherRev)
                            End Select
                        Case DocState.CheckedOut
                            Select Case lowerDoc.State
                                Case DocState._New
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to get incremented to the {1}'s revision ({2}), then the {3} will be checked out to you.", higherStr, lowerStr, higherRev, higherStr)
                                Case DocState.CheckedIn
                                    msg = String.Format("Selecting 'Yes' will cause the {0}'s revision to be renamed to the {1}'s revision ({2}), then the {3} will be checked out to you.", higherStr, lowerStr, higherRev, higherStr)
                                Case DocState.CheckedOut
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to be checked in, then the {1}'s revision to be renamed to the {2}'s revision ({3}), then the {4} will be checked back out to you.", higherStr, higherStr, lowerStr, higherRev, higherStr)
                                Case DocState.Released
                                    msg = String.Format("Selecting 'Yes' will cause the {0} to be incremented to the {1}'s revision ({2}), then the {3} will be checked out to you", higherStr, lowerStr, higherRev, higherStr)
                            End Select
                        ' For a Released higher document the text starts with a shared opening,
                        ' and the inner Select appends the rest of the sentence according to the
                        ' lower document's state.
                        Case DocState.Released
                            msg = String.Format("Selecting 'Yes' will cause the {0} to be incremented to the next revision", lowerStr)
                            Select Case lowerDoc.State
                                Case DocState._New, DocState.Released
                                    msg = msg & String.Format(", then the {0} will be incremented to the same revision, then both the model and DWG will be checked out to you.", higherStr)
                                Case DocState.CheckedIn
                                    msg = msg & String.Format(", then the {0}'s revision will be renamed to the same revision, then both the model and DWG will be checked out to you.", higherStr)
                                Case DocState.CheckedOut
                                    msg = msg & String.Format(", then the {0} will be checked in, then the {1}'s revision will be renamed to the same revision, then both the model and DWG will be checked out to you.", higherStr, higherStr)
                            End Select
                    End Select
                Else
                    ' The method still returns True here, so Load marks the pair as needing
                    ' processing. Process makes the same GetHigherRev call and reports its own
                    ' error text if that call fails.
                    msg = "ERROR! Unable to determine higher revision.  Please resolve before continuing."
                End If
            ElseIf MyModel.State = MyDwg.State Then
                ' A shared state of Released or New means an increment before checkout. Any other
                ' shared state, such as both CheckedIn, needs only the checkout.
                If MyModel.State = DocState.Released Or MyModel.State = DocState._New Then
                    msg = "Selecting 'Yes' will cause both the model and DWG to get incremented and checked out to you."
                Else
                    msg = "Selecting 'Yes' will cause both the model and DWG to get checked out to you."
                End If

            Else 'States are different and revisions are the same
                ' States differ in this block, so no inner Select lists the outer state. A pair
                ' with both documents CheckedOut never reaches this block.
                Select Case MyModel.State
                    Case DocState._New
                        Select Case MyDwg.State
                            Case DocState.CheckedIn
                                msg = "Selecting 'Yes' will cause the model to get incremented to the DWG's revision (" & MyDwg.Revision & "), and both the model and DWG will be checked out to you."
                            Case DocState.CheckedOut
                                msg = "Selecting 'Yes' will cause the model to get incremented to the DWG's revision (" & MyDwg.Revision & ") and checked out to you."
                            Case DocState.Released
                                ' A Released DWG paired with a New model moves to a fresh revision
                                ' rather than taking the model's current one.
                                msg = "Selecting 'Yes' will cause the DWG to get incremented to the next revision, and then both the model and DWG will be checked out to you at that revision."
                        End Select
                    Case DocState.CheckedIn
                        Select Case MyDwg.State
                            Case DocState._New
                                msg = "Selecting 'Yes' will cause the DWG to get incremented to the model's revision (" & MyModel.Revision & "), and then both the model and DWG will be checked out to you."
                            Case DocState.CheckedOut
                                msg = "Selecting 'Yes' will cause the model to get checked out to you."
                            Case DocState.Released
                                ' With a CheckedIn model and a Released DWG, the DWG's increment
                                ' sets the target and the model's revision is renamed to match,
                                ' not recreated.
                                msg = "Selecting 'Yes' will cause the DWG to get incremented to the next revision, and then the model's revision will be renamed to the DWG's revision, and then both the model and DWG will be checked out to you at that revision."
                        End Select
                    Case DocState.CheckedOut
                        Select Case MyDwg.State
                            Case DocState.CheckedIn
                                msg = "Selecting 'Yes' will cause the DWG to be checked out to you."
                            Case DocState._New
                                msg = "Selecting 'Yes' will cause the DWG to be incremented to the model's revision (" & MyModel.Revision & ") and checked out to you."
                            Case DocState.Released
                                msg = "Selecting 'Yes' will cause the DWG to get incremented to the next revision, then the model will be checked in, then the model's revision will be renamed to the DWG's revision, and then both the model and DWG will be checked out to you at that revision."
                        End Select
                    Case DocState.Released
                        Select Case MyDwg.State
                            Case DocState.CheckedIn
                                ' With a Released model the model's increment sets the target, and
                                ' the DWG follows by rename or, when New, by a new revision.
                                msg = "Selecting 'Yes' will cause the model to be incremented to the next revision, and then the DWG's revision will be renamed to the model's revision, and then both the model and DWG will be checked out to you at that revision."
                            Case DocState.CheckedOut
                                msg = "Selecting 'Yes' will cause the model to be incremented to the next revision, and then the DWG will be checked in, then the DWG's revision will be renamed to the model's revision, and then both the model and DWG will be checked out to you at that revision."
                            Case DocState._New
                                msg = "Selecting 'Yes' will cause the model to be incremented to the next revision, and then both the model and DWG will be checked out to you at that revision."
                        End Select
                End Select
            End If
        End If

        Return functionReturnValue

    End Function
    ''' <summary>
    ''' Runs on the background thread for the Process stage and carries out the actions
    ''' NeedsLifeCycling described, using the documents Load left in MyModel and MyDwg. Each branch
    ''' creates, increments or renames revisions in a fixed order, then calls
    ''' CheckOutModelAndDrawing. The first failing step stops its branch and leaves its text in
    ''' errMsg.
    ''' </summary>
    Private Sub Process()
        Dim functionReturnValue As Boolean = True

        Dim errMsg As String = ""

        ' Reset here so results from an earlier run do not carry over.
        ProcessOk = True
        ProcessingErrorMsg = ""

        ' NoRequery with "1" is sent before any document change, and NoRequery with "0" followed
        ' by Requery is sent after all of them. There is no early exit in between, so every path
        ' that returns normally sends the closing calls.
        MyMwPdmApi.CallCommandShell("NoRequery", New String() {"1"})

        Dim modelIsCheckedIn As Boolean = False
        Dim dwgIsCheckedIn As Boolean = False
        Dim revisionsAreNotTheSame As Boolean = False

        ' Same classification as NeedsLifeCycling, recomputed from the loaded documents, so both
        ' methods take the same branch for an unchanged pair.
        If MyModel.State <> DocState.CheckedOut Then
            modelIsCheckedIn = True
        End If

        If MyDwg.State <> DocState.CheckedOut Then
            dwgIsCheckedIn = True
        End If

        If MyModel.Revision.ToUpper <> MyDwg.Revision.ToUpper Then
            revisionsAreNotTheSame = True
        End If

        ' When both documents are CheckedOut with equal revisions, nothing is changed,
        ' functionReturnValue stays True, and ProcessOk remains True.
        If modelIsCheckedIn Or dwgIsCheckedIn Or revisionsAreNotTheSame Then

            If revisionsAreNotTheSame Then
                Dim higherRev As String = ""
                If UtilityMethods.GetHigherRev(MyModel.Revision, MyDwg.Revision, higherRev) Then

                    Dim higherDoc As IDocument
                    Dim lowerDoc As IDocument
                    Dim higherRefder As Boolean = True
                    ' Same higher/lower choice as in NeedsLifeCycling. higherRefder True means the
                    ' model is the higher document, and it decides which name each error text
                    ' below carries.
                    If higherRev.ToUpper = MyModel.Revision.ToUpper Then
                        higherDoc = MyModel
                        lowerDoc = MyDwg
                    Else
                        higherDoc = MyDwg
                        lowerDoc = MyModel
                        higherRefder = False
                    End If
                    ' A New or Released higher document is itself revised and the lower one
                    ' follows it. A CheckedIn or CheckedOut higher document is left alone, and
                    ' only the lower one is moved to higherRev.
                    Select Case higherDoc.State
                        Case DocState._New
                            Select Case lowerDoc.State
                                Case DocState._New
                                    ' The higher document gets a new revision at higherRev and is
                                    ' reloaded first. The lower document is therefore set to the
                                    ' revision the higher one actually holds after the call, not
                                    ' to the requested string.
                                    functionReturnValue = UtilityMethods.NewRevision(higherDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(higherDoc)
                                        functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherDoc.Revision)
                                        If functionReturnValue = True Then
                                            functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                        Else
                                            If higherRefder = True Then
                                                errMsg = "Unable to increment DWG."
                                            Else
                                                errMsg = "Unable to increment model."
                                            End If
                                        End If
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment model."
                                        Else
                                            errMsg = "Unable to increment DWG."
                                        End If
                                    End If
                                Case DocState.CheckedIn
                                    functionReturnValue = UtilityMethods.NewRevision(higherDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(higherDoc)
                                        ' A CheckedIn or CheckedOut lower document keeps its
                                        ' record and has its revision renamed, instead of getting
                                        ' a new revision.
                                        functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherDoc.Revision)
                                        If functionReturnValue = True Then
                                            functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                        Else
                                            If higherRefder = True Then
                                                errMsg = "Unable to increment DWG."
                                            Else
                                                errMsg = "Unable to increment model."
                                            End If
                                        End If
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment model."
                                        Else
                                            errMsg = "Unable to increment DWG."
                                        End If
                                    End If
                                Case DocState.CheckedOut
                                    functionReturnValue = UtilityMethods.NewRevision(higherDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(higherDoc)
                                        functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherDoc.Revision)
                                        If functionReturnValue = True Then
                                            functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                        Else
                                            If higherRefder = True Then
                                                errMsg = "Unable to increment DWG."
                                            Else
                                                errMsg = "Unable to increment model."
                                            End If
                                        End If
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment model."
                                        Else
                                            errMsg = "Unable to increment DWG."
                                        End If
                                    End If
                                Case DocState.Released
                                    ' With a Released lower document the order flips: the lower
                                    ' document gets a new revision at higherRev first and is
                                    ' reloaded, and the higher document then follows the lower
                                    ' one's reloaded revision.
                                    functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = UtilityMethods.NewRevision(higherDoc, lowerDoc.Revision)
                                        If functionReturnValue = True Then
                                            functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                        Else
                                            If higherRefder = True Then
                                                errMsg = "Unable to increment model."
                                            Else
                                                errMsg = "Unable to increment DWG."
                                            End If
                                        End If
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment DWG."
                                        Else
                                            errMsg = "Unable to increment model."
                                        End If
                                    End If
                            End Select
                        Case DocState.CheckedIn
                            Select Case lowerDoc.State
                                Case DocState._New
                                    ' The higher document is untouched in this group. A New or
                                    ' Released lower document gets a new revision at higherRev,
                                    ' and a CheckedIn or CheckedOut one is renamed to it.
                                    functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment DWG."
                                        Else
                                            errMsg = "Unable to increment model."
                                        End If
                                    End If
                                Case DocState.CheckedIn
                                    functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        ' Reloading keeps lowerDoc's in-memory revision current,
                                        ' although CheckOutModelAndDrawing reloads both revisions
                                        ' again before comparing them.
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to rename revision for DWG."
                                        Else
                                            errMsg = "Unable to rename revision for model."
                                        End If
                                    End If
                                Case DocState.CheckedOut
                                    functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to rename revision for DWG."
                                        Else
                                            errMsg = "Unable to rename revision for model."
                                        End If
                                    End If
                                Case DocState.Released
                                    functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment DWG."
                                        Else
                                            errMsg = "Unable to increment model."
                                        End If
                                    End If
                            End Select
                        Case DocState.CheckedOut
                            Select Case lowerDoc.State
                                Case DocState._New
                                    functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment DWG."
                                        Else
                                            errMsg = "Unable to increment model."
                                        End If
                                    End If
                                Case DocState.CheckedIn
                                    functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to rename revision for DWG."
                                        Else
                                            errMsg = "Unable to rename revision for model."
                                        End If
                                    End If
                                Case DocState.CheckedOut
                                    functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to rename revision for DWG."
                                        Else
                                            errMsg = "Unable to rename revision for model."
                                        End If
                                    End If
                                Case DocState.Released
                                    functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherRev)
                                    If functionReturnValue = True Then
                                        UtilityMethods.LoadRevision(lowerDoc)
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        If higherRefder = True Then
                                            errMsg = "Unable to increment DWG."
                                        Else
                                            errMsg = "Unable to increment model."
                                        End If
                                    End If
                            End Select
                        Case DocState.Released
                            ' A Released higher document is incremented without a target revision
                            ' and then reloaded. The lower document takes whatever revision that
                            ' increment produced.
                            functionReturnValue = UtilityMethods.IncrementRevision(higherDoc)
                            If functionReturnValue = True Then
                                UtilityMethods.LoadRevision(higherDoc)
                                Select Case lowerDoc.State
                                    ' New and Released lower documents get a new revision, and
                                    ' CheckedIn and CheckedOut ones are renamed. A lower state
                                    ' with no Case leaves functionReturnValue True from the
                                    ' increment, so the checkout below is still attempted.
                                    Case DocState._New, DocState.Released
                                        functionReturnValue = UtilityMethods.NewRevision(lowerDoc, higherDoc.Revision)
                                        If functionReturnValue = False Then
                                            If higherRefder = True Then
                                                errMsg = "Unable to increment DWG."
                                            Else
                                                errMsg = "Unable to increment model."
                                            End If
                                        End If
                                    Case DocState.CheckedOut, DocState.CheckedIn
                                        functionReturnValue = UtilityMethods.RenameRevision(lowerDoc, higherDoc.Revision)
                                        If functionReturnValue = False Then
                                            If higherRefder = True Then
                                                errMsg = "Unable to rename revision for DWG."
                                            Else
                                                errMsg = "Unable to rename revision for model."
                                            End If
                                        End If
                                End Select
                                ' Checkout runs only when both revision steps returned True.
                                If functionReturnValue = True Then
                                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                End If
                            Else
                                If higherRefder = True Then
                                    errMsg = "Unable to increment model."
                                Else
                                    errMsg = "Unable to increment DWG."
                                End If
                            End If
                    End Select
                Else
                    ' Set to False explicitly, because no step has run that could have set it.
                    functionReturnValue = False
                    errMsg = "Unable to determine higher revision level."
                End If
            ElseIf MyModel.State = MyDwg.State Then
                If MyModel.State = DocState.Released Or MyModel.State = DocState._New Then
                    ' The model is incremented and reloaded first. The DWG's state is then
                    ' reloaded, and the DWG gets a new revision at the model's new revision only
                    ' if it is still Released or New.
                    functionReturnValue = UtilityMethods.IncrementRevision(MyModel)
                    If functionReturnValue = True Then
                        UtilityMethods.LoadRevision(MyModel)
                        UtilityMethods.LoadState(MyDwg)
                        If MyDwg.State = DocState.Released Or MyDwg.State = DocState._New Then
                            functionReturnValue = UtilityMethods.NewRevision(MyDwg, MyModel.Revision)
                            If functionReturnValue <> True Then
                                errMsg = "Unable to increment DWG."
                            End If
                        End If
                        If functionReturnValue = True Then
                            functionReturnValue = CheckOutModelAndDrawing(errMsg)
                        End If
                    Else
                        errMsg = "Unable to increment model."
                    End If
                Else
                    ' Both documents share a state other than Released or New, so only the
                    ' checkout is needed.
                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                End If
            Else 'States are different and revisions are the same
                ' Equal revisions, different states. A New document gets a new revision at the
                ' other's revision. A Released one is incremented first and the other follows it
                ' by new revision or rename.
                Select Case MyModel.State
                    Case DocState._New
                        Select Case MyDwg.State
                            Case DocState.CheckedIn
                                ' The model follows the DWG's current revision without a reload,
                                ' because CheckOutModelAndDrawing reloads both documents anyway.
                                functionReturnValue = UtilityMethods.NewRevision(MyModel, MyDwg.Revision)
                                If functionReturnValue = True Then
                                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                Else
                                    errMsg = "Unable to increment model."
                                End If
                            Case DocState.CheckedOut
                                functionReturnValue = UtilityMethods.NewRevision(MyModel, MyDwg.Revision)
                                If functionReturnValue = True Then
                                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                Else
                                    errMsg = "Unable to increment model."
                                End If
                            Case DocState.Released
                                ' The Released DWG is incremented and reloaded first, so the
                                ' model's new revision matches the DWG's incremented value.
                                functionReturnValue = UtilityMethods.IncrementRevision(MyDwg)
                                If functionReturnValue = True Then
                                    UtilityMethods.LoadRevision(MyDwg)
                                    functionReturnValue = UtilityMethods.NewRevision(MyModel, MyDwg.Revision)
                                    If functionReturnValue = True Then
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        errMsg = "Unable to increment model."
                                    End If
                                Else
                                    errMsg = "Unable to increment DWG."
                                End If
                        End Select
                    Case DocState.CheckedIn
                        Select Case MyDwg.State
                            Case DocState._New
                                functionReturnValue = UtilityMethods.NewRevision(MyDwg, MyModel.Revision)
                                If functionReturnValue = True Then
                                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                Else
                                    errMsg = "Unable to increment DWG"
                                End If
                            Case DocState.CheckedOut
                                ' A CheckedIn model and a CheckedOut DWG already share a revision,
                                ' so only the checkout runs.
                                functionReturnValue = CheckOutModelAndDrawing(errMsg)
                            Case DocState.Released
                                functionReturnValue = UtilityMethods.IncrementRevision(MyDwg)
                                If functionReturnValue = True Then
                                    UtilityMethods.LoadRevision(MyDwg)
                                    functionReturnValue = UtilityMethods.RenameRevision(MyModel, MyDwg.Revision)
                                    If functionReturnValue = True Then
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        errMsg = "Unable to change model's revision."
                                    End If
                                Else
                                    errMsg = "Unable to increment DWG."
                                End If
                        End Select
                    Case DocState.CheckedOut
                        Select Case MyDwg.State
                            Case DocState.CheckedIn
                                functionReturnValue = CheckOutModelAndDrawing(errMsg)
                            Case DocState._New
                                functionReturnValue = UtilityMethods.NewRevision(MyDwg, MyModel.Revision)
                                If functionReturnValue = True Then
                                    functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                Else
                                    errMsg = "Unable to increment DWG."
                                End If
                            Case DocState.Released
                                functionReturnValue = UtilityMethods.IncrementRevision(MyDwg)
                                If functionReturnValue = True Then
                                    UtilityMethods.LoadRevision(MyDwg)
                                    functionReturnValue = UtilityMethods.RenameRevision(MyModel, MyDwg.Revision)
                                    If functionReturnValue = True Then
                                        functionReturnValue = CheckOutModelAndDrawing(errMsg)
                                    Else
                                        errMsg = "Unable to rename model's revision."
                                    End If
                                Else
                                    errMsg = "Unable to increment DWG."
                                End If
                        End Select
                    Case DocState.Released
                        ' The Released model is incremented first for every DWG state. If the
                        ' DWG's state has no Case, the increment stands and the checkout still
                        ' runs.
                        functionReturnValue = UtilityMethods.IncrementRevision(MyModel)
                        If functionReturnValue = True Then
                            UtilityMethods.LoadRevision(MyModel)
                            Select Case MyDwg.State
                                Case DocState.CheckedIn
                                    functionReturnValue = UtilityMethods.RenameRevision(MyDwg, MyModel.Revision)
                                    ' Each of these branches writes its error text only when its
                                    ' step returned something other than True.
                                    If functionReturnValue <> True Then errMsg = "Unable to rename DWG's revision."
                                Case DocState.CheckedOut
                                    functionReturnValue = UtilityMethods.RenameRevision(MyDwg, MyModel.Revision)
                                    If functionReturnValue <> True Then errMsg = "Unable to rename DWG's revision."
                                Case DocState._New
                                    functionReturnValue = UtilityMethods.NewRevision(MyDwg, MyModel.Revision)
                                    If functionReturnValue <> True Then errMsg = "Unable to rename DWG's revision."
                            End Select
                            If functionReturnValue = True Then
                                functionReturnValue = CheckOutModelAndDrawing(errMsg)
                            End If
                        Else
                            errMsg = "Unable to increment model."
                        End If
                End Select
            End If
        End If

        ' Only a failure writes ProcessOk and the message; a success keeps the values reset at the
        ' start.
        If functionReturnValue = False Then
            ProcessOk = False
            ProcessingErrorMsg = errMsg
        End If

        MyMwPdmApi.CallCommandShell("NoRequery", New String() {"0"})
        MyMwPdmApi.CallCommandShell("Requery", New String() {""})

    End Sub
    ''' <summary>
    ''' Final step of every Process branch. It reloads state and revision for both documents because
    ''' the earlier steps changed them, then checks out the model and, only if that worked, the DWG.
    ''' It refuses with a generic message when the reloaded revisions differ or either document is
    ''' in a state other than CheckedIn or CheckedOut.
    ''' </summary>
    Private Function CheckOutModelAndDrawing(ByRef errMsg As Object) As Boolean

        Dim functionReturnValue As Boolean = True

        UtilityMethods.LoadState(MyModel)
        UtilityMethods.LoadState(MyDwg)
        UtilityMethods.LoadRevision(MyModel)
        UtilityMethods.LoadRevision(MyDwg)

        ' Compared upper-cased, so revisions 'b' and 'B' count as matching here.
        If MyModel.Revision.ToUpper = MyDwg.Revision.ToUpper Then
            ' A document already CheckedOut is accepted and still passed to CheckThisOut. Any
            ' other reloaded state, such as New or Released, makes the whole call fail.
            If (MyModel.State = DocState.CheckedIn Or MyModel.State = DocState.CheckedOut) And (MyDwg.State = DocState.CheckedIn Or MyDwg.State = DocState.CheckedOut) Then
                ' Model first: if its checkout fails, the DWG is left untouched and errMsg names
                ' the model.
                functionReturnValue = UtilityMethods.CheckThisOut(MyModel)
                If functionReturnValue = True Then
                    functionReturnValue = UtilityMethods.CheckThisOut(MyDwg)
                    If functionReturnValue <> True Then errMsg = "Unable to check out DWG."
                Else
                    errMsg = "Unable to check out model."
                End If
            Else
                functionReturnValue = False
                errMsg = "Unable to check out documents"
            End If
        Else
            functionReturnValue = False
            errMsg = "Unable to check out documents"
        End If

        Return functionReturnValue

    End Function
#End Region 'Methods
End Class
