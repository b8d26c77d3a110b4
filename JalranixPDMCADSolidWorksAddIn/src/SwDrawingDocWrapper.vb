' Wraps a SolidWorks drawing document so the add-in can read its views and sheets, switch sheets
' and create standard views through one logged object. The constructor hands the drawing to the
' base model wrapper as a ModelDoc2 and keeps it in MyDrawingDoc, which the other methods read.
' Each forwarding method returns Nothing or False, or does nothing, when no drawing is held, and
' otherwise passes straight through to the drawing API. Every method uses the same On Error
' pattern: ModuleErrorHandler decides whether to retry the failing statement with Resume or to
' skip it with Resume Next.
Imports log4net
Imports SldWorks
Imports SwConst
Imports Jalranix.PDM.Addins.logger
Imports Jalranix.PDM.Addins.Logging

Friend Class SwDrawingDocWrapper : Inherits SwModelDocWrapper

    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Sub New(ByVal DrawingDoc As SldWorks.DrawingDoc)
        ' The base constructor runs before On Error is set, so a failure inside it is not caught
        ' by this routine's handler.
        MyBase.New(CType(DrawingDoc, SldWorks.ModelDoc2))
        On Error GoTo ErrorHandler : MyLogger.Start("IsNothing(DrawingDoc)=" & cstr(IsNothing(DrawingDoc)))
        MyDrawingDoc = DrawingDoc
        MyLogger.End("IsNothing(MyDrawingDoc)=" & cstr(IsNothing(MyDrawingDoc)))
        Exit Sub
ErrorHandler:
        ' A True answer re-runs the statement that raised the error, and False continues with the
        ' statement after it; the other methods below follow the same rule.
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Gives the event handlers the raw drawing so they can bind to its events; the result is
    ''' Nothing if the wrapper was built from Nothing.
    ''' </summary>
    Public Function GetDrawingDoc() As SldWorks.DrawingDoc
        On Error GoTo ErrorHandler : MyLogger.Start("")
        MyLogger.End("")
        GetDrawingDoc = MyDrawingDoc
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

#Region "error handler"

    ''' <summary>
    ''' Logs which procedure hit the error, then returns the base wrapper's decision unchanged; True
    ''' makes the caller retry the failed statement.
    ''' </summary>
    Public Function ModuleErrorHandler() As Boolean
        Dim CallProcName As String = CommonHelperFuncs.GetCallingProcName("ModuleErrorHandler")
        MyLogger.Start("CallProcName=""" & CallProcName & """")
        ModuleErrorHandler = MyBase.ModuleErrorHandler
        MyLogger.End("CallProcName=""" & CallProcName & """" & vbTab & "RetryLastAction=" & CStr(ModuleErrorHandler))
    End Function

#End Region

    ''' <summary>
    ''' With no As clause the result is Object: Nothing when no drawing is held, otherwise whatever
    ''' the drawing reports as its first view.
    ''' </summary>
    Public Function GetFirstView()
        GetFirstView = Nothing
        On Error GoTo ErrorHandler : MyLogger.Start("IsNothing(MyDrawingDoc)=" & cstr(IsNothing(MyDrawingDoc)))
        If Not IsNothing(MyDrawingDoc) Then
            GetFirstView = MyDrawingDoc.GetFirstView
        End If
        MyLogger.End("IsNothing(FirstView)=" & cstr(IsNothing(GetFirstView)))
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns False without touching any document when no drawing is held; otherwise returns the
    ''' drawing's own success flag for the named sheet.
    ''' </summary>
    Public Function ActivateSheet(ByVal Name As String) As Boolean
        ActivateSheet = False
        On Error GoTo ErrorHandler : MyLogger.Start("Name=""" & Name & """")
        If Not IsNothing(MyDrawingDoc) Then
            ActivateSheet = MyDrawingDoc.ActivateSheet(Name)
        End If
        MyLogger.End("bRet=" & cstr(ActivateSheet))
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Object result, Nothing when no drawing is held, in the same way as GetFirstView.
    ''' </summary>
    Public Function GetCurrentSheet()
        GetCurrentSheet = Nothing
        On Error GoTo ErrorHandler : MyLogger.Start("IsNothing(MyDrawingDoc)=" & cstr(IsNothing(MyDrawingDoc)))
        If Not IsNothing(MyDrawingDoc) Then
            GetCurrentSheet = MyDrawingDoc.GetCurrentSheet
        End If
        MyLogger.End("IsNothing(CurrentSheet)=" & cstr(IsNothing(GetCurrentSheet)))
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns the array from the drawing, or Nothing when no drawing is held.
    ''' </summary>
    Public Function GetSheetNames()
        GetSheetNames = Nothing
        On Error GoTo ErrorHandler : MyLogger.Start("IsNothing(MyDrawingDoc)=" & cstr(IsNothing(MyDrawingDoc)))
        If Not IsNothing(MyDrawingDoc) Then
            GetSheetNames = MyDrawingDoc.GetSheetNames
        End If
        ' The log shows IsArray instead of the array, so a Nothing result appears as False.
        MyLogger.End("IsArray(SheetNames)=" & cstr(IsArray(GetSheetNames)))
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Sheet navigation does nothing when no drawing is held, and no result reports whether the
    ''' sheet actually changed.
    ''' </summary>
    Public Sub SheetPrevious()
        On Error GoTo ErrorHandler : MyLogger.Start("")
        If Not IsNothing(MyDrawingDoc) Then
            MyDrawingDoc.SheetPrevious()
        End If
        MyLogger.End("")
        Exit Sub
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Sub

    Public Sub SheetNext()
        On Error GoTo ErrorHandler : MyLogger.Start("")
        If Not IsNothing(MyDrawingDoc) Then
            MyDrawingDoc.SheetNext()
        End If
        MyLogger.End("")
        Exit Sub
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' ModelName is passed unchanged to the drawing API; the result stays False both when no
    ''' drawing is held and when the API reports failure.
    ''' </summary>
    Public Function Create3rdAngleViews2(ByVal ModelName As String) As Boolean
        Create3rdAngleViews2 = False
        On Error GoTo ErrorHandler : MyLogger.Start("ModelName=""" & ModelName & """")
        If Not IsNothing(MyDrawingDoc) Then
            Create3rdAngleViews2 = MyDrawingDoc.Create3rdAngleViews2(ModelName)
        End If
        MyLogger.End("bRet=" & cstr(Create3rdAngleViews2))
        Exit Function
ErrorHandler:
        If ModuleErrorHandler() Then
            Resume
        Else
            Resume Next
        End If
    End Function

End Class
