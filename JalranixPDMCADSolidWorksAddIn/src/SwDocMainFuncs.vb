' Thin helpers around the SolidWorks API that open, find, activate, insert into, reload, save,
' publish and close documents, returning raw ModelDoc2 objects wrapped by WrapModelDoc into part,
' assembly or drawing wrappers. Every routine logs a Start/End pair through the shared module
' logger and sends errors to CentralErrorHandler. Most then resume at the next statement, so
' failures are logged and execution carries on rather than throwing to the caller. When no path is
' given, SW_OpenDoc and SW_InsertDoc first ask the PDM connection to pick a file. SW_InsertDoc
' chains the others: it activates the target, opens the inserted file through SW_OpenDoc, adds it,
' then quits it with SW_QuitDoc only if it was not already open.
Option Explicit On

Imports System.IO
Imports Jalranix.Logging
Imports Jalranix.PDM.TypeLibrary
Imports SldWorks

Module SwDocMainFuncs
    ''' <summary>
    ''' Logger named after this module's type, found by reflection when the module loads; every
    ''' routine here shares it for its Start/End trace lines.
    ''' </summary>
    Private MyLogger As ICADLog = CADLogManager.GetLogger(Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ' Track DWF Publisher Error
    Private DWFMsgDisplayed As Boolean = False

    ' -- Open a Solidworks document
    Public Function SW_OpenDoc(ByRef FullFileName As String, Optional ByRef DocWasOpen As Boolean = False) As SwModelDocWrapper

        ' Declare variables
        Dim DocType As SwConst.swDocumentTypes_e
        ' FullFileName and DocWasOpen are ByRef, so the caller's variable receives the path picked
        ' in the PDM dialog. DocWasOpen is set True only when the document was already open; it is
        ' never reset to False, so callers should pass it in as False.
        Dim OpenedDoc As SwModelDocWrapper
        Dim LoadErrors As SwConst.swFileLoadError_e
        Dim LoadWarnings As SwConst.swFileLoadWarning_e
        ' Stays 0, meaning no special open options, unless a file was picked from the PDM dialog;
        ' the check-out test below may then change it.
        Dim OpenOptions As SwConst.swOpenDocOptions_e
        Dim IDoc As IDocument = Nothing

        ' On error the handler logs through CentralErrorHandler, and Resume Next continues after
        ' the failing statement. A failure part-way through still reaches the End log and returns
        ' whatever OpenedDoc holds by then.
        On Error GoTo ErrorHandler

        MyLogger.Start("FullFileName=""" & FullFileName & """" _
                       & vbTab & "DocWasOpen=" & DocWasOpen)

        'Check whether the file is already selected or the SoildWorks OpenFile command is used
        If (FullFileName = "") Then
            ' An empty name means the user must pick a file; only part, assembly and drawing
            ' extensions are offered.
            Dim FileExts As String() = {".sldprt", ".sldasm", ".slddrw"}
            'Using PDM Select File Dialog to get a file to check out and open
            IDoc = SwGlobals.PDM.Connection.SelectDocument(SwGlobals.SWADDIN_GUI_CMD_NAME_OPENFILE, FileExts)
            ' If the dialog returns no document, FullFileName stays empty and the function returns
            ' Nothing.
            If Not IsNothing(IDoc) Then
                FullFileName = IDoc.FullName
            End If
        End If

        If (FullFileName <> "") Then
            'Check whether the file is already open in Solidworks
            OpenedDoc = SW_GetOpenDocumentByName(FullFileName)
            If IsNothing(OpenedDoc) Then
                ' -- If not, then open it
                DocType = GetDocTypeByFileName(FullFileName)

                '-- Set the proper open options
                If Not IsNothing(IDoc) Then
                    ' Example: a picked file checked out by the current user opens with options 0,
                    ' making it editable; one not checked out by them opens read-only. A path
                    ' passed in by the caller skips this test and keeps 0.
                    If SwGlobals.PDM.IsCheckedOutByMe(IDoc) Then
                        OpenOptions = 0
                    Else
                        OpenOptions = SwConst.swOpenDocOptions_e.swOpenDocOptions_ReadOnly
                    End If
                End If
                ' Load errors and warnings are collected only in local variables; the caller sees
                ' just the wrapper, or Nothing.
                OpenedDoc = SW_OpenDoc6(FullFileName, DocType, OpenOptions, "", LoadErrors, LoadWarnings)
            Else
                DocWasOpen = True
            End If
        Else
            OpenedDoc = Nothing
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """" _
                     & vbTab & "DocWasOpen=" & DocWasOpen)
        Return OpenedDoc

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Open a Solidworks document
    Public Function SW_OpenDoc6(ByVal FullFileName As String, ByVal Type As Integer,
                                ByVal Options As Integer, ByVal Configuration As String,
                                ByRef Errors As Integer, ByRef Warnings As Integer) As SwModelDocWrapper

        ' Declare variables
        Dim SwModelDoc As ModelDoc2 = Nothing
        ' Returns Nothing for an empty name or when OpenDoc6 yields no document. The API's error
        ' and warning codes come back through the ByRef parameters.
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler

        MyLogger.Start("FullFileName=""" & FullFileName & """")

        If (FullFileName <> "") Then
            ' Type and Options are plain Integers passed straight to the API, so callers supply
            ' swDocumentTypes_e and swOpenDocOptions_e values.
            SwModelDoc = SwGlobals.SwApp.OpenDoc6(FullFileName, Type, Options, Configuration, Errors, Warnings)
            If Not IsNothing(SwModelDoc) Then
                SwModelDocWrapper = WrapModelDoc(SwModelDoc)
            End If
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """")
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Get an existing open SW doc by name
    Public Function SW_GetOpenDocumentByName(ByVal FullFileName As String) As SwModelDocWrapper

        ' Declare Variables
        Dim SwModelDoc As ModelDoc2 = Nothing
        ' Only looks up a document that is already loaded and never opens a file. Returns Nothing
        ' for an empty name or when no open document matches.
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("FullFileName=""" & FullFileName & """")

        If (FullFileName <> "") Then
            SwModelDoc = SwGlobals.SwApp.GetOpenDocumentByName(FullFileName)
            If Not IsNothing(SwModelDoc) Then
                SwModelDocWrapper = WrapModelDoc(SwModelDoc)
            End If
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """")
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Gets the first Solidworks open document
    Public Function SW_GetFirstDocument() As SwModelDocWrapper

        ' Declare Variables
        Dim SwModelDoc As ModelDoc2 = Nothing
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        ' Wraps the first document of the session's open-document list, or returns Nothing when no
        ' document is open.
        SwModelDoc = SwGlobals.SwApp.GetFirstDocument
        If Not IsNothing(SwModelDoc) Then
            SwModelDocWrapper = WrapModelDoc(SwModelDoc)
        End If

        MyLogger.End("")
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Gets the ModelDoc from a component
    Public Function SW_GetComponentsModelDoc(ByVal Component As SldWorks.Component2) As SwModelDocWrapper

        ' Declare Variables
        Dim ComponentName As String = "" ' Component2.Name2 (this is a readonly property of SolidWorks)

        ' ComponentName is read only for the End log line.
        Dim SwModelDoc As ModelDoc2 = Nothing
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(Component)=" & IsNothing(Component))

        If Not IsNothing(Component) Then
            ComponentName = Component.Name2
            ' GetModelDoc can return Nothing; the function then returns Nothing and logs
            ' IsNothing(ModelDoc)=True.
            SwModelDoc = Component.GetModelDoc
            If Not IsNothing(SwModelDoc) Then
                SwModelDocWrapper = WrapModelDoc(SwModelDoc)
            End If
        End If

        MyLogger.End("ComponentName=""" & ComponentName & """" _
                     & vbTab & "IsNothing(ModelDoc)=" & IsNothing(SwModelDoc))
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Determine if a component is to be excluded from the BOM or not
    Public Function SW_ExcludeFromBOM(ByVal Component As SldWorks.Component2) As Boolean

        ' Declare Variables
        SW_ExcludeFromBOM = Nothing
        ' The Nothing assigned to the Boolean result above makes it False, and False is what a
        ' Nothing component returns.
        Dim ComponentName As String = "" ' Component2.Name2 (this is a readonly property of SolidWorks)

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(Component)=" & IsNothing(Component))

        If Not IsNothing(Component) Then
            ComponentName = Component.Name2
            SW_ExcludeFromBOM = Component.ExcludeFromBOM
        End If

        MyLogger.End("ComponentName=""" & ComponentName & """" _
                     & vbTab & "ExcludeFromBOM=" & SW_ExcludeFromBOM)
        Return SW_ExcludeFromBOM

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Get a reference to the solidworks active document
    Public Function SW_GetActiveDoc() As SwModelDocWrapper

        Dim SwModelDoc As ModelDoc2 = Nothing
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' ActiveDoc is the document currently active in SolidWorks; when it is Nothing the
        ' function returns Nothing.
        SwModelDoc = SwGlobals.SwApp.ActiveDoc
        If Not IsNothing(SwModelDoc) Then
            SwModelDocWrapper = WrapModelDoc(SwModelDoc)
        End If

        MyLogger.End("")
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' -- Activate a solid works document
    Public Function SW_ActivateDoc(ByVal FullFileName As String, ByVal Silent As Boolean,
                                   ByRef Errors As Integer) As SwModelDocWrapper
        Dim SwModelDoc As ModelDoc2 = Nothing
        Dim SwModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("FullFileName=""" & FullFileName & """" _
                       & vbTab & "Silent=" & Silent)

        ' With no application object or an empty name nothing is activated, Errors keeps the
        ' caller's value, and Nothing is returned.
        If Not IsNothing(SwGlobals.SwApp) Then
            If FullFileName <> "" Then
                ' Silent is passed through to ActivateDoc2, and the activation status comes back
                ' in the ByRef Errors.
                SwModelDoc = SwGlobals.SwApp.ActivateDoc2(FullFileName, Silent, Errors)
                If Not IsNothing(SwModelDoc) Then
                    SwModelDocWrapper = WrapModelDoc(SwModelDoc)
                End If
            End If
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """" _
                     & vbTab & "Silent=" & Silent _
                     & vbTab & "Errors=" & Errors)
        Return SwModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Picks the wrapper class from ModelDoc.GetType and casts to the matching document interface.
    ''' Example: a drawing reports swDocDRAWING and becomes an SwDrawingDocWrapper. Any other type,
    ''' or a Nothing input, returns Nothing.
    ''' </summary>
    Public Function WrapModelDoc(ByVal ModelDoc As SldWorks.ModelDoc2) As SwModelDocWrapper
        ' Wrap a SwModelDocWrapper interop ModelDoc
        Dim DocType As SwConst.swDocumentTypes_e
        Dim ModelDocWrapper As SwModelDocWrapper = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not IsNothing(ModelDoc) Then
            DocType = ModelDoc.GetType
            Select Case DocType
                Case SwConst.swDocumentTypes_e.swDocPART
                    ModelDocWrapper = New SwPartDocWrapper(DirectCast(ModelDoc, SldWorks.PartDoc))
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                    ModelDocWrapper = New SwAssemblyDocWrapper(DirectCast(ModelDoc, SldWorks.AssemblyDoc))
                Case SwConst.swDocumentTypes_e.swDocDRAWING
                    ModelDocWrapper = New SwDrawingDocWrapper(DirectCast(ModelDoc, SldWorks.DrawingDoc))
            End Select
        End If

        MyLogger.End("")
        Return ModelDocWrapper

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' Insert a file into a document
    Public Function SW_InsertDoc(ByVal TargetDocument As SwModelDocWrapper, Optional ByRef InsertDocument As SwModelDocWrapper _
                                = Nothing, Optional ByVal InsertNewDoc As Boolean = False) As Boolean

        ' Declare variables
        Dim InsertDocFullName As String = ""

        ' Inserts into TargetDocument either the given InsertDocument or a file picked from the
        ' PDM dialog. Returns True only when the API step for that type pairing succeeds.
        Dim DocType As SwConst.swDocumentTypes_e
        Dim InsertDocType As SwConst.swDocumentTypes_e
        Dim InsertSuccess As Boolean
        Dim X, Y, Z As Double
        Dim NewComp As SldWorks.Component2
        Dim TargetDocFullName As String = ""

        Dim WasDocOpen As Boolean

        Dim FileExts As String()
        Dim IDoc As IDocument

        On Error GoTo ErrorHandler
        MyLogger.Start("InsertNewDoc=" & InsertNewDoc)

        ' A Nothing target skips all the work and returns False.
        If Not IsNothing(TargetDocument) Then
            DocType = TargetDocument.Get_Type()
            TargetDocFullName = TargetDocument.GetPathName()

            Select Case DocType
                ' This first Select only gathers the insert path and type and activates the
                ' target; the insertion itself happens in the second Select.
                Case SwConst.swDocumentTypes_e.swDocPART, _
                        SwConst.swDocumentTypes_e.swDocASSEMBLY, _
                        SwConst.swDocumentTypes_e.swDocDRAWING

                    ' If InsertNewDoc is false we add a component for which we need the 
                    ' full path name of the component
                    If InsertNewDoc Then
                    ElseIf IsNothing(InsertDocument) Then
                        'Check whether selecting file or part/assembly is already selected
                        If InsertDocFullName = "" Then
                            ' Only parts and assemblies are offered, because they are the only
                            ' types the second Select can insert.
                            FileExts = New String() {".sldprt", ".sldasm"}
                            'Using PDM Select File Dialog to get a file to add to this component
                            IDoc = SwGlobals.PDM.Connection.SelectDocument(SwGlobals.SWADDIN_GUI_CMD_NAME_PLACEFILE, FileExts)
                            If Not IsNothing(IDoc) Then
                                InsertDocFullName = IDoc.FullName
                            End If
                        End If
                    Else
                        ' A supplied wrapper provides the path, so no dialog is shown.
                        InsertDocFullName = InsertDocument.GetPathName
                    End If

                    ' Determine the file to add document type
                    If Not IsNothing(InsertDocument) Then
                        InsertDocType = InsertDocument.Get_Type()
                    Else
                        ' Without a wrapper the type comes from the file extension of the picked
                        ' path.
                        InsertDocType = GetDocTypeByFileName(InsertDocFullName)
                    End If
                    ' The target is activated silently before insertion. The literal 0 only fills
                    ' the ByRef error slot, so the activation result is discarded.
                    SW_ActivateDoc(TargetDocFullName, True, 0)

            End Select

            ' Valid pairings: a part target with a part insert uses InsertBasePart; an assembly
            ' target with a part or assembly adds a component; a drawing target with a part or
            ' assembly creates views. Any other pairing leaves InsertSuccess False.
            Select Case DocType
                Case SwConst.swDocumentTypes_e.swDocPART
                    Select Case InsertDocType
                        Case SwConst.swDocumentTypes_e.swDocPART
                            InsertSuccess = CType(TargetDocument, SwPartDocWrapper).InsertBasePart(InsertDocFullName)
                    End Select
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY, _
                     SwConst.swDocumentTypes_e.swDocDRAWING

                    Select Case InsertDocType
                        Case SwConst.swDocumentTypes_e.swDocPART, _
                             SwConst.swDocumentTypes_e.swDocASSEMBLY
                            ' -- The InsertDoc could already have existed (i.e. be openable already)
                            '    In this case, don't deal with it.  Only Close the doc if we Opened it.
                            If InsertDocFullName <> "" Then
                                ' SW_OpenDoc replaces the caller's ByRef InsertDocument and sets
                                ' WasDocOpen True if the file was already open.
                                InsertDocument = SW_OpenDoc(InsertDocFullName, WasDocOpen)
                            End If

                            If Not IsNothing(InsertDocument) Then

                                Select Case DocType
                                    Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                                        X = 0
                                        Y = 0
                                        Z = 0
                                        ' Example: placing a part into an assembly calls
                                        ' AddComponent2 with its path at the origin (0, 0, 0).
                                        ' Success means only that a component came back.
                                        NewComp = CType(CType(TargetDocument, SwAssemblyDocWrapper).AddComponent2(InsertDocFullName, X, Y, Z), SldWorks.Component2)
                                        InsertSuccess = (Not NewComp Is Nothing)
                                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                                        ' Creates the standard third-angle views of the inserted
                                        ' model on the drawing, using the model's path.
                                        InsertSuccess = CType(TargetDocument, SwDrawingDocWrapper).Create3rdAngleViews2(InsertDocFullName)
                                End Select

                                ' Only a document this call opened is quit, so files the user
                                ' already had open stay open.
                                If Not WasDocOpen Then
                                    SW_QuitDoc(InsertDocFullName, Nothing)
                                End If

                            End If

                    End Select
            End Select
        End If
CleanUp:
        MyLogger.End("InsertDocFullName=""" & InsertDocFullName _
                     & """" & vbTab & "TargetDocFullName=""" & TargetDocFullName _
                     & """" & vbTab & "InsertSuccess=" & InsertSuccess)
        Return InsertSuccess

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' this function returns SWs reload error.
    Public Function SW_ReloadOrReplaceDoc(ByVal ModelDoc As SwModelDocWrapper, ByVal LoadReadOnly As Boolean,
                           ByVal ReplaceFileName As String, ByVal DiscardChanges As Boolean) As SwConst.swComponentReloadError_e
        On Error GoTo ErrorHandler
        MyLogger.Start("ReplaceFileName=""" & ReplaceFileName & """" _
                       & vbTab & "LoadReadOnly=" & LoadReadOnly _
                       & vbTab & "DiscardChanges=" & DiscardChanges)

        ' Returns the reload error code from the wrapper's ReloadOrReplace. For a Nothing document
        ' the result stays the enum's zero value.
        If Not IsNothing(ModelDoc) Then
            SW_ReloadOrReplaceDoc = ModelDoc.ReloadOrReplace(LoadReadOnly,
                                                              ReplaceFileName, DiscardChanges)
        End If

        MyLogger.End("FileReloadErrors=" & SW_ReloadOrReplaceDoc.ToString())
        Return SW_ReloadOrReplaceDoc

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' set the state of a solid works document
    Public Function SW_SetReadOnlyState(ByVal ModelDoc As SwModelDocWrapper, _
                                        ByVal SetReadOnly As Boolean) As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("SetReadOnly=" & SetReadOnly)

        ' Returns the wrapper's success flag, or False when ModelDoc is Nothing.
        If Not IsNothing(ModelDoc) Then
            SW_SetReadOnlyState = ModelDoc.SetReadOnlyState(SetReadOnly)
        End If

        MyLogger.End("Success=" & SW_SetReadOnlyState)
        Return SW_SetReadOnlyState

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' Publish .dwf files
    Public Sub SW_PublishDWF(ByVal swModelDocWrapper As SwModelDocWrapper, ByVal PublishFullName As String)
        ' Declare Variables
        Dim DWFPublisher As SwDWFPublisherLib.DWFPublisherImp
        ' Holds the publisher's enable setting; only values above zero trigger publishing.
        Dim DWFPublishEnabled As Long
        Dim DocumentFullName As String
        Dim DocType As SwConst.swDocumentTypes_e
        Dim RevNumber As String

        ' Initialize
        DWFPublishEnabled = 0
        DocumentFullName = ""
        RevNumber = ""

        On Error GoTo ErrorHandler
        MyLogger.Start("PublishFullName=""" & PublishFullName & """")

        If Not IsNothing(SwGlobals.SwApp) Then
            ' RevNumber is only written to the End log line.
            RevNumber = Trim(SwGlobals.SwApp.RevisionNumber())

            If Not IsNothing(swModelDocWrapper) Then

                DocumentFullName = swModelDocWrapper.GetPathName()
                ' MkSuperDir is given PublishFullName before the type branch, so it runs even when
                ' nothing ends up published.
                MkSuperDir(PublishFullName)

                DocType = swModelDocWrapper.Get_Type()
                Select Case DocType
                    Case SwConst.swDocumentTypes_e.swDocPART, _
                            SwConst.swDocumentTypes_e.swDocASSEMBLY

                        ' Parts and assemblies go through the DWF publisher add-in object fetched
                        ' by its class id. Nothing here means that add-in is not available.
                        DWFPublisher = CType(SwGlobals.SwApp.GetAddInObject("{AD39471D-8825-435B-BFDD-C177A32E5F83}"), SwDWFPublisherLib.DWFPublisherImp)
                            If Not IsNothing(DWFPublisher) Then
                                DWFPublishEnabled = DWFPublisher.DWFPublishEnable
                                If DWFPublishEnabled > 0 Then
                                    ' The publisher is initialized with the source and target
                                    ' paths before DWFPublish is called.
                                    DWFPublisher.DWFinitializeAPI(DocumentFullName, PublishFullName)
                                    DWFPublisher.DWFPublish()
                                End If
                            Else
                                ' SW2013 SP02 causes some COM errors to SWX API since older dll file dll have been referenced
                                ' The error message shows once only
                                If DWFMsgDisplayed = False Then
                                    ' Setting the module-level flag first keeps the warning to one
                                    ' showing for as long as the module lives, however many
                                    ' documents are published.
                                    DWFMsgDisplayed = True
                                    ShowMsg(SWADDIN_DWF_NOTLOADED, MsgBoxStyle.OkOnly, Nothing)
                                End If
                            End If
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        ' Only drawings are able to print at the moment, assemblies and parts are not
                        PrintOutDWF(swModelDocWrapper, DocumentFullName, SwConst.swOpenDocOptions_e.swOpenDocOptions_ReadOnly, "", PublishFullName)
                    Case Else
                        ' NOP
                End Select
            End If
        End If

        MyLogger.End("DocumentFullName=""" & DocumentFullName _
                     & """" & vbTab & "PublishFullName=""" & PublishFullName _
                     & """" & vbTab & "DWFPublishEnabled=" & DWFPublishEnabled _
                     & vbTab & "RevisionNumber=" & RevNumber)
        Exit Sub

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Sub

    ' Print Out drawing for DWF file
    Public Function PrintOutDWF(ByVal DocToSaveAs As SwModelDocWrapper, ByVal DocToSaveAsName As String,
                                ByVal FileOpenOptions As SwConst.swOpenDocOptions_e, ByVal Config As String,
                                ByVal SaveAsFullFileName As String) As Boolean
        Dim DocPrint As New SwDocumentPrint()
        Dim PrintOutSuccess As Boolean
        Dim PrintFullName As String
        ' Built at declaration, before On Error is set, so a failure here goes to the caller
        ' rather than to the handler.
        Dim AssemblyFile As IO.FileInfo = New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim ALocation As String = ""

        PrintFullName = ""

        On Error GoTo ErrorHandler
        MyLogger.Start("DocToSaveAsName=""" & DocToSaveAsName _
                       & """" & vbTab & "SaveAsFullFileName=""" & SaveAsFullFileName & """")

        ' Use the document's path name when no name is given
        If DocToSaveAsName = "" Then
            ' With an empty name and no document, the name stays empty and is passed on empty.
            If Not DocToSaveAs Is Nothing Then
                DocToSaveAsName = DocToSaveAs.GetPathName()
            End If
        End If

        ALocation = AssemblyFile.DirectoryName
        If ALocation <> "" Then
            If Directory.Exists(ALocation) Then
                ' The print settings file is looked for in the folder of the running add-in
                ' assembly. If it is absent no printing happens and the result is False.
                PrintFullName = FormatFilePath(ALocation, True) & "PrintDWF.ini"
                If File.Exists(PrintFullName) Then
                    ' -- Get the dwg information from a .ini file
                    PrintOutSuccess = DocPrint.PrintDocByIniDefs(DocToSaveAs, DocToSaveAsName, PrintFullName, SaveAsFullFileName)
                End If
            End If
        End If

CleanUp: On Error Resume Next
        MyLogger.End("DocToSaveAsName=""" & DocToSaveAsName _
                     & """" & vbTab & "PrintOutIniName=""" & PrintFullName _
                     & """" & vbTab & "PrintOutSuccess=" & PrintOutSuccess)
        ' The Boolean result is taken from PrintOutSuccess, which stays False on every path that
        ' skips printing.
        PrintOutDWF = PrintOutSuccess
        Exit Function

ErrorHandler: CentralErrorHandler(True)
        ' An error jumps back to CleanUp, which switches to Resume Next so the logging and return
        ' cannot raise again. The result stays False unless printing had already succeeded.
        GoTo CleanUp
        Resume Next
    End Function

    ' Save a solidworks document
    Public Function SW_SaveDoc(ByRef swDoc As SwModelDocWrapper, Optional ByRef FileSaveOptions _
                        As SwConst.swSaveAsOptions_e = SwConst.swSaveAsOptions_e.swSaveAsOptions_Silent Or _
                        SwConst.swSaveAsOptions_e.swSaveAsOptions_SaveReferenced, _
                        Optional ByRef FileSaveError As SwConst.swFileSaveError_e = CType(0, SwConst.swFileSaveError_e), _
                        Optional ByRef FileSaveWarning As SwConst.swFileSaveWarning_e = CType(0, SwConst.swFileSaveWarning_e)) As Boolean

        ' Declare Variables
        Dim FullFileName As String
        ' The default options save silently along with referenced documents. The error and warning
        ' codes return through the ByRef parameters and are logged both as numbers and as enum
        ' names.
        Dim DocType As SwConst.swDocumentTypes_e

        ' Initialize variable
        FullFileName = ""

        On Error GoTo ErrorHandler
        MyLogger.Start("FileSaveOptions=" & FileSaveOptions)

        If Not IsNothing(SwGlobals.SwApp) Then
            If Not IsNothing(swDoc) Then
                FullFileName = swDoc.GetPathName()
                DocType = swDoc.Get_Type()

                Select Case DocType
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        ' A hidden drawing is made visible before saving and is left visible
                        ' afterwards.
                        If Not swDoc.Visible Then
                            swDoc.Visible = True
                        End If
                End Select

                ' The Boolean result comes straight from Save3; the codes it fills are only logged
                ' here.
                SW_SaveDoc = swDoc.Save3(FileSaveOptions, FileSaveError, FileSaveWarning)
                If FileSaveWarning <> 0 Then
                End If
                If FileSaveError <> 0 Then
                End If
            End If
        Else
            ' With no SolidWorks application the caller's swDoc reference is cleared and False is
            ' returned.
            swDoc = Nothing
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """" _
                     & vbTab & "SaveSuccess=" & SW_SaveDoc _
                     & vbTab & "FileSaveError=" & FileSaveError _
                     & "(=" & FileSaveError.ToString() & ")" _
                     & vbTab & "FileSaveWarning=" & FileSaveWarning _
                     & "(=" & FileSaveWarning.ToString() & ")")
        Return SW_SaveDoc

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Function

    ' Close a solidworks document
    Public Sub SW_CloseDoc(ByRef DocName As String, Optional ByRef swDoc As SwModelDocWrapper = Nothing)
        On Error GoTo ErrorHandler
        MyLogger.Start("DocName=""" & DocName & """")

        ' An explicit DocName wins, otherwise the path is used, otherwise the title, as for a
        ' never-saved document with an empty path. DocName is ByRef, so the caller sees the
        ' resolved name.
        If Not IsNothing(swDoc) Then
            If DocName = "" Then
                DocName = swDoc.GetPathName()
                If DocName = "" Then
                    DocName = swDoc.GetTitle()
                End If
            End If
            ' The caller's ByRef wrapper is cleared before the close, so it is not used on a
            ' closed document.
            swDoc = Nothing
        End If

        If DocName <> "" Then
            ' Nothing is closed when DocName is empty and no wrapper was given.
            SwGlobals.SwApp.CloseDoc(DocName)
        End If

        MyLogger.End("DocName=""" & DocName & """")
        Exit Sub

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Sub

    ' closes a document (VBA approach)
    Public Sub SW_QuitDoc(ByRef DocName As String, Optional ByRef swDoc As SwModelDocWrapper = Nothing)
        On Error GoTo ErrorHandler
        MyLogger.Start("DocName=""" & DocName & """")

        ' Resolves the name the same way as SW_CloseDoc and also clears the caller's wrapper.
        If Not IsNothing(swDoc) Then
            If DocName = "" Then
                DocName = swDoc.GetPathName()
                If DocName = "" Then
                    DocName = swDoc.GetTitle()
                End If
            End If
            swDoc = Nothing
        End If

        If DocName <> "" Then
            ' Differs from SW_CloseDoc only in calling QuitDoc instead of CloseDoc; SW_InsertDoc
            ' uses this one for documents it opened itself.
            SwGlobals.SwApp.QuitDoc(DocName)
        End If

        MyLogger.End("DocName=""" & DocName & """")
        Exit Sub

ErrorHandler: CentralErrorHandler(True)
        Resume Next
    End Sub

End Module
