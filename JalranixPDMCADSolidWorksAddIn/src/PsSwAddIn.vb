' Connects a PDM back end to the SolidWorks user interface. SolidWorks calls ConnectToSW with the
' application object and a cookie. That method registers a callback object, connects to PDM,
' attaches application and per-document event handlers, and then builds a menu for each document
' type plus a toolbar. DisconnectFromSW undoes these steps. The OpenDocs table maps each open
' document wrapper to its event handler, and the attach, detach, lookup and callback routines
' below keep it and read it. Almost every routine hands errors to CentralErrorHandler and then
' continues with the statement after the one that failed, so one failing step does not stop the
' rest.
Imports SWPublished
Imports SldWorks
Imports SwConst
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Security.Permissions

''' <summary>
''' The GUID gives the class a fixed COM identity, so changing it breaks any registration that
''' refers to the old value.
''' </summary>
<Guid("54522CB4-BFD5-47C3-9F54-3DE3A4574EED")> _
Public Class PsSwAddIn
    Inherits SwAddin

    ''' <summary>
    ''' Stays -1 until ConnectToSW stores the cookie. Every menu, toolbar and callback registration
    ''' call passes it, so those calls must come after ConnectToSW has set it.
    ''' </summary>
    Private AddinID As Integer = -1        'save the value the AddIn was registered with. This is the index in the SwApp.Addin register
    ''' <summary>
    ''' Stays -1 until AddToolbar stores the return value of AddToolbar4. AddToolbarCommands and
    ''' RemoveToolbar both pass it, so AddToolbar must run before either of them.
    ''' </summary>
    Private ToolbarID As Integer = -1       'Index for the toolbar
    ''' <summary>
    ''' Writes embedded bitmap resources out to image files, because the menu and toolbar calls take
    ''' file paths. It is created in ConnectToSW and disposed in DisconnectFromSW.
    ''' </summary>
    Private Bmp As BitmapHandler
    ''' <summary>
    ''' Set by AttachAppEventHandler and cleared by DetachAppEventHandler. It is handed to
    ''' AddInCallbacks.Init, so it must exist before the GUI is set up.
    ''' </summary>
    Private AppEventHandler As SwApplicationEventHandler = Nothing

    ''' <summary>
    ''' Registered with SwApp.SetAddinCallbackInfo. The callback and enable method names given as
    ''' strings to the menu items and toolbar buttons are called on this object.
    ''' </summary>
    Private AddInCallbacks As SwAddInCallbacks = Nothing
    ''' <summary>
    ''' Keys are SwModelDocWrapper instances and values are their SwDocumentEventHandler. An entry
    ''' is added only by AttachModelDocEventHandler and removed by DetachModelDocEventHandler or
    ''' DetachEventHandlers.
    ''' </summary>
    Friend OpenDocs As New Hashtable

    ''' <summary>
    ''' A shared logger named after this class, obtained through reflection once for all instances.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Only fetches the PDM accessor. No SolidWorks object exists yet, so all SolidWorks work waits
    ''' for ConnectToSW. PDM and SwApp are declared outside this class and are shared with other
    ''' code.
    ''' </summary>
    Public Sub New()
        'PDM Connection not yet made
        PDM = PsPdmAccessor.GetPsPdmAccessor

        'Connection may be nothing, if ticket is expired
        If Not IsNothing(PDM.Connection()) Then
            ' Runs only when a connection object exists. Otherwise the strings are left
            ' uninitialised and construction still completes.
            PDM.InitializeStrings()
        End If

    End Sub

    ''' <summary>
    ''' Order matters here. SwApp and AddinID must be set before anything uses them, callbacks are
    ''' registered before any menu names a callback, and event handlers are attached before
    ''' AddInCallbacks.Init receives AppEventHandler.
    ''' </summary>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        ' An error in any step goes to CentralErrorHandler, and Resume Next continues with the
        ' statement after the failing one, so later steps still run.
        On Error GoTo ErrorHandler
        MyLogger.Start("Cookie=" & Cookie)

        SwApp = CType(ThisSW, SldWorks.SldWorks)
        AddinID = Cookie

        AddInCallbacks = New SwAddInCallbacks()
        Bmp = New BitmapHandler()

        'Setup callbacks
        Dim BRET As Boolean
        ' Registers AddInCallbacks as the object whose methods SolidWorks calls by the string
        ' names given later in AddMenuItem3 and AddToolbarCommand2. The result in BRET is not
        ' acted on.
        BRET = SwApp.SetAddinCallbackInfo(0, AddInCallbacks, AddinID)

        'Try to connect to PDM
        PDM_Connected = PDM.Connection().Connect(True)

        'Now Attach Event Handlers
        Me.AttachEventHandlers()

        'Setup GUI
        If Not IsNothing(AddInCallbacks) Then
            ' Receives the AppEventHandler that AttachEventHandlers created just above. Calling
            ' this before that point would pass Nothing.
            AddInCallbacks.Init(Me, AppEventHandler)

            Me.AddMenus()
            Me.AddToolbar()
            ' Runs last, after every menu item and toolbar button it may affect has been added.
            AddInCallbacks.RefreshGUI_EnabledStatus()
        End If

        MyLogger.End("PDM_Connected=" & PDM_Connected)
        ' Returns True whatever PDM_Connected is, so a failed PDM connect does not stop the add-in
        ' from loading.
        Return True
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Reverses ConnectToSW. Menus, toolbar and event handlers are removed only when AddInCallbacks
    ''' was created. After that the bitmaps are disposed and the application reference is released.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not IsNothing(AddInCallbacks) Then
            RemoveMenus()
            RemoveToolbar()
            DetachEventHandlers()
        End If

        Bmp.Dispose()

        SwApp = Nothing
        ' Dropping SwApp and forcing a collection lets unreferenced COM wrappers be finalised now
        ' rather than at some later collection.
        System.GC.Collect()

        MyLogger.End("")
        Return True
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Exposes the callback object. Assigning a new one does not register it with SwApp, which
    ''' keeps calling the instance passed to SetAddinCallbackInfo in ConnectToSW.
    ''' </summary>
    Public Property GUI_Callbacks() As SwAddInCallbacks
        Get
            Return AddInCallbacks
        End Get
        Set(ByVal value As SwAddInCallbacks)
            AddInCallbacks = value
        End Set
    End Property

