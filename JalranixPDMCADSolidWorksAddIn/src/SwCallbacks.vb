' Holds the enabled states behind the add-in's SolidWorks menu items and runs the actions those
' items trigger. Init stores the add-in instance, which DoOnMenuItemShowInfoDialog and
' Refresh_ActiveDoc_GUI_EnabledStatus later read, so Init must run first. The connect and
' disconnect handlers update the shared PDM_Connected flag through PDM.Connection and then call
' RefreshGUI_EnabledStatus. That method derives every backed menu state from the flag, and
' SolidWorks reads the results through the _Enabled properties. Each handler sends errors to
' CommonHelperFuncs.CentralErrorHandler and then carries on with the next statement.
Imports VB = Microsoft.VisualBasic
Imports SldWorks
Imports SwConst
Imports Jalranix.PDM.TypeLibrary
Imports Jalranix.PDM.Diagnostics

Friend Class SwCallbacks

#Region "Global variables"

#Region "Main Add-In"

    ''' <summary>
    ''' Set only by Init, so Init must have run before any member that reads this field.
    ''' </summary>
    Protected UserAddIn As PsSwAddIn

#End Region 'END: Main Add-In

#Region "SW MenuItem Shell <+++ Here the GUI States get defined +++>"
    'Backing fields for the enabled states of the menu items
    Private Shared MenuItemConnectEnabled As Boolean = True
    ''' <summary>
    ''' The backing fields are Shared, so every instance of the class reads and writes the same
    ''' states. Both connection items start enabled and stay that way until the first
    ''' RefreshGUI_EnabledStatus call makes them mutually exclusive.
    ''' </summary>
    Private Shared MenuItemDisConnectEnabled As Boolean = True
    ''' <summary>
    ''' Open File, Launch and the info dialog start disabled. Only a refresh or a direct property
    ''' assignment turns them on.
    ''' </summary>
    Private Shared MenuItemOpenFileEnabled As Boolean = False
    Private Shared MenuItemLaunchProductstreamEnabled As Boolean = False
    Private Shared MenuItemShowInfoDialogEnabled As Boolean = False

#End Region 'END: SW MenuItem Shell <+++ Here the GUI States get defined +++>

#Region "Other Variables"

    'Centralized logger for current class
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#End Region 'END: Other Variables

#End Region 'END: Global variables

#Region "Global Methods"

    ' *******************************************************************************
    ' BEGIN: Init() Function 
    ' *******************************************************************************
    Public Overridable Function Init(ByVal AddIn As PsSwAddIn) As Boolean

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' Only the reference is stored; no other state is prepared here.
        UserAddIn = AddIn

        MyLogger.End("")
        Return True
' Errors land here. After the central handler runs, Resume Next continues just after the failing
' statement, so execution still moves on toward the normal return.
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function
    ' *******************************************************************************	
    '  END: Init() Function 
    ' *******************************************************************************


