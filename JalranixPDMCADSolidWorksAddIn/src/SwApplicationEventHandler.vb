Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports log4net

Imports Jalranix.Logging
Imports Jalranix.PDM.Utility

Imports SwConst
Imports System.Runtime.InteropServices

''' <summary>
''' Application-level handler. It owns the SwCallbacks used when no document handler is active, and
''' attaches document handlers as documents are created, loaded or activated.
''' </summary>
Friend Class SwApplicationEventHandler
    Inherits SwEventHandler

    ''' <summary>
    ''' WithEvents field holding the application object passed to Init.
    ''' </summary>
    Private WithEvents SwAppEvents As SldWorks.SldWorks = Nothing
    Private AnyFileOpenEventNotHandled As Boolean
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As TypeLibrary.IDocument) As Boolean

        'This function registers the desired EventHandler functions for all CAD events for 
        'this CAD application (SW assembly, SW part, etc. have their own member function!, 
        'since substantially different members are available for these file types)
        'NOTE: If other CAD system object type are required to be handled 
        '      (for example idrawings) please add a new sub class to host the 
        '      respective event member functions here!

        Dim bRet As Boolean

        ' Errors go to CentralErrorHandler, and Resume Next lets the remaining steps run.
        On Error GoTo Error_Handler
        MyLogger.Start("")

        'Save the argument of this function into member class variables 
        'in order to make these values available for the event handlers
        'NOTE: Here, only the AddIn variable contains useful data, the others 
        '      are NOTHING.
        UserAddIn = AddIn
        ' Per the note above, Model and PDMDocument are Nothing here, so only AddIn and EventsApp
        ' are kept.
        SwAppEvents = EventsApp

        'Create new SwCallbacks object (will receive for any active SW-document own
        'event handler objects later)
        SwCallbacks = New SwCallbacks()
        'Save AddInCallbacks object as member of this class
        'NOTE: provide Nothing object (since SW-App event handler uses NO PDM-document)
        '      (PDMDocument argument is NOTHING(=NULL) here)
        Call SwCallbacks.Init(AddIn)

        MyLogger.End("bRet=" & bRet)
        Return bRet


Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function

    ''' <summary>
    ''' Dropping the WithEvents field removes every Handles binding to its events.
    ''' </summary>
    Public Overrides Function DetachEventHandlers() As Boolean
        SwAppEvents = Nothing
        Return MyBase.DetachEventHandlers()
    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    '
    ' SW-App Events Handling
    '
    Public Function SldWorks_FileNewNotify2(ByVal newDoc As Object, ByVal doctype As Integer, ByVal templateName As String) As Integer Handles SwAppEvents.FileNewNotify2

        'This function handles the EVENT of "File/New" SW operation
        'NOTE: the respective DOC-EVENTS are not necessarily called after this function!
        ' (i.e. Doc.ActiveDocChangeNotify() is not called for all file types!)

        Dim lRet As Integer
        Dim NewModel As SldWorks.ModelDoc2 = Nothing
        Dim CurrentModel As SwModelDocWrapper = Nothing
        Dim DocumentEventHandler As SwDocumentEventHandler = Nothing


        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Late-bound assignment under Option Strict Off. If newDoc is not a ModelDoc2 the cast
        ' raises, Resume Next skips it, NewModel stays Nothing, and no handler is attached.
        NewModel = newDoc

        If (NewModel IsNot Nothing) Then
            ' The model is wrapped before attaching, because AttachModelDocEventHandler takes the
            ' wrapper, not the raw ModelDoc2.
            CurrentModel = SwDocMainFuncs.WrapModelDoc(NewModel)
            DocumentEventHandler = UserAddIn.AttachModelDocEventHandler(CurrentModel)
        End If

        'The following function is necessary to ensure proper SW-AddIn GUI display after
        '*externally* loading a first document into an SW-App session,
        '  e.g. (no active document or other document is active) 
        '       --> open or choose document A ("SwDocumentEventHandler_Activate()" event of doc "A" is executed --> AddIn is show for document A)
        '       --> startup of Connector dialog --> choose different document "B" 
        '           --> SwDocumentEventHandler_Activate()" is NOT subsequently called on second document
        '       -->  file "B" is NOT activated in the GUI!
        '   FIX: in response to the "SW-FileNew" SW event 
        '           --> trigger activation of "document A" again and make the AddIn-GUI commands
        '               available for it.
        If IsNothing(DocumentEventHandler) Then
            'Do nothing
        Else
            'Call the Browser Panel refresh
            Call DocumentEventHandler.RefreshBrowser(False, False)
        End If

        ' lRet is never assigned, so this event always answers 0.
        MyLogger.End("lRet=" & lRet)
        Return lRet

Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function SldWorks_DocumentLoadNotify(ByVal docTitle As String, ByVal docPath As String) As Integer Handles SwAppEvents.DocumentLoadNotify

        'This function is the only SW-App event which informs that a file is loaded
        '(on open, also for unloaded files, without opening them. (Like on Component Browser open of a SubAssy)
        'NOTE1: the respective DOC-EVENTS are not necessarily called after this function!
        ' (i.e. Doc.ActiveDocChangeNotify() is not called for all file types!)
        'NOTE2: For a *currently opened* document the full file path 
        '       must be retrieved for registering an Sw-Document-event-Handler for it! 


        Dim lRet As Integer
        Dim ActiveCadDoc As SwModelDocWrapper = Nothing
        Dim DocumentEventHandler As SwDocumentEventHandler = Nothing


        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' The lookup is by full path among open documents. A file that is only loaded yields
        ' Nothing and gets no handler here.
        ActiveCadDoc = SwDocMainFuncs.SW_GetOpenDocumentByName(docPath)

        If ActiveCadDoc Is Nothing Then
            'Do nothing:
            'Do NOT attach a handler to an open file
            '(a doc-event-handler *must* be attached to a doc *event* not to the doc *opening* action)
        Else
            DocumentEventHandler = UserAddIn.AttachModelDocEventHandler(ActiveCadDoc)
        End If

        MyLogger.End("lRet=" & lRet)
        Return lRet

Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function SldWorks_FileOpenPostNotify(ByVal FileName As String) As Integer

        'NOTE: SILENCED, only kept for information concerning the corresponding SW EventHandler
        'This function was evaluated before in order to get a secure way of taking any Doc-Open-action 
        'under control (in order to provide the Doc-HandlerEvents a.s.o.)
        'As it turned out in the (time period of) reorganization/restructuring EPDM-SW-code,
        'that at least the "SwDocumentEventHandler (ClassSubs)" are to be registered for ANY
        'active doc by means of the "ActiveDocChangeNotify" as well, the below code became obsolete!
        ' 
        'NOTE: the respective DOC-EVENTS are NOT SUBSEQUENTLY called after this function!!! 
        ' (i.e. Doc.ActiveDocChangeNotify() is NOT called for the just opened document AGAIN!)
        ' STILL this SW-App event handler is helpful 
        ' (while there is no other EventHandler function for documents and/or all file types which:
        ' -> listening for "DocumentOpen" events
        ' -> available in SolidWorks (at least only in the application CLASS)
        ' (not available in the Document CLASS!!!).

        Dim lRet As Integer


        ' The body only logs. It attaches nothing and returns 0.
        On Error GoTo Error_Handler
        MyLogger.Start("")


        MyLogger.End("lRet=" & lRet)
        Return lRet

Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function SldWorks_ActiveModelDocChangeNotify() As Integer Handles SwAppEvents.ActiveModelDocChangeNotify

        'NOTE: the respective DOC-EVENTS are not necessarily called after this function!
        ' (i.e. Doc.ActiveDocChangeNotify() is not called for all file types!)

        Dim lRet As Integer
        Dim ActiveCadDoc As SwModelDocWrapper
        Dim ActiveCadFileFullPath As String = ""
        Dim ActiveCadTitle As String = ""
        Dim DocumentEventHandler As SwDocumentEventHandler = Nothing
        Dim bIsAnyDocPDMUnknown As Boolean
        Dim bWritePropertiesToPDM As Boolean = False
        Dim bWriteBackPropertiesFromPDM As Boolean = True


        On Error GoTo Error_Handler
        MyLogger.Start("")

        'This function handles the active document change event
        'of SW (provides only a document object result on which calculation and property settings may be done)
        'NOTE: It calls the respective Document.ActiveDocChangeNotify-Function
        '-> and subsequently writes the Part-property data 
        '   (i.e. from part file to the file structure attributes dialog,
        '    from assembly file to all components within the file structure)

        'NOTE: the respective old and new drawing TAB EVENTS [currently NOT implemented] are not necessarily called
        ' after this function!
        'A special solution for registering and un-registering ALL DrawingViews (as DocumentEvents AND
        'View Information) was implemented, and the related events are NOT part of this (Application-Event-Handler) 
        ' but of the next lower - Drawing-Document - Event-Handler!
        '(add and un-register in doc.activatenotify() - doc.deactivate() functions, the Document-EventHandler-Class
        ' knows this CAD file type SW assembly only at runtime!)

        ActiveCadDoc = SwDocMainFuncs.SW_GetActiveDoc()

        ' With no active document, nothing is attached, resolved or refreshed.
        If Not IsNothing(ActiveCadDoc) Then
            ActiveCadFileFullPath = ActiveCadDoc.GetPathName()
            ActiveCadTitle = ActiveCadDoc.GetTitle()
            ' An existing handler is reused. A new one is attached only when GetEventHandler finds
            ' none.
            DocumentEventHandler = UserAddIn.GetEventHandler(ActiveCadDoc)
            If IsNothing(DocumentEventHandler) Then
                DocumentEventHandler = UserAddIn.AttachModelDocEventHandler(ActiveCadDoc)
            End If
        End If

        'v.0.6.182 R218:
        'Fix of adding an additional partial open SW assembly into the session GetCadDocumentStructure is called only for
        'the first added assembly (Partial assemblies are considered loadedlight only if the assembly is opened
        'as the sole assembly document! Opening a new document only, i.e. part or other assembly "suppresses" lightloading for
        'other active partially open assemblies! Hence, an active partially open assy needs to be re-resolved.
        'Otherwise the componentGetifpartical flag is not correctly set.

        If (Not IsNothing(DocumentEventHandler)) Then

            ' An empty path (the Print Preview case) means there is no file to resolve, so the PDM
            ' document is fetched by title instead.
            If (ActiveCadFileFullPath = "") Then 'Print Preview case v.2012
                DocumentEventHandler.PDMDocument = Jalranix.PDM.CAD.SolidWorksAddIn.SwGlobals.PDM.GetDocument(ActiveCadTitle)
            ElseIf (IsNothing(DocumentEventHandler.PDMDocument)) Then
                ' bWriteBackPropertiesFromPDM is always True here, so every resolving branch
                ' writes the vault's properties back into the model.
                DocumentEventHandler.PDMDocument = SwDocStructure.GetDocumentStructure(ActiveCadDoc, bIsAnyDocPDMUnknown, bWritePropertiesToPDM, bWriteBackPropertiesFromPDM)
            ElseIf (DocumentEventHandler.PDMDocument.SubDocuments.Count = 0) Then
                DocumentEventHandler.PDMDocument = SwDocStructure.GetDocumentStructure(ActiveCadDoc, bIsAnyDocPDMUnknown, bWritePropertiesToPDM, bWriteBackPropertiesFromPDM)
            ElseIf IsNothing(DocumentEventHandler.Browser) Then
                DocumentEventHandler.PDMDocument = SwDocStructure.GetDocumentStructure(ActiveCadDoc, bIsAnyDocPDMUnknown, bWritePropertiesToPDM, bWriteBackPropertiesFromPDM)
            Else
                'addinpanel is open already, Structure does not have to be resolved by addinpanel.show/refresh function
            End If

            ' Runs after the structure step, so the refresh and the enable pass follow the
            ' PDMDocument just assigned. bIsAnyDocPDMUnknown can only have changed on the three
            ' resolving branches; otherwise False is passed.
            Call DocumentEventHandler.RefreshBrowser(False, False)
            DocumentEventHandler.Callbacks.RefreshGUI_EnabledStatus(True, False, bIsAnyDocPDMUnknown)

        End If

        MyLogger.End("lRet=" & lRet)
        Return lRet

Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function
End Class
