' Forwards menu clicks and menu-state queries from the add-in host to one of two handler objects
' kept in fields. Init supplies the application event handler, and SetActiveDocEventhandler
' supplies the document event handler. Init has to run before an enable query arrives while no
' document handler is set, because that path reads AppEventHandler.Callbacks directly. Setting the
' document handler back to Nothing returns all routing to the application handler. Command
' callbacks log Start and End around the call. Enable callbacks do no logging and turn the chosen
' callbacks object's Enabled flag into 1 or 0.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports log4net

Imports Jalranix.Logging
Imports Jalranix.PDM.Utility

''' <summary>
''' Routes each menu command and each menu enable query to the current handler. The active
''' document's handler is used when one is set; otherwise the application handler answers the
''' enable queries and the commands that need no document. Every method traps errors with On
''' Error. After CentralErrorHandler, Resume Next carries on with the statement after the failing
''' one.
''' </summary>
Public Class SwAddInCallbacks

    Private UserAddIn As PsSwAddIn

    ''' <summary>
    ''' Set by Init. It is consulted only while ActiveDocEventHandler is Nothing, and the commands
    ''' that need a document never fall back to it.
    ''' </summary>
    Private AppEventHandler As SwApplicationEventHandler = Nothing
    ''' <summary>
    ''' Set by SetActiveDocEventhandler. Whenever it is not Nothing it wins in every routing method,
    ''' so it keeps receiving commands and enable queries until it is replaced or cleared.
    ''' </summary>
    Private ActiveDocEventHandler As SwDocumentEventHandler = Nothing
    ''' <summary>
    ''' GetCurrentMethod inside a Shared field initializer returns the type's shared constructor, so
    ''' DeclaringType is SwAddInCallbacks and one logger serves all instances.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Function Init(ByVal AddIn As PsSwAddIn, ByVal EventHandler As SwApplicationEventHandler) As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        UserAddIn = AddIn
        AppEventHandler = EventHandler

        MyLogger.End("")
        ' Return leaves before the Error_Handler label, which is reached only through On Error.
        Return True