#Region "Menu Item Methods and States"

    '---------------------------------------------
    ' BEGIN: MenuItemConnect_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemConnect_Enabled() As Boolean
        Get
            ' Passes straight through to the shared field, so a value set through one instance is
            ' seen by all of them.
            Return MenuItemConnectEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemConnectEnabled = value
        End Set
    End Property

    ' ---------------------------------------------
    ' BEGIN: MenuItemDisConnect_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemDisConnect_Enabled() As Boolean
        Get
            Return MenuItemDisConnectEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemDisConnectEnabled = value
        End Set
    End Property


    '---------------------------------------------
    ' BEGIN: MenuItemCheckIn_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemCheckIn_Enabled() As Boolean
        Get
            ' The getter is fixed to False and the setter discards its value, so Check In stays
            ' disabled whatever a caller assigns. The same holds for every other item below that
            ' has an empty setter.
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    '---------------------------------------------
    ' BEGIN: MenuItemCheckOut_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemCheckOut_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemUndoCheckOut_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemUndoCheckOut_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemAddFiles_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemAddFiles_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemOpenFile_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemOpenFile_Enabled() As Boolean
        Get
            ' Enabled only while PDM_Connected is True, because RefreshGUI_EnabledStatus copies
            ' the flag into this field.
            Return MenuItemOpenFileEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemOpenFileEnabled = value
        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemPlaceFile_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemPlaceFile_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ' ------------------------------------
    ' BEGIN: MenuItemGetLatestVersion_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemGetLatestVersion_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ' ------------------------------------
    ' BEGIN: MenuItemShowHistory_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemShowHistory_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemLaunchProductstream_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemLaunchProductstream_Enabled() As Boolean
        Get
            ' RefreshGUI_EnabledStatus sets this to True whatever the connection state is.
            Return MenuItemLaunchProductstreamEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemLaunchProductstreamEnabled = value
        End Set
    End Property


    ' ------------------------------------
    ' BEGIN: MenuItemGotoWorkingFolder_Enabled
    ' ------------------------------------
    Public Overridable Property MenuItemGotoWorkingFolder_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    '---------------------------------------------
    ' BEGIN: MenuItemRefreshBrowser_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemRefreshBrowser_Enabled() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ' ---------------------------------------------
    ' BEGIN: MenuItemShowInfoDialog_Enabled
    ' ---------------------------------------------
    Public Overridable Property MenuItemShowInfoDialog_Enabled() As Boolean
        Get
            ' Like Launch, this is set True on every refresh, so after the first refresh it stays
            ' enabled in both connection states.
            Return MenuItemShowInfoDialogEnabled
        End Get
        Set(ByVal value As Boolean)
            MenuItemShowInfoDialogEnabled = value
        End Set
    End Property


#End Region 'END: Menu Item Methods and States

#Region "Menu Item Functions"

    ' ---------------------------------------------
    'BEGIN:  DoOnMenuItemConnect
    ' ---------------------------------------------
    Public Overridable Function DoOnMenuItemConnect() As Boolean
        Dim MyDoc As IDocument = Nothing

        On Error GoTo ErrorHandler

        ' The flag is logged before and after the call, so the log shows the transition, for
        ' example False then True on a successful connect.
        MyLogger.Start("PDM_Connected=" & PDM_Connected)

        ' The flag takes the result of Connect directly. The refresh that follows must come after
        ' this assignment, or the menu states would still reflect the old connection.
        PDM_Connected = PDM.Connection.Connect(False)

        RefreshGUI_EnabledStatus()

        MyLogger.End("PDM_Connected=" & PDM_Connected)
        ' Returns the new flag, so True means the connection is now open.
        Return PDM_Connected

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function
    ' ---------------------------------------------
    'END:  DoOnMenuItemConnect
    ' ---------------------------------------------


    ' ---------------------------------------------
    'BEGIN:  DoOnMenuItemDisConnect
    ' ---------------------------------------------
    Public Overridable Function DoOnMenuItemDisConnect() As Boolean
        Dim MyDoc As IDocument = Nothing
        On Error GoTo ErrorHandler
        MyLogger.Start("PDM_Connected=" & PDM_Connected)

        ' Disconnect reports success, so its negation is the new state: a successful disconnect
        ' leaves PDM_Connected False.
        PDM_Connected = Not PDM.Connection.Disconnect()

        RefreshGUI_EnabledStatus()
        MyLogger.End("PDM_Connected=" & PDM_Connected)
        ' Returns True when the disconnect succeeded, that is, when the flag is now False.
        Return Not PDM_Connected
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function
    ' ---------------------------------------------
    'END:  DoOnMenuItemDisConnect
    ' ---------------------------------------------


    ' ---------------------------------------------
    ' BEGIN: DoOnMenuItemOpenFile
    ' ---------------------------------------------
    Public Overridable Function DoOnMenuItemOpenFile() As Boolean

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        Dim MyModelWrapper As SwModelDocWrapper = Nothing
        Dim FileName As String = ""
        Dim LastDocExistBeforeOpen As Boolean = False
        Dim Success As Boolean

        MyModelWrapper = SwDocMainFuncs.SW_OpenDoc(FileName, LastDocExistBeforeOpen)

        ' Success depends only on whether SW_OpenDoc returned a wrapper. The file name and the
        ' already-open flag are not read afterwards.
        Success = Not (MyModelWrapper Is Nothing)

        MyLogger.End("Success=" & Success)
        Return Success
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error values in debug mode
    End Function
    ' ---------------------------------------------
    'END: DoOnMenuItemOpenFile
    ' ---------------------------------------------


    ' ---------------------------------------------
    'BEGIN: DoOnMenuItemShowInfoDialog
    ' ---------------------------------------------
    Public Overridable Function DoOnMenuItemShowInfoDialog() As Boolean
        On Error GoTo ErrorHandler

        MyLogger.Start("")

        ' Reads UserAddIn, so this needs Init to have run.
        UserAddIn.ShowInfoDialog()

        MyLogger.End("")
        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function
    ' ---------------------------------------------
    'END: DoOnMenuItemShowInfoDialog
    ' ---------------------------------------------


    ' ---------------------------------------------
    'BEGIN: DoOnMenuItemLaunchProductstream
    ' ---------------------------------------------
    Public Overridable Function DoOnMenuItemLaunchProductstream() As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' Calls PDM.Connection.ToFront and nothing else; neither PDM_Connected nor any menu state
        ' changes.
        PDM.Connection.ToFront()

        MyLogger.End("")
        Return True
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error values in debug mode
    End Function
    ' ---------------------------------------------
    'END: DoOnMenuItemLaunchProductstream
    ' ---------------------------------------------

