' Copies document properties between a SolidWorks model, reached through SwModelDocWrapper, and a
' PDM document's summary-information and custom-property collections. Export reads the model's ten
' summary fields and its custom properties into two-dimensional name/type/value arrays, empties
' both PDM collections and refills them through PDM_AddPropertiesFromSW. Import goes the other
' way: the PDM collections become a field-indexed array of summary values and an array of
' three-element name/type/value arrays, which the setters write back to the model only where a
' value differs. The CPropType functions translate type enums in both directions, and summary
' fields travel under the names fixed by SW_GetSummaryInfoFieldName. Every method handles errors
' by calling CentralErrorHandler and resuming at the next statement.
Imports Jalranix.PDM.TypeLibrary
Imports SwConst

Module swDocInfos
    ''' <summary>
    ''' One logger serves the whole module, obtained for the module's own type; each method opens
    ''' with Start and closes with End on it.
    ''' </summary>
    Private MyLogger As ICADLog = CADLogManager.GetLogger(Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    ''' <summary>
    ''' Replaces the PDM document's summary information and custom properties with the model's
    ''' current ones. The collections are cleared rather than merged, so a property deleted from the
    ''' model also disappears from the PDM side.
    ''' </summary>
    Public Sub SW_ExportDocInfosToPDM(ByVal PDMDocument As IDocument, ByVal swDoc As SwModelDocWrapper)
        Dim SummaryInfos As Object
        Dim CustomProperties As Object
        Dim PdmSumInfos As PropertyCollectionBase
        Dim PdmProperties As PropertyCollectionBase

        SummaryInfos = Nothing
        CustomProperties = Nothing

        On Error GoTo ErrHandler
        MyLogger.Start("")

        SummaryInfos = SW_GetSummaryInfos(swDoc)
        ' Reads custom properties under the same configuration name that SW_ImportDocInfosFromPDM
        ' uses by default, so an export and a default import address the same property list.
        CustomProperties = SW_GetCustomProperties(swDoc, "")

        PdmSumInfos = PDMDocument.SummaryInformations
        PdmProperties = PDMDocument.CustomProperties

        PdmSumInfos.Clear()
        PdmProperties.Clear()
        PDM_AddPropertiesFromSW(SummaryInfos, PdmSumInfos)
        PDM_AddPropertiesFromSW(CustomProperties, PdmProperties)

        MyLogger.End("")
        Exit Sub
' Resume Next returns to the statement after the one that raised the error, so one failing step
' does not stop the remaining copies; the same pattern closes every method in this module.
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Writes the PDM document's summary information and custom properties into the model, the
    ''' custom properties into the list selected by ConfigName. Nothing is removed from the model:
    ''' properties are only updated or added.
    ''' </summary>
    Public Sub SW_ImportDocInfosFromPDM(ByVal PDMDocument As IDocument, ByVal swDoc As SwModelDocWrapper, Optional ByVal ConfigName As String = "")
        Dim SummaryInfos As Object
        Dim CustomProperties As Object
        Dim PdmSumInfos As PropertyCollectionBase
        Dim PdmProperties As PropertyCollectionBase

        SummaryInfos = Nothing
        CustomProperties = Nothing

        On Error GoTo ErrHandler
        MyLogger.Start("")

        PdmSumInfos = PDMDocument.SummaryInformations
        PdmProperties = PDMDocument.CustomProperties

        ' The two PDM readers return different shapes, a one-dimensional array indexed by summary
        ' field and an array of three-element arrays, and each setter below expects exactly the
        ' shape its partner produces.
        SummaryInfos = SW_GetSummaryInfosFromPDM(PdmSumInfos)
        CustomProperties = SW_GetCustomPropertiesFromPDM(PdmProperties)

        Call SW_SetSummaryInfos(swDoc, SummaryInfos)
        Call SW_SetCustomProperties(swDoc, ConfigName, CustomProperties)

        MyLogger.End("")
        Exit Sub
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Appends one PDM property per row of a two-dimensional array whose columns are name,
    ''' SolidWorks type and value, the layout built by SW_GetSummaryInfos and
    ''' SW_GetCustomProperties. LBound and UBound without a dimension argument bound the first
    ''' dimension, the rows. A Nothing input, which SW_GetCustomProperties returns when the model
    ''' has no custom properties, adds nothing, and existing entries are not cleared here; the
    ''' caller does that.
    ''' </summary>
    Public Sub PDM_AddPropertiesFromSW(ByVal SW_PropertyInfos As Object, ByVal PDM_Properties As PropertyCollectionBase)
        Dim PdmProp As IProperty
        Dim PropName As String
        Dim PropType As swCustomInfoType_e
        Dim PropValue As String
        Dim Index As Integer

        On Error GoTo ErrHandler
        MyLogger.Start("")

        If Not IsNothing(SW_PropertyInfos) Then
            For Index = LBound(SW_PropertyInfos) To UBound(SW_PropertyInfos)
                PropName = SW_PropertyInfos(Index, 0)
                PropType = SW_PropertyInfos(Index, 1)
                ' Values of every type are carried as strings; the type column only selects the
                ' PDM property type.
                PropValue = SW_PropertyInfos(Index, 2)

                PdmProp = PDM_Properties.NewProperty(PropName)
                PdmProp.Type = CPropTypeSwToPDM(PropType)
                PdmProp.Value = PropValue
                PDM_Properties.Add(PdmProp)
            Next
        End If
        MyLogger.End("")
        Exit Sub
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Turns a PDM property collection into an array of three-element arrays {name, SolidWorks
    ''' type, value}, the jagged layout that SW_SetCustomProperties reads as CustomProperties(i)(0).
    ''' Returns Nothing when the collection itself is Nothing.
    ''' </summary>
    Public Function SW_GetCustomPropertiesFromPDM(ByVal PDM_Properties As PropertyCollectionBase) As Object
        Dim PdmProp As IProperty
        Dim PropName As String
        Dim PropType As swCustomInfoType_e
        Dim PropValue As String
        Dim VarProperty As Object
        Dim SW_Properties As Object = Nothing
        Dim PropCount As Integer

        On Error GoTo ErrHandler
        MyLogger.Start("")

        If Not IsNothing(PDM_Properties) Then
            ' Sized for every entry up front; Nothing entries are skipped and the array is trimmed
            ' afterwards. An empty collection gives ReDim(-1), an array with no elements.
            ReDim SW_Properties(PDM_Properties.Count - 1)
            For Each PdmProp In PDM_Properties
                If Not IsNothing(PdmProp) Then
                    PropName = PdmProp.Name
                    PropType = CPropTypePDMToSw(PdmProp.Type)
                    PropValue = PdmProp.Value

                    VarProperty = New Object() _
                    {PropName, _
                     PropType, _
                     PropValue}

                    ' PropCount starts at the Integer default of zero and counts only kept
                    ' entries, so it is both the next free slot and the final length.
                    SW_Properties(PropCount) = VarProperty
                    PropCount = PropCount + 1
                End If
            Next
            ' Example: Count 5 with one Nothing entry leaves PropCount 4, and the array is shrunk
            ' to upper bound 3. If every entry is Nothing, PropCount is 0 and the result becomes
            ' an empty array.
            If PropCount < PDM_Properties.Count Then
                ReDim Preserve SW_Properties(PropCount - 1)
            End If
        End If

        MyLogger.End("")
        Return SW_Properties

ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Maps PDM summary properties back to SolidWorks summary fields by name, using the names
    ''' SW_GetSummaryInfoFieldName gave them on export. Only values are kept; the PDM type is not
    ''' read.
    ''' </summary>
    Public Function SW_GetSummaryInfosFromPDM(ByVal PDM_Properties As PropertyCollectionBase) As Object
        Dim PdmProp As IProperty
        Dim PropField As swSummInfoField_e
        Dim PropValue As String
        Dim SW_Properties As Object = Nothing

        On Error GoTo ErrHandler
        MyLogger.Start("")

        If Not IsNothing(PDM_Properties) Then
            ' The result is indexed directly by field value, one slot for each field from Title to
            ' SaveDate2. Fields absent from the record stay Nothing.
            ReDim SW_Properties(swSummInfoField_e.swSumInfoSaveDate2)
            For Each PdmProp In PDM_Properties
                If Not IsNothing(PdmProp) Then
                    PropField = SW_GetSummaryInfoFieldByName(PdmProp.Name)

                    ' SW_GetSummaryInfoFieldByName returns -1 for an unknown name, which falls
                    ' outside this range, so such properties are dropped. If two properties map to
                    ' one field, the later one in the collection wins.
                    Select Case PropField
                        Case swSummInfoField_e.swSumInfoTitle To swSummInfoField_e.swSumInfoSaveDate2
                            PropValue = PdmProp.Value
                            SW_Properties(PropField) = PropValue
                    End Select
                End If
            Next
        End If

        MyLogger.End("")
        Return SW_Properties

ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Maps a SolidWorks custom-property type to a PDM property type. Double and Number both become
    ''' kDoubleType, and Text and Unknown both become kStringType, so a round trip through
    ''' CPropTypePDMToSw turns Double into Number and Unknown into Text. Any other input matches no
    ''' case and returns the enum's default value.
    ''' </summary>
    Public Function CPropTypeSwToPDM(ByVal SwInfoType As swCustomInfoType_e) As PropertyType
        On Error GoTo ErrHandler
        MyLogger.Start("SwInfoType=" & SwInfoType.ToString)

        Select Case SwInfoType
            Case swCustomInfoType_e.swCustomInfoDate
                CPropTypeSwToPDM = PropertyType.kDateType
            Case swCustomInfoType_e.swCustomInfoDouble
                CPropTypeSwToPDM = PropertyType.kDoubleType
            Case swCustomInfoType_e.swCustomInfoNumber
                CPropTypeSwToPDM = PropertyType.kDoubleType
            Case swCustomInfoType_e.swCustomInfoText
                CPropTypeSwToPDM = PropertyType.kStringType
            Case swCustomInfoType_e.swCustomInfoUnknown
                CPropTypeSwToPDM = PropertyType.kStringType
            Case swCustomInfoType_e.swCustomInfoYesNo
                CPropTypeSwToPDM = PropertyType.kBooleanType
        End Select

        MyLogger.End("PdmPropertyType=" & CPropTypeSwToPDM.ToString)
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Inverse mapping used on import: each of the four PDM types has exactly one SolidWorks type,
    ''' and an unlisted PDM type returns the default swCustomInfoType_e value.
    ''' </summary>
    Public Function CPropTypePDMToSw(ByVal PdmPropertyType As PropertyType) As SwConst.swCustomInfoType_e
        On Error GoTo ErrHandler
        MyLogger.Start("PdmPropertyType=" & PdmPropertyType.ToString)

        Select Case PdmPropertyType
            Case PropertyType.kDateType
                CPropTypePDMToSw = swCustomInfoType_e.swCustomInfoDate
            Case PropertyType.kDoubleType
                CPropTypePDMToSw = swCustomInfoType_e.swCustomInfoNumber
            Case PropertyType.kStringType
                CPropTypePDMToSw = swCustomInfoType_e.swCustomInfoText
            Case PropertyType.kBooleanType
                CPropTypePDMToSw = swCustomInfoType_e.swCustomInfoYesNo
        End Select

        MyLogger.End("SwInfoType=" & CPropTypePDMToSw.ToString)
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Reads all ten summary fields from the model into a two-dimensional array with one row per
    ''' field, indexed by the field value, and columns name, type and value. Every field gets a row
    ''' even when its value is empty, so the export sends a row for each field.
    ''' </summary>
    Public Function SW_GetSummaryInfos(ByVal swDoc As SwModelDocWrapper) As Object
        Dim SW_Properties As Object = Nothing
        Dim InfoField As swSummInfoField_e
        Dim InfoName As String = ""
        Dim InfoType As swCustomInfoType_e
        Dim InfoValue As String

        On Error GoTo ErrHandler
        MyLogger.Start("")

        ReDim SW_Properties(swSummInfoField_e.swSumInfoSaveDate2, 2)

        For InfoField = swSummInfoField_e.swSumInfoTitle To swSummInfoField_e.swSumInfoSaveDate2
            InfoName = SW_GetSummaryInfoFieldName(InfoField)
            InfoType = SW_GetSummaryInfoFieldType(InfoField)
            ' The value is stored as a string; for the four date fields,
            ' SW_GetSummaryInfoFieldType supplies the Date type kept in column 1.
            InfoValue = swDoc.SummaryInfo(InfoField)
            MyLogger.Info(InfoValue & " = ModelDoc2.SummaryInfo(" & InfoField.ToString & ")")

            SW_Properties(InfoField, 0) = InfoName
            SW_Properties(InfoField, 1) = InfoType
            SW_Properties(InfoField, 2) = InfoValue
        Next InfoField

        MyLogger.End("")
        SW_GetSummaryInfos = SW_Properties

        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Gives each summary field the fixed name used as its PDM property name.
    ''' SW_GetSummaryInfoFieldByName must stay its exact inverse, or imported summary values no
    ''' longer find their field. An unlisted field returns an empty string.
    ''' </summary>
    Public Function SW_GetSummaryInfoFieldName(ByVal InfoField As swSummInfoField_e) As String
        Dim InfoName As String = ""

        On Error GoTo ErrHandler
        MyLogger.Start("InfoField=" & InfoField.ToString)
        Select Case InfoField
            Case swSummInfoField_e.swSumInfoTitle
                InfoName = "Title"
            Case swSummInfoField_e.swSumInfoSubject
                InfoName = "Subject"
            Case swSummInfoField_e.swSumInfoAuthor
                InfoName = "Author"
            Case swSummInfoField_e.swSumInfoKeywords
                InfoName = "Keywords"
            Case swSummInfoField_e.swSumInfoComment
                InfoName = "Comment"
            Case swSummInfoField_e.swSumInfoSavedBy
                InfoName = "SavedBy"
            Case swSummInfoField_e.swSumInfoCreateDate
                InfoName = "CreateDate"
            Case swSummInfoField_e.swSumInfoSaveDate
                InfoName = "SaveDate"
            Case swSummInfoField_e.swSumInfoCreateDate2
                InfoName = "CreateDate2"
            Case swSummInfoField_e.swSumInfoSaveDate2
                InfoName = "SaveDate2"
        End Select

        MyLogger.End("InfoName=""" & InfoName & """")
        Return InfoName

ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Inverse of SW_GetSummaryInfoFieldName. Any other name returns -1, which lies outside the
    ''' Title to SaveDate2 range that SW_GetSummaryInfosFromPDM accepts.
    ''' </summary>
    Public Function SW_GetSummaryInfoFieldByName(ByVal InfoName As String) As swSummInfoField_e
        On Error GoTo ErrHandler
        MyLogger.Start("InfoName=""" & InfoName & """")
        Select Case InfoName
            Case "Title"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoTitle
            Case "Subject"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoSubject
            Case "Author"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoAuthor
            Case "Keywords"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoKeywords
            Case "Comment"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoComment
            Case "SavedBy"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoSavedBy
            Case "CreateDate"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoCreateDate
            Case "SaveDate"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoSaveDate
            Case "CreateDate2"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoCreateDate2
            Case "SaveDate2"
                SW_GetSummaryInfoFieldByName = swSummInfoField_e.swSumInfoSaveDate2
            Case Else
                SW_GetSummaryInfoFieldByName = -1
        End Select

        MyLogger.End("InfoField=" & SW_GetSummaryInfoFieldByName.ToString)
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Fixes the type reported for each summary field: the six descriptive fields are Text and the
    ''' four create and save date fields are Date. Through CPropTypeSwToPDM these reach PDM as
    ''' kStringType and kDateType.
    ''' </summary>
    Public Function SW_GetSummaryInfoFieldType(ByVal InfoField As swSummInfoField_e) As swCustomInfoType_e
        On Error GoTo ErrHandler
        MyLogger.Start("InfoField=" & InfoField.ToString)

        Select Case InfoField
            Case swSummInfoField_e.swSumInfoTitle
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoSubject
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoAuthor
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoKeywords
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoComment
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoSavedBy
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoText
            Case swSummInfoField_e.swSumInfoCreateDate
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoDate
            Case swSummInfoField_e.swSumInfoSaveDate
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoDate
            Case swSummInfoField_e.swSumInfoCreateDate2
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoDate
            Case swSummInfoField_e.swSumInfoSaveDate2
                SW_GetSummaryInfoFieldType = swCustomInfoType_e.swCustomInfoDate
        End Select

        MyLogger.End("InfoType=" & SW_GetSummaryInfoFieldType.ToString)
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads every custom property in the list selected by ConfigName into a two-dimensional array
    ''' of PropsResult rows with columns name, type and value. GetAll fills three parallel arrays
    ''' and returns their count; when the count is zero the result stays Nothing rather than an
    ''' empty array.
    ''' </summary>
    Public Function SW_GetCustomProperties(ByVal swDoc As SwModelDocWrapper, ByVal ConfigName As String) As Object
        Dim CustomInfoMgr As SldWorks.CustomPropertyManager = Nothing
        Dim swModelDocExt As SldWorks.ModelDocExtension = Nothing
        Dim SW_Properties As Object = Nothing

        Dim VarPropertyName As Object = Nothing
        Dim VarPropertyType As Object = Nothing
        Dim VarPropertyValue As Object = Nothing

        Dim PropName As String = ""
        Dim PropType As swCustomInfoType_e
        Dim PropValue As Object = Nothing

        Dim PropsResult As Integer = 0
        Dim PropCtr As Integer = 0

        On Error GoTo ErrHandler
        MyLogger.Start("ConfigName=""" & ConfigName & """")

        swModelDocExt = swDoc.Extension
        CustomInfoMgr = swModelDocExt.CustomPropertyManager(ConfigName)

        PropsResult = CustomInfoMgr.GetAll(VarPropertyName, VarPropertyType, VarPropertyValue)
        MyLogger.Info(PropsResult & " = CustomPropertyManager.GetAll({varPropertyNames}, {varPropertyTypes}, {varPropertyValues})")

        If PropsResult > 0 Then
            ' Example: GetAll returning 3 gives a 3-by-3 array with rows 0 to 2.
            ReDim SW_Properties(PropsResult - 1, 2)

            '
            ' Here Check If There Are Some Custom Properties
            '
            For PropCtr = 0 To PropsResult - 1
                PropName = VarPropertyName(PropCtr)
                PropType = VarPropertyType(PropCtr)
                PropValue = VarPropertyValue(PropCtr)
                MyLogger.Info("{varPropertyNames(" & PropCtr & ")} = " & PropName _
                   & vbTab & "{varPropertyTypes(" & PropCtr & ")} = " & PropType.ToString _
                   & vbTab & "{varPropertyValues(" & PropCtr & ")} = " & PropValue)

                SW_Properties(PropCtr, 0) = PropName
                SW_Properties(PropCtr, 1) = PropType
                SW_Properties(PropCtr, 2) = PropValue
            Next
        End If

        MyLogger.End("ConfigName=""" & ConfigName & """")
        SW_GetCustomProperties = SW_Properties
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function


    ''' <summary>
    ''' Writes incoming properties, in the array-of-arrays layout from
    ''' SW_GetCustomPropertiesFromPDM, into the list selected by ConfigName. Names are matched
    ''' case-insensitively against existing names: a match is updated with Set only when its value
    ''' differs, and an unmatched name is created with Add2 using the incoming type. Returns the
    ''' result of the last Add2 call, or zero when nothing was added.
    ''' </summary>
    Public Function SW_SetCustomProperties(ByVal swDoc As SwModelDocWrapper, ByVal ConfigName As String, ByVal CustomProperties As Object) As Integer
        Dim CustomInfoMgr As SldWorks.CustomPropertyManager = Nothing
        Dim swModelDocExt As SldWorks.ModelDocExtension = Nothing

        Dim Names As Object = Nothing
        Dim PropCurrentName As String = ""
        Dim PropCurrentValue As String = ""
        Dim PropName As String = ""
        Dim PropType As swCustomInfoType_e
        Dim PropValue As String = ""

        Dim NumProps As Integer
        Dim NumNames As Integer

        Dim PropsResult As Integer
        Dim PropCtr As Integer = 0
        Dim NameCtr As Integer = 0

        On Error GoTo ErrHandler
        MyLogger.Start("ConfigName=""" & ConfigName & """")

        swModelDocExt = swDoc.Extension
        CustomInfoMgr = swModelDocExt.CustomPropertyManager(ConfigName)

        ' Names is read once, before any Add2, so it lists only properties that existed when the
        ' call began.
        Names = CustomInfoMgr.GetNames

        '
        '   Here Check If There Are Some Custom Properties
        '
        If IsArray(CustomProperties) Then
            ' UBound + 1 is the element count of the zero-based array built by
            ' SW_GetCustomPropertiesFromPDM; an empty array gives 0 and the loop does not run.
            NumProps = UBound(CustomProperties) + 1

            '
            '   Here Add Each Custom Property To The ConfigName
            '   Specific Or File Wide Custom Property List.
            '

            For PropCtr = 0 To NumProps - 1
                PropName = CustomProperties(PropCtr)(0)
                PropValue = CustomProperties(PropCtr)(2)

                If IsArray(Names) Then
                    NumNames = UBound(Names) + 1
                    For NameCtr = 0 To NumNames - 1
                        PropCurrentName = Names(NameCtr)
                        If UCase(PropCurrentName) = UCase(PropName) Then
                            PropCurrentValue = CustomInfoMgr.Get(PropName)
                            MyLogger.Info(PropCurrentValue & "=CustomPropertyManager.Get(" & PropName & ") ")
                            ' Set passes no type, so an existing property keeps its type in the
                            ' model and only its value follows the PDM side.
                            If PropCurrentValue <> PropValue Then
                                CustomInfoMgr.Set(PropName, PropValue)
                                MyLogger.Info("CustomPropertyManager.Set(" & PropName & ", " & PropValue & ")")
                            End If
                            ' Leaving early keeps NameCtr below NumNames, which is how the check
                            ' below knows a match was found.
                            Exit For
                        End If
                    Next
                End If
                ' A For loop that runs to completion leaves NameCtr equal to NumNames. Example:
                ' existing names {"Part", "Rev"} give NumNames 2; incoming "rev" matches at 1 and
                ' exits, so no Add2, while "Mat" ends the loop at 2 and is added. With no existing
                ' names both counters stay 0, so every property is added.
                If NameCtr = NumNames Then
                    PropType = CustomProperties(PropCtr)(1)
                    PropsResult = CustomInfoMgr.Add2(PropName, PropType, PropValue)
                    MyLogger.Info(PropsResult _
                    & " = CustomPropertyManager.Add2(" & PropName _
                    & ", " & PropType.ToString _
                    & ", " & PropValue & ")")
                End If
            Next
        End If

        MyLogger.End("ConfigName=""" & ConfigName & """")
        SW_SetCustomProperties = PropsResult
        Exit Function
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Sets each summary field whose slot holds a value that differs from the model's current one;
    ''' matching values are not rewritten, and fields are visited in enum order from Title to
    ''' SaveDate2.
    ''' </summary>
    Public Sub SW_SetSummaryInfos(ByVal swDoc As SwModelDocWrapper, ByVal SummaryInfos As Object)
        Dim InfoField As swSummInfoField_e

        On Error GoTo ErrHandler
        MyLogger.Start("")

        ' SummaryInfos holds ten slots indexed by field, as SW_GetSummaryInfosFromPDM builds them.
        ' A slot left Nothing is a field the record does not hold, and the model keeps its value.
        If IsArray(SummaryInfos) Then
            For InfoField = swSummInfoField_e.swSumInfoTitle To swSummInfoField_e.swSumInfoSaveDate2
                If Not IsNothing(SummaryInfos(InfoField)) Then
                    If swDoc.SummaryInfo(InfoField) <> SummaryInfos(InfoField) Then
                        swDoc.SummaryInfo(InfoField) = SummaryInfos(InfoField)
                        MyLogger.Info("ModelDoc2.SummaryInfo(" & InfoField.ToString & ") = " & SummaryInfos(InfoField))
                    End If
                End If
            Next InfoField
        End If

        MyLogger.End("")
        Exit Sub
ErrHandler:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
End Module
