' Resolves the names of SolidWorks assembly components to file paths and splits component names
' into their parts. GetComponentsPathNameFromAssembly opens an assembly and walks the top-level
' children of the root component in its active configuration. It uses CutInstanceNumber to strip
' each child's instance suffix before matching the requested name. CutComponentPath splits a
' slash-separated component path at its last slash, and CutInstanceNumber splits off a -N or <N>
' suffix. All three log entry and exit and send errors to CommonHelperFuncs.CentralErrorHandler.
Imports SldWorks
Imports SwConst
Imports VB = Microsoft.VisualBasic
Imports Jalranix.PDM.Diagnostics
Friend Module SwCompFuncs

    Private MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    '*****************************************************************************************************************
    '* Only for internal use inside of SoldWorks.
    '* 
    '*****************************************************************************************************************
    Public Function GetComponentsPathNameFromAssembly(ByRef AssemblyFileName As String, ByRef ComponentName As String) As String

        Dim MyModel As SwAssemblyDocWrapper
        Dim MyConfig As Configuration
        Dim MyRootComponent As Component2
        Dim MyComponent As Component2
        Dim WholeComponentName As String
        Dim MySeparateNames As Object
        Dim MyComponentPathName As String
        Dim MyChildrens As Object
        Dim LastDocExist As Boolean
        Dim AllComp As String = ""
        Dim i As Integer

        On Error GoTo ErrorHandler
        MyLogger.Start("AssemblyFileName=""" & AssemblyFileName & """" & vbTab & _
            "ComponentName=""" & ComponentName & """")

        ' Preset to empty, which is also the result when the assembly cannot be opened, the root
        ' component is missing or no child matches.
        GetComponentsPathNameFromAssembly = ""

        ' LastDocExist records whether the assembly was already open, so that L_CloseDoc closes
        ' only a document this call opened itself.
        MyModel = SwDocMainFuncs.SW_OpenDoc(AssemblyFileName, LastDocExist)
        If IsNothing(MyModel) Then GoTo EndOf_Function

        MyConfig = CType(MyModel.GetActiveConfiguration(), Configuration)

        MyRootComponent = CType(MyConfig.GetRootComponent(), Component2)
        If MyRootComponent Is Nothing Then GoTo L_CloseDoc
        ' GetChildren gives the direct children of the root, so components nested inside
        ' subassemblies are not searched.
        MyChildrens = MyRootComponent.GetChildren()
        For i = 0 To UBound(MyChildrens)
            MyComponent = CType(MyChildrens(i), Component2)
            If MyComponent Is Nothing Then GoTo L_NextComponent

            MyComponentPathName = Trim(MyComponent.GetPathName)
            WholeComponentName = Trim(MyComponent.Name2)

            ' Cut instance number of component
            AllComp = CutInstanceNumber(WholeComponentName)

            ' First check if component name matches with full component name, so
            ' all informations before can be cutted
            Select Case ComponentName
                ' Example: Name2 "Bracket-2" becomes AllComp "Bracket" under the default dash
                ' rule, so a ComponentName of "Bracket" matches here. The first matching child
                ' wins and ends the loop.
                Case AllComp
                    GetComponentsPathNameFromAssembly = MyComponentPathName
                    Exit For
                Case Else
                    ' Come back to rest because it woundn´t worked
                    MySeparateNames = CommonHelperFuncs.GetSeparateNames(MyComponentPathName, False, True, True, False, True, True)
                    ' The fallback compares ComponentName against the first three entries that
                    ' GetSeparateNames returns for the component's path.
                    Select Case ComponentName
                        'If the component what ever is in root, a viewname or what ever like configuration
                        'compare whith the Filename what is the first index in array
                        Case MySeparateNames(0), MySeparateNames(1), MySeparateNames(2)
                            GetComponentsPathNameFromAssembly = MyComponentPathName
                            Exit For
                    End Select
            End Select

L_NextComponent:
        Next i

L_CloseDoc:
        ' Reached after the loop or when the root component is missing. The document stays open if
        ' it was already open before this call.
        If Not MyModel Is Nothing _
           AndAlso Not LastDocExist Then
            SwDocMainFuncs.SW_QuitDoc(AssemblyFileName, Nothing)
        End If

EndOf_Function:
        MyLogger.End("ComponentPathName=""" & GetComponentsPathNameFromAssembly & """")
        Exit Function

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function

    Public Function CutComponentPath(ByRef FullComponentName As String, _
     Optional ByRef CutPath As String = "") As String
        Dim LastIndex As Integer

        On Error GoTo ErrorHandler
        MyLogger.Start("FullComponentName=""" & FullComponentName & """" & vbTab & _
            "CutPath=""" & CutPath & """")

        ' Example: "Asm-1/Sub-1/Part-2" has its last slash at position 12, so the function returns
        ' "Part-2" and CutPath becomes "Asm-1/Sub-1/" with the trailing slash kept. A name with no
        ' slash comes back whole, with an empty CutPath.
        LastIndex = InStrRev(FullComponentName, "/")
        If LastIndex > 0 Then
            CutComponentPath = Right(FullComponentName, Len(FullComponentName) - LastIndex)
            CutPath = Left(FullComponentName, LastIndex)
        Else
            CutComponentPath = FullComponentName
            CutPath = ""
        End If

        MyLogger.End("ComponentName=""" & CutComponentPath & """")
        Exit Function

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function

    Public Function CutInstanceNumber(ByRef FullComponentName As String, _
                    Optional ByRef ExtRef As Boolean = False, _
                        Optional ByRef InstanceReturn As String = "") As String

        Dim LastIndex1, LastIndex2 As Integer

        On Error GoTo ErrorHandler
        MyLogger.Start("FullComponentName=""" & FullComponentName & """" & vbTab & _
            "ExtRef=" & ExtRef & """")

        ' Cleared first, so it stays empty whenever no suffix is cut.
        InstanceReturn = ""
        If ExtRef Then

            ' Example with ExtRef: "Part<3>" has "<" at position 5 and ">" at position 7. The
            ' one-character text "3" between them is numeric, so the result is "Part" and
            ' InstanceReturn is "<3>" with its brackets kept.
            LastIndex1 = InStrRev(FullComponentName, "<")
            LastIndex2 = InStrRev(FullComponentName, ">")

            If LastIndex1 > 0 And LastIndex2 > 0 Then
                If IsNumeric(Mid(FullComponentName, LastIndex1 + 1, LastIndex2 - (LastIndex1 + 1))) Then ' append instancenumber
                    CutInstanceNumber = Left(FullComponentName, LastIndex1 - 1)
                    InstanceReturn = Mid(FullComponentName, LastIndex1)
                Else
                    CutInstanceNumber = FullComponentName
                End If
            Else
                CutInstanceNumber = FullComponentName
            End If
        Else

            'Limited to true or false, cannot cut in inetda instance
            LastIndex1 = InStrRev(FullComponentName, "-")
            ' Example without ExtRef: "Part-12" has its last dash at position 5, and "12" is
            ' numeric, so the result is "Part" and InstanceReturn is "12" without the dash.
            ' "M-8-1" yields "M-8", while "Part-A" stays whole because "A" is not numeric.
            If LastIndex1 > 0 Then
                If IsNumeric(Right(FullComponentName, Len(FullComponentName) - LastIndex1)) Then 'Simply (-) in name
                    CutInstanceNumber = Left(FullComponentName, LastIndex1 - 1)
                    InstanceReturn = Mid(FullComponentName, LastIndex1 + 1)
                Else
                    CutInstanceNumber = FullComponentName
                End If
            Else
                CutInstanceNumber = FullComponentName
            End If
        End If

        MyLogger.End("ComponentName=""" & CutInstanceNumber & """" & vbTab & _
            "InstanceReturn=""" & InstanceReturn & """")
        Exit Function

ErrorHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next 'to see error value in debug mode
    End Function

End Module