#End Region 'END: Menu Item Functions


#End Region 'END: Global Methods


    ' ---------------------------------------------
    'BEGIN: RefreshGUI_EnabledStatus
    ' ---------------------------------------------
    Public Overridable Sub RefreshGUI_EnabledStatus()
        ' Sets the enabled states of the menus and toolbars.
        ' Run this every time the connection state changes, so the menu and toolbar state
        ' variables of this class are up to date. SW reads the "_Enabled" properties and does the rest.

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' -----set the states for the menus and toolbars--------
        MenuItemConnect_Enabled = (PDM_Connected = False)
        ' Worked example: when PDM_Connected is True, Connect becomes False while DisConnect and
        ' Open File become True. When it is False the values reverse, so exactly one connection
        ' item is enabled at a time.
        MenuItemDisConnect_Enabled = PDM_Connected
        MenuItemOpenFile_Enabled = PDM_Connected
        ' These two are enabled whether or not a connection exists.
        MenuItemShowInfoDialog_Enabled = True
        MenuItemLaunchProductstream_Enabled = True

        MyLogger.End("")
        ' Exit Sub keeps the normal path from falling into the handler below.
        Exit Sub
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error values in debug mode
    End Sub


    ''' <summary>
    ''' Forwards the three flags to the per-document callbacks of the active document, whose own
    ''' RefreshGUI_EnabledStatus decides the states. If there is no active document, or the add-in
    ''' returns no callbacks for it, nothing happens. Unlike the methods above, this method has no
    ''' On Error handler, so errors reach the caller.
    ''' </summary>
    Public Sub Refresh_ActiveDoc_GUI_EnabledStatus(Optional ByVal IsOnActiveDocChange As Boolean = False, _
                                                   Optional ByVal IsOnLastDocDestroy As Boolean = False, _
                                                   Optional ByVal AnyUnknownDocInStructure As Boolean = False)

        Dim MyDocCallbacks As SwDocumentCallbacks
        Dim MyActiveDocWrapper As SwModelDocWrapper = SwDocMainFuncs.SW_GetActiveDoc()

        If Not IsNothing(MyActiveDocWrapper) Then

            ' UserAddIn maps the active document wrapper to its callbacks object, so Init must
            ' have run before this call.
            MyDocCallbacks = UserAddIn.GetDocumentCallbacks(MyActiveDocWrapper)

            If Not IsNothing(MyDocCallbacks) Then
                MyDocCallbacks.RefreshGUI_EnabledStatus(IsOnActiveDocChange, IsOnLastDocDestroy, AnyUnknownDocInStructure)
            End If
        End If
    End Sub

End Class
