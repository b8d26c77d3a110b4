' Binds a SolidWorks part document's events to the shared handling in SwDocumentEventHandler. Init
' takes the PartDoc out of the SwPartDocWrapper it is given and only then calls the base Init, so
' the Handles bindings below are live before the base setup runs. DetachEventHandlers clears the
' field before the base detaches its own handlers. Each event handler passes its arguments to the
' matching OnDocument method and returns that method's result to SolidWorks.
Option Strict Off

Imports System.Reflection
Imports Jalranix.Logging

Friend Class SwPartEventHandler
    Inherits SwDocumentEventHandler
    ''' <summary>
    ''' One shared logger per class, keyed on the type that declares this field, which reflection
    ''' finds when the class is first used.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    'Hosted object
    Private WithEvents PartDoc As SldWorks.PartDoc

    Sub New()
        MyBase.New()
        PartDoc = Nothing
    End Sub

    Public Overrides Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As TypeLibrary.IDocument) As Boolean
        ' Errors go to the central handler, and Resume Next carries on with the following
        ' statement, so Init still reaches Init = True after a failed step. If the cast of Model
        ' fails, PartDoc stays Nothing and the base Init still runs.
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        ' Model must be an SwPartDocWrapper. Assigning the WithEvents field is what attaches every
        ' Handles PartDoc handler below.
        PartDoc = CType(Model, SwPartDocWrapper).GetPartDoc
        MyBase.Init(AddIn, EventsApp, Model, PDMDocument)
        MyLogger.End("")
        Init = True
        Exit Function
ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Dropping the WithEvents field removes every Handles binding to its events.
    ''' </summary>
    Public Overrides Function DetachEventHandlers() As Boolean
        PartDoc = Nothing
        Return MyBase.DetachEventHandlers()
    End Function

    ''' <summary>
    ''' InvalidCastException is logged, cleared and answered with True. Any other exception, or none
    ''' at all, is logged and passed to CentralErrorHandler, and False is returned.
    ''' </summary>
    Private Function ModuleErrorHandler() As Boolean
        Dim ErrMessage As String = ""
        Dim ErrType As String = ""
        Dim ErrSource As String = ""
        Dim ErrObj As System.Exception = Err.GetException
        Dim RetryLastAction As Boolean = False
        If Not IsNothing(ErrObj) Then
            Select Case ErrObj.GetType
                Case GetType(System.InvalidCastException)
                    ' We may hit this error after disposing the hosted object
                    RetryLastAction = True
                    ErrType = ErrObj.GetType.ToString
                    ErrSource = ErrObj.Source
                    MyLogger.Info("[Error -X-]Type=""" & ErrType & """" & vbTab & "(Source=" & ErrSource & ")")
                Case Else
                    ErrType = ErrObj.GetType.ToString
                    ErrSource = ErrObj.Source
                    MyLogger.Info("Unexpected ErrType Type=""" & ErrType & """" & vbTab & "(Source=" & ErrSource & ")")
            End Select
        Else
            MyLogger.Info("Unexpected ErrType 'Nothing'")
        End If
        If RetryLastAction = True Then
            Err.Clear()    ' this error has been handled silently
        Else
            CommonHelperFuncs.CentralErrorHandler(True)
        End If
        Return RetryLastAction
    End Function

    ''' <summary>
    ''' The Integer returned here becomes the notification's return value to SolidWorks.
    ''' </summary>
    Private Function PartDoc_AddItemNotify(ByVal EntityType As Integer, ByVal itemName As String) As Integer Handles PartDoc.AddItemNotify
        PartDoc_AddItemNotify = OnDocumentAddItem(EntityType, itemName)
    End Function

    Private Function PartDoc_RenameItemNotify(ByVal EntityType As Integer, ByVal oldName As String, ByVal NewName As String) As Integer Handles PartDoc.RenameItemNotify
        PartDoc_RenameItemNotify = OnDocumentRenameItem(EntityType, oldName, NewName)
    End Function

    Private Function PartDoc_DeleteItemNotify(ByVal EntityType As Integer, ByVal itemName As String) As Integer Handles PartDoc.DeleteItemNotify
        PartDoc_DeleteItemNotify = OnDocumentDeleteItem(EntityType, itemName)
    End Function

    Private Function PartDoc_ModifyNotify() As Integer Handles PartDoc.ModifyNotify
        PartDoc_ModifyNotify = OnDocumentModify()
    End Function

    Private Function PartDoc_FileReloadNotify() As Integer Handles PartDoc.FileReloadNotify
        PartDoc_FileReloadNotify = OnDocumentReload()
    End Function

    Private Function PartDoc_FileSavePostNotify(ByVal saveType As Integer, ByVal FileName As String) As Integer Handles PartDoc.FileSavePostNotify
        PartDoc_FileSavePostNotify = OnDocumentSave(saveType, FileName)
    End Function

    Private Function PartDoc_DestroyNotify() As Integer Handles PartDoc.DestroyNotify
        PartDoc_DestroyNotify = OnDocumentDestroy()
    End Function
End Class
