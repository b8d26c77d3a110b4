Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports log4net

Imports Jalranix.Logging
Imports Jalranix.PDM.Utility

Imports SwConst
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps an assembly so that assembly-only calls go to the AssemblyDoc interface. Each call returns
''' its type's default when that interface is Nothing.
''' </summary>
Friend Class SwAssemblyDocWrapper
    Inherits SwModelDocWrapper 'reference interconnection (wrapper class at this step, in future the base wrapper class may be replaced)


    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal AssemblyDoc As SldWorks.AssemblyDoc)
        ' MyBase.New must be the first statement of a VB constructor. It therefore runs before On
        ' Error is set, and its errors are not trapped here.
        MyBase.New(AssemblyDoc) 'call the (new) reference interconnection to the actual (new and empty) class base object

        'Replacement of the current that is 'this' (actually a pointer) containing this class interconnection
        'called from the DocMainFuncs;
        'NOTE: Document type specific settings can be made for global (SW-CAD independent) properties, etc. 
        '(not of type system properties like the substantial ModelDoc2 interface object is)

        On Error GoTo Error_Handler
        ' A Nothing AssemblyDoc is accepted. It makes every wrapper method below return its
        ' default.
        MyLogger.Start("IsNothing(AssemblyDoc)=" & IsNothing(AssemblyDoc))

        'Replacement of the current that is 'this' (actually a pointer) containing this class interconnection
        'called from the DocMainFuncs;
        'Example: AssemblyoDocWrapper.FeatureByName("Design Binder").
        'NOTE: only for overriding or for DOC-TYPE (e.g. Assembly-type) specific settings;
        '(i.e. only for INTERFACE dervived objects (in case of Assembly files) 
        '       "SldWorks.IAssemblyDoc"-interface-inherited objects or functions used in CAD file types outside of SW) 
        '       NOT necessary for access of base class objects.
        ' NOTE: The current file which is selected in the EPDM-ADDIn GUI Browser panel must be set
        '  as the active doc by the document event handlers (*DocEventHandler.ActivateNotify() function)


        MyAssemblyDoc = AssemblyDoc

        MyLogger.End("IsNothing(MyAssemblyDoc)=" & IsNothing(MyAssemblyDoc))

        Exit Sub
Error_Handler:
        ' When ModuleErrorHandler asks for a retry, Resume runs the failing statement again;
        ' otherwise Resume Next continues after it.
        If (ModuleErrorHandler) Then
            Resume '        unwounded in case of retry intends only
        End If
        Resume Next

    End Sub
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    'Members of the REFERENCE interconnection/wrapping class:
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetAssemblyDoc() As SldWorks.AssemblyDoc

        'This function returns the replaced ModelDoc2 or assembly DOC interconnection object.
        'Instead of the "generic" references and commands (e.g. ModelDoc2), the assembly-doc specific 
        'interface reference object may be retrieved from the WRAPPING class object by reference. 


        On Error GoTo Error_Handler
        MyLogger.Start("")

        ' Returns the stored interface as is, or Nothing if the constructor received Nothing.
        GetAssemblyDoc = MyAssemblyDoc

        MyLogger.End("")
        Exit Function
Error_Handler:
        If (ModuleErrorHandler) Then
            Resume '    unwounded in case of retry intends only
        End If
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shadows Function ModuleErrorHandler() As Boolean

        ' Shadows hides the base method by name. Calls through a SwAssemblyDocWrapper reference
        ' reach this one, and calls through a base-typed reference reach the base. The retry
        ' decision is the base's alone; this adds only logging.
        Dim CallProcName As String = GetCallingProcName("ModuleErrorHandler")
        MyLogger.Start("CallProcName=""" & CallProcName & """")

        Dim RetryLastAction As Boolean = MyBase.ModuleErrorHandler()

        MyLogger.End("CallProcName=""" & CallProcName & """" & vbTab & "RetryLastAction=" & RetryLastAction)
        Return RetryLastAction

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    'These above functions are modified in this derived class with respect of partial assembly properties settings
    Public Overloads Function ResolveAllLightWeightComponents(ByVal WarnUser As Boolean) As Integer
        'resolving all lightweight components in the SW assembly

75:        On Error GoTo ErrorHandler
          ' Returns 0 when no assembly is wrapped. Otherwise it returns the assembly's own result,
          ' passing WarnUser through.
          MyLogger.Start("WarnUser=" & WarnUser)

76:    If (MyAssemblyDoc IsNot Nothing) Then
77:        ResolveAllLightWeightComponents = MyAssemblyDoc.ResolveAllLightWeightComponents(WarnUser)
78:    End If

79:        MyLogger.End("lRet=" & ResolveAllLightWeightComponents)
80:    Exit Function
      
' Same retry rule as the constructor: Resume on True, Resume Next on False.
ErrorHandler: 
81:        If (ModuleErrorHandler) Then
82:            Resume        'unwounded in case of retry intends only
83:        End If
84:        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overloads Function AddComponent2(ByVal CompName As String, ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As Object
		'add a new component to the open SW assembly

        On Error GoTo Error_Handler
        MyLogger.Start("CompName=""" & CompName & """" & vbTab _
                              & "X=" & X & vbTab _
                              & "Y=" & Y & vbTab _
                              & "Z=" & Z)

        If (MyAssemblyDoc IsNot Nothing) Then
            ' X, Y and Z pass through unchanged, in the API's units. The result is Nothing when no
            ' assembly is wrapped.
            AddComponent2 = MyAssemblyDoc.AddComponent2(CompName, X, Y, Z)
        End If

        MyLogger.End("IsNothing(ComponentDoc)=" & IsNothing(AddComponent2))
        Exit Function

Error_Handler:
        If (ModuleErrorHandler) Then
            Resume        'unwounded in case of retry intends only
        End If
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overloads Function FeatureByName(ByVal Name As String) As Object
		'get the considered SolidWorks assemblies feature according to its name

        On Error GoTo Error_Handler
        MyLogger.Start("Name=""" & Name & """")

        If (MyAssemblyDoc IsNot Nothing) Then
            ' The result is Nothing when no assembly is wrapped.
            FeatureByName = MyAssemblyDoc.FeatureByName(Name)
        End If

        MyLogger.End("IsNothing(Feature)=" & IsNothing(FeatureByName))
        Exit Function

Error_Handler:
        If (ModuleErrorHandler) Then
            Resume       'unwounded in case of retry intends only
        End If
        Resume Next

    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------------------------
End Class
