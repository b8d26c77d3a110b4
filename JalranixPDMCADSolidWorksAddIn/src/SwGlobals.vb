' Keeps the add-in's process-wide state as module fields visible across the assembly. It holds the
' SolidWorks application object, the PDM accessor with its connection flag, the user-facing texts
' for menus, commands, dialogs and printing, and the printer collection. Nothing here assigns the
' strings, so they stay Nothing until other code fills them.
Imports log4net
Imports SldWorks
Imports SwConst
Imports Jalranix.PDM.Addins.logger
Imports Jalranix.PDM.Addins.Logging

Friend Module SwGlobals

#Region " variables - application properties "

    ''' <summary>
    ''' Shared reference to the SolidWorks application for code anywhere in the assembly.
    ''' </summary>
    Public SwApp As SldWorks.SldWorks

    Public PDM As PsPdmAccessor
    ''' <summary>
    ''' A Boolean defaults to False, so PDM counts as disconnected until code sets this flag.
    ''' </summary>
    Public PDM_Connected As Boolean

    Public SWADDIN_GUI_MENU_NAME As String

    ''' <summary>
    ''' Each command has a name in this list and a description in the next list with the same
    ''' suffix, such as _LOGIN in both.
    ''' </summary>
    Public SWADDIN_GUI_CMD_NAME_LOGIN As String
    Public SWADDIN_GUI_CMD_NAME_LOGOUT As String
    Public SWADDIN_GUI_CMD_NAME_CHECKIN As String
    Public SWADDIN_GUI_CMD_NAME_CHECKOUT As String
    Public SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT As String
    Public SWADDIN_GUI_CMD_NAME_ADDFILES As String
    Public SWADDIN_GUI_CMD_NAME_OPENFILE As String
    Public SWADDIN_GUI_CMD_NAME_PLACEFILE As String
    Public SWADDIN_GUI_CMD_NAME_REFRESHBROWSER As String
    Public SWADDIN_GUI_CMD_NAME_GETLATESTVERSION As String
    Public SWADDIN_GUI_CMD_NAME_SHOWHISTORY As String
    Public SWADDIN_GUI_CMD_NAME_LAUNCHPRODUCTSTREAM As String
    Public SWADDIN_GUI_CMD_NAME_GOTOWORKINGFOLDER As String
    Public SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN As String
    Public SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN As String
    Public SWADDIN_GUI_CMD_NAME_INFO As String

    Public SWADDIN_GUI_CMD_DESC_LOGIN As String
    Public SWADDIN_GUI_CMD_DESC_LOGOUT As String
    Public SWADDIN_GUI_CMD_DESC_CHECKIN As String
    Public SWADDIN_GUI_CMD_DESC_CHECKOUT As String
    Public SWADDIN_GUI_CMD_DESC_UNDOCHECKOUT As String
    Public SWADDIN_GUI_CMD_DESC_ADDFILES As String
    Public SWADDIN_GUI_CMD_DESC_OPENFILE As String
    Public SWADDIN_GUI_CMD_DESC_PLACEFILE As String
    Public SWADDIN_GUI_CMD_DESC_REFRESHBROWSER As String
    Public SWADDIN_GUI_CMD_DESC_GETLATESTVERSION As String
    Public SWADDIN_GUI_CMD_DESC_SHOWHISTORY As String
    Public SWADDIN_GUI_CMD_DESC_LAUNCHPRODUCTSTREAM As String
    Public SWADDIN_GUI_CMD_DESC_GOTOWORKINGFOLDER As String
    Public SWADDIN_GUI_CMD_DESC_EXPANDALLCHILDREN As String
    Public SWADDIN_GUI_CMD_DESC_COLLAPSEALLCHILDREN As String
    Public SWADDIN_GUI_CMD_DESC_INFO As String

    ''' <summary>
    ''' The title and message belong to the same dialog and are read as a pair.
    ''' </summary>
    Public SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_TITLE As String
    Public SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_MESSAGE As String
    Public SWADDIN_DWF_NOTLOADED As String

    Public SWADDIN_GUI_BROWSER_TOOLTIP As String

    ''' <summary>
    ''' Eleven numbered texts, 0 through 10, used for printing.
    ''' </summary>
    Public SWADDIN_PRINT_DOCUMENT_TEXT_0 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_1 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_2 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_3 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_4 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_5 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_6 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_7 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_8 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_9 As String
    Public SWADDIN_PRINT_DOCUMENT_TEXT_10 As String
#End Region

    ''' <summary>
    ''' Created when the module is first used, so unlike the text fields it is not Nothing unless it
    ''' is reassigned.
    ''' </summary>
    Public Printers As New PrintersCollection

    ''' <summary>
    ''' This logger is private to the module, so only code written here logs under the module's
    ''' type.
    ''' </summary>
    Private MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

End Module
