' Tracks one open SOLIDWORKS model for the PDM add-in, takes its document events, and keeps three
' things in step with it: a PDM record, an SwDocumentCallbacks object and a tree-view control in
' the FeatureManager pane. Init caches the model's type, title and path and creates callbacks
' bound to this handler; Terminate tears them down. Add, delete, suppression-state and modify
' events mark open tree nodes dirty through OnDocumentDirty. Where the structure may have changed,
' they also rebuild the tree through RefreshBrowser, which creates the control on first use. A
' Save As replaces the PDM record and the callbacks for the new path. Each method, though not the
' properties, hands errors to CommonHelperFuncs.CentralErrorHandler and carries on.
Imports Jalranix.PDM.TypeLibrary
Imports Jalranix.Logging

Friend Class SwDocumentEventHandler
    Inherits SwEventHandler

    ' Fields
    ' *****************************************************************************************************************************************************
    Protected SwDocument As SwModelDocWrapper
    ''' <summary>
    ''' PDM record for the model; replaced on Save As, and by RefreshBrowser whenever it rebuilds
    ''' the structure or none is held.
    ''' </summary>
    Protected PsDocument As Jalranix.PDM.TypeLibrary.IDocument
    ''' <summary>
    ''' Tree control hosted in the FeatureManager pane; Nothing until RefreshBrowser first creates
    ''' it, and dropped again by Terminate.
    ''' </summary>
    Protected MyBrowser As uctTreeView = Nothing
    ''' <summary>
    ''' Used only by CreateBrowserControl to write the pane icon bitmap to a file.
    ''' </summary>
    Protected Bmp As New BitmapHandler
    ''' <summary>
    ''' One logger shared by all instances, named after the declaring type found through reflection.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)
    ''' <summary>
    ''' Owned by this handler: created in Init and on Save As, and terminated in Terminate and just
    ''' before a Save As replaces it.
    ''' </summary>
    Private SwDocumentCallbacks As SwDocumentCallbacks = Nothing
    ''' <summary>
    ''' Type, path and title are cached copies, read only in Init and on Save As, so DocType,
    ''' FullName and Title do not follow any other change to the model.
    ''' </summary>
    Private MyDocType As SwConst.swDocumentTypes_e
    Private MyDocFullName As String = ""
    Private MyDocTitle As String = ""
    ''' <summary>
    ''' Set by Terminate and otherwise only written to the log.
    ''' </summary>
    Private MyIsTerminated As Boolean = False

    ' Initialization
    ' *****************************************************************************************************************************************************
    Public Overrides Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As IDocument) As Boolean
        ' With On Error GoTo and Resume Next, the statement after a failing one still runs once
        ' the central handler returns, so Init reaches Return True even if a step fails.
        On Error GoTo ErrorHandler

        MyLogger.Start("MyIsTerminated=" & MyIsTerminated)

        UserAddIn = AddIn
        SwDocument = Model
        ' A Nothing model leaves type, title and path at their default values.
        If Not IsNothing(SwDocument) Then
            MyDocType = SwDocument.Get_Type
            MyDocTitle = SwDocument.GetTitle
            MyDocFullName = SwDocument.GetPathName
        End If
        PsDocument = PDMDocument

        ' Callbacks are created only after SwDocument and PsDocument are set, and they receive Me
        ' so they can reach this handler.
        SwDocumentCallbacks = New SwDocumentCallbacks
        SwDocumentCallbacks.Init(AddIn, Model, Me, PDMDocument)

        MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & vbTab & "MyIsTerminated=" & MyIsTerminated)
        Return True

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    Public Sub Terminate()
        Try
            MyLogger.Start("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)

            ' Set first so the closing log entry already shows the terminated state.
            MyIsTerminated = True

            ' Do Not deallocate these events, do it in vba instead.
            ' This prevents an app hang.

            ' deallocate all IModelView event handlers for this document
            If Not IsNothing(SwDocumentCallbacks) Then
                ' Only the reference is dropped; the control is neither cleared nor disposed here.
                MyBrowser = Nothing

                'document Is of interest
                If Not IsNothing(SwDocumentCallbacks) Then
                    ' destroy and deallocate the assembly events
                    SwDocumentCallbacks.Terminate()
                    ' Clearing the field makes a second Terminate, and any later OnDocumentDirty,
                    ' skip the callbacks.
                    SwDocumentCallbacks = Nothing
                End If
            End If
        Catch
            CommonHelperFuncs.CentralErrorHandler(True)
        Finally
            MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        End Try
    End Sub

    ''' <summary>
    ''' Only logs and returns True; no event subscription happens here.
    ''' </summary>
    Public Overrides Function AttachEventHandlers() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        Return (True)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Only logs and returns True, like AttachEventHandlers.
    ''' </summary>
    Public Overrides Function DetachEventHandlers() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        MyLogger.End("FullName=""" & FullName & """" & vbTab & "Title=""" & Title & """" & vbTab & "MyIsTerminated=" & MyIsTerminated)
        Return (True)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' Properties
    ' *****************************************************************************************************************************************************
    Public Shadows Property Callbacks() As SwDocumentCallbacks
        Get
            ' Init and Save As replace this object, so a reference taken earlier can point to
            ' terminated callbacks.
            Return (SwDocumentCallbacks)
        End Get
        Set(ByVal value As SwDocumentCallbacks)
            SwDocumentCallbacks = value
        End Set
    End Property

    Public Property Browser() As uctTreeView
        Get
            Return (MyBrowser)
        End Get
        Set(ByVal value As uctTreeView)
            MyBrowser = value
        End Set
    End Property

    Public Property ModelDoc() As SwModelDocWrapper
        Get
            Return (SwDocument)
        End Get
        Set(ByVal value As SwModelDocWrapper)
            SwDocument = value
        End Set
    End Property
    Public Property PDMDocument() As IDocument
        Get
            Return (PsDocument)
        End Get
        Set(ByVal value As IDocument)
            PsDocument = value
            ' Writes the new record into the callbacks as well, so Callbacks must not be Nothing
            ' when this is set.
            SwDocumentCallbacks.PDMDocument = PsDocument
        End Set
    End Property

    Public ReadOnly Property DocType() As SwConst.swDocumentTypes_e
        Get
            Return (MyDocType)
        End Get
    End Property
    ''' <summary>
    ''' Path as cached at Init or at the last Save As.
    ''' </summary>
    Public ReadOnly Property FullName() As String
        Get
            Return (MyDocFullName)
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return (MyDocTitle)
        End Get
    End Property

    ' IModelDocEvents Interface Implementation
    '
    ' Close command issued
    ' *****************************************************************************************************************************************************

    Public Function OnDocumentDestroy() As Integer
        On Error GoTo ErrorHandler

        MyLogger.Start("MyDocFullName=""" & MyDocFullName & """")

        ' The count is taken before this document is detached, so 1 means the document being
        ' destroyed is the last one tracked.
        If UserAddIn.OpenDocs.Count = 1 Then
            'last open document, close the DwMgr
            SwGlobals.PDM.CloseAllDocuments()
            SwDocumentCallbacks.RefreshGUI_EnabledStatus(True, True, False)
        End If

        ' Detaching comes after the last-document check so that the count still includes this
        ' document.
        UserAddIn.DetachModelDocEventHandler(SwDocument)

        ' Nothing assigns the function name, so the value logged and returned is 0.
        MyLogger.End("lRet=" & OnDocumentDestroy)
        Return (OnDocumentDestroy)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' Save command completed
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentSave(ByVal saveType As Integer, ByVal FileName As String) As Integer
        On Error GoTo ErrorHandler
        Dim ftype As SwConst.swFileSaveTypes_e

        MyLogger.Start("saveType=" & saveType.ToString & vbTab & "FileName=""" & FileName & """")

        ' Only plain save and Save As are handled; any other save type falls through with no
        ' action and returns 0.
        ftype = CType(saveType, SwConst.swFileSaveTypes_e)
        Select Case ftype
            Case SwConst.swFileSaveTypes_e.swFileSave
                ' doc is saved but not renamed
                If Not IsNothing(PsDocument) Then
                    ' A plain save keeps the path, so only the existing record is refreshed.
                    PsDocument.Refresh(False)
                End If
            Case SwConst.swFileSaveTypes_e.swFileSaveAs
                ' doc is renamed and saved
                MyDocFullName = FileName

                ' update my docment's path, title and type
                SwDocument.SetPathName(MyDocFullName)
                ' Title and type are read again only after the wrapper holds the new path, because
                ' both can change with the file name.
                MyDocTitle = SwDocument.GetTitle
                MyDocType = SwDocument.Get_Type

                ' destroy all existing notifications on old doc pathname
                If Not IsNothing(SwDocumentCallbacks) Then
                    ' The old callbacks are bound to the old path, so they are terminated before
                    ' the new ones are built.
                    SwDocumentCallbacks.Terminate()
                    SwDocumentCallbacks = Nothing
                End If
                ' close the object on the old FileName and open a new object for the new FileName
                If Not IsNothing(PsDocument) Then
                    SwGlobals.PDM.CloseDocument(PsDocument)
                End If
                ' The result may be Nothing; the Refresh below is guarded, and
                ' RefreshBrowser(True, True) rebuilds a record from the model anyway.
                PsDocument = SwGlobals.PDM.GetDocument(MyDocFullName)

                ' create new notifications on new doc pathname
                SwDocumentCallbacks = New SwDocumentCallbacks
                ' The new callbacks must exist before RefreshBrowser, which passes
                ' SwDocumentCallbacks on to the tree.
                SwDocumentCallbacks.Init(UserAddIn, SwDocument, Me, PsDocument)

                If Not IsNothing(PsDocument) Then
                    PsDocument.Refresh(False)
                End If

                ' refresh the browser
                RefreshBrowser(True, True)
                SwDocumentCallbacks.RefreshGUI_EnabledStatus(False, False, False)
        End Select

        MyLogger.End("lRet=" & OnDocumentSave & vbTab & "DocType=" & CType(MyDocType, Integer) & " (=" & MyDocType.ToString & ")" & vbTab & "DocTitle=""" & MyDocTitle & """" & vbTab & "DocFullName=""" & MyDocFullName & """")
        Return (OnDocumentSave)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' add item operation completed
    ' adding item Is not reversible, so always return S_OK here
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentAddItem(ByVal EntityType As Integer, ByVal itemName As String) As Integer
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        If Not IsNothing(SwDocument) Then
            Dim swType As SwConst.swDocumentTypes_e = SwDocument.Get_Type
            ' The raw integer is cast without checking, so values outside the enumeration simply
            ' match no case.
            Dim swEn As SwConst.swNotifyEntityType_e = CType(EntityType, SwConst.swNotifyEntityType_e)
            Select Case swType
                ' In a part, any added entity marks the nodes dirty, but the tree is not rebuilt.
                Case SwConst.swDocumentTypes_e.swDocPART
                    OnDocumentDirty()
                ' In a drawing, every addition marks the nodes dirty, and only an added component
                ' also rebuilds the tree.
                Case SwConst.swDocumentTypes_e.swDocDRAWING
                    OnDocumentDirty()
                    Select Case swEn
                        Case SwConst.swNotifyEntityType_e.swNotifyComponent
                            RefreshBrowser(True, True)
                        Case Else
                    End Select
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                    ' From SW2012 if swEn = swNotifyEntityType_e_swNewComponent(2) raises error
                    Select Case swEn
                        ' In an assembly, only component additions count; for example, adding a
                        ' mate matches Case Else and changes nothing.
                        Case SwConst.swNotifyEntityType_e.swNotifyComponent
                            OnDocumentDirty()
                            RefreshBrowser(True, True)
                        Case Else
                    End Select
                Case Else
                    ' do nothing
            End Select
        End If

        MyLogger.End("lRet=" & OnDocumentAddItem)
        Return (OnDocumentAddItem)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' rename item operation completed
    ' renaming item Is not reversible, so always return S_OK here
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentRenameItem(ByVal EntityType As Integer, ByVal oldName As String, ByVal NewName As String) As Integer
        On Error GoTo ErrorHandler

        ' Renames are only logged; the returned value is 0.
        MyLogger.Start("")

        MyLogger.End("lRet=" & OnDocumentRenameItem)
        Return (OnDocumentRenameItem)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' delete item operation completed
    ' ********************************************************
    Public Function OnDocumentDeleteItem(ByVal EntityType As Integer, ByVal itemName As String) As Integer
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        If Not IsNothing(SwDocument) Then
            Dim swType As SwConst.swDocumentTypes_e = SwDocument.Get_Type
            Dim swEn As SwConst.swNotifyEntityType_e = CType(EntityType, SwConst.swNotifyEntityType_e)
            Select Case swType
                ' From SW2012 if entity is refelection Error raised
                Case SwConst.swDocumentTypes_e.swDocPART, SwConst.swDocumentTypes_e.swDocDRAWING
                    OnDocumentDirty()
                    RefreshBrowser(True, True)
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                    Select Case swEn
                        ' Assemblies react only to deleted components, matching how
                        ' OnDocumentAddItem treats them.
                        Case SwConst.swNotifyEntityType_e.swNotifyComponent
                            OnDocumentDirty()
                            RefreshBrowser(True, True)
                        Case Else
                    End Select
                Case Else
            End Select
        End If

        MyLogger.End("lRet=" & OnDocumentDeleteItem)
        Return (OnDocumentDeleteItem)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' configuration state change notification
    ' only applies to component suppression state as an ASSIGN action
    ' ************************************************************************************************************************************************************
    Public Function OnDocumentStateChange(ByVal componentModel As Object, ByVal CompName As String, _
                                           ByVal oldCompState As Short, ByVal newCompState As Short) As Integer
        On Error GoTo ErrorHandler
        Dim compStateOld As SwConst.swComponentSuppressionState_e
        Dim compStateNew As SwConst.swComponentSuppressionState_e

        MyLogger.Start("CompName=""" & CompName & """" & vbTab & "oldCompState=" & oldCompState & vbTab & "newCompState=" & newCompState)

        compStateOld = CType(oldCompState, SwConst.swComponentSuppressionState_e)
        compStateNew = CType(newCompState, SwConst.swComponentSuppressionState_e)
        ' The constant is matched against both states, so any change into or out of suppression
        ' triggers. For example, old Suppressed and new Resolved match through compStateOld, while
        ' Resolved to Lightweight matches neither.
        Select Case SwConst.swComponentSuppressionState_e.swComponentSuppressed
            Case compStateNew, compStateOld
                OnDocumentDirty()
                RefreshBrowser(True, True)
            Case Else
        End Select

        MyLogger.End("")
        Return (OnDocumentStateChange)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' rebuild after modify command completed
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentModify() As Integer
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        ' A rebuild after a modify does not change the structure, so the nodes are only marked
        ' dirty and the tree is not rebuilt.
        OnDocumentDirty()

        MyLogger.End("lRet=" & OnDocumentModify)
        Return (OnDocumentModify)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' aggressive reload from storage completed
    ' This method notifies that the model Is being unloaded and reloaded from storage
    ' This is the default behavior when a part Is involved in a LargeDesignReview
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentReload() As Integer
        On Error GoTo ErrorHandler

        MyLogger.Start("")
        ' A reload is only logged; nothing is refreshed.
        MyLogger.End("lRet=" & OnDocumentReload)
        Return (OnDocumentReload)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' A change has been made that requires saving, 
    ' but the change was not an undoable operation
    ' *****************************************************************************************************************************************************
    Public Function OnDocumentDirty() As Integer
        On Error GoTo ErrorHandler
        Dim i As Integer

        MyLogger.Start("")

        ' make sure we do have to do something at all and 
        ' avoid any new object creation only to setdirty the display

        If Not IsNothing(SwDocumentCallbacks) Then
            ' does the document have an open treeviewnode.
            i = 1
            Do
                ' The callbacks' default indexed property is read from 1 upward, and the first
                ' Nothing ends the loop, so nodes after a gap are never reached.
                Dim child As TreeNode_Document = SwDocumentCallbacks(i)
                If IsNothing(child) Then
                    Exit Do
                End If

                ' an item in the vault browser is open
                ' so update the node to display dirty
                child.UpdateTreeNode(True)
                ' Each pass moves to the next index until the callbacks return Nothing.
                i += 1
            Loop
        End If

        MyLogger.End("lRet=" & OnDocumentDirty)
        Return (OnDocumentDirty)
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ' Methods
    ' *****************************************************************************************************************************************************
    Public Sub RefreshBrowser(Optional ByVal DestroyAndCreate As Boolean = False, Optional ByVal GetStructure As Boolean = False)
        On Error GoTo ErrorHandler

        MyLogger.Start("DestroyAndCreate=" & DestroyAndCreate & vbTab & "GetStructure=" & GetStructure & vbTab & "IsNothing(MyBrowser)=" & IsNothing(MyBrowser))

        ' Without a model there is nothing to show, so the method only logs.
        If Not IsNothing(SwDocument) Then
            ' Dont select the browserpane, creating the control selects automatically the browserpage
            ' Dont Dispose or destroy the control since not all info needed is available in the node
            ' So a full recreate of the control and all nodes wouldnot be possible

            If DestroyAndCreate And Not IsNothing(MyBrowser) Then MyBrowser.ClearNodes()
            ' With GetStructure True, or without a record, the record is rebuilt from the model
            ' structure. This replaces whatever record GetDocument returned.
            If GetStructure Or IsNothing(PsDocument) Then
                ' GetDocumentStructure is called with all three flags False.
                PsDocument = SwDocStructure.GetDocumentStructure(SwDocument, False, False, False)
            End If

            ' The control is created only once and reused afterwards; if creation fails it stays
            ' Nothing, and the next call tries again.
            If IsNothing(MyBrowser) Then
                MyBrowser = CreateBrowserControl(SwDocument)
            End If
            If Not IsNothing(MyBrowser) Then
                ' The tree is filled from the current record, the PDM connection, and the
                ' callbacks that hold the open nodes.
                MyBrowser.RefreshTree(PsDocument, SwGlobals.PDM.Connection, SwDocumentCallbacks, UserAddIn)
            End If
        End If

        MyLogger.End("IsNothing(MyBrowser)=" & IsNothing(MyBrowser))
        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    Private Function CreateBrowserControl(ByVal ModelDoc As SwModelDocWrapper) As uctTreeView
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        ' The embedded bitmap is written to a file whose path becomes the pane icon; this happens
        ' even when ModelDoc is Nothing.
        Dim FileName As String = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.Vault.bmp")
        If Not IsNothing(ModelDoc) Then
            ' The control is placed in the bottom FeatureManager pane.
            Dim pp As SwConst.swFeatMgrPane_e = SwConst.swFeatMgrPane_e.swFeatMgrPaneBottom

            Dim MyModelView As SldWorks.ModelViewManager = ModelDoc.ModelViewManager
            If Not IsNothing(MyModelView) Then
                ' SOLIDWORKS creates the hosted control from the uctTreeView class name given
                ' here, with the add-in's browser tooltip.
                Dim FeatMgrView As SldWorks.FeatMgrView = CType(MyModelView.CreateFeatureMgrControl2(FileName, _
                                                                                                     "Jalranix.PDM.CAD.SolidWorksAddIn.uctTreeView", _
                                                                                                     "", _
                                                                                                     SwGlobals.SWADDIN_GUI_BROWSER_TOOLTIP, _
                                                                                                     pp), SldWorks.FeatMgrView)
                If Not IsNothing(FeatMgrView) Then
                    ' The function result stays Nothing unless both the view manager and the pane
                    ' view were obtained.
                    CreateBrowserControl = CType(FeatMgrView.GetControl(), uctTreeView)
                End If
            End If
        End If

        MyLogger.End("")
        Return (CreateBrowserControl)

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

End Class