Error_Handler:
        CentralErrorHandler(True)
        ' If an assignment fails, Resume Next moves on to the next statement, so Init still
        ' reaches Return True. A True result alone does not show that both fields were set.
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Sub SetActiveDocEventhandler(ByVal DocEventHandler As SwDocumentEventHandler)

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Nothing is accepted here and switches every router back to the application handler. The
        ' new handler is not compared with the old one.
        ActiveDocEventHandler = DocEventHandler

        MyLogger.End("")
        ' Exit Sub keeps normal flow from running into Error_Handler.
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Sub RefreshGUI_EnabledStatus()

        On Error GoTo Error_Handler
        MyLogger.Start("")


        ' The document handler is tried first and is called with all three arguments False. The
        ' application handler's variant takes no arguments. With neither handler set, the call
        ' does nothing.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                Call AppEventHandler.Callbacks.RefreshGUI_EnabledStatus()
            End If
        Else
            Call ActiveDocEventHandler.Callbacks.RefreshGUI_EnabledStatus(False, False, False)
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
#Region "Menu Item Callbacks"
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemConnect_callback()

        'This command is used for both: the "Connect" and the "Disconnect" case
        'NOTE: May be called both at SW-App and Doc level (i.e. with or without and active and loaded CAD file)

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")


        ' Lookup order is the document handler, then the application handler, then nothing.
        ' Connect is one of five commands that accept the application handler, along with
        ' DisConnect, OpenFile, ShowInfoDialog and LaunchProductstream.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                bRet = AppEventHandler.Callbacks.DoOnMenuItemConnect()
            End If
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemConnect()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemConnect_callback (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemDisConnect_callback()

        'This command is used for both: the "Connect" and the "Disconnect" case
        'NOTE: May be called both at SW-App and Doc level (i.e. with or without and active and loaded CAD file)

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")
        
        ' Uses the same two-level lookup as MenuItemConnect_callback but calls
        ' DoOnMenuItemDisConnect, so the two menu items reach separate handler methods here.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                bRet = AppEventHandler.Callbacks.DoOnMenuItemDisConnect()
            End If
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemDisConnect()
        End If
        
        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemDisConnect_callback (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemCheckIn_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")
        
        ' Only a document handler can run check-in. With no active document handler the click is
        ' dropped even when AppEventHandler is set. The other document-only commands are CheckOut,
        ' UndoCheckOut, AddFiles, PlaceFile, RefreshBrowser and GotoWorkingFolder.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemCheckIn()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemCheckIn_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemCheckOut_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Check-out is document-only, like check-in. This callback is a Sub, so nothing is
        ' returned to the host.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemCheckOut()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemCheckOut_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemUndoCheckOut_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' There is no application-level fallback, so with ActiveDocEventHandler Nothing this sub
        ' only logs Start and End.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemUndoCheckOut()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemUndoCheckOut_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemAddFiles_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Adding files goes to the active document handler only, and the application handler is
        ' not consulted.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemAddFiles()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemAddFiles_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemOpenFile_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Opening a file works without a document: the application handler's DoOnMenuItemOpenFile
        ' runs when no document handler is set.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                bRet = AppEventHandler.Callbacks.DoOnMenuItemOpenFile()
            End If
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemOpenFile()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemOpenFile_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemPlaceFile_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Placing a file needs the active document handler, and nothing happens without one.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemPlaceFile()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemPlaceFile_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemRefreshBrowser_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Refreshing from here goes through the document handler's callbacks only, never the
        ' application handler's.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemRefreshBrowser()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemRefreshBrowser_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemShowInfoDialog_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Falls back to the application handler, so the info dialog can open when no document
        ' handler is set.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                bRet = AppEventHandler.Callbacks.DoOnMenuItemShowInfoDialog()
            End If
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemShowInfoDialog()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemShowInfoDialog_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemLaunchProductstream_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Like ShowInfoDialog, this has an application-level fallback and works with no document
        ' loaded.
        If IsNothing(ActiveDocEventHandler) Then
            If IsNothing(AppEventHandler) Then
                'Do nothing
            Else
                bRet = AppEventHandler.Callbacks.DoOnMenuItemLaunchProductstream()
            End If
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemLaunchProductstream()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemLaunchProductstream_callback (EventHandler as ..)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MenuItemGotoWorkingFolder_callback()

        Dim bRet As Boolean

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Only the document handler is used here, whatever the trailing note says. With no
        ' document handler the command does nothing.
        If IsNothing(ActiveDocEventHandler) Then
            'Do nothing
        Else
            bRet = ActiveDocEventHandler.Callbacks.DoOnMenuItemGotoWorkingFolder()
        End If

        MyLogger.End("")
        Exit Sub
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Sub 'MenuItemGotoWorkingFolder_callback (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
#End Region
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
#Region "Menu Item Enabling Callbacks"
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemConnect_enable() As Integer

        ' Starts as Nothing. If no handler supplies callbacks it stays Nothing, and the function
        ' returns Integer's default of 0.
        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' AppEventHandler is not tested for Nothing here, unlike in the command callbacks. Trace
        ' with both handlers Nothing: reading AppEventHandler.Callbacks raises, Error_Handler
        ' resumes after that assignment, SwCallbacks is still Nothing, and the function returns 0.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemConnect_Enabled Then
                ' 1 means enabled and 0 means disabled. The value mirrors MenuItemConnect_Enabled
                ' of whichever callbacks object was picked.
                MenuItemConnect_enable = 1
            Else
                MenuItemConnect_enable = 0
            End If
        End If

        ' Exit Function keeps the normal path out of Error_Handler.
        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemConnect_enable (Callback of neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemDisConnect_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' Connect and DisConnect read separate flags from the same callbacks object, so the two
        ' items can be enabled or disabled independently.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemDisConnect_Enabled Then
                MenuItemDisConnect_enable = 1
            Else
                MenuItemDisConnect_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemDisConnect_enable (Callback of neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemCheckIn_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' This query falls back to the application callbacks even though the CheckIn command runs
        ' only through a document handler. With no document handler, the application-level
        ' MenuItemCheckIn_Enabled flag decides the state.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemCheckIn_Enabled Then
                MenuItemCheckIn_enable = 1
            Else
                MenuItemCheckIn_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemCheckIn_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemCheckOut_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' Uses the document handler's callbacks if one is set, otherwise the application
        ' handler's, the same as for check-in.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemCheckOut_Enabled Then
                MenuItemCheckOut_enable = 1
            Else
                MenuItemCheckOut_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemCheckOut_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemUndoCheckOut_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' Undo check-out likewise reads the application-level flag when no document handler is
        ' set.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemUndoCheckOut_Enabled Then
                MenuItemUndoCheckOut_enable = 1
            Else
                MenuItemUndoCheckOut_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemUndoCheckOut_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemAddFiles_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' The AddFiles state comes from the same callbacks object the other queries use at that
        ' moment.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemAddFiles_Enabled Then
                MenuItemAddFiles_enable = 1
            Else
                MenuItemAddFiles_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemAddFiles_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemOpenFile_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' Here the lookup matches the command: both use the application handler when no document
        ' handler is set.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemOpenFile_Enabled Then
                MenuItemOpenFile_enable = 1
            Else
                MenuItemOpenFile_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemOpenFile_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemPlaceFile_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' PlaceFile's menu state can come from the application callbacks, although the command
        ' itself needs a document handler.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemPlaceFile_Enabled Then
                MenuItemPlaceFile_enable = 1
            Else
                MenuItemPlaceFile_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemPlaceFile_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemRefreshBrowser_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' The same lookup and 1 or 0 mapping as the other enable queries, driven by
        ' MenuItemRefreshBrowser_Enabled.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemRefreshBrowser_Enabled Then
                MenuItemRefreshBrowser_enable = 1
            Else
                MenuItemRefreshBrowser_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemRefreshBrowser_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemShowInfoDialog_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' With the document handler cleared, the info dialog's state follows the application
        ' callbacks, matching its command.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemShowInfoDialog_Enabled Then
                MenuItemShowInfoDialog_enable = 1
            Else
                MenuItemShowInfoDialog_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemShowInfoDialog_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemLaunchProductstream_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' The same document-then-application lookup as the LaunchProductstream command.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemLaunchProductstream_Enabled Then
                MenuItemLaunchProductstream_enable = 1
            Else
                MenuItemLaunchProductstream_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemLaunchProductstream_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MenuItemGotoWorkingFolder_enable() As Integer

        Dim SwCallbacks As SwCallbacks

        On Error GoTo Error_Handler

        ' If SwCallbacks ends up Nothing, the result stays 0, so a missing callbacks object reads
        ' as disabled.
        If IsNothing(ActiveDocEventHandler) Then
            SwCallbacks = AppEventHandler.Callbacks
        Else
            SwCallbacks = ActiveDocEventHandler.Callbacks
        End If

        If Not IsNothing(SwCallbacks) Then
            If SwCallbacks.MenuItemGotoWorkingFolder_Enabled Then
                MenuItemGotoWorkingFolder_enable = 1
            Else
                MenuItemGotoWorkingFolder_enable = 0
            End If
        End If

        Exit Function
Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function 'MenuItemGotoWorkingFolder_enable (EventHandler as neutral function)
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
#End Region
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
End Class
