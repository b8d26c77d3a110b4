' Receives SolidWorks assembly document events through the WithEvents AssemblyDoc field and hands
' each one to a base-class method (OnDocumentAddItem, OnDocumentSave, OnDocumentDestroy and so
' on), returning that method's result. Init takes the assembly interface out of the
' SwAssemblyDocWrapper before running the base Init, and DetachEventHandlers clears the field
' before delegating. ModuleErrorHandler treats an InvalidCastException as retryable: it clears Err
' and returns True, and any other error goes to CentralErrorHandler. The two in-context edit
' handlers have empty bodies and return 0.
Imports VB = Microsoft.VisualBasic

Imports log4net

Imports Jalranix.Logging
Imports Jalranix.PDM.Utility

Friend Class SwAssemblyEventHandler
    Inherits SwDocumentEventHandler

    ''' <summary>
    ''' Assigned by Init. While it holds an assembly, the Handles methods below receive that
    ''' assembly's events.
    ''' </summary>
    Private WithEvents AssemblyDoc As SldWorks.AssemblyDoc = Nothing
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As TypeLibrary.IDocument) As Boolean
        'REPLICATES the commands for EVERY (active loaded) assembly file of the CURRENT SW session
        'This is the SW document generic EventHandler-CLASS - an instance of which is generated
        'for every loaded document of this CAD type in this session
        'The events are registered for each such single one of them in the document-activate or
        'FileOpenPostNotify() of the applications event handler 
        'or in the bool SwEventHandler.ActiveDocChangeNotify-Sub here upon installation of that class.

        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' CType raises InvalidCastException if Model is not a SwAssemblyDocWrapper, and a Nothing
        ' Model fails on GetAssemblyDoc. Either way, Error_Handler resumes at MyBase.Init and
        ' AssemblyDoc stays Nothing, so no assembly events are bound and Init still returns True.
        Me.AssemblyDoc = CType(Model, SwAssemblyDocWrapper).GetAssemblyDoc()
        ' Runs after the field is set, so the base setup happens with this document's events
        ' already attached.
        MyBase.Init(AddIn, EventsApp, Model, PDMDocument)

        MyLogger.End("")
        Return True

Error_Handler:
        CentralErrorHandler(True)
        Resume Next

    End Function

    ''' <summary>
    ''' Dropping the WithEvents field removes every Handles binding to its events.
    ''' </summary>
    Public Overrides Function DetachEventHandlers() As Boolean
        AssemblyDoc = Nothing
        Return MyBase.DetachEventHandlers()
    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function ModuleErrorHandler() As Boolean

        'NOTE: A. this function is THE ACCESS VIOLATION error handler and is found in very document TYPE specific
        'eventhandler
        'B. (Re)Throwing exceptions is only applicable if NOT retry of a command is intended


        Dim retry As Boolean
        Dim ExceptType As String = ""
        Dim ExceptSource As String = ""
        ' Err.GetException gives the exception behind the current Err state, or Nothing when no
        ' error is active. The Nothing case goes to CentralErrorHandler.
        Dim ex As Exception = Err.GetException 'If an active Exception object exists.

        retry = False
        ' The type test is exact: Is compares the Type objects, so a class derived from
        ' InvalidCastException is not treated as retryable.
        If (ex IsNot Nothing) AndAlso (ex.GetType Is GetType(InvalidCastException)) Then
            retry = True
            ExceptType = ex.GetType.ToString()
            ExceptSource = ex.Source
            MyLogger.Info("[Error -X-]Type=""" & ExceptType & """" & vbTab & "(Source=" & ExceptSource & ")")
        End If

        If retry Then
            ' On the retry path, clearing Err leaves no error pending and True is returned. Every
            ' other error goes to CentralErrorHandler, and False is returned.
            Err.Clear()
        Else
            CentralErrorHandler(True)
        End If

        Return retry

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    '
    ' SW-Document Events Handling
    '
    Private Function AssemblyDoc_AddItemNotify(ByVal EntityType As Integer, ByVal itemName As String) As Integer Handles AssemblyDoc.AddItemNotify

        ' Each Notify handler passes its arguments unchanged to the matching base-class On...
        ' method and returns that method's Integer to SolidWorks.
        AssemblyDoc_AddItemNotify = OnDocumentAddItem(EntityType, itemName)

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_RenameItemNotify(ByVal EntityType As Integer, ByVal oldName As String, ByVal NewName As String) As Integer Handles AssemblyDoc.RenameItemNotify

        AssemblyDoc_RenameItemNotify = OnDocumentRenameItem(EntityType, oldName, NewName)

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_DeleteItemNotify(ByVal EntityType As Integer, ByVal itemName As String) As Integer Handles AssemblyDoc.DeleteItemNotify

        AssemblyDoc_DeleteItemNotify = OnDocumentDeleteItem(EntityType, itemName)

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_ModifyNotify() As Integer Handles AssemblyDoc.ModifyNotify

        AssemblyDoc_ModifyNotify = OnDocumentModify()

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_ComponentStateChangeNotify2(ByVal componentModel As Object, ByVal CompName As String, ByVal oldCompState As Short, ByVal newCompState As Short) As Integer Handles AssemblyDoc.ComponentStateChangeNotify2

        ' oldCompState and newCompState arrive as Short and are forwarded without conversion.
        AssemblyDoc_ComponentStateChangeNotify2 = OnDocumentStateChange(componentModel, CompName, oldCompState, newCompState)

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_FileReloadNotify() As Integer Handles AssemblyDoc.FileReloadNotify

        AssemblyDoc_FileReloadNotify = OnDocumentReload()

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_FileSavePostNotify(ByVal saveType As Integer, ByVal FileName As String) As Integer Handles AssemblyDoc.FileSavePostNotify

        AssemblyDoc_FileSavePostNotify = OnDocumentSave(saveType, FileName)

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_DestroyNotify() As Integer Handles AssemblyDoc.DestroyNotify

        AssemblyDoc_DestroyNotify = OnDocumentDestroy()

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_BeginInContextEditNotify(ByVal docBeingEdited As Object, ByVal DocType As Integer) As Integer Handles AssemblyDoc.BeginInContextEditNotify

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function AssemblyDoc_EndInContextEditNotify(ByVal docBeingEdited As Object, ByVal DocType As Integer) As Integer Handles AssemblyDoc.EndInContextEditNotify

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
End Class