#Region "GUI Menue Code"

    ''' <summary>
    ''' SolidWorks keeps a separate menu bar for each document context. So the same menu is added
    ''' four times (no document, part, assembly, drawing), and AddMenuItems fills each one.
    ''' </summary>
    Public Sub AddMenus()
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        Dim BRET As Boolean

        ' The third argument is the menu position, and it is the same for all four document types.
        BRET = SwApp.AddMenu(CInt(swDocumentTypes_e.swDocNONE), SWADDIN_GUI_MENU_NAME, 5)
        AddMenuItems(swDocumentTypes_e.swDocNONE)

        BRET = SwApp.AddMenu(CInt(swDocumentTypes_e.swDocPART), SWADDIN_GUI_MENU_NAME, 5)
        AddMenuItems(swDocumentTypes_e.swDocPART)

        BRET = SwApp.AddMenu(CInt(swDocumentTypes_e.swDocASSEMBLY), SWADDIN_GUI_MENU_NAME, 5)
        AddMenuItems(swDocumentTypes_e.swDocASSEMBLY)

        BRET = SwApp.AddMenu(CInt(swDocumentTypes_e.swDocDRAWING), SWADDIN_GUI_MENU_NAME, 5)
        AddMenuItems(swDocumentTypes_e.swDocDRAWING)

        MyLogger.End("")
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Each item name has the form "command@menu", which places it under the menu AddMenus created.
    ''' The two strings are the AddInCallbacks methods that run the command and report whether it is
    ''' enabled. Position -1 appends, so items appear in the order of these calls. The entries named
    ''' Separator with empty texts split the menu into groups.
    ''' </summary>
    Public Sub AddMenuItems(ByVal DocType As SwConst.swDocumentTypes_e)
        Dim imgFile As String = ""
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        Dim BRET As Boolean

        'Connect And Disconnect
        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.LogIn.bmp")
        ' The icon is written to a file first because AddMenuItem3 takes a bitmap path. imgFile is
        ' reused for each item and overwritten before every call.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_LOGIN & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemConnect_callback", "MenuItemConnect_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_LOGIN, imgFile)

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.LogOut.bmp")
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_LOGOUT & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemDisConnect_callback", "MenuItemDisConnect_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_LOGOUT, imgFile)

        'Checkin & Out
        BRET = SwApp.AddMenuItem3(DocType, AddinID, "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "Separator", "", "", "")

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.CheckIn.bmp")
        ' Check-in, check-out and undo check-out form one group, each with its own callback and
        ' enable method pair.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_CHECKIN & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemCheckIn_callback", "MenuItemCheckIn_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_CHECKIN, imgFile)

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.CheckOut.bmp")
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_CHECKOUT & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemCheckOut_callback", "MenuItemCheckOut_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_CHECKOUT, imgFile)

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.UndoCheckOut.bmp")
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemUndoCheckOut_callback", "MenuItemUndoCheckOut_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_UNDOCHECKOUT, imgFile)

        'Add and Place File
        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.AddFile.bmp")
        ' Adding files sits in its own group between two separators.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_ADDFILES & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemAddFiles_callback", "MenuItemAddFiles_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_ADDFILES, imgFile)

        'Open and Place existing File
        BRET = SwApp.AddMenuItem3(DocType, AddinID, "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "Separator", "", "", "")

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.OpenFileFromVault.bmp")
        ' Opening and placing a file from the vault share the group after the second separator.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_OPENFILE & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemOpenFile_callback", "MenuItemOpenFile_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_OPENFILE, imgFile)

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.PlaceFromVault.bmp")
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_PLACEFILE & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemPlaceFile_callback", "MenuItemPlaceFile_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_PLACEFILE, imgFile)

        'Productstream
        BRET = SwApp.AddMenuItem3(DocType, AddinID, "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "Separator", "", "", "")

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.Productstream.bmp")
        ' This group and the info item below are added only to the menu. AddToolbarCommands gives
        ' them no toolbar button.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_LAUNCHPRODUCTSTREAM & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemLaunchProductstream_callback", "MenuItemLaunchProductstream_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_LAUNCHPRODUCTSTREAM, imgFile)

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.GotoWorkSpace.bmp")
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_GOTOWORKINGFOLDER & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemGotoWorkingFolder_callback", "MenuItemGotoWorkingFolder_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_GOTOWORKINGFOLDER, imgFile)

        'INFO
        BRET = SwApp.AddMenuItem3(DocType, AddinID, "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "Separator", "", "", "")

        imgFile = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.Info.bmp")
        ' The last item, placed after the final separator, calls MenuItemShowInfoDialog_callback.
        BRET = SwApp.AddMenuItem3(DocType, AddinID, SwGlobals.SWADDIN_GUI_CMD_NAME_INFO & "@" & SwGlobals.SWADDIN_GUI_MENU_NAME, -1, "MenuItemShowInfoDialog_callback", "MenuItemShowInfoDialog_enable", SwGlobals.SWADDIN_GUI_CMD_DESC_INFO, imgFile)
        MyLogger.End("")
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Removes the menu from the same four document types AddMenus filled. BRET is overwritten by
    ''' each call, so the logged value is only the result for the drawing menu.
    ''' </summary>
    Public Sub RemoveMenus()
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        Dim BRET As Boolean
        BRET = SwApp.RemoveMenu(CInt(swDocumentTypes_e.swDocNONE), SWADDIN_GUI_MENU_NAME, "")
        BRET = SwApp.RemoveMenu(CInt(swDocumentTypes_e.swDocPART), SWADDIN_GUI_MENU_NAME, "")
        BRET = SwApp.RemoveMenu(CInt(swDocumentTypes_e.swDocASSEMBLY), SWADDIN_GUI_MENU_NAME, "")
        BRET = SwApp.RemoveMenu(CInt(swDocumentTypes_e.swDocDRAWING), SWADDIN_GUI_MENU_NAME, "")

        MyLogger.End("bRet=" & BRET)
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

#End Region

#Region "Toolbar GUI Code"

    ''' <summary>
    ''' Writes the small and large toolbar strip images to files, creates the toolbar and keeps its
    ''' index in ToolbarID, then adds the buttons that refer to that index. The order cannot be
    ''' swapped, because AddToolbarCommands needs a valid ToolbarID.
    ''' </summary>
    Public Sub AddToolbar()
        Dim imgFileName As String = ""

        On Error GoTo ErrorHandler
        MyLogger.Start("ToolbarID=" & ToolbarID)
        Dim imgFileNameSmall As String = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.ToolbarSmall.bmp")
        imgFileName = Bmp.CreateFileFromResourceBitmap("Jalranix.PDM.CAD.SolidWorksAddIn.ToolbarLarge.bmp")
        ToolbarID = SwApp.AddToolbar4(AddinID, SWADDIN_GUI_MENU_NAME, imgFileNameSmall, imgFileName, 0, 15)

        AddToolbarCommands()

        MyLogger.End("ToolbarID=" & ToolbarID)
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' The third argument is the button's index into the toolbar image strip. Indices run 0 to 7
    ''' here, so the images in the strip must follow this same order. Only these eight commands get
    ''' buttons, and they reuse the same callback and enable names as the matching menu items.
    ''' </summary>
    Public Sub AddToolbarCommands()
        On Error GoTo ErrorHandler
        MyLogger.Start("ToolbarID=" & ToolbarID)

        Dim BRET As Boolean
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 0, "MenuItemConnect_callback", "MenuItemConnect_enable", SWADDIN_GUI_CMD_NAME_LOGIN, SWADDIN_GUI_CMD_DESC_LOGIN)
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 1, "MenuItemDisConnect_callback", "MenuItemDisConnect_enable", SWADDIN_GUI_CMD_NAME_LOGOUT, SWADDIN_GUI_CMD_DESC_LOGOUT)

        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 2, "MenuItemCheckIn_callback", "MenuItemCheckIn_enable", SWADDIN_GUI_CMD_NAME_CHECKIN, SWADDIN_GUI_CMD_DESC_CHECKIN)
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 3, "MenuItemCheckOut_callback", "MenuItemCheckOut_enable", SWADDIN_GUI_CMD_NAME_CHECKOUT, SWADDIN_GUI_CMD_DESC_CHECKOUT)
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 4, "MenuItemUndoCheckOut_callback", "MenuItemUndoCheckOut_enable", SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT, SWADDIN_GUI_CMD_DESC_UNDOCHECKOUT)

        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 5, "MenuItemAddFiles_callback", "MenuItemAddFiles_enable", SWADDIN_GUI_CMD_NAME_ADDFILES, SWADDIN_GUI_CMD_DESC_ADDFILES)
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 6, "MenuItemOpenFile_callback", "MenuItemOpenFile_enable", SWADDIN_GUI_CMD_NAME_OPENFILE, SWADDIN_GUI_CMD_DESC_OPENFILE)
        BRET = SwApp.AddToolbarCommand2(AddinID, ToolbarID, 7, "MenuItemPlaceFile_callback", "MenuItemPlaceFile_enable", SWADDIN_GUI_CMD_NAME_PLACEFILE, SWADDIN_GUI_CMD_DESC_PLACEFILE)

        MyLogger.End("ToolbarID=" & ToolbarID)
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Passes ToolbarID as stored by AddToolbar. If AddToolbar never ran, it is still -1 here.
    ''' </summary>
    Public Sub RemoveToolbar()
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        Dim BRET As Boolean
        BRET = SwApp.RemoveToolbar2(AddinID, ToolbarID)

        MyLogger.End("bRet=" & BRET)
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

#End Region

#Region "Various GUI Commands"

    ''' <summary>
    ''' Shows the Info Dialog of the Productstream
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowInfoDialog()
        Dim BRET As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' Both checks cover the case, seen in New, where the accessor has no connection object.
        ' The info call is then skipped without an error.
        If Not IsNothing(PDM) Then
            If Not IsNothing(PDM.Connection) Then
                PDM.Connection.Info()
            End If
        End If

        MyLogger.End("bRet=" & BRET)
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

#End Region

#Region "SolidWorks Event Handler Management"

    ''' <summary>
    ''' Attaches the application handler first. It then walks the documents SolidWorks reports,
    ''' starting at SW_GetFirstDocument and following GetNext. The ExistsEventHandler test keeps a
    ''' repeated call from creating a second handler for a document that already has one.
    ''' </summary>
    Friend Sub AttachEventHandlers()
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        Dim ModelDoc As SwModelDocWrapper

        'Attach the Application Event Handlers
        AttachAppEventHandler()

        'Attach all subordinate Event Handlers
        ModelDoc = SwDocMainFuncs.SW_GetFirstDocument()
        While ModelDoc IsNot Nothing
            If Not ExistsEventHandler(ModelDoc) Then
                AttachModelDocEventHandler(ModelDoc)
            End If
            ModelDoc = ModelDoc.GetNext()
        End While

        MyLogger.End("")
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' The keys are copied to an array first because entries are removed inside the loop, and a
    ''' Hashtable cannot be changed while its own key collection is being enumerated.
    ''' </summary>
    Friend Sub DetachEventHandlers()
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        Dim Handler As SwEventHandler
        Dim ModelDoc As SwModelDocWrapper
        Dim KeyArray As Object()
        Dim i As Integer

        'Detach the Application Event Handlers
        DetachAppEventHandler()

        'Detach all subordinate Event Handlers. Use keys instead
        '     of curdocument, since it sets curdocument to nothing
        '     when it runs when single documents are closed.
        i = OpenDocs.Count
        If (i > 0) Then
            ' The array is sized to Count - 1, which gives exactly Count slots. For example, 3
            ' entries give indices 0 to 2 for CopyTo.
            ReDim KeyArray(i - 1)
            OpenDocs.Keys.CopyTo(KeyArray, 0)

            'remove all eventhandlers
            For Each ModelDoc In KeyArray
                If Not IsNothing(ModelDoc) Then
                    Handler = CType(OpenDocs.Item(ModelDoc), SwEventHandler)
                    ' Here every handler is detached through the base SwEventHandler type.
                    ' DetachModelDocEventHandler instead casts to the concrete part, assembly or
                    ' drawing type first.
                    Handler.DetachEventHandlers()
                    CType(Handler, SwDocumentEventHandler).Terminate()
                    Handler = Nothing
                    OpenDocs.Remove(ModelDoc)
                    ModelDoc = Nothing
                End If
            Next
        End If

        MyLogger.End("")
        Exit Sub
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Picks the handler class from the document type, finds the matching PDM document, then
    ''' initialises the handler, attaches it and records it in OpenDocs. It returns the new handler,
    ''' or Nothing when the argument is Nothing or a handler already exists.
    ''' </summary>
    Friend Function AttachModelDocEventHandler(ByVal swModelDoc As SwModelDocWrapper) As SwDocumentEventHandler
        Dim ModelDocHandler As SwDocumentEventHandler = Nothing
        Dim PDMDocument As Jalranix.PDM.TypeLibrary.IDocument = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not IsNothing(swModelDoc) Then
            If Not ExistsEventHandler(swModelDoc) Then
                Select Case swModelDoc.Get_Type()
                    Case SwConst.swDocumentTypes_e.swDocPART
                        ModelDocHandler = New SwPartEventHandler()
                    Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                        ModelDocHandler = New SwAssemblyEventHandler()
                    Case SwConst.swDocumentTypes_e.swDocDRAWING
                        ModelDocHandler = New SwDrawingEventHandler()
                End Select

                'get PDM Document
                If Not IsNothing(PDM) Then
                    Dim FullPath As String = swModelDoc.GetPathName()
                    ' GetPathName gives an empty string for a document that has no file yet. The
                    ' title is then used as the lookup key for PDM.GetDocument.
                    If FullPath = "" Then
                        FullPath = swModelDoc.GetTitle()
                    End If
                    PDMDocument = PDM.GetDocument(FullPath)
                End If

                ' Init receives this add-in, the application, the document and its PDM
                ' counterpart. The PDM counterpart stays Nothing when PDM is Nothing.
                ' GetEventHandler later matches on the document and on that PDM document.
                ModelDocHandler.Init(Me, SwApp, swModelDoc, PDMDocument)
                ModelDocHandler.AttachEventHandlers()

                ' The wrapper becomes the key, so a later DetachModelDocEventHandler call must
                ' pass a key that the Hashtable treats as the same one.
                OpenDocs.Add(swModelDoc, ModelDocHandler)
            End If
        End If

        MyLogger.End("")
        Return ModelDocHandler
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Looks up the handler by wrapper and detaches its events through the concrete type for its
    ''' DocType. It then terminates the handler and removes the OpenDocs entry. It returns False
    ''' only for a Nothing argument and True otherwise.
    ''' </summary>
    Friend Function DetachModelDocEventHandler(ByVal swModelDoc As SwModelDocWrapper) As Boolean
        Dim pAssemblyHandler As SwAssemblyEventHandler = Nothing
        Dim pPartHandler As SwPartEventHandler = Nothing
        Dim pDrawHandler As SwDrawingEventHandler = Nothing
        Dim pHandler As SwDocumentEventHandler = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If IsNothing(swModelDoc) Then
            DetachModelDocEventHandler = False
        Else
            pHandler = CType(OpenDocs.Item(swModelDoc), SwDocumentEventHandler)
            Select Case pHandler.DocType
                Case swDocumentTypes_e.swDocPART
                    pPartHandler = CType(pHandler, Jalranix.PDM.CAD.SolidWorksAddIn.SwPartEventHandler)
                    pPartHandler.DetachEventHandlers()
                Case swDocumentTypes_e.swDocASSEMBLY
                    pAssemblyHandler = CType(pHandler, Jalranix.PDM.CAD.SolidWorksAddIn.SwAssemblyEventHandler)
                    pAssemblyHandler.DetachEventHandlers()
                Case swDocumentTypes_e.swDocDRAWING
                    pDrawHandler = CType(pHandler, Jalranix.PDM.CAD.SolidWorksAddIn.SwDrawingEventHandler)
                    pDrawHandler.DetachEventHandlers()
            End Select
            pPartHandler = Nothing
            pAssemblyHandler = Nothing
            pDrawHandler = Nothing
            If Not IsNothing(pHandler) Then
                pHandler.Terminate()
                pHandler = Nothing
            End If
            OpenDocs.Remove(swModelDoc)
            ' Clears only the local ByVal parameter. The caller's reference is not affected.
            swModelDoc = Nothing
            DetachModelDocEventHandler = True
        End If

        MyLogger.End("bRet=" & DetachModelDocEventHandler)
        Return DetachModelDocEventHandler
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Creates a new application handler on each call. Document and PDM document are passed as
    ''' Nothing because it is not tied to one file. When SwApp is Nothing, the current
    ''' AppEventHandler is returned unchanged, which is why ConnectToSW sets SwApp before attaching.
    ''' </summary>
    Friend Function AttachAppEventHandler() As SwApplicationEventHandler
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not IsNothing(SwApp) Then
            AppEventHandler = New SwApplicationEventHandler()
            AppEventHandler.Init(Me, SwApp, Nothing, Nothing)
            AppEventHandler.AttachEventHandlers()
        End If

        MyLogger.End("")
        Return AppEventHandler
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns False without touching the handler when SwApp is Nothing. Otherwise it detaches,
    ''' clears the handler's Callbacks, drops the reference and returns True. DisconnectFromSW
    ''' reaches it through DetachEventHandlers before it clears SwApp.
    ''' </summary>
    Friend Function DetachAppEventHandler() As Boolean
        MyLogger.Start("")

        If IsNothing(SwApp) Then
            DetachAppEventHandler = False
        Else
            AppEventHandler.DetachEventHandlers()
            AppEventHandler.Callbacks = Nothing
            AppEventHandler = Nothing
            DetachAppEventHandler = True
        End If

        MyLogger.End("")
        Return DetachAppEventHandler
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Nothing before ConnectToSW has attached handlers and after DetachAppEventHandler has run.
    ''' </summary>
    Friend ReadOnly Property ApplicationEventhandler() As SwApplicationEventHandler
        Get
            Return AppEventHandler
        End Get
    End Property

    'Get eventhandler associated with a given modeldoc
    Friend Function GetEventHandler(ByVal ModelDoc As SwModelDocWrapper) As SwDocumentEventHandler
        ' A linear search over the values in OpenDocs. When a match is found, EventHandler keeps
        ' the handler that was found. Each non-match resets it to Nothing, so Nothing is returned
        ' when no handler matches or the argument is Nothing.
        Dim EventHandler As SwDocumentEventHandler = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(ModelDoc)=" & IsNothing(ModelDoc))
        If Not IsNothing(ModelDoc) Then
            'Find the eventhandler associated with this modeldoc
            Dim swModelDoc As SwModelDocWrapper
            Dim EventHandlerObj As Object
            Dim EventHandlers As Object()
            Dim EventHandlerCount As Integer

            EventHandlerCount = OpenDocs.Count
            If EventHandlerCount > 0 Then
                ReDim EventHandlers(EventHandlerCount - 1)
                ' Copying the values into an array gives a fixed snapshot to loop over.
                OpenDocs.Values.CopyTo(EventHandlers, 0)
                For Each EventHandlerObj In EventHandlers
                    If Not IsNothing(EventHandlerObj) Then
                        EventHandler = CType(EventHandlerObj, SwDocumentEventHandler)
                        If Not IsNothing(EventHandler) Then
                            swModelDoc = EventHandler.ModelDoc
                            ' Compares the underlying SolidWorks model objects by reference, not
                            ' the wrappers. Two different wrapper instances for the same document
                            ' therefore still match.
                            If swModelDoc.GetModelDoc() Is ModelDoc.GetModelDoc() Then
                                Exit For
                            End If

                            swModelDoc = Nothing
                            EventHandler = Nothing
                        End If
                    End If
                Next
            End If
        End If
        MyLogger.End("IsNothing(EventHandler)=" & IsNothing(EventHandler))
        Return EventHandler
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    'Get eventhandler associated with a given PDM document
    Friend Function GetEventHandler(ByVal PDMDocument As Jalranix.PDM.TypeLibrary.IDocument) As SwDocumentEventHandler
        ' The same search as the overload above, but matched on the PDM document object by
        ' reference. A separate IDocument instance for the same file would not match.
        Dim EventHandler As SwDocumentEventHandler = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(PDMDocument)=" & IsNothing(PDMDocument))
        If Not IsNothing(PDMDocument) Then
            'Find the eventhandler associated with this PDM document
            Dim doc As Jalranix.PDM.TypeLibrary.IDocument
            Dim EventHandlerObj As Object
            Dim EventHandlers As Object()
            Dim EventHandlerCount As Integer

            EventHandlerCount = OpenDocs.Count
            If EventHandlerCount > 0 Then
                ReDim EventHandlers(EventHandlerCount - 1)
                OpenDocs.Values.CopyTo(EventHandlers, 0)
                For Each EventHandlerObj In EventHandlers
                    If Not IsNothing(EventHandlerObj) Then
                        EventHandler = CType(EventHandlerObj, SwDocumentEventHandler)
                        If Not IsNothing(EventHandler) Then
                            doc = EventHandler.PDMDocument
                            If doc Is PDMDocument Then
                                Exit For
                            End If

                            doc = Nothing
                            EventHandler = Nothing
                        End If
                    End If
                Next
            End If
        End If
        MyLogger.End("IsNothing(EventHandler)=" & IsNothing(EventHandler))
        Return EventHandler
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' True when GetEventHandler finds a handler. AttachEventHandlers and
    ''' AttachModelDocEventHandler use it to avoid a second OpenDocs entry for one document.
    ''' </summary>
    Friend Function ExistsEventHandler(ByVal ModelDoc As SwModelDocWrapper) As Boolean
        Dim eventhandler As SwDocumentEventHandler = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(ModelDoc)=" & IsNothing(ModelDoc))

        eventhandler = GetEventHandler(ModelDoc)
        Dim Success As Boolean = Not IsNothing(eventhandler)

        MyLogger.End("Success=" & Success)
        Return Success
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' The same test keyed by PDM document, and so subject to the same reference comparison.
    ''' </summary>
    Friend Function ExistsEventHandler(ByVal PDMDocument As Jalranix.PDM.TypeLibrary.IDocument) As Boolean
        Dim eventhandler As SwDocumentEventHandler = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(PDMDocument)=" & IsNothing(PDMDocument))

        eventhandler = GetEventHandler(PDMDocument)
        Dim Success As Boolean = Not IsNothing(eventhandler)

        MyLogger.End("Success=" & Success)
        Return Success
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the callbacks of the matching open document's handler. When no open document is tied
    ''' to this PDM document, it builds a standalone SwDocumentCallbacks that holds only the add-in
    ''' and the PDM document. That object is not stored, so each such call makes a new one.
    ''' </summary>
    Friend Function GetDocumentCallbacks(ByVal PDMDocument As Jalranix.PDM.TypeLibrary.IDocument) As SwDocumentCallbacks
        Dim DocumentEventHandler As SwDocumentEventHandler = Nothing
        GetDocumentCallbacks = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(PDMDocument)=" & IsNothing(PDMDocument))

        DocumentEventHandler = GetEventHandler(PDMDocument)
        If IsNothing(DocumentEventHandler) Then
            GetDocumentCallbacks = New SwDocumentCallbacks()
            GetDocumentCallbacks.Init(Me, Nothing, Nothing, PDMDocument)
        Else
            GetDocumentCallbacks = DocumentEventHandler.Callbacks
        End If

        MyLogger.End("IsNothing(DocumentCallbacks)=" & IsNothing(GetDocumentCallbacks))
        Return GetDocumentCallbacks
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Unlike the PDM overload, this returns Nothing when the document has no handler, so callers
    ''' must check for Nothing.
    ''' </summary>
    Friend Function GetDocumentCallbacks(ByVal ModelDoc As SwModelDocWrapper) As SwDocumentCallbacks
        Dim DocumentEventHandler As SwDocumentEventHandler = Nothing
        GetDocumentCallbacks = Nothing

        On Error GoTo ErrorHandler

        MyLogger.Start("IsNothing(ModelDoc)=" & IsNothing(ModelDoc))
        DocumentEventHandler = GetEventHandler(ModelDoc)

        If Not IsNothing(DocumentEventHandler) Then
            GetDocumentCallbacks = DocumentEventHandler.Callbacks
        End If
        MyLogger.End("IsNothing(DocumentCallbacks)=" & IsNothing(GetDocumentCallbacks))
        Return GetDocumentCallbacks
ErrorHandler:
        CentralErrorHandler(True)
        Resume Next
    End Function

#End Region

End Class
