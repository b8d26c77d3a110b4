' Connects a drawing document's SolidWorks events to the shared document event logic in the base
' handler. Init takes the raw drawing out of the drawing wrapper and stores it in the WithEvents
' field, which binds the Handles methods below, and then lets the base class finish its setup.
' Each handler forwards its event arguments unchanged to an On* method of the base class and
' returns that method's Integer to SolidWorks. The field is cleared in the constructor and in
' DetachEventHandlers, so the handlers are bound only between Init and detaching.
Imports SwConst
Imports SldWorks
Imports Jalranix.PDM.Addins.logger
Imports Jalranix.PDM.Addins.Logging
Imports System.Runtime.InteropServices.Marshal
Imports Jalranix.PDM.TypeLibrary

Friend Class SwDrawingEventHandler : Inherits SwDocumentEventHandler

#Region " logger variables "

    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#End Region     'logger


    Public Sub New()
        MyBase.New()
        DrawingDoc = Nothing
    End Sub

#Region " event properties "

    'drawing event binding
    Private WithEvents DrawingDoc As SldWorks.DrawingDoc

#End Region

#Region " methods - event attachments "

    ''' <summary>
    ''' Model must be a SwDrawingDocWrapper. Any other wrapper raises InvalidCastException, which
    ''' goes to CentralErrorHandler, and Resume Next then continues into the base Init with the
    ''' field still unset, so the function returns True either way.
    ''' </summary>
    Public Overrides Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As IDocument) As Boolean
        On Error GoTo ErrorHandler : MyLogger.Start("")
        ' The field is set before the base Init runs, so drawing events already reach the handlers
        ' while the base class is still initialising.
        DrawingDoc = CType(Model, SwDrawingDocWrapper).GetDrawingDoc
        MyBase.Init(AddIn, EventsApp, Model, PDMDocument)
        MyLogger.End("")
        Return True
ErrorHandler:
        Call CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Dropping the WithEvents field removes every Handles binding to its events.
    ''' </summary>
    Public Overrides Function DetachEventHandlers() As Boolean
        DrawingDoc = Nothing
        Return MyBase.DetachEventHandlers()
    End Function

#End Region

#Region " methods - sw event handlers "

#Region " - error handler "

    ''' <summary>
    ''' Retries only when the error is exactly System.InvalidCastException. Because types are
    ''' compared by identity, derived exception types do not match. That case is logged with its
    ''' source and Err is cleared. Any other error, or no exception at all, goes to
    ''' CentralErrorHandler and returns False; for example, a COMException runs the central handler
    ''' and gives False.
    ''' </summary>
    Private Function ModuleErrorHandler() As Boolean
        Dim RetryLastAction As Boolean = False
        Dim ExceptionType As String = ""
        Dim ExceptionSource As String = ""

        Dim CurrentException As System.Exception = Err.GetException()

        If Not IsNothing(CurrentException) Then

            If CurrentException.GetType() Is GetType(System.InvalidCastException) Then

                'assume problematic cast into new automation interface
                RetryLastAction = True
                ExceptionType = CurrentException.GetType().ToString()
                ExceptionSource = CurrentException.Source

                MyLogger.Info("[Error -X-]Type=""" & ExceptionType & """" & vbTab & "(Source=" & ExceptionSource & ")")

            End If

        End If

        If RetryLastAction Then

            Err.Clear()

        Else

            'do standard error handler
            Call CentralErrorHandler(True)

        End If

        Return RetryLastAction

    End Function

#End Region

    ''' <summary>
    ''' Forwards the entity type and name of the added item; the base method's Integer becomes the
    ''' event's return value to SolidWorks.
    ''' </summary>
    Private Function DrawingDoc_AddItemNotify(ByVal EntityType As Integer, _
                                                  ByVal itemName As String) As Integer Handles DrawingDoc.AddItemNotify

        Return OnDocumentAddItem(EntityType, itemName)

    End Function

    ''' <summary>
    ''' The old and new names are passed in the order SolidWorks supplies them.
    ''' </summary>
    Private Function DrawingDoc_RenameItemNotify(ByVal EntityType As Integer, _
                                                   ByVal oldName As String, _
                                                   ByVal NewName As String) As Integer Handles DrawingDoc.RenameItemNotify

        Return OnDocumentRenameItem(EntityType, oldName, NewName)

    End Function

    Private Function DrawingDoc_DeleteItemNotify(ByVal EntityType As Integer, _
                                                   ByVal itemName As String) As Integer Handles DrawingDoc.DeleteItemNotify

        Return OnDocumentDeleteItem(EntityType, itemName)

    End Function

    Private Function DrawingDoc_ModifyNotify() As Integer Handles DrawingDoc.ModifyNotify

        Return OnDocumentModify()

    End Function

    Private Function DrawingDoc_FileReloadNotify() As Integer Handles DrawingDoc.FileReloadNotify

        Return OnDocumentReload()

    End Function

    ''' <summary>
    ''' saveType and FileName arrive after the save has finished and are passed on unchanged.
    ''' </summary>
    Private Function DrawingDoc_FileSavePostNotify(ByVal saveType As Integer, ByVal FileName As String) As Integer Handles DrawingDoc.FileSavePostNotify

        Return OnDocumentSave(saveType, FileName)

    End Function

    ''' <summary>
    ''' Destruction of the drawing is reported to the base class through OnDocumentDestroy.
    ''' </summary>
    Private Function DrawingDoc_DestroyNotify() As Integer Handles DrawingDoc.DestroyNotify

        Return OnDocumentDestroy()

    End Function

#End Region

End Class
