' Wraps a SolidWorks ModelDoc2 so that every call follows one guarded pattern: log the start, skip
' the API call when the hosted object is Nothing, log the end, and on error ask ModuleErrorHandler
' whether to retry. ModuleErrorHandler treats an error with no managed exception, or an
' InvalidCastException, as a sign that the hosted COM object is gone. It then calls
' RefreshHostedObject, which finds the document again by its cached path or title and replaces the
' hosted references; a True result makes the failed statement run again through Resume. The cached
' path and title are refreshed whenever the live values are non-empty, because the refresh depends
' on them. SwPartDocWrapper adds the part-specific object and sends its errors through the same
' handler.
Option Strict Off

Imports System.Reflection
Imports Jalranix.Logging

''' <summary>
''' Base for the part, assembly and drawing wrappers that RefreshHostedObject casts to. Each derived
''' constructor passes its document up as ModelDoc2 and keeps its own typed reference.
''' </summary>
Friend MustInherit Class SwModelDocWrapper
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    'Hosted object
    Private MyModelDoc As SldWorks.ModelDoc2
    ''' <summary>
    ''' Only the field for the document's own type is set: the derived constructor
    ''' sets it, and RefreshHostedObject sets the one matching the refreshed document.
    ''' </summary>
    Protected MyPartDoc As SldWorks.PartDoc
    Protected MyAssemblyDoc As SldWorks.AssemblyDoc
    Protected MyDrawingDoc As SldWorks.DrawingDoc
    'Properties
    Private MyFullName As String
    ''' <summary>
    ''' MyFullName and MyTitle are the keys RefreshHostedObject uses to find the document again.
    ''' They keep their last values even after MyModelDoc becomes Nothing, so a later refresh can
    ''' still try.
    ''' </summary>
    Private MyTitle As String

    Sub New(ByVal ModelDoc As SldWorks.ModelDoc2)
        ' Path and title are read here so that a later refresh has something to look up. With a
        ' Nothing ModelDoc both stay Nothing, which VB string comparison treats as "", so a
        ' refresh finds nothing and returns False.
        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(ModelDoc)=" & IsNothing(ModelDoc))

        MyModelDoc = ModelDoc
        If Not IsNothing(MyModelDoc) Then
            MyFullName = MyModelDoc.GetPathName
            MyTitle = MyModelDoc.GetTitle
        End If

        MyLogger.End("IsNothing(MyModelDoc)=" & IsNothing(MyModelDoc) & _
                     vbTab & "FullName=""" & MyFullName & """" & _
                     vbTab & "Title=""" & MyTitle & """")
        Exit Sub

ErrorHandler:
        ' This error block is repeated in every member. Resume runs the failed statement again
        ' against the refreshed hosted object. Resume Next skips that statement, so the local
        ' result keeps its default value.
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Sub

#Region "Commom code for all derived classes"
    ''' <summary>
    ''' Every error label in these classes calls this handler. Its return value is the caller's
    ''' choice between Resume (True) and Resume Next (False). Each branch leaves Err cleared, so the
    ''' caller resumes with no pending error.
    ''' </summary>
    Public Function ModuleErrorHandler() As Boolean
        ' The calling procedure's name is used only in the log lines.
        Dim CallProcName As String = CommonHelperFuncs.GetCallingProcName("ModuleErrorHandler")
        MyLogger.Start("CallProcName=""" & CallProcName & """")
        Dim MyErr As ErrObject = Err
        ' The number is captured before any Clear, so the end log still shows the original error.
        Dim ErrNumber As Integer = MyErr.Number
        Dim ErrObj As System.Exception = MyErr.GetException
        Dim RetryLastAction As Boolean
        If IsNothing(ErrObj) Then
            'This implication mean that the error was issued from unmanaged code.
            'Some of these errors (the ones that indi)cate that the hosted object was released)
            'For these errors, we accept to refresh the hosted object and return true for retry
            RetryLastAction = RefreshHostedObject()
            MyErr.Clear()    ' this error has been handled silently
        Else
            Select Case ErrObj.GetType
                Case GetType(System.InvalidCastException)
                    'We may hit this error after disposing the hosted object
                    RetryLastAction = RefreshHostedObject()
                    MyErr.Clear()    ' this error has been handled silently

                Case Else
                    ' CentralErrorHandler logs and clears the error, and False is returned, so the
                    ' caller continues with the next statement.
                    CommonHelperFuncs.CentralErrorHandler(True)
            End Select
        End If
        MyLogger.End("CallProcName=""" & CallProcName & """" & _
                     vbTab & "ErrNumber=" & ErrNumber & """" & _
                     vbTab & "RetryLastAction=" & RetryLastAction)
        Return RetryLastAction
    End Function

    ''' <summary>
    ''' The path takes precedence over the title. A saved document is found by its full path among
    ''' the open documents; one with an empty path is found by activating it by title. For example,
    ''' MyFullName "" with MyTitle "Part1" goes to SW_ActivateDoc("Part1", True, 0). If both are
    ''' empty, no lookup happens and the result is False.
    ''' </summary>
    Public Function RefreshHostedObject() As Boolean
        Dim NewModelDoc As SwModelDocWrapper = Nothing
        MyLogger.Start("FullName=""" & MyFullName & """" & _
                       vbTab & "Title=""" & MyTitle & """")
        'Try to refresh the hosted object using either the full path of file name or active document
        If MyFullName <> "" Then
            NewModelDoc = SwDocMainFuncs.SW_GetOpenDocumentByName(MyFullName)
        ElseIf MyTitle <> "" Then
            NewModelDoc = SwDocMainFuncs.SW_ActivateDoc(MyTitle, True, 0)
        End If

        ' When the lookup fails, the hosted document is dropped. Later calls then see Nothing and
        ' return default values instead of raising again.
        If IsNothing(NewModelDoc) Then
            MyModelDoc = Nothing
        Else
            'Refresh the hosted objects
            MyModelDoc = NewModelDoc.GetModelDoc
            ' The caches are taken from the new wrapper so that they match the document that was
            ' actually found.
            MyTitle = NewModelDoc.GetTitle
            MyFullName = NewModelDoc.GetPathName
            ' A type outside these three cases leaves every typed field unchanged. The fields that
            ' are not replaced keep whatever they held before.
            Select Case NewModelDoc.Get_Type
                Case SwConst.swDocumentTypes_e.swDocPART
                    MyPartDoc = CType(NewModelDoc, SwPartDocWrapper).GetPartDoc
                Case SwConst.swDocumentTypes_e.swDocASSEMBLY
                    MyAssemblyDoc = CType(NewModelDoc, SwAssemblyDocWrapper).GetAssemblyDoc
                Case SwConst.swDocumentTypes_e.swDocDRAWING
                    MyDrawingDoc = CType(NewModelDoc, SwDrawingDocWrapper).GetDrawingDoc
            End Select
        End If
        ' Success means only that a ModelDoc2 is hosted again once the refresh is done.
        Dim bRefreshSuccess As Boolean = Not IsNothing(MyModelDoc)
        MyLogger.End("RefreshSuccess=" & bRefreshSuccess & _
                     vbTab & "FullName=""" & MyFullName & """" & _
                     vbTab & "Title=""" & MyTitle & """")
        Return bRefreshSuccess
    End Function

    ''' <summary>
    ''' Sets the cached path that RefreshHostedObject will use, without touching the hosted object.
    ''' </summary>
    Friend Sub SetPathName(ByVal DocPathName As String)
        On Error GoTo ErrorHandler
        MyLogger.Start("FullName=""" & MyFullName & """" & _
                       vbTab & "Title=""" & MyTitle & """")
        ' An unchanged path leaves both caches as they are. A new path also re-reads the title
        ' from the live document, if one is hosted.
        If DocPathName <> MyFullName Then
            MyFullName = DocPathName
            If Not IsNothing(MyModelDoc) Then
                MyTitle = MyModelDoc.GetTitle
            End If
        End If
        MyLogger.End("FullName=""" & MyFullName & """" & _
                       vbTab & "Title=""" & MyTitle & """")
        Exit Sub
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns Nothing after a failed refresh, so callers must check the result before using it.
    ''' </summary>
    Public Function GetModelDoc() As SldWorks.ModelDoc2
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        MyLogger.End("")
        Return MyModelDoc
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the live title, but only a non-empty value replaces the cache. With no hosted
    ''' document it returns "", while MyTitle keeps the last known title for a later refresh.
    ''' </summary>
    Public Function GetTitle() As String
        'Return: Complete document name
        Dim sTitle As String = ""
        On Error GoTo ErrorHandler
        MyLogger.Start("Title=""" & MyTitle & """")
        If IsNothing(MyModelDoc) = False Then
            sTitle = MyModelDoc.GetTitle()

            'Store new value
            If sTitle <> "" Then
                MyTitle = sTitle
            End If
        End If
        MyLogger.End("Title=""" & MyTitle & """")
        Return sTitle
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' A document that has never been saved reports an empty path. Because only non-empty values
    ''' are stored, the cache keeps the previously known path instead of being wiped.
    ''' </summary>
    Public Function GetPathName() As String
        'Return: Complete document path name
        Dim sPathName As String = ""
        On Error GoTo ErrorHandler
        MyLogger.Start("FullName=""" & MyFullName & """")
        If IsNothing(MyModelDoc) = False Then
            sPathName = MyModelDoc.GetPathName()

            'Store new value
            If sPathName <> "" Then
                MyFullName = sPathName
            End If
        End If
        MyLogger.End("FullName=""" & MyFullName & """")
        Return sPathName
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' With no hosted document this returns the enum's default value. RefreshHostedObject's Select
    ''' then matches none of its cases.
    ''' </summary>
    Public Function Get_Type() As SwConst.swDocumentTypes_e
        Dim swDocType As SwConst.swDocumentTypes_e
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            swDocType = MyModelDoc.GetType
        End If

        MyLogger.End("DocType=" & swDocType)
        Return swDocType
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Like the other pass-through members below, a missing hosted document gives the type's
    ''' default: False, 0, "" or Nothing.
    ''' </summary>
    Public Function GetSaveFlag() As Boolean
        Dim bFlag As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            bFlag = MyModelDoc.GetSaveFlag()
        End If

        MyLogger.End("SaveFlag=" & bFlag)
        Return bFlag
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    Public Function GetActiveConfiguration() As Object
        'Returns the active configuration of the document
        Dim ActiveConfig As Object = Nothing
        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(MyModelDoc)=" & IsNothing(MyModelDoc))
        If IsNothing(MyModelDoc) = False Then
            ActiveConfig = MyModelDoc.GetActiveConfiguration
        End If
        MyLogger.End("IsNothing(ActiveConfiguration)=" & IsNothing(ActiveConfig))
        Return ActiveConfig
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' The result goes through WrapModelDoc even when it is Nothing. At the end of the list, the
    ''' caller gets whatever WrapModelDoc returns for Nothing.
    ''' </summary>
    Public Function GetNext() As Object
        'Returns next document from top level (root) of collection 
        'of opened documents in the current SolidWorks session
        Dim NextModelDoc As SldWorks.ModelDoc2 = Nothing
        Dim wModelDoc As Object = Nothing
        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(MyModelDoc)=" & IsNothing(MyModelDoc))

        If IsNothing(MyModelDoc) = False Then
            NextModelDoc = MyModelDoc.GetNext
        End If
        wModelDoc = SwDocMainFuncs.WrapModelDoc(NextModelDoc)

        MyLogger.End("IsNothing(NextModelDoc)=" & IsNothing(NextModelDoc))

        Return wModelDoc
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

#Region "PDM Specific functions"

#Region "External Reference support"
    Public Function GetExternalReferenceName() As String
        'Used in ListExternalFileReferences to specify file external reference of document itself.
        'For example, the name of the document before a save as operation
        Dim ExtRefName As String = ""
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            ExtRefName = MyModelDoc.GetExternalReferenceName()
        End If
        MyLogger.End("DocExternalReferenceName=""" & ExtRefName & """")
        Return ExtRefName
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' The results come back through the ByRef arguments. With no hosted document, or when the call
    ''' is skipped after an error, they keep the values the caller passed in.
    ''' </summary>
    Public Sub ListExternalFileReferences2(ByRef ModelPathName As Object, ByRef ComponentPathName As Object, ByRef Feature As Object, ByRef DataType As Object, ByRef Status As Object, ByRef RefEntity As Object, ByRef FeatCom As Object)
        'Returns information for external references of referenced documents
        'Note that the input arguments should be empty arrays as long as Nothing object 
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            MyModelDoc.ListExternalFileReferences2(ModelPathName, ComponentPathName, Feature, DataType, Status, RefEntity, FeatCom)
        End If
        MyLogger.End("")
        Exit Sub
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Sub

    Public Function ListExternalFileReferencesCount2() As Integer
        Dim ExtRefCount As Integer
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            ExtRefCount = MyModelDoc.ListExternalFileReferencesCount2
        End If
        MyLogger.End("DocExternalFileReferencesCount=" & ExtRefCount)
        Return ExtRefCount
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' The API result is passed on unchanged. It is Nothing when no document is hosted or when the
    ''' call was skipped after an error.
    ''' </summary>
    Public Function GetDependencies2(ByVal TraverseFlag As Boolean, ByVal SearchFlag As Boolean, ByVal AddReadOnlyInfo As Boolean) As Object
        Dim vDeps As Object = Nothing
        On Error GoTo ErrorHandler
        MyLogger.Start("TraverseFlag=" & TraverseFlag & _
                       vbTab & "SearchFlag=" & SearchFlag & _
                       vbTab & "AddReadOnlyInfo=" & AddReadOnlyInfo)
        If IsNothing(MyModelDoc) = False Then
            vDeps = MyModelDoc.GetDependencies2(TraverseFlag, SearchFlag, AddReadOnlyInfo)
        End If
        MyLogger.End("")
        Return vDeps
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Only the API call writes Errors and Warnings. With no hosted document they keep the caller's
    ''' values and the result is False.
    ''' </summary>
    Public Function Save3(ByVal Options As Integer, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
        Dim bSaveSuccess As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("Options=" & Options)
        If IsNothing(MyModelDoc) = False Then
            bSaveSuccess = MyModelDoc.Save3(Options, Errors, Warnings)
        End If
        MyLogger.End("SaveSuccess=" & bSaveSuccess & _
                     vbTab & "Errors=" & Errors & _
                     vbTab & "Warnings=" & Warnings)
        Return bSaveSuccess
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the state from the live document each time. Nothing here is cached.
    ''' </summary>
    Public Function IsOpenedReadOnly() As Boolean
        Dim bReadOnly As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            bReadOnly = MyModelDoc.IsOpenedReadOnly()
        End If
        MyLogger.End("IsReadOnly=" & bReadOnly)
        Return bReadOnly
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    Public Function IsOpenedViewOnly() As Boolean
        Dim bViewOnly As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        If IsNothing(MyModelDoc) = False Then
            bViewOnly = MyModelDoc.IsOpenedViewOnly
        End If
        MyLogger.End("IsViewOnly=" & bViewOnly)
        Return bViewOnly
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' With no hosted document, False is returned and no state changes.
    ''' </summary>
    Public Function SetReadOnlyState(ByVal SetReadOnly As Boolean) As Boolean
        'Returns True if it is successful, otherwise it returns False
        Dim bSetSuccess As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("SetReadOnly=" & SetReadOnly)
        If IsNothing(MyModelDoc) = False Then
            bSetSuccess = MyModelDoc.SetReadOnlyState(SetReadOnly)
        End If
        MyLogger.End("SetSuccess=" & bSetSuccess)
        Return bSetSuccess
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' When there is no hosted document, this also returns 0, the same value the API uses for
    ''' success. A call that raises an error returns -1.
    ''' </summary>
    Public Function ReloadOrReplace(ByVal SetReadOnly As Boolean, ByVal ReplaceFileName As String, ByVal DiscardChanges As Boolean) As Integer
        'Returns 0 if it is successful, otherwise it returns appropriate error code
        Dim lRet As Integer
        On Error GoTo ErrorHandler
        MyLogger.Start("SetReadOnly=" & SetReadOnly & _
                       vbTab & "ReplaceFileName=""" & ReplaceFileName & """" & _
                       vbTab & "DiscardChanges=" & DiscardChanges)
        If IsNothing(MyModelDoc) = False Then
            lRet = MyModelDoc.ReloadOrReplace(SetReadOnly, ReplaceFileName, DiscardChanges)
        End If
        MyLogger.End("lRet=" & lRet)
        Return lRet
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        ' Resume Next continues after the failing statement. That makes this -1 the value Return
        ' passes back when the API call itself fails; on the retry path it is never set.
        lRet = -1
        Resume Next
    End Function

#End Region    ' External Reference support

    ''' <summary>
    ''' Returns Nothing when no document is hosted. Callers must check before using the extension.
    ''' </summary>
    Public ReadOnly Property Extension() As SldWorks.ModelDocExtension
        Get
            Dim myExt As SldWorks.ModelDocExtension = Nothing
            On Error GoTo ErrorHandler
            MyLogger.Start("")
            If IsNothing(MyModelDoc) = False Then
                myExt = MyModelDoc.Extension
            End If
            MyLogger.End("")
            Return myExt
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
    End Property

    Public ReadOnly Property ModelViewManager() As SldWorks.ModelViewManager
        Get
            Dim mModelViewManager As SldWorks.ModelViewManager = Nothing
            On Error GoTo ErrorHandler
            MyLogger.Start("")
            If IsNothing(MyModelDoc) = False Then
                mModelViewManager = MyModelDoc.ModelViewManager
            End If
            MyLogger.End("")
            Return mModelViewManager
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' The setter does nothing when no document is hosted, so a later read returns False, not the
    ''' value that was set.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Dim bVisible As Boolean
            On Error GoTo ErrorHandler
            MyLogger.Start("")
            If IsNothing(MyModelDoc) = False Then
                bVisible = MyModelDoc.Visible
            End If
            MyLogger.End("IsVisible=" & bVisible)
            Return bVisible
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
        Set(ByVal Value As Boolean)
            On Error GoTo ErrorHandler
            MyLogger.Start("value=" & Value)
            If IsNothing(MyModelDoc) = False Then
                MyModelDoc.Visible = Value
            End If
            MyLogger.End("")
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' As the Default property, wrapper(FieldId) reads or writes summary field FieldId. The setter
    ''' does nothing when no document is hosted, and the getter then returns "".
    ''' </summary>
    Default Public Property SummaryInfo(ByVal FieldId As Integer) As String
        Get
            Dim vSumInfo As String = ""
            On Error GoTo ErrorHandler
            MyLogger.Start("FieldId=" & FieldId)
            If IsNothing(MyModelDoc) = False Then
                vSumInfo = MyModelDoc.SummaryInfo(FieldId)
            End If
            MyLogger.End("Info=""" & vSumInfo & """")
            Return vSumInfo
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
        Set(ByVal Value As String)
            On Error GoTo ErrorHandler
            MyLogger.Start("FieldId=" & FieldId & _
                           vbTab & "value=""" & Value & """")
            If IsNothing(MyModelDoc) = False Then
                MyModelDoc.SummaryInfo(FieldId) = Value
            End If
            MyLogger.End("")
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' The setter logs the printer name before passing it on unchanged.
    ''' </summary>
    Public Property Printer() As String
        Get
            Dim sPrinter As String = ""
            On Error GoTo ErrorHandler
            MyLogger.Start("")
            If IsNothing(MyModelDoc) = False Then
                sPrinter = MyModelDoc.Printer
            End If
            MyLogger.End("Printer=""" & sPrinter & """")
            Return sPrinter
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
        Set(ByVal Value As String)
            On Error GoTo ErrorHandler
            MyLogger.Start("value=" & Value)
            If IsNothing(MyModelDoc) = False Then
                MyModelDoc.Printer = Value
            End If
            MyLogger.End("")
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' PageSetup is passed on as returned by the API, or as Nothing when no document is hosted.
    ''' </summary>
    Public ReadOnly Property PageSetup() As Object
        Get
            Dim vPageSetup As Object = Nothing
            On Error GoTo ErrorHandler
            MyLogger.Start("")
            If IsNothing(MyModelDoc) = False Then
                vPageSetup = MyModelDoc.PageSetup
            End If
            MyLogger.End("")
            Return vPageSetup
            Exit Property
ErrorHandler:
            If (ModuleErrorHandler() = True) Then
                Resume
            End If
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Every argument is logged, then passed to the API unchanged. With no hosted document nothing
    ''' is printed, and the caller gets no error.
    ''' </summary>
    Public Sub PrintOut2(ByVal FromPage As Integer, ByVal ToPage As Integer, ByVal NumCopies As Integer, ByVal Collate As Boolean, ByVal Printer As String, ByVal Scale As Double, ByVal PrintToFile As Boolean, ByVal PtfName As String)
        On Error GoTo ErrorHandler
        MyLogger.Start("FromPage=" & FromPage & _
                       vbTab & "ToPage=" & ToPage & _
                       vbTab & "NumCopies=" & NumCopies & _
                       vbTab & "Collate=" & Collate & _
                       vbTab & "Printer=""" & Printer & """" & _
                       vbTab & "Scale=" & Scale & _
                       vbTab & "PrintToFile=" & PrintToFile & _
                       vbTab & "PtfName=""" & PtfName & """")
        If IsNothing(MyModelDoc) = False Then
            MyModelDoc.PrintOut2(FromPage, ToPage, NumCopies, Collate, Printer, Scale, PrintToFile, PtfName)
        End If
        MyLogger.End("")
        Exit Sub
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Sub
#End Region    'PDM Specific functions

#End Region    'Commom code for all derived classes
End Class

''' <summary>
''' Adds the PartDoc view of the document. The base constructor runs first and caches the path and
''' title; only after that is MyPartDoc set.
''' </summary>
Friend Class SwPartDocWrapper
    Inherits SwModelDocWrapper
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    Sub New(ByVal PartDoc As SldWorks.PartDoc)
        ' MyBase.New must be the first statement, so it lies outside this constructor's On Error.
        ' The base constructor handles its own errors.
        MyBase.New(CType(PartDoc, SldWorks.ModelDoc2))
        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(PartDoc)=" & IsNothing(PartDoc))

        ' The one document is held as ModelDoc2 by the base and as PartDoc here.
        MyPartDoc = PartDoc

        MyLogger.End("IsNothing(MyPartDoc)=" & IsNothing(MyPartDoc))
        Exit Sub

ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Sub

    Public Function GetPartDoc() As SldWorks.PartDoc
        On Error GoTo ErrorHandler
        MyLogger.Start("")
        MyLogger.End("")
        Return MyPartDoc
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Shadows, not Overrides. Error labels inside this class bind to this version, which logs
    ''' under this class's logger and defers to the base. Error labels in base members still call
    ''' the base version directly.
    ''' </summary>
    Public Shadows Function ModuleErrorHandler() As Boolean
        Dim CallProcName As String = CommonHelperFuncs.GetCallingProcName("ModuleErrorHandler")
        MyLogger.Start("CallProcName=""" & CallProcName & """")
        Dim bRetryLastAction As Boolean = MyBase.ModuleErrorHandler()
        MyLogger.End("CallProcName=""" & CallProcName & """" & _
                     vbTab & "RetryLastAction=" & bRetryLastAction)
        Return bRetryLastAction
    End Function

    ''' <summary>
    ''' Uses MyPartDoc, which a refresh replaces only when the document it finds is a part.
    ''' </summary>
    Public Function FirstFeature() As Object
        Dim moFirstFeat As Object = Nothing
        On Error GoTo ErrorHandler
        MyLogger.Start("IsNothing(PartDoc)=" & IsNothing(MyPartDoc))
        If IsNothing(MyPartDoc) = False Then
            moFirstFeat = MyPartDoc.FirstFeature
        End If

        MyLogger.End("IsNothing(FirstFeature)=" & IsNothing(moFirstFeat))
        Return moFirstFeat
        Exit Function

ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Returns False when no part is hosted or when the call was skipped after an error.
    ''' </summary>
    Public Function InsertBasePart(ByVal FileName As String) As Boolean
        Dim bRetVal As Boolean
        On Error GoTo ErrorHandler
        MyLogger.Start("FileName=""" & FileName & """")
        If IsNothing(MyPartDoc) = False Then
            bRetVal = MyPartDoc.InsertBasePart(FileName)
        End If
        MyLogger.End("bRet=" & bRetVal)
        Return bRetVal
        Exit Function
ErrorHandler:
        If (ModuleErrorHandler() = True) Then
            Resume
        End If
        Resume Next
    End Function
End Class
