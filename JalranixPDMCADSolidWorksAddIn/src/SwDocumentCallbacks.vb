''' <summary>
''' Links one open CAD model with its matching vault document and carries out the vault menu
''' commands and vault events for that pair. Init stores both objects and takes the type, path and
''' title from the model, or else from the vault document. Each command calls the vault, then
''' adjusts the model's read-only state or closes, reopens or reloads it, and recomputes the enabled
''' flags that the overriding menu properties return. The vault document's write, submit, close and
''' preview events check the model's dirty and read-only state to decide whether the vault may go
''' on; after Terminate they let the vault go on without checking. Linked tree nodes are kept in a
''' 1-based collection that Terminate empties.
''' </summary>
Friend Class SwDocumentCallbacks : Inherits SwCallbacks
    ''' <summary>
    ''' One logger is shared by all instances and is keyed to the declaring type, so every Start/End
    ''' pair below logs under the same category.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    ''' <summary>
    ''' These three flags are Shared, so setting the place-file, history or working-folder flag
    ''' through any instance changes what every instance's property returns.
    ''' </summary>
    Private Shared MenuItemPlaceFileEnabled As Boolean = False
    Private Shared MenuItemShowHistoryEnabled As Boolean = False
    Private Shared MenuItemGotoWorkingFolderEnabled As Boolean = False
    ''' <summary>
    ''' Per-instance flags that back the overriding menu properties; RefreshGUI_EnabledStatus and
    ''' the command handlers rewrite them after each vault action.
    ''' </summary>
    Private MenuItemCheckInEnabled As Boolean = False
    Private MenuItemCheckOutEnabled As Boolean = False
    Private MenuItemUndoCheckOutEnabled As Boolean = False
    Private MenuItemAddFilesEnabled As Boolean = False
    Private MenuItemRefreshBrowserEnabled As Boolean = False
    Private MenuItemGetLatestVersionEnabled As Boolean = False
    ''' <summary>
    ''' Can be Nothing when only the vault document is known. Check-out, undo check-out and
    ''' get-latest reassign it when they reopen a drawing, DocumentClose reassigns it with the
    ''' open-document lookup, and RefreshGUI_EnabledStatus clears it when the last document is
    ''' destroyed.
    ''' </summary>
    Private SwDocument As SwModelDocWrapper
    ''' <summary>
    ''' Declared WithEvents, so assigning a new object in Init or through PDMDocument moves the
    ''' Handles routines below onto that object, and events from the previous object no longer reach
    ''' this instance.
    ''' </summary>
    Private WithEvents PsDocument As Jalranix.PDM.TypeLibrary.IDocument
    Private SwDocumentEventHandler As SwDocumentEventHandler
    ''' <summary>
    ''' Created by the first AddTreeNode call and set back to Nothing by ClearTreeNodes, so every
    ''' reader must allow for Nothing.
    ''' </summary>
    Private MyTreeNodes As Collection
    ''' <summary>
    ''' Set only in Init, then used as the path for closing, reopening, reloading and for the file's
    ''' read-only attribute; it stays "" when Init gets neither a model nor a vault document.
    ''' </summary>
    Private FullName As String = ""
    Private Title As String = ""
    ''' <summary>
    ''' Init sets it; check-out, undo check-out and get-latest set it again before choosing between
    ''' the drawing path and the part/assembly path.
    ''' </summary>
    Private SwDocumentType As SwConst.swDocumentTypes_e = SwConst.swDocumentTypes_e.swDocNONE
    ''' <summary>
    ''' Nothing in the class resets it to False; Init only logs it.
    ''' </summary>
    Private MyIsTerminated As Boolean = False ' Gets set to True in Terminate(). Checked in Callback functions.


    ''' <summary>
    ''' The CAD model, when given, wins over the vault document for type, path and title. If both
    ''' are Nothing, the type stays swDocNONE and the names stay "".
    ''' </summary>
    Public Overloads Function Init(ByVal AddIn As PsSwAddIn, ByVal Model As SwModelDocWrapper, ByVal EventHandler As SwDocumentEventHandler, ByVal PDMDocument As Jalranix.PDM.TypeLibrary.IDocument) As Boolean
        ' Any error jumps to the central handler, and Resume Next then continues with the
        ' statement after the one that failed, so Init still returns True after an error.
        On Error GoTo ErrorHandler

        MyLogger.Start("MyIsTerminated=" & MyIsTerminated)

        ' The base class is initialised before this class's own fields are filled.
        MyBase.Init(AddIn)

        SwDocument = Model

        PsDocument = PDMDocument


        Me.SwDocumentEventHandler = EventHandler

        If Not IsNothing(SwDocument) Then
            SwDocumentType = SwDocument.Get_Type
            FullName = SwDocument.GetPathName
            Title = SwDocument.GetTitle
        ElseIf Not IsNothing(PsDocument) Then
            ' Mid from position 2 drops the first character of the file type, e.g. ".xyz" becomes
            ' "xyz", before the extension is mapped to a document type.
            SwDocumentType = SwFileFuncs.GetDocTypeByExtension(Mid(PsDocument.FileType, 2))
            FullName = PsDocument.FullName
            Title = PsDocument.FileName
        End If

        MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        ' Return comes before the label, so the error handler runs only when an error is raised.
        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' The flag is set before the tree nodes are cleared, so the event handlers already answer
    ''' Continue at once even if clearing fails. Errors go to the central handler, and Finally logs
    ''' the end in every case.
    ''' </summary>
    Public Sub Terminate()
        Try
            MyLogger.Start("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

            MyIsTerminated = True
            Me.ClearTreeNodes()

        Catch
            CommonHelperFuncs.CentralErrorHandler(True)
        Finally
            MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        End Try
    End Sub


    Public ReadOnly Property DocumentType() As SwConst.swDocumentTypes_e
        Get
            Return SwDocumentType
        End Get
    End Property


    Public ReadOnly Property IsDocumentDirty() As Boolean
        Get
            ' Without a model the Get returns the Boolean default, so a document that has no model
            ' never counts as dirty.
            If Not IsNothing(SwDocument) Then
                Return SwDocument.GetSaveFlag
            End If
        End Get
    End Property


    ''' <summary>
    ''' Setting this property also moves the WithEvents handlers onto the new vault document.
    ''' </summary>
    Public Property PDMDocument() As Jalranix.PDM.TypeLibrary.IDocument
        Get
            Return PsDocument
        End Get
        Set(ByVal value As Jalranix.PDM.TypeLibrary.IDocument)
            PsDocument = value
        End Set
    End Property


    ''' <summary>
    ''' Default property with a 1-based index, matching Collection. Only 1 to Count returns a node:
    ''' with two nodes, an index of 0, 3 or -1 returns Nothing, as does any index before the first
    ''' AddTreeNode.
    ''' </summary>
    Default Public ReadOnly Property TreeNode(ByVal Index As Integer) As TreeNode_Document
        Get
            TreeNode = Nothing
            If MyTreeNodes IsNot Nothing Then
                Select Case Index
                    Case 1 To MyTreeNodes.Count
                        TreeNode = DirectCast(MyTreeNodes.Item(Index), TreeNode_Document)
                End Select
            End If
        End Get

    End Property


    ''' <summary>
    ''' The collection is created on first use. No key is given, so the same node can be added twice
    ''' and is then returned at two indexes.
    ''' </summary>
    Public Sub AddTreeNode(ByVal TreeNodeToLink As TreeNode_Document)
        If IsNothing(MyTreeNodes) Then
            MyTreeNodes = New Collection
        End If
        MyTreeNodes.Add(TreeNodeToLink)
    End Sub


    ''' <summary>
    ''' Removal runs from the last index down, so the indexes still to be removed stay valid. For
    ''' three nodes it removes 3, 2 and then 1. The field is then set to Nothing, so the next
    ''' AddTreeNode starts a new collection.
    ''' </summary>
    Public Sub ClearTreeNodes()
        If Not IsNothing(MyTreeNodes) Then
            For MyIndex As Integer = MyTreeNodes.Count To 1 Step -1
                MyTreeNodes.Remove(MyIndex)
            Next
            MyTreeNodes = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Like the other menu properties below, this override stores the value in this class's own
    ''' backing field instead of the base class.
    ''' </summary>
    Public Overrides Property MenuItemCheckIn_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemCheckInEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemCheckInEnabled = value
        End Set
    End Property


    Public Overrides Property MenuItemCheckOut_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemCheckOutEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemCheckOutEnabled = value
        End Set
    End Property


    Public Overrides Property MenuItemUndoCheckOut_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemUndoCheckOutEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemUndoCheckOutEnabled = value
        End Set
    End Property


    Public Overloads Overrides Property MenuItemAddFiles_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemAddFilesEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemAddFilesEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' Backed by a Shared field, so the value is common to every instance of this class.
    ''' </summary>
    Public Overloads Overrides Property MenuItemPlaceFile_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemPlaceFileEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemPlaceFileEnabled = value
        End Set
    End Property


    Public Overloads Overrides Property MenuItemGetLatestVersion_Enabled() As Boolean
        'Always return the Boolean
        Get
            Return MenuItemGetLatestVersionEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemGetLatestVersionEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' Backed by a Shared field, so one document's setting applies to all of them.
    ''' </summary>
    Public Overrides Property MenuItemShowHistory_Enabled() As Boolean
        'Always return the Boolean
        Get
            Return MenuItemShowHistoryEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemShowHistoryEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' Backed by a Shared field, so one document's setting applies to all of them.
    ''' </summary>
    Public Overrides Property MenuItemGotoWorkingFolder_Enabled() As Boolean
        Get
            Return MenuItemGotoWorkingFolderEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemGotoWorkingFolderEnabled = value
        End Set
    End Property


    Public Overrides Property MenuItemRefreshBrowser_Enabled() As Boolean
        'Always return the property specific Boolean
        Get
            Return MenuItemRefreshBrowserEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemRefreshBrowserEnabled = value
        End Set
    End Property


    ''' <summary>
    ''' The connection result is stored in PDM_Connected before the browser is rebuilt with its
    ''' structure. The flags are then recomputed with no active-document change, so the model and
    ''' the active handler stay as they are. Returns True when the connection is up.
    ''' </summary>
    Public Overrides Function DoOnMenuItemConnect() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("PDM_Connected=" & PDM_Connected)

        'Perform the actions for the menuitem command
        PDM_Connected = PDM.Connection.Connect(False)

        RefreshBrowser(True, True)

        RefreshGUI_EnabledStatus(False, False, False)

        MyLogger.End("PDM_Connected=" & PDM_Connected)

        Return PDM_Connected
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Disconnect's result is negated into PDM_Connected, so a successful disconnect leaves it
    ''' False. The return value is its negation, so True means disconnected.
    ''' </summary>
    Public Overrides Function DoOnMenuItemDisConnect() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("PDM_Connected=" & PDM_Connected)

        'Perform the actions for the menuitem command
        PDM_Connected = Not PDM.Connection.Disconnect

        RefreshBrowser(True, True)

        RefreshGUI_EnabledStatus(False, False, False)

        MyLogger.End("PDM_Connected=" & PDM_Connected)

        Return Not PDM_Connected
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Order matters: the model (for an assembly also the file) is made writable, assemblies are
    ''' fully resolved, and the document is saved with its references. Only after that is anything
    ''' imported, so the vault receives the current content. Nothing is added unless the save
    ''' succeeded.
    ''' </summary>
    Public Function DoOnMenuItemAddFiles() As Boolean
        Dim MyAddFilesReturn As Boolean
        Dim MySwType As SwConst.swDocumentTypes_e
        Dim MyIsUnKnownDoc As Boolean
        Dim MyIsCheckedOutByMe As Boolean
        Dim MyIsInWorkingFolder As Boolean
        Dim MyResolveReturn As SwConst.swComponentResolveStatus_e
        Dim MySaveSuccess As Boolean
        ' The document is always treated as the root of its structure when unknown documents are
        ' imported.
        Const IsRoot As Boolean = True
        Dim MySetWritableAttributeSuccess As Boolean
        Dim MySetReadOnlyStateSuccess As Boolean
        Dim MySetReadOnlyAttributeSuccess As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        ' Without a vault document the whole procedure is skipped: it returns False and no menu
        ' flag is changed.
        If Not IsNothing(PsDocument) Then
            Dim sExt As String

            ' Uses the model's type when a model is open; otherwise the type comes from the vault
            ' file's extension, with its first character dropped.
            If IsNothing(SwDocument) Then

                sExt = Mid(PsDocument.FileType, 2)
                MySwType = SwFileFuncs.GetDocTypeByExtension(sExt)
            Else
                MySwType = SwDocument.Get_Type
            End If

            'Made writable for save 
            Select Case MySwType
                ' Only assemblies get the file's read-only attribute cleared, through the vault
                ' document's path, and their lightweight components resolved when a model is open,
                ' so that the save with references below covers fully loaded components.
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                    'Remove the read-only attribute.
                    MySetWritableAttributeSuccess = CommonHelperFuncs.SetReadOnlyAttribute(PsDocument.FullName, False)
                    If Not IsNothing(SwDocument) Then
                        'For Assemblies do resolve all lightweight components 
                        MyResolveReturn = DirectCast(SwDocument, SwAssemblyDocWrapper).ResolveAllLightWeightComponents(False)
                    End If
            End Select

            'Set the writable state in the app 
            If Not IsNothing(SwDocument) Then
                ' The model's read-only state in the application must be turned off before the
                ' silent save. That save also writes the referenced documents, and it is the only
                ' place MySaveSuccess can become True.
                MySetReadOnlyStateSuccess = SwDocMainFuncs.SW_SetReadOnlyState(SwDocument, False)

                'Save the document

                MySaveSuccess = SwDocMainFuncs.SW_SaveDoc(SwDocument, SwConst.swSaveAsOptions_e.swSaveAsOptions_Silent Or SwConst.swSaveAsOptions_e.swSaveAsOptions_SaveReferenced, 0, 0)
            End If


            If MySaveSuccess Then
                'Add SW-Document to PDM 
                If IsNothing(SwDocument) Then
                    MyIsUnKnownDoc = Not (PDM.IsKnown(PsDocument))
                    If MyIsUnKnownDoc Then
                        'local file, add it 
                        PDM.AddDocument(PsDocument, True)
                    End If
                Else
                    ' The import result becomes the return value and also decides whether Add
                    ' Files stays enabled.
                    MyAddFilesReturn = SwDocStructure.ImportUnknownDocsAndTransferStructure(SwDocument, IsRoot)
                End If
                ' Asked again after the import, because the import may have made the document
                ' known to the vault.
                MyIsUnKnownDoc = Not (PDM.IsKnown(PsDocument))

                ' An unknown document only needs the working-folder check. For a known one, if
                ' someone other than this user has it checked out, the model and the file are set
                ' back to read-only.
                If MyIsUnKnownDoc Then
                    MyIsInWorkingFolder = PDM.IsInWorkingFolder(PsDocument)
                Else
                    MyIsCheckedOutByMe = PDM.IsCheckedOutByMe(PsDocument)
                    If Not MyIsCheckedOutByMe Then
                        'Set original back to ReadOnly 
                        If Not IsNothing(SwDocument) Then
                            MySetReadOnlyStateSuccess = SwDocMainFuncs.SW_SetReadOnlyState(SwDocument, True)
                        End If
                        MySetReadOnlyAttributeSuccess = CommonHelperFuncs.SetReadOnlyAttribute(SwDocument.GetPathName, True)
                    End If
                End If
            End If

            ' Example: import succeeded, document now known, not checked out by me, which gives
            ' Add Files False, Check In False, Undo Check Out False and Check Out True. If the
            ' import returned False, Add Files stays True so the command can be repeated.
            MenuItemAddFiles_Enabled = (Not MyAddFilesReturn) Or (MyIsUnKnownDoc And MyIsInWorkingFolder)
            MenuItemCheckIn_Enabled = (((Not MyIsUnKnownDoc) And (MyIsCheckedOutByMe)))
            MenuItemUndoCheckOut_Enabled = (((Not MyIsUnKnownDoc) And (MyIsCheckedOutByMe)))
            MenuItemCheckOut_Enabled = Not (MyIsUnKnownDoc Or MyIsCheckedOutByMe)
        End If

        'Output information
        MyLogger.End("AddFilesSuccess=" & MyAddFilesReturn _
            & vbTab & "DocType=" & MySwType.ToString _
            & vbTab & "SetWritableAttributeSuccess=" & MySetWritableAttributeSuccess _
            & vbTab & "ResolveAllLightWeightComponents=" & MyResolveReturn.ToString _
            & vbTab & "SaveSuccess=" & MySaveSuccess _
            & vbTab & "IsUnKnownDoc=" & MyIsUnKnownDoc _
            & vbTab & "IsCheckedOutByMe=" & MyIsCheckedOutByMe _
            & vbTab & "IsInWorkingFolder=" & MyIsInWorkingFolder _
            & vbTab & "SetReadOnlyStateSuccess=" & MySetReadOnlyStateSuccess _
            & vbTab & "SetReadOnlyAttributeSuccess=" & MySetReadOnlyAttributeSuccess)

        ' False when there is no vault document, when the save failed, or when the import reported
        ' failure.
        Return MyAddFilesReturn
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Works only on documents the vault knows. With a model open, its custom properties are first
    ''' exported to the vault document and the structure is collected, so the check-in carries the
    ''' current data. Returns True when the document is no longer checked out by me afterwards. It
    ''' also returns True when there is no vault document or the document is unknown, because the
    ''' flag keeps its default.
    ''' </summary>
    Public Function DoOnMenuItemCheckIn() As Boolean
        Dim MyIsCheckedOutByMe As Boolean
        Dim MyIsUnknownDoc As Boolean
        Dim MySetReadOnlyStateSuccess As Boolean
        Const IsRoot As Boolean = True

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(PsDocument) Then
            MyIsUnknownDoc = (Not PDM.IsKnown(PsDocument))
            If Not MyIsUnknownDoc Then
                If Not IsNothing(SwDocument) Then
                    'Write custom properties to the pdm window
                    SW_ExportDocInfosToPDM(PsDocument, SwDocument)

                    'Get the structure of the document return every sub document that is not Readonly 
                    SwDocStructure.GetDocumentStructure(SwDocument, False, IsRoot, False)
                End If

                'Checkin 

                PsDocument.CheckIn()

                'Is Doc checked out by me ?
                MyIsCheckedOutByMe = PDM.IsCheckedOutByMe(PsDocument)

                ' Runs after the check-in and the fresh status query, so the structure's read-only
                ' state follows the vault's result.
                MySetReadOnlyStateSuccess = SwDocStructure.SetReadOnlyStateInStructure(SwDocument, True, True, True, False, False)

                ' The flags follow the state read after the check-in: if the document is still
                ' checked out by me, Check In and Undo Check Out stay enabled and Check Out stays
                ' disabled.
                MenuItemCheckIn_Enabled = MyIsCheckedOutByMe
                MenuItemUndoCheckOut_Enabled = MyIsCheckedOutByMe
                Me.MenuItemCheckOut_Enabled = Not MyIsCheckedOutByMe

                Refresh_ActiveDoc_GUI_EnabledStatus(False, False, False)
            End If
        End If

        'Output information
        MyLogger.End("IsCheckedOutByMe=" & MyIsCheckedOutByMe _
            & vbTab & "IsUnKnownDoc=" & MyIsUnknownDoc _
            & vbTab & "SetReadOnlyStateSuccess=" & MySetReadOnlyStateSuccess)

        'If Checked Out by me return False else return True (as in OK Checked In)
        Return Not MyIsCheckedOutByMe
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' The type is read again before acting. A drawing is closed before the vault replaces its file
    ''' and reopened from FullName afterwards. A part or assembly has its structure state set and is
    ''' reloaded or replaced in place. Returns whether the document is now checked out by me.
    ''' </summary>
    Public Function DoOnMenuItemCheckOut() As Boolean
        Dim MyIsCheckedOutByMe As Boolean
        Dim MyIsUnknownDoc As Boolean
        Dim MyReloadReturn As SwConst.swComponentReloadError_e
        Dim MySetReadOnlyStateInStructuresuccess As Boolean
        ' A variable, not a constant, but nothing changes it, so the last structure call always
        ' receives True here.
        Dim ReadWriteWhenCheckedOut As Boolean = True
        ' Passed to the reload call for parts and assemblies.
        Const ReloadReplaced As Boolean = True

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(PsDocument) Then
            MyIsUnknownDoc = Not (PDM.IsKnown(PsDocument))
            If Not MyIsUnknownDoc Then
                If IsNothing(SwDocument) Then

                    SwDocumentType = SwFileFuncs.GetDocTypeByExtension(Mid(PsDocument.FileType, 2))
                Else
                    SwDocumentType = SwDocument.Get_Type
                End If

                Select Case SwDocumentType
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        'Close a potentially open Drawing or repalce it will fail
                        SwDocMainFuncs.SW_CloseDoc(FullName, SwDocument)
                End Select

                'Check out
                PsDocument.CheckOut()

                'Is the document checked out by me 
                MyIsCheckedOutByMe = PDM.IsCheckedOutByMe(PsDocument)

                Select Case SwDocumentType
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        'Open from working folder for both checkout and undo checkout
                        SwDocument = SwDocMainFuncs.SW_OpenDoc(FullName, False)

                    Case SwConst.swDocumentTypes_e.swDocPART, _
                         SwConst.swDocumentTypes_e.swDocASSEMBLY
                        'Set read only state for parts/assemblies
                        MySetReadOnlyStateInStructuresuccess = SwDocStructure.SetReadOnlyStateInStructure(SwDocument, False, True, True, False, False)

                        If Not IsNothing(SwDocument) Then
                            ' Reloading needs an open model; a part or assembly known only from
                            ' the vault skips it.
                            MyReloadReturn = SwDocMainFuncs.SW_ReloadOrReplaceDoc(SwDocument, False, FullName, ReloadReplaced)
                        End If
                End Select

                ' Runs for every document type after the type-specific step, with the checked-out
                ' read/write option set.
                MySetReadOnlyStateInStructuresuccess = SwDocStructure.SetReadOnlyStateInStructure(SwDocument, False, True, False, ReadWriteWhenCheckedOut, False)

                ' The flags mirror the state read after the check-out, so a refused check-out
                ' leaves Check Out enabled.
                MenuItemCheckIn_Enabled = MyIsCheckedOutByMe
                MenuItemUndoCheckOut_Enabled = MyIsCheckedOutByMe
                Me.MenuItemCheckOut_Enabled = Not MyIsCheckedOutByMe

                Refresh_ActiveDoc_GUI_EnabledStatus(False, False, False)
            End If
        End If

        'Output information
        MyLogger.End("IsCheckedOutByMe=" & MyIsCheckedOutByMe _
            & vbTab & "IsUnKnownDoc=" & MyIsUnknownDoc _
            & vbTab & "SwDocumentType=" & CInt(SwDocumentType) _
            & vbTab & "ReloadReturn=" & CInt(MyReloadReturn))
        Return MyIsCheckedOutByMe
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Follows the same close, vault call, reopen or reload order as check-out. It returns True
    ''' when the document is no longer checked out by me, which is also the result when there is no
    ''' vault document or it is unknown.
    ''' </summary>
    Public Function DoOnMenuItemUndoCheckOut() As Boolean
        Dim MyIsCheckedOutByMe As Boolean
        Dim MyIsUnknownDoc As Boolean
        Dim MyReloadReturn As SwConst.swComponentReloadError_e
        Dim SetReadOnlyStateInStructureSuccess As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(PsDocument) Then
            MyIsUnknownDoc = (Not PDM.IsKnown(PsDocument))
            If Not MyIsUnknownDoc Then
                If IsNothing(SwDocument) Then

                    SwDocumentType = SwFileFuncs.GetDocTypeByExtension(Mid(PsDocument.FileType, 2))
                Else
                    SwDocumentType = SwDocument.Get_Type
                End If


                Select Case SwDocumentType
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        'Close a potentially open Drawing or repalce it will fail
                        SwDocMainFuncs.SW_CloseDoc(FullName, SwDocument)
                End Select

                'UndoCheckOut
                PsDocument.UndoCheckOut()

                'Is the document checked out by me 
                MyIsCheckedOutByMe = PDM.IsCheckedOutByMe(PsDocument)

                Select Case SwDocumentType
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        'Open from working folder for both checkout and undo checkout
                        SwDocument = SwDocMainFuncs.SW_OpenDoc(FullName, False)
                    Case SwConst.swDocumentTypes_e.swDocPART, SwConst.swDocumentTypes_e.swDocASSEMBLY
                        'If the document is not a sw part or assembly, ignore it 

                        If Not IsNothing(SwDocument) Then
                            ' Only runs with an open model, and is followed by a reload and a
                            ' rebuild of the browser with its structure so the tree shows the
                            ' restored files.
                            SetReadOnlyStateInStructureSuccess = SwDocStructure.SetReadOnlyStateInStructure(SwDocument, False, True, True, False, False)
                            ' The second argument is True when the undo released the document,
                            ' i.e. it is no longer checked out by me.
                            MyReloadReturn = SwDocMainFuncs.SW_ReloadOrReplaceDoc(SwDocument, Not MyIsCheckedOutByMe, FullName, True)
                            RefreshBrowser(True, True)
                        End If
                End Select

                ' Runs for every document type after the type-specific step, including when no
                ' model is open.
                SetReadOnlyStateInStructureSuccess = SwDocStructure.SetReadOnlyStateInStructure(SwDocument, True, True, False, False, False)

                MenuItemCheckIn_Enabled = MyIsCheckedOutByMe
                MenuItemUndoCheckOut_Enabled = MyIsCheckedOutByMe
                MenuItemCheckOut_Enabled = Not MyIsCheckedOutByMe

                Refresh_ActiveDoc_GUI_EnabledStatus(False, False, False)
            End If
        End If

        'Output information
        MyLogger.End("IsCheckedOutByMe=" & MyIsCheckedOutByMe _
            & vbTab & "SetReadOnlyStateSuccess=" & SetReadOnlyStateInStructureSuccess _
            & vbTab & "IsUnKnownDoc=" & MyIsUnknownDoc _
            & vbTab & "SwDocumentType=" & CInt(SwDocumentType) _
            & vbTab & "ReloadReturn=" & CInt(MyReloadReturn))

        'If Checked Out by me return False else return True (as in OK UndoChecked Out)
        Return Not MyIsCheckedOutByMe
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Calls the vault only when the document is not already the latest version. If it already is,
    ''' the method returns True and disables Get Latest Version without touching the model. It
    ''' returns False when there is no vault document or the document is unknown.
    ''' </summary>
    Public Function DoOnMenuItemGetLatestVersion() As Boolean
        Dim MyIsCheckedOutByMe As Boolean
        Dim MyIsLatestVersion As Boolean
        Dim MyIsUnknownDoc As Boolean
        Dim MyReloadReturn As SwConst.swComponentReloadError_e

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(PsDocument) Then
            MyIsUnknownDoc = (Not PDM.IsKnown(PsDocument))
            If Not MyIsUnknownDoc Then
                MyIsLatestVersion = PDM.IsLatestVersion(PsDocument)

                If Not MyIsLatestVersion Then
                    If IsNothing(SwDocument) Then

                        SwDocumentType = SwFileFuncs.GetDocTypeByExtension(Mid(PsDocument.FileType, 2))
                    Else
                        SwDocumentType = SwDocument.Get_Type
                    End If
                    Select Case SwDocumentType
                        Case SwConst.swDocumentTypes_e.swDocDRAWING
                            'Close a potentially open Drawing or repalce it fails
                            SwDocMainFuncs.SW_CloseDoc(FullName, SwDocument)
                    End Select

                    'Get Latest version
                    PsDocument.GetLatestVersion()

                    ' Both states are read again after the download, because the return value and
                    ' the reload argument depend on them.
                    MyIsLatestVersion = PDM.IsLatestVersion(PsDocument)
                    MyIsCheckedOutByMe = PDM.IsCheckedOutByMe(PsDocument)

                    Select Case SwDocumentType
                        Case SwConst.swDocumentTypes_e.swDocDRAWING
                            'Open from working folder for both checkout and undo checkout
                            SwDocument = SwDocMainFuncs.SW_OpenDoc(FullName, False)
                        Case SwConst.swDocumentTypes_e.swDocASSEMBLY, SwConst.swDocumentTypes_e.swDocPART
                            'If the document is not a sw part or assembly, ignore it 

                            If Not IsNothing(SwDocument) Then
                                ' Reload gets True as its second argument when the document is not
                                ' checked out by me.
                                MyReloadReturn = SwDocMainFuncs.SW_ReloadOrReplaceDoc(SwDocument, Not MyIsCheckedOutByMe, FullName, True)
                            End If
                    End Select
                End If

                ' Example: if the document is still not the latest after the call, the command
                ' stays enabled and the method returns False.
                MenuItemGetLatestVersion_Enabled = Not MyIsLatestVersion
                Refresh_ActiveDoc_GUI_EnabledStatus(False, False, False)
            End If
        End If

        'Output information
        MyLogger.End("IsLatestVersion=" & MyIsLatestVersion _
            & vbTab & "IsCheckedOutByMe=" & MyIsCheckedOutByMe _
            & vbTab & "IsUnKnownDoc=" & MyIsUnknownDoc _
            & vbTab & "SwDocumentType=" & CInt(SwDocumentType) _
            & vbTab & "ReloadReturn=" & CInt(MyReloadReturn))

        Return MyIsLatestVersion
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Adds start and end logging around the base class's open-file command and returns its result.
    ''' </summary>
    Public Overrides Function DoOnMenuItemOpenFile() As Boolean
        Dim MyOpenFileResult As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("")

        MyOpenFileResult = MyBase.DoOnMenuItemOpenFile()

        MyLogger.End("Success=" & MyOpenFileResult)

        Return MyOpenFileResult
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Inserts the open model through the helper; without a model nothing is inserted and the
    ''' result is False.
    ''' </summary>
    Public Function DoOnMenuItemPlaceFile() As Boolean
        Dim MyPlaceFileResult As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(SwDocument) Then
            MyPlaceFileResult = SwDocMainFuncs.SW_InsertDoc(SwDocument, Nothing, False)
        End If

        'Output information
        MyLogger.End("Success=" & MyPlaceFileResult)

        Return MyPlaceFileResult
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Passes the vault document without checking it for Nothing. The method returns True whenever
    ''' it reaches the end, including after an error, because Resume Next carries on to the Return.
    ''' </summary>
    Public Function DoOnMenuItemGotoWorkingFolder() As Boolean
        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        PDM.Connection.OpenWorkfolder(PsDocument)

        MyLogger.End("FullName=""" & FullName & """")

        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' History is shown only for a vault document, but the method returns True in every case.
    ''' </summary>
    Public Function DoOnMenuItemShowHistory() As Boolean
        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(PsDocument) Then
            PsDocument.ShowHistory()
        End If

        'Output information
        MyLogger.End("")

        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Returns True only when a model is open and the browser was rebuilt with its structure.
    ''' </summary>
    Public Function DoOnMenuItemRefreshBrowser() As Boolean
        Dim MyReturnValue As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """")

        If Not IsNothing(SwDocument) Then
            RefreshBrowser(True, True)
            MyReturnValue = True
        End If

        MyLogger.End("Success=" & MyReturnValue)

        Return MyReturnValue
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Always returns True, whatever the base dialog does.
    ''' </summary>
    Public Overrides Function DoOnMenuItemShowInfoDialog() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("")


        MyBase.DoOnMenuItemShowInfoDialog()

        MyLogger.End("")

        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Decides whether the vault may submit. After Terminate it always answers Continue. If the
    ''' model is not dirty, or there is no model, it also answers Continue. A dirty model opened
    ''' read-only or view-only cannot be saved, so the answer is Stop. A dirty writable model is
    ''' saved silently: Continue if the save works, otherwise Stop.
    ''' </summary>
    Private Sub PsDocument_BeforeSubmit(ByRef Action As Jalranix.PDM.TypeLibrary.EventAction) Handles PsDocument.BeforeSubmit
        Dim DocumentIsReadOnly As Boolean
        Dim DocumentIsLoadReadOnly As Boolean
        Dim DocumentIsDirty As Boolean
        Dim SaveSuccess As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        If MyIsTerminated Then
            'Close Event
            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
        Else
            If Not IsNothing(SwDocument) Then
                DocumentIsReadOnly = SwDocument.IsOpenedReadOnly
                DocumentIsLoadReadOnly = SwDocument.IsOpenedViewOnly
                DocumentIsDirty = SwDocument.GetSaveFlag
            End If

            ' All three state flags stay False without a model, so that case ends in the Continue
            ' branch.
            If DocumentIsDirty Then
                If DocumentIsReadOnly Or DocumentIsLoadReadOnly Then
                    Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Stop
                Else
                    If Not IsNothing(SwDocument) Then
                        SaveSuccess = SwDocMainFuncs.SW_SaveDoc(SwDocument, SwConst.swSaveAsOptions_e.swSaveAsOptions_Silent, 0, 0)
                    Else
                        SaveSuccess = True
                    End If

                    If SaveSuccess Then
                        Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
                    Else
                        Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Stop
                    End If

                End If
            Else
                Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
            End If
        End If

        'Output information
        MyLogger.End("IsOpenedReadOnly=" & DocumentIsReadOnly _
            & vbTab & "IsOpenedViewOnly=" & DocumentIsLoadReadOnly _
            & vbTab & "SaveFlag=" & DocumentIsDirty _
            & vbTab & "SaveSuccess=" & SaveSuccess _
            & vbTab & "Action=" & Action.ToString _
            & vbTab & "MyIsTerminated=" & MyIsTerminated)

        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Drawings are skipped, so Action keeps whatever value it came in with. For other types a
    ''' read-only or view-only model answers Continue. A writable dirty model asks Yes/No/Cancel:
    ''' Yes goes on to set read-only, No gives ContinueWithoutNotify, Cancel gives Undefined, and
    ''' Help leaves Action unchanged. A clean model goes straight to set read-only.
    ''' </summary>
    Private Sub PsDocument_BeforeWrite(ByRef Action As Jalranix.PDM.TypeLibrary.EventAction) Handles PsDocument.BeforeWrite


        'Action() parameter : IN/OUT Parameter that must be set to indicate the action the SolidWorks EDM Server should perfoem before writing the document to the vault.
        'Applies to: Save, SaveCopyAs, SaveAs, and Submit() functions.

        'ActionConstants.eAction_Continue.
        'Indicates that the SolidWorks EDM Server performs the write operation without further user interaction.
        'ActionConstants.eAction_Stop.
        'Indicates that the SolidWorks EDM Server should abort the write operation. In this case, the SolidWorks EDM Server does not write the document to the vault, and the Save, SaveCopyAs, SaveAs, or Submit method returns an error.
        'ActionConstants.eAction_Undefined.
        'Indicates that the SolidWorks EDM Server should display the select file version dialog, allowing user to choose whether to write the current version of the document in the file system to the SolidWorks EDM vault.


        Const SetReadOnlyWhenCheckedIn As Boolean = True
        ' Holds the Yes/No/Cancel answer to the dialog.
        Dim MyPssResult As Jalranix.PDM.TypeLibrary.ShowErrorDialogResult
        Dim MyDialogStyle As Jalranix.PDM.TypeLibrary.ShowErrorDisplayStyle
        Dim DialogCaption As String = ""
        Dim DialogMsg As String = ""
        Dim DocumentIsReadOnly As Boolean
        Dim DocumentIsLoadReadOnly As Boolean
        Dim DocumentIsDirty As Boolean
        Dim SetReadOnly As Boolean
        Dim SetReadOnlyStateSuccess As Boolean
        Dim SetReadOnlyAttributeSuccess As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        'This event is not implemented for Drawings, drawings will reload from working folder
        If MyIsTerminated Then
            'Close Event
            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
        Else

            If Not SwDocumentType = SwConst.swDocumentTypes_e.swDocDRAWING Then
                If Not IsNothing(SwDocument) Then
                    DocumentIsReadOnly = SwDocument.IsOpenedReadOnly
                    DocumentIsLoadReadOnly = SwDocument.IsOpenedViewOnly
                    DocumentIsDirty = SwDocument.GetSaveFlag
                End If

                If DocumentIsReadOnly Or DocumentIsLoadReadOnly Then
                    Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
                Else
                    If DocumentIsDirty Then
                        DialogCaption = SwGlobals.SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_TITLE
                        DialogMsg = SwGlobals.SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_MESSAGE

                        MyDialogStyle = Jalranix.PDM.TypeLibrary.ShowErrorDisplayStyle.ShowErrorDisplayStyle_YesNoCancel

                        MyPssResult = PDM.Connection.ShowErrorForm(DialogCaption, DialogMsg, MyDialogStyle)

                        Select Case MyPssResult
                            Case Jalranix.PDM.TypeLibrary.ShowErrorDialogResult.ShowErrorDialogResult_Yes
                                SetReadOnly = True
                            Case Jalranix.PDM.TypeLibrary.ShowErrorDialogResult.ShowErrorDialogResult_No
                                Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_ContinueWithoutNotify
                            Case Jalranix.PDM.TypeLibrary.ShowErrorDialogResult.ShowErrorDialogResult_Cancel
                                Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Undefined
                            Case Jalranix.PDM.TypeLibrary.ShowErrorDialogResult.ShowErrorDialogResult_Help
                        End Select
                    Else
                        SetReadOnly = True
                    End If

                    ' Only the Yes answer or a clean model reaches this step. The model's
                    ' read-only state is set first; Continue follows only if that succeeds, and
                    ' when there is no model this step counts as successful.
                    If SetReadOnly Then
                        If Not IsNothing(SwDocument) Then
                            SetReadOnlyStateSuccess = SwDocMainFuncs.SW_SetReadOnlyState(SwDocument, SetReadOnlyWhenCheckedIn)
                        Else
                            SetReadOnlyStateSuccess = True
                        End If

                        If SetReadOnlyStateSuccess Then
                            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
                        Else
                            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Stop
                        End If

                    End If
                End If

                ' Only a plain Continue, including the read-only and view-only case, also sets the
                ' file's read-only attribute on FullName; if that fails, the answer becomes Stop.
                ' ContinueWithoutNotify and Undefined leave the file's attribute unchanged.
                Select Case Action
                    Case Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
                        SetReadOnlyAttributeSuccess = CommonHelperFuncs.SetReadOnlyAttribute(FullName, SetReadOnlyWhenCheckedIn)
                        If Not SetReadOnlyAttributeSuccess Then
                            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Stop
                        End If
                End Select

            End If
        End If

        'Output information
        MyLogger.End("IsOpenedReadOnly=" & DocumentIsReadOnly _
            & vbTab & "IsOpenedViewOnly=" & DocumentIsLoadReadOnly _
            & vbTab & "SaveFlag=" & DocumentIsDirty _
            & vbTab & "SetReadOnly=" & SetReadOnly _
            & vbTab & "SetReadOnlyStateSuccess=" & SetReadOnlyStateSuccess _
            & vbTab & "SetReadOnlyAttributeSuccess=" & SetReadOnlyAttributeSuccess _
            & vbTab & "DialogTitle=""" & DialogCaption _
            & """" & vbTab & "DialogMsg=""" & DialogMsg _
            & """" & vbTab & "DialogStyle=" & MyDialogStyle.ToString _
            & vbTab & "DialogResult=" & MyPssResult.ToString _
            & vbTab & "Action=" & Action.ToString _
            & vbTab & "MyIsTerminated=" & MyIsTerminated)

        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Publishes the open model to the file name given by the event; once terminated, or without a
    ''' model, nothing is written.
    ''' </summary>
    Private Sub PsDocument_GeneratePreview(ByVal FileName As String) Handles PsDocument.GeneratePreview
        'Output information
        On Error GoTo ErrorHandler

        MyLogger.Start("FileName=""" & FileName & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        If Not MyIsTerminated Then
            If Not IsNothing(SwDocument) Then
                SwDocMainFuncs.SW_PublishDWF(SwDocument, FileName)
            End If
        End If


        MyLogger.End("FileName=""" & FileName & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Lets the vault close the document only when the model is really gone. After Terminate it
    ''' answers Continue. A clean, read-only or view-only model is closed and the application is
    ''' asked for an open document with the same path; the answer is Continue only when none is
    ''' found. A dirty writable model is left open and the answer is Stop.
    ''' </summary>
    Private Sub PsDocument_DocumentClose(ByRef Action As Jalranix.PDM.TypeLibrary.EventAction) Handles PsDocument.DocumentClose
        Dim MyCloseSuccess As Boolean
        Dim DocumentIsReadOnly As Boolean
        Dim DocumentIsLoadReadOnly As Boolean
        Dim DocumentIsDirty As Boolean

        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("FullName=""" & FullName & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

        If MyIsTerminated Then
            Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
        Else
            If Not IsNothing(SwDocument) Then
                DocumentIsReadOnly = SwDocument.IsOpenedReadOnly
                DocumentIsLoadReadOnly = SwDocument.IsOpenedViewOnly
                DocumentIsDirty = SwDocument.GetSaveFlag
            End If

            ' Without a model all flags are False, so the close by FullName and the lookup still
            ' run.
            If (Not DocumentIsDirty) Or (DocumentIsReadOnly Or DocumentIsLoadReadOnly) Then
                'close doc, it was truely opened as readonly
                SwDocMainFuncs.SW_CloseDoc(FullName, SwDocument)
                ' The field is replaced by the lookup result, so after a successful close it holds
                ' Nothing.
                SwDocument = SwDocMainFuncs.SW_GetOpenDocumentByName(FullName)
                MyCloseSuccess = IsNothing(SwDocument)
            End If

            If MyCloseSuccess Then 'Closed
                Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Continue
            Else
                Action = Jalranix.PDM.TypeLibrary.EventAction.EventAction_Stop
            End If
        End If

        'Output information
        MyLogger.End("IsOpenedReadOnly=" & DocumentIsReadOnly _
            & vbTab & "IsOpenedViewOnly=" & DocumentIsLoadReadOnly _
            & vbTab & "SaveFlag=" & DocumentIsDirty _
            & vbTab & "CloseSuccess=" & MyCloseSuccess _
            & vbTab & "Action=" & Action.ToString _
            & vbTab & "MyIsTerminated=" & MyIsTerminated)

        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' On an active-document change, this document's event handler becomes the active one. When the
    ''' last document is destroyed, the active handler is cleared and the model is dropped. The
    ''' vault is queried only when connected and a vault document exists; otherwise every flag stays
    ''' False and the vault-document commands are disabled.
    ''' </summary>
    Public Overloads Sub RefreshGUI_EnabledStatus(Optional ByVal IsOnActiveDocChange As Boolean = False, Optional ByVal IsOnLastDocDestroy As Boolean = False, Optional ByVal AnyUnknownDocInStructure As Boolean = False)
        Dim IsCheckedOutByMeFlag As Boolean
        Dim IsCheckedInFlag As Boolean
        Dim IsLatestVersionFlag As Boolean
        Dim IsInWorkingFolderFlag As Boolean
        Dim IsNotKnownFlag As Boolean
        On Error GoTo ErrorHandler

        'Output information
        MyLogger.Start("IsOnActiveDocChange=" & IsOnActiveDocChange _
            & vbTab & "IsOnLastDocDestroy=" & IsOnLastDocDestroy _
            & vbTab & "AnyUnknownDocInStructure=" & AnyUnknownDocInStructure)

        If IsOnActiveDocChange Then
            If IsOnLastDocDestroy Then
                SwDocument = Nothing
                UserAddIn.GUI_Callbacks.SetActiveDocEventhandler(Nothing)
            Else
                UserAddIn.GUI_Callbacks.SetActiveDocEventhandler(Me.SwDocumentEventHandler)
            End If
        End If

        ' The vault is queried only when connected and a vault document exists; otherwise every
        ' flag keeps its default False value.
        If PDM_Connected And Not IsNothing(PsDocument) Then
            IsNotKnownFlag = Not PDM.IsKnown(PsDocument)

            ' An unknown document only needs the working-folder check. The check-out, check-in and
            ' version states apply to known documents only; a known one needs the working-folder
            ' check too when unknown documents in its structure are to be added.
            If IsNotKnownFlag Then
                IsInWorkingFolderFlag = PDM.IsInWorkingFolder(PsDocument)
            Else
                IsCheckedOutByMeFlag = PDM.IsCheckedOutByMe(PsDocument)
                IsCheckedInFlag = PDM.IsCheckedIn(PsDocument)
                If AnyUnknownDocInStructure Then
                    IsInWorkingFolderFlag = PDM.IsInWorkingFolder(PsDocument)
                End If
                IsLatestVersionFlag = PDM.IsLatestVersion(PsDocument)
            End If
        End If

        ' Example, connected and known, checked in, latest, not mine: Check In False, Check Out
        ' True, Undo False, Get Latest False, History True. Example, unknown and in the working
        ' folder: Add Files True, Check Out False, Get Latest False, History False.
        MenuItemConnect_Enabled = Not PDM_Connected
        MenuItemDisConnect_Enabled = PDM_Connected
        MenuItemCheckIn_Enabled = PDM_Connected And Not IsNothing(PsDocument) And IsCheckedOutByMeFlag
        MenuItemCheckOut_Enabled = (PDM_Connected And Not IsNothing(PsDocument)) And (Not IsNotKnownFlag) And IsCheckedInFlag
        MenuItemUndoCheckOut_Enabled = PDM_Connected And Not IsNothing(PsDocument) And IsCheckedOutByMeFlag
        ' A known document can still enable Add Files, but only when the caller reports unknown
        ' documents in its structure and the working-folder check passed.
        MenuItemAddFiles_Enabled = PDM_Connected And Not IsNothing(PsDocument) And (IsNotKnownFlag Or AnyUnknownDocInStructure) And IsInWorkingFolderFlag
        MenuItemOpenFile_Enabled = PDM_Connected
        MenuItemPlaceFile_Enabled = PDM_Connected And Not IsNothing(SwDocument)
        MenuItemGetLatestVersion_Enabled = (PDM_Connected And Not IsNothing(PsDocument)) And (Not (IsNotKnownFlag Or IsLatestVersionFlag))
        MenuItemShowHistory_Enabled = (PDM_Connected And Not IsNothing(PsDocument)) And Not IsNotKnownFlag
        ' Depends only on the event handler being present, not on the vault connection.
        MenuItemRefreshBrowser_Enabled = (Not IsNothing(Me.SwDocumentEventHandler))
        MenuItemShowInfoDialog_Enabled = True
        MenuItemGotoWorkingFolder_Enabled = (PDM_Connected And Not IsNothing(PsDocument))
        MenuItemLaunchProductstream_Enabled = True

        MyLogger.End("")

        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Delegates to the document's event handler; without a handler it does nothing.
    ''' </summary>
    Public Sub RefreshBrowser(Optional ByVal DestroyAndCreate As Boolean = False, Optional ByVal GetStructure As Boolean = False)
        On Error GoTo ErrorHandler

        MyLogger.Start("DestroyAndCreate=" & DestroyAndCreate & vbTab & "GetStructure=" & GetStructure)

        If Not IsNothing(Me.SwDocumentEventHandler) Then
            Me.SwDocumentEventHandler.RefreshBrowser(DestroyAndCreate, GetStructure)
        End If

        MyLogger.End("")

        Exit Sub

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next

    End Sub

End Class
