' Walks SolidWorks drawings, assemblies and parts recursively and applies one of three modes to
' each document it reaches. The PDM mode looks documents up, rebuilds child links and BOM entries,
' and copies properties. The read-only mode sets the file attribute and the open state, or only
' checks them. The save mode checks the save flag. Drawings reach models through their views,
' assemblies reach components through TraverseComponent, and parts reach further parts through
' stock features resolved by SW_GetPartDependencies and GetPartNamesFromFeatureNames. The result
' flags pass ByRef through every call, so they gather over the whole tree and can stop later
' branches.
Imports log4net
Imports Jalranix.Logging
Imports Jalranix.PDM.TypeLibrary

Imports SldWorks
Imports SwConst

''' <summary>
''' Holds no state besides the logger: all traversal state travels in the parameters, so any method
''' can be called for any root and is re-entered by its own recursion.
''' </summary>
Module SwTraversals
    ''' <summary>
    ''' One logger for the module, named after the declaring type. Each method writes its flag
    ''' values through Start on entry and through End before Exit.
    ''' </summary>
    Private MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    '====================================================================================================================================================================================================
    '   Traverse through Components-Their-Children by Recursivity -> Begin 
    '====================================================================================================================================================================================================
    ' Es ist klar, das dies nur eine Symbolic Representation ist.
    ' Properties etc funktionieren nur mit SwModelDoc und nicht mit SwPartDoc
    ' D.h. man muss die Components öffnen, um auf die Properties der Components zu kommen.
    ' Leider ist man dann immer im Modus LOAD_ALL_COMPONENTS aktiv, was einerseits die Sache verlangsamt,
    ' aber viel wichtiger, man kann die ganze Representation nicht mehr zu machen.
    ' Während z.B. die Properties funktionieren, wenn sie nicht und nur dann, wenn sie gerade angeschaut werden,
    ' kann man auch keine Configurations machen, wenn der Assettree VOLL geladen ist.
    ' Deswegen kann auch hier jeweils nur die Properties und/oder Linked Documents gleichzeitig gecheckt werden.
    '====================================================================================================================================================================================================
    '   Traverse Part Documents
    '====================================================================================================================================================================================================
    'Änderung: 07.09.2004 - wg. PDM Standard Schreiben der Links
    'Hinzufügen ByRef PDMDocument As Document
    '-----------------------------------------
    Public Sub TraversePart(ByRef Part As SwPartDocWrapper, ByRef PDMDocument As IDocument, ByVal Level As Integer, Optional ByVal CheckPDMKnown As Boolean = False, Optional ByVal CollectPDMDocs As Boolean = False, Optional ByRef IsAnyDocPDMUnKnown As Boolean = False, Optional ByRef WriteProperties As Boolean = False, Optional ByVal WriteBackPropertiesFromPDM As Boolean = False, Optional ByVal CheckSaveFlag As Boolean = False, Optional ByVal CheckReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyAttributes As Boolean = False, Optional ByVal SetReadOnly As Boolean = False, Optional ByVal SetReadOnlyIfNotCheckedOutByMe As Boolean = False, Optional ByRef AnyStateChanged As Boolean = False, Optional ByRef AnyStateChangeFailed As Boolean = False, Optional ByRef AnyDocDirty As Boolean = False)
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim DocWasOpen As Boolean 'Änderung: 22.09.2004 - wg. PDM Standard - Hinzufügen einfügen

        ' TraversePart handles one part and then the parts it depends on through stock features.
        ' Only one mode runs per call. PDM work runs when CheckPDMKnown or CollectPDMDocs is set;
        ' otherwise read-only work runs when any read-only flag is set; otherwise the save check
        ' runs. Each dependency path is opened, traversed at Level + 1 if it is a part, and closed
        ' again. The ByRef outputs IsAnyDocPDMUnKnown, AnyStateChanged, AnyStateChangeFailed and
        ' AnyDocDirty are only OR-ed or set to True here and are never reset.
        Dim Doctype As swDocumentTypes_e
        Dim Doc As SwModelDocWrapper
        Dim Path As String
        Dim Dependencies As Object
        Dim Dependenciy As Integer
        Dim IsUnknownPDM As Boolean
        Dim IsCheckedOutByMe As Boolean
        Dim PDMChildDocument As IDocument = Nothing
        Dim IsOpenedReadOnly As Boolean
        Dim IsOpenedViewOnly As Boolean
        Dim ReadOnlyStateChanged As Boolean
        Dim ContinueTraversal As Boolean = True
        Dim IsSaveNeeded As Boolean
        Dim Doc_As_SwModelDocWrapper As SwModelDocWrapper
        Dim FilePath As String
        ' Set only when SetReadOnlyIfNotCheckedOutByMe is on and PDM returns no document for the
        ' path. It then blocks the attribute change, the open-state switch and the property
        ' import, so a file outside PDM keeps its current read-only setting.
        Dim SuspendReadOnlySettings As Boolean

        ' The handler ends with Resume Next, so a failing statement is reported to
        ' CentralErrorHandler and execution goes on with the next statement. Later steps may
        ' therefore run on variables that the failed step never set.
        On Error GoTo ErrorHandler
        MyLogger.Start("Level=" & Level & vbTab & _
                       "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                       "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                       "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                       "WriteProperties=" & WriteProperties & vbTab & _
                       "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                       "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                       "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                       "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                       "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                       "SetReadOnly=" & SetReadOnly & vbTab & _
                       "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                       "AnyStateChanged=" & AnyStateChanged & vbTab & _
                       "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                       "AnyDocDirty=" & AnyDocDirty)

        'Redundanten Code vermeiden. Die Prüfungen auf die Root-Document kommt auch in Next Child Level
        Doc_As_SwModelDocWrapper = Part

        ' A Nothing part turns the call into logging only. This also covers the part components
        ' that TraverseComponent passes with a Nothing model document.
        If Not IsNothing(Doc_As_SwModelDocWrapper) Then

            ' The path of the open document is the key for every PDM lookup and for the file
            ' attribute change further down.
            FilePath = Doc_As_SwModelDocWrapper.GetPathName()


            ' The PDM mode takes precedence: when either PDM flag is set, the read-only and
            ' save-flag branches are skipped for this part even if their flags are also set.
            If CheckPDMKnown Or CollectPDMDocs Then
                'Änderung: 07.09.2004 -  relativen Pfode ermitteln wg. PDM Standard Schreiben der Links
                '---------------------------------------------------------------------------------------------------------------------------------------------------------------

                If IsNothing(PDMDocument) Then
                    ' A document not handed in by the caller is looked up here. Either way its
                    ' existing child links are cleared, so the links added below replace them.
                    PDMDocument = PDM.GetDocument(FilePath)
                End If

                'Area zum Löschen bestehender Document Links
                PDM.ClearAllChildren(PDMDocument)
                '---------------------------------------------------------------------------------------------------------------------------------------------------------------

                IsUnknownPDM = Not PDM.IsKnown(PDMDocument)

                ' OR keeps a True from any earlier document. Once one unknown document is met
                ' anywhere in the tree, the caller sees True, even after later known documents.
                IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                ' Properties move only under CollectPDMDocs; CheckPDMKnown alone only records
                ' whether the document is known.
                If CollectPDMDocs Then
                    If Not IsUnknownPDM Then
                        ' The checkout state is asked only for known documents; for unknown ones
                        ' IsCheckedOutByMe stays False.
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument)
                    End If

                    If WriteProperties Then
                        ' Export runs for an unknown document or for a known one checked out by
                        ' the current user. A known document that this user has not checked out
                        ' gets no export.
                        If IsUnknownPDM Or IsCheckedOutByMe Then
                            swDocInfos.SW_ExportDocInfosToPDM(PDMDocument, Doc_As_SwModelDocWrapper)
                        End If
                    End If

                    If WriteBackPropertiesFromPDM Then
                        ' Import from PDM needs a known document that this user has checked out.
                        ' With WriteProperties also on, the export above runs first and the import
                        ' follows on the same document.
                        If Not IsUnknownPDM And IsCheckedOutByMe Then
                            swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModelDocWrapper, "")
                        End If
                    End If
                End If

            ElseIf SetReadOnlyState Or CheckReadOnlyState Or SetReadOnlyAttributes Then

                ' With SetReadOnlyIfNotCheckedOutByMe, the caller's SetReadOnly is replaced for
                ' each document. A document checked out by this user becomes writable, and any
                ' other PDM document becomes read-only. Because SetReadOnly is ByVal, the replaced
                ' value only reaches this call and the dependencies passed on from it.
                If SetReadOnlyIfNotCheckedOutByMe Then
                    PDMDocument = PDM.GetDocument(FilePath)
                    'Wenn es kein PDM File ist, muss immer Readonly Option wirksam sein -> also auch nicht verändern.
                    If IsNothing(PDMDocument) Then
                        SuspendReadOnlySettings = True
                    Else
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument)
                        ' Example: checked out by me gives SetReadOnly = False; checked out by
                        ' another user, or not at all, gives True.
                        SetReadOnly = Not IsCheckedOutByMe
                    End If

                End If

                ' The file attribute on disk is set before the open state is compared, whether or
                ' not the open state changes afterwards.
                If SetReadOnlyAttributes And Not SuspendReadOnlySettings Then
                    SetReadOnlyAttribute(FilePath, SetReadOnly)
                End If


                'Prozedur guru meditiert ab -> Erst Abfragen ob Open ReadOnly oder ViewOnly
                IsOpenedReadOnly = Doc_As_SwModelDocWrapper.IsOpenedReadOnly()
                ' Read-only and view-only both count as read-only when compared with the wanted
                ' state below.
                IsOpenedViewOnly = Doc_As_SwModelDocWrapper.IsOpenedViewOnly()

                ' Work is done only when the wanted state differs from the open state. Example:
                ' SetReadOnly = False while the part is opened read-only gives False <> True, so a
                ' switch is due. With SetReadOnlyState the switch is attempted. With only
                ' CheckReadOnlyState, or while the settings are suspended, ReadOnlyStateChanged is
                ' set True to report that a change would be needed.
                If SetReadOnly <> (IsOpenedReadOnly Or IsOpenedViewOnly) Then
                    If SetReadOnlyState And Not SuspendReadOnlySettings Then
                        ReadOnlyStateChanged = Doc_As_SwModelDocWrapper.SetReadOnlyState(SetReadOnly)
                        If Not ReadOnlyStateChanged Then
                            ' A failed switch stops the walk of this part's dependencies. Inside
                            ' these methods AnyStateChangeFailed is only set and passed on, never
                            ' read.
                            AnyStateChangeFailed = True
                            ContinueTraversal = False
                        End If
                    Else
                        ReadOnlyStateChanged = True
                    End If
                End If

                If WriteBackPropertiesFromPDM Then
                    ' Import runs only when IsCheckedOutByMe is True, which in this branch happens
                    ' only under SetReadOnlyIfNotCheckedOutByMe. In addition, the document must be
                    ' open writable, or SetReadOnlyState must equal ReadOnlyStateChanged. Example:
                    ' the part is opened read-only, SetReadOnlyState is True and the switch
                    ' succeeded, so True = True and the now writable document is written into. Had
                    ' the switch failed, True <> False would block the import.
                    If IsCheckedOutByMe And Not SuspendReadOnlySettings And (Not (IsOpenedReadOnly Or IsOpenedViewOnly) Or SetReadOnlyState = ReadOnlyStateChanged) Then
                        swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModelDocWrapper, "")
                    End If
                End If

                AnyStateChanged = AnyStateChanged Or ReadOnlyStateChanged
                ' The accumulated AnyStateChanged is tested, not this part's own result. Under
                ' CheckReadOnlyState, a change found in any earlier document therefore also stops
                ' this part's dependencies.
                If AnyStateChanged And CheckReadOnlyState Then
                    ContinueTraversal = False
                End If

            ElseIf CheckSaveFlag Then
                ' Save mode: GetSaveFlag tells whether the open document has unsaved changes.
                IsSaveNeeded = Doc_As_SwModelDocWrapper.GetSaveFlag()

                AnyDocDirty = AnyDocDirty Or IsSaveNeeded
                ' As in the read-only check, the accumulated flag is tested. Once any document was
                ' found dirty, no dependency of this part is walked.
                If AnyDocDirty Then
                    ContinueTraversal = False
                End If
            End If

            ' ContinueTraversal is False when a read-only switch failed, a check found a change, or
            ' a dirty document was found. The children are then skipped.
            If ContinueTraversal Then
                ' Each entry of the result is an array whose element 1 is the dependency file
                ' path. The function returns Nothing when the part has no stock feature, and
                ' IsArray then skips the loop.
                Dependencies = SW_GetPartDependencies(Part)

                If IsArray(Dependencies) Then
                    For Dependenciy = 0 To UBound(Dependencies)
                        Path = Dependencies(Dependenciy)(1)
                        ' Empty paths are skipped without opening anything.
                        If Path <> "" Then

                            If CheckPDMKnown Or CollectPDMDocs Then
                                ' PDMChildDocument is passed to the recursive call, so that call
                                ' does not look the child up again.
                                PDMChildDocument = PDM.GetDocument(Path)

                                ' The child's known state is OR-ed into the result here, and again
                                ' in the recursive call when that call checks its own document.
                                IsUnknownPDM = Not PDM.IsKnown(PDMChildDocument)

                                IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                                If CollectPDMDocs Then
                                    ' The dependency is linked under this part in PDM before the
                                    ' child is opened, so the link is made even when opening
                                    ' fails.
                                    PDM.AddChildDocToParent(PDMDocument, PDMChildDocument)
                                End If
                            End If

                            ' SW_OpenDoc gets DocWasOpen as an argument, and its value afterwards
                            ' decides the close below. A Nothing result skips both the traversal
                            ' and the close.
                            Doc = SwDocMainFuncs.SW_OpenDoc(Path, DocWasOpen)

                            If Not IsNothing(Doc) Then
                                Doctype = Doc.Get_Type()

                                Select Case Doctype
                                    ' Only parts are followed from a part; other document types
                                    ' are opened and closed again without traversal.
                                    Case swDocumentTypes_e.swDocPART
                                        Dim swPart As SwPartDocWrapper = Doc
                                        ' All flags and ByRef outputs are handed through
                                        ' unchanged, so the child runs in the same mode and adds
                                        ' to the same results. The SetReadOnly passed on is the
                                        ' value possibly replaced above.
                                        TraversePart(swPart, PDMChildDocument, Level + 1, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)

                                    Case Else
                                End Select

                                ' Closes the child again unless it was already open before SW_OpenDoc.
                                If Not DocWasOpen Then
                                    SW_QuitDoc(Path, Nothing)

                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        MyLogger.End("Level=" & Level & vbTab & _
                     "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                     "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                     "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                     "WriteProperties=" & WriteProperties & vbTab & _
                     "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                     "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                     "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                     "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                     "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                     "SetReadOnly=" & SetReadOnly & vbTab & _
                     "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                     "SuspendReadOnlySettings=" & SuspendReadOnlySettings & vbTab & _
                     "AnyStateChanged=" & AnyStateChanged & vbTab & _
                     "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                     "AnyDocDirty=" & AnyDocDirty)
        Exit Sub

ErrorHandler:
        ' CentralErrorHandler is called with True for every error. Resume Next returns to the
        ' statement after the failing one, so an error inside the dependency loop moves on within
        ' that loop instead of leaving the method.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Sub

    '====================================================================================================================================================================================================
    '   Traverse Drawing Documents
    '====================================================================================================================================================================================================
    Public Sub TraverseDrawing(ByRef Drawing As SwDrawingDocWrapper, ByRef PDMDocument As IDocument, ByVal Level As Integer, _
           Optional ByVal CheckPDMKnown As Boolean = False, Optional ByVal CollectPDMDocs As Boolean = False, Optional ByRef IsAnyDocPDMUnKnown As Boolean = False, Optional ByRef WriteProperties As Boolean = False, Optional ByVal WriteBackPropertiesFromPDM As Boolean = False, _
           Optional ByVal CheckSaveFlag As Boolean = False, Optional ByVal CheckReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyAttributes As Boolean = False, Optional ByVal SetReadOnly As Boolean = False, Optional ByVal SetReadOnlyIfNotCheckedOutByMe As Boolean = False, _
           Optional ByRef AnyStateChanged As Boolean = False, Optional ByRef AnyStateChangeFailed As Boolean = False, Optional ByRef AnyDocDirty As Boolean = False)
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim DocWasOpen As Boolean 'Änderung: 22.09.2004 - wg. PDM Standard - Hinzufügen einfügen

        ' TraverseDrawing runs the same three modes as TraversePart on the drawing itself, then
        ' follows the models referenced by its views. Parts go to TraversePart and assemblies to
        ' TraverseAssembly, both at Level + 1. A drawing can therefore be the root of a walk over
        ' parts and whole assemblies, whereas TraversePart follows parts only.
        Dim Doctype As swDocumentTypes_e
        Dim Doc As SwModelDocWrapper
        Dim Path As String
        Dim Dependencies As Object
        Dim Dependenciy As Integer
        Dim IsUnknownPDM As Boolean
        Dim IsCheckedOutByMe As Boolean
        Dim PDMChildDocument As IDocument = Nothing
        Dim IsOpenedReadOnly As Boolean
        Dim IsOpenedViewOnly As Boolean
        Dim ReadOnlyStateChanged As Boolean
        Dim ContinueTraversal As Boolean = True
        Dim IsSaveNeeded As Boolean
        Dim Doc_As_SwModelDocWrapper As SwModelDocWrapper
        Dim FilePath As String
        Dim SuspendReadOnlySettings As Boolean

        ' The handler resumes at the next statement, as in TraversePart.
        On Error GoTo ErrorHandler
        MyLogger.Start("Level=" & Level & vbTab & _
                       "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                       "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                       "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                       "WriteProperties=" & WriteProperties & vbTab & _
                       "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                       "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                       "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                       "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                       "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                       "SetReadOnly=" & SetReadOnly & vbTab & _
                       "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                       "AnyStateChanged=" & AnyStateChanged & vbTab & _
                       "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                       "AnyDocDirty=" & AnyDocDirty)

        'Redundanten Code vermeiden. Die Prüfungen auf die Root-Document kommt auch in Next Child Level
        Doc_As_SwModelDocWrapper = Drawing

        If Not IsNothing(Doc_As_SwModelDocWrapper) Then

            FilePath = Doc_As_SwModelDocWrapper.GetPathName()

            ' As in TraversePart, the PDM branch wins over the read-only and save branches. The
            ' drawing's old links are cleared before the view models are linked again below.
            If CheckPDMKnown Or CollectPDMDocs Then
                'Änderung: 07.09.2004 -  neue Doc-Property eingefügt
                '--------------------------------------------------------------------------------------------------------------------------------------------
                If IsNothing(PDMDocument) Then
                    ' As in TraversePart, a drawing whose PDM document is not handed in gets it
                    ' looked up here; its child links are cleared either way.
                    PDMDocument = PDM.GetDocument(FilePath)
                End If
                'Area zum Löschen bestehender Document Links
                PDM.ClearAllChildren(PDMDocument)
                '-------------------------------

                IsUnknownPDM = Not PDM.IsKnown(PDMDocument)

                IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                If CollectPDMDocs Then
                    If Not IsUnknownPDM Then
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument)
                    End If

                    If WriteProperties Then
                        ' Same rule as for parts: export goes to unknown documents or to documents
                        ' checked out by this user.
                        If IsUnknownPDM Or IsCheckedOutByMe Then
                            swDocInfos.SW_ExportDocInfosToPDM(PDMDocument, Doc_As_SwModelDocWrapper)
                        End If
                    End If

                    If WriteBackPropertiesFromPDM Then
                        If Not IsUnknownPDM And IsCheckedOutByMe Then
                            swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModelDocWrapper, "")
                        End If
                    End If
                End If

            ElseIf SetReadOnlyState Or CheckReadOnlyState Or SetReadOnlyAttributes Then

                ' The per-document SetReadOnly override applies to the drawing too. Its result is
                ' handed to every referenced model, and each model recomputes it for itself under
                ' the same flag.
                If SetReadOnlyIfNotCheckedOutByMe Then
                    PDMDocument = PDM.GetDocument(FilePath)

                    If IsNothing(PDMDocument) Then
                        SuspendReadOnlySettings = True
                    Else
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument) 'Added: 31.03.2005 - wg CollectPDMDocs -> WriteBack = Drawing
                        SetReadOnly = Not IsCheckedOutByMe
                    End If

                End If

                If SetReadOnlyAttributes And Not SuspendReadOnlySettings Then
                    SetReadOnlyAttribute(FilePath, SetReadOnly)
                End If


                'Prozedur guru meditiert ab -> Erst Abfragen ob Open ReadOnly oder ViewOnly
                IsOpenedReadOnly = Doc_As_SwModelDocWrapper.IsOpenedReadOnly()
                IsOpenedViewOnly = Doc_As_SwModelDocWrapper.IsOpenedViewOnly()


                ' Same comparison as for parts: a switch is tried only when the wanted state
                ' differs from the open read-only or view-only state.
                If SetReadOnly <> (IsOpenedReadOnly Or IsOpenedViewOnly) Then
                    If SetReadOnlyState And Not SuspendReadOnlySettings Then
                        ReadOnlyStateChanged = Doc_As_SwModelDocWrapper.SetReadOnlyState(SetReadOnly)
                        If Not ReadOnlyStateChanged Then
                            AnyStateChangeFailed = True
                            ContinueTraversal = False
                        End If
                    Else
                        ReadOnlyStateChanged = True
                    End If
                End If

                If WriteBackPropertiesFromPDM Then
                    If IsCheckedOutByMe And Not SuspendReadOnlySettings And (Not (IsOpenedReadOnly Or IsOpenedViewOnly) Or SetReadOnlyState = ReadOnlyStateChanged) Then
                        swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModelDocWrapper, "")
                    End If
                End If

                AnyStateChanged = AnyStateChanged Or ReadOnlyStateChanged
                ' Under CheckReadOnlyState, a change in the drawing or in any document walked
                ' before it keeps the referenced models from being visited.
                If AnyStateChanged And CheckReadOnlyState Then
                    ContinueTraversal = False
                End If

            ElseIf CheckSaveFlag Then
                IsSaveNeeded = Doc_As_SwModelDocWrapper.GetSaveFlag()

                AnyDocDirty = AnyDocDirty Or IsSaveNeeded
                If AnyDocDirty Then
                    ContinueTraversal = False
                End If
            End If

            If ContinueTraversal Then
                ' Each entry is {view name, referenced model name, referenced configuration}, and
                ' element 1, the model name, is used as the path to open. Views with an empty
                ' model name are not in the list.
                Dependencies = SW_GetDrawingChildDocuments(Drawing)

                If IsArray(Dependencies) Then
                    For Dependenciy = 0 To UBound(Dependencies)
                        Path = Dependencies(Dependenciy)(1)
                        If Path <> "" Then
                            'Änderung: 07.09.2004 -  relativen Pfode ermitteln wg. PDM Standard Schreiben der Links
                            '--------------------------------------------------------------------------------------------------------------------------------------------
                            If CheckPDMKnown Or CollectPDMDocs Then
                                ' The model is looked up by the name the view reports. The same
                                ' model shown in several views is looked up, and linked under the
                                ' drawing, once per view.
                                PDMChildDocument = PDM.GetDocument(Path)

                                IsUnknownPDM = Not PDM.IsKnown(PDMChildDocument)

                                IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                                If CollectPDMDocs Then
                                    PDM.AddChildDocToParent(PDMDocument, PDMChildDocument)
                                End If
                            End If

                            ' If the model is already open, DocWasOpen keeps it from being closed
                            ' after its traversal, so a model the user has open stays open.
                            Doc = SwDocMainFuncs.SW_OpenDoc(Path, DocWasOpen)

                            If Not IsNothing(Doc) Then
                                Doctype = Doc.Get_Type()

                                Select Case Doctype
                                    Case swDocumentTypes_e.swDocPART
                                        'Parts
                                        Dim swPart As SwPartDocWrapper = Doc
                                        TraversePart(swPart, PDMChildDocument, Level + 1, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)

                                    ' Assemblies are passed as the opened model document;
                                    ' TraverseAssembly then walks the components of its active
                                    ' configuration.
                                    Case swDocumentTypes_e.swDocASSEMBLY
                                        'Assemblies (+Subassemblies)
                                        TraverseAssembly(Doc, PDMChildDocument, Level + 1, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)

                                    Case Else
                                End Select

                                ' A document opened only for this traversal is closed by path as
                                ' soon as its subtree is done, before the next view's model is
                                ' opened.
                                If Not DocWasOpen Then
                                    SW_QuitDoc(Path, Nothing)

                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        MyLogger.End("Level=" & Level & vbTab & _
                     "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                     "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                     "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                     "WriteProperties=" & WriteProperties & vbTab & _
                     "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                     "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                     "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                     "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                     "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                     "SetReadOnly=" & SetReadOnly & vbTab & _
                     "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                     "SuspendReadOnlySettings=" & SuspendReadOnlySettings & vbTab & _
                     "AnyStateChanged=" & AnyStateChanged & vbTab & _
                     "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                     "AnyDocDirty=" & AnyDocDirty)
        Exit Sub

ErrorHandler:
        ' Errors are reported and skipped, so one failing view model does not end the loop over
        ' the others.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Sub

    '====================================================================================================================================================================================================
    '   Traverse Assembly Documents
    '====================================================================================================================================================================================================
    Public Sub TraverseAssembly(ByVal Assembly As SwAssemblyDocWrapper, ByRef PDMDocument As IDocument, ByVal Level As Integer, _
           Optional ByVal CheckPDMKnown As Boolean = False, Optional ByVal CollectPDMDocs As Boolean = False, Optional ByRef IsAnyDocPDMUnKnown As Boolean = False, Optional ByRef WriteProperties As Boolean = False, Optional ByVal WriteBackPropertiesFromPDM As Boolean = False, _
           Optional ByVal CheckSaveFlag As Boolean = False, Optional ByVal CheckReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyAttributes As Boolean = False, Optional ByVal SetReadOnly As Boolean = False, Optional ByVal SetReadOnlyIfNotCheckedOutByMe As Boolean = False, _
           Optional ByRef AnyStateChanged As Boolean = False, Optional ByRef AnyStateChangeFailed As Boolean = False, Optional ByRef AnyDocDirty As Boolean = False)
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim swConfig As Configuration
        ' TraverseAssembly checks the assembly document itself in the selected mode. It then hands
        ' the root component of the active configuration to TraverseComponent, with the same Level
        ' and the same PDMDocument, so the assembly's direct components become its PDM children.
        ' Unlike TraversePart and TraverseDrawing, it does not clear links itself;
        ' TraverseComponent does that on entry.
        Dim RootComp As Component2
        Dim IsCheckedOutByMe As Boolean
        Dim IsUnknownPDM As Boolean
        Dim IsOpenedReadOnly As Boolean
        Dim IsOpenedViewOnly As Boolean
        Dim ReadOnlyStateChanged As Boolean
        Dim ContinueTraversal As Boolean = True
        Dim IsSaveNeeded As Boolean
        Dim Doc_As_SwModeldoc As SwModelDocWrapper
        Dim FilePath As String
        Dim SuspendReadOnlySettings As Boolean

        On Error GoTo ErrorHandler
        MyLogger.Start("Level=" & Level & vbTab & _
                       "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                       "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                       "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                       "WriteProperties=" & WriteProperties & vbTab & _
                       "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                       "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                       "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                       "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                       "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                       "SetReadOnly=" & SetReadOnly & vbTab & _
                       "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                       "AnyStateChanged=" & AnyStateChanged & vbTab & _
                       "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                       "AnyDocDirty=" & AnyDocDirty)

        'Redundanten Code vermeiden. Die Prüfungen auf die Root-Document kommt auch in Next Child Level
        Doc_As_SwModeldoc = Assembly

        If Not IsNothing(Doc_As_SwModeldoc) Then

            FilePath = Doc_As_SwModeldoc.GetPathName()

            If CheckPDMKnown Or CollectPDMDocs Then
                'Änderung: 07.09.2004 -  relativen Pfode ermitteln wg. PDM Standard Schreiben der Links
                '--------------------------------------------------------------------------------------------------------------------
                If IsNothing(PDMDocument) Then
                    PDMDocument = PDM.GetDocument(FilePath)
                End If

                IsUnknownPDM = Not PDM.IsKnown(PDMDocument)

                IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                If CollectPDMDocs Then
                    If Not IsUnknownPDM Then
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument)
                    End If

                    If WriteProperties Then
                        If IsUnknownPDM Or IsCheckedOutByMe Then
                            swDocInfos.SW_ExportDocInfosToPDM(PDMDocument, Doc_As_SwModeldoc)
                        End If
                    End If

                    If WriteBackPropertiesFromPDM Then
                        If Not IsUnknownPDM And IsCheckedOutByMe Then
                            swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModeldoc, "")
                        End If
                    End If
                End If

            ElseIf SetReadOnlyState Or CheckReadOnlyState Or SetReadOnlyAttributes Then

                ' Same per-document override as in TraversePart. The assembly's attribute and open
                ' state follow its own checkout state, and the result then goes to the component
                ' walk, where each component recomputes it.
                If SetReadOnlyIfNotCheckedOutByMe Then
                    PDMDocument = PDM.GetDocument(FilePath)

                    If IsNothing(PDMDocument) Then
                        SuspendReadOnlySettings = True
                    Else
                        IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMDocument)
                        SetReadOnly = Not IsCheckedOutByMe
                    End If

                End If

                If SetReadOnlyAttributes And Not SuspendReadOnlySettings Then
                    SetReadOnlyAttribute(FilePath, SetReadOnly)
                End If


                'Prozedur guru meditiert ab -> Erst Abfragen ob Open ReadOnly oder ViewOnly
                IsOpenedReadOnly = Doc_As_SwModeldoc.IsOpenedReadOnly()
                IsOpenedViewOnly = Doc_As_SwModeldoc.IsOpenedViewOnly()

                If SetReadOnly <> (IsOpenedReadOnly Or IsOpenedViewOnly) Then
                    If SetReadOnlyState And Not SuspendReadOnlySettings Then
                        ReadOnlyStateChanged = Doc_As_SwModeldoc.SetReadOnlyState(SetReadOnly)
                        If Not ReadOnlyStateChanged Then
                            AnyStateChangeFailed = True
                            ContinueTraversal = False
                        End If
                    Else
                        ReadOnlyStateChanged = True
                    End If
                End If

                If WriteBackPropertiesFromPDM Then
                    ' Same import rule as in TraversePart: properties are written only when the
                    ' document is checked out by this user and is either open writable or was
                    ' switched successfully.
                    If IsCheckedOutByMe And Not SuspendReadOnlySettings And (Not (IsOpenedReadOnly Or IsOpenedViewOnly) Or SetReadOnlyState = ReadOnlyStateChanged) Then
                        swDocInfos.SW_ImportDocInfosFromPDM(PDMDocument, Doc_As_SwModeldoc, "")
                    End If
                End If

                AnyStateChanged = AnyStateChanged Or ReadOnlyStateChanged
                If AnyStateChanged And CheckReadOnlyState Then
                    ContinueTraversal = False
                End If

            ElseIf CheckSaveFlag Then
                IsSaveNeeded = Doc_As_SwModeldoc.GetSaveFlag()

                AnyDocDirty = AnyDocDirty Or IsSaveNeeded
                If AnyDocDirty Then
                    ContinueTraversal = False
                End If
            End If

            ' Skipped when a switch failed, when a read-only change was found under
            ' CheckReadOnlyState, or when a dirty document was met. None of the components are
            ' visited then.
            If ContinueTraversal Then

                'Root Component holen
                swConfig = Doc_As_SwModeldoc.GetActiveConfiguration()
                ' GetRootComponent gives the top component of the active configuration, whose
                ' children are the assembly's direct components. Components of other
                ' configurations are not visited.
                RootComp = swConfig.GetRootComponent()

                ' PDMDocument is ByRef here as well, so a document looked up above is the one that
                ' the component walk clears and links the children to.
                TraverseComponent(RootComp, PDMDocument, Level, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)
            End If
        End If

        MyLogger.End("Level=" & Level & vbTab & _
                     "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                     "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                     "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                     "WriteProperties=" & WriteProperties & vbTab & _
                     "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                     "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                     "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                     "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                     "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                     "SetReadOnly=" & SetReadOnly & vbTab & _
                     "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                     "SuspendReadOnlySettings=" & SuspendReadOnlySettings & vbTab & _
                     "AnyStateChanged=" & AnyStateChanged & vbTab & _
                     "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                     "AnyDocDirty=" & AnyDocDirty)
        Exit Sub

ErrorHandler:
        ' Errors are reported and execution resumes at the next statement, as in the other
        ' traversal methods.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Sub

    '====================================================================================================================================================================================================
    '   Traverse Component
    '====================================================================================================================================================================================================
    Public Sub TraverseComponent(ByVal swComponent As Component2, ByRef PDMDocument As IDocument, ByVal Level As Integer, _
           Optional ByVal CheckPDMKnown As Boolean = False, Optional ByVal CollectPDMDocs As Boolean = False, Optional ByRef IsAnyDocPDMUnKnown As Boolean = False, Optional ByRef WriteProperties As Boolean = False, Optional ByVal WriteBackPropertiesFromPDM As Boolean = False, _
           Optional ByVal CheckSaveFlag As Boolean = False, Optional ByVal CheckReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyState As Boolean = False, Optional ByVal SetReadOnlyAttributes As Boolean = False, Optional ByVal SetReadOnly As Boolean = False, Optional ByVal SetReadOnlyIfNotCheckedOutByMe As Boolean = False, _
           Optional ByRef AnyStateChanged As Boolean = False, Optional ByRef AnyStateChangeFailed As Boolean = False, Optional ByRef AnyDocDirty As Boolean = False)
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim Doctype As swDocumentTypes_e
        ' Walks the direct children of swComponent and recurses into subassemblies. PDMDocument is
        ' the parent that the children are linked to. The first child that sets ContinueTraversal
        ' to False ends the loop for its remaining siblings.
        Dim ComponentPath As String
        ' Unlike the document methods, the mode work here is done on each child component inside
        ' the loop, never on swComponent itself, whose document the caller has already handled.
        Dim Index As Integer
        Dim IsUnknownPDM As Boolean
        Dim IsCheckedOutByMe As Boolean
        Dim PDMChildDocument As IDocument = Nothing
        Dim IsOpenedReadOnly As Boolean
        Dim IsOpenedViewOnly As Boolean
        Dim ReadOnlyStateChanged As Boolean
        Dim ContinueTraversal As Boolean = True
        Dim IsSaveNeeded As Boolean
        Dim Doc As SwModelDocWrapper
        Dim ChildComponents As Object
        Dim ChildComponent As Component2
        Dim SuspendReadOnlySettings As Boolean

        On Error GoTo ErrorHandler
        MyLogger.Start("Level=" & Level & vbTab & _
                       "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                       "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                       "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                       "WriteProperties=" & WriteProperties & vbTab & _
                       "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                       "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                       "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                       "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                       "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                       "SetReadOnly=" & SetReadOnly & vbTab & _
                       "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                       "AnyStateChanged=" & AnyStateChanged & vbTab & _
                       "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                       "AnyDocDirty=" & AnyDocDirty)

        ' In PDM mode the parent's links are cleared before any child is examined. With a Nothing
        ' swComponent the links end up cleared and none are added.
        If CheckPDMKnown Or CollectPDMDocs Then
            PDM.ClearAllChildren(PDMDocument)
        End If

        If Not IsNothing(swComponent) Then
            ' GetChildren returns only the direct child components; deeper levels are reached by
            ' recursion on subassemblies.
            ChildComponents = swComponent.GetChildren()

            If Not IsNothing(ChildComponents) Then
                For Index = 0 To UBound(ChildComponents)
                    ChildComponent = ChildComponents(Index)

                    ' The component's file path is the PDM key and the file whose attribute is set.
                    ComponentPath = ChildComponent.GetPathName()

                    ' The model document may be Nothing. Property copy, BOM entry, open-state
                    ' handling and the save check are then skipped for this child, and its type
                    ' comes from the file name. The PDM link and the file attribute are still
                    ' handled.
                    Doc = SW_GetComponentsModelDoc(ChildComponent)

                    If CheckPDMKnown Or CollectPDMDocs Then
                        PDMChildDocument = PDM.GetDocument(ComponentPath)

                        IsUnknownPDM = Not PDM.IsKnown(PDMChildDocument)
                        ' For a part child, the recursive TraversePart call repeats the known
                        ' check and, under CollectPDMDocs, the property copy on the same PDM
                        ' document.
                        IsAnyDocPDMUnKnown = IsAnyDocPDMUnKnown Or IsUnknownPDM

                        If CollectPDMDocs Then
                            If Not IsUnknownPDM Then
                                IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMChildDocument)
                            End If

                            If WriteProperties Then
                                If IsUnknownPDM Or IsCheckedOutByMe Then
                                    If Not IsNothing(Doc) Then
                                        swDocInfos.SW_ExportDocInfosToPDM(PDMChildDocument, Doc)
                                    End If 'Else: swComponent is SubAssembly
                                End If
                            End If

                            If WriteBackPropertiesFromPDM Then
                                If Not IsUnknownPDM And IsCheckedOutByMe Then
                                    If Not IsNothing(Doc) Then
                                        swDocInfos.SW_ImportDocInfosFromPDM(PDMChildDocument, Doc, "")
                                    End If 'Else: swComponent is SubAssembly
                                End If
                            End If

                            ' Each child is linked under the parent in PDM, including unknown
                            ' children and those without a model document.
                            PDM.AddChildDocToParent(PDMDocument, PDMChildDocument)

                            If Not IsNothing(Doc) Then
                                ' Only children that have a model document and are not excluded
                                ' from the BOM get a BOM entry under the parent. A child excluded
                                ' from the BOM is still linked as a child above.
                                If SwDocMainFuncs.SW_ExcludeFromBOM(ChildComponent) = False Then
                                    PDM.AddElementToBOM(PDMDocument, PDMChildDocument)
                                End If
                            End If
                        End If

                    ElseIf SetReadOnlyState Or CheckReadOnlyState Or SetReadOnlyAttributes Then

                        If SetReadOnlyIfNotCheckedOutByMe Then
                            PDMChildDocument = PDM.GetDocument(ComponentPath)
                            ' Reset for each child, so that a child outside PDM does not suspend
                            ' the settings of the siblings after it.
                            SuspendReadOnlySettings = False
                            'Wenn es kein PDM File ist, muss immer Readonly Option wirksam sein -> also auch nicht verändern.
                            If IsNothing(PDMChildDocument) Then
                                SuspendReadOnlySettings = True
                            Else
                                IsCheckedOutByMe = PDM.IsCheckedOutByMe(PDMChildDocument)
                                ' SetReadOnly is overwritten for each child and carries into the
                                ' recursive call made for that child.
                                SetReadOnly = Not IsCheckedOutByMe
                            End If

                        End If

                        If SetReadOnlyAttributes And Not SuspendReadOnlySettings Then
                            ' The attribute is set on the component's file even when no model
                            ' document is available for it.
                            SetReadOnlyAttribute(ComponentPath, SetReadOnly)
                        End If

                        If Not IsNothing(Doc) Then
                            'Prozedur guru meditiert ab -> Erst Abfragen ob Open ReadOnly oder ViewOnly
                            IsOpenedReadOnly = Doc.IsOpenedReadOnly()
                            IsOpenedViewOnly = Doc.IsOpenedViewOnly()

                            If SetReadOnly <> (IsOpenedReadOnly Or IsOpenedViewOnly) Then
                                If SetReadOnlyState And Not SuspendReadOnlySettings Then
                                    ReadOnlyStateChanged = Doc.SetReadOnlyState(SetReadOnly)
                                    If Not ReadOnlyStateChanged Then
                                        AnyStateChangeFailed = True
                                        ContinueTraversal = False
                                    End If
                                Else
                                    ' Without SetReadOnlyState, or while the settings are
                                    ' suspended, a mismatch is only recorded as a change.
                                    ReadOnlyStateChanged = True
                                End If
                            End If

                            If WriteBackPropertiesFromPDM Then
                                If IsCheckedOutByMe And Not SuspendReadOnlySettings And (Not (IsOpenedReadOnly Or IsOpenedViewOnly) Or SetReadOnlyState = ReadOnlyStateChanged) Then
                                    swDocInfos.SW_ImportDocInfosFromPDM(PDMChildDocument, Doc, "")
                                End If
                            End If

                            AnyStateChanged = AnyStateChanged Or ReadOnlyStateChanged
                            If AnyStateChanged And CheckReadOnlyState Then
                                ContinueTraversal = False
                            End If
                        End If

                    ElseIf CheckSaveFlag Then
                        ' A child without a model document counts as clean.
                        If IsNothing(Doc) Then
                            IsSaveNeeded = False
                        Else
                            IsSaveNeeded = Doc.GetSaveFlag()
                        End If

                        AnyDocDirty = AnyDocDirty Or IsSaveNeeded
                        If AnyDocDirty Then
                            ContinueTraversal = False
                        End If
                    End If

                    ' ContinueTraversal is never set back to True inside the loop.
                    If ContinueTraversal Then
                        'Parts nur wenn componedoc nicht offen ist, um Crash zu verhindern, wenn man diese schon offen hat
                        If IsNothing(Doc) Then
                            ' GetDocTypeByFileName decides the type from the path when no model
                            ' document exists. An assembly without one is therefore still
                            ' descended into through its component.
                            Doctype = GetDocTypeByFileName(ComponentPath)
                        Else
                            Doctype = Doc.Get_Type()
                        End If

                        Select Case Doctype
                            Case swDocumentTypes_e.swDocPART
                                ' swPart is Nothing when Doc is Nothing, and TraversePart then
                                ' only logs.
                                Dim swPart As SwPartDocWrapper = Doc
                                ' Parts are passed at the same Level, in the mode of this call.
                                TraversePart(swPart, PDMChildDocument, Level, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)

                            Case swDocumentTypes_e.swDocASSEMBLY
                                ' Subassemblies recurse on the component rather than on a
                                ' document, with the child's PDM document as the new parent and
                                ' Level + 1. The subassembly's own file is not opened here.
                                TraverseComponent(ChildComponent, PDMChildDocument, Level + 1, CheckPDMKnown, CollectPDMDocs, IsAnyDocPDMUnKnown, WriteProperties, WriteBackPropertiesFromPDM, CheckSaveFlag, CheckReadOnlyState, SetReadOnlyState, SetReadOnlyAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, AnyStateChangeFailed, AnyDocDirty)

                            Case Else
                        End Select
                    Else
                        Exit For
                    End If
                Next
            End If
        End If

        MyLogger.End("Level=" & Level & vbTab & _
                     "CheckPDMKnown=" & CheckPDMKnown & vbTab & _
                     "CollectPDMDocs=" & CollectPDMDocs & vbTab & _
                     "IsAnyDocPDMUnKnown=" & IsAnyDocPDMUnKnown & vbTab & _
                     "WriteProperties=" & WriteProperties & vbTab & _
                     "WriteBackPropertiesFromPDM=" & WriteBackPropertiesFromPDM & vbTab & _
                     "CheckSaveFlag=" & CheckSaveFlag & vbTab & _
                     "CheckReadOnlyState=" & CheckReadOnlyState & vbTab & _
                     "SetReadOnlyState=" & SetReadOnlyState & vbTab & _
                     "SetReadOnlyAttributes=" & SetReadOnlyAttributes & vbTab & _
                     "SetReadOnly=" & SetReadOnly & vbTab & _
                     "SetReadOnlyIfNotCheckedOutByMe=" & SetReadOnlyIfNotCheckedOutByMe & vbTab & _
                     "SuspendReadOnlySettings=" & SuspendReadOnlySettings & vbTab & _
                     "AnyStateChanged=" & AnyStateChanged & vbTab & _
                     "AnyStateChangeFailed=" & AnyStateChangeFailed & vbTab & _
                     "AnyDocDirty=" & AnyDocDirty)
        Exit Sub

ErrorHandler:
        ' Errors are reported and the next statement runs, so a failing child does not end the
        ' loop over its siblings.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Sub

    '====================================================================================================================================================================================================
    '   Traverse Part refering Documents
    '====================================================================================================================================================================================================
    Public Function SW_GetPartDependencies(ByRef Part As SwPartDocWrapper) As Object
        ' SW_GetPartDependencies lists the part files a part depends on through stock features.
        ' External references are filtered by FileStatus and joined into one list. The part's
        ' external reference name is read, and the stock features are collected by type name.
        ' GetPartNamesFromFeatureNames then resolves each feature to a path. The result is an
        ' array of {feature name, path, instance} arrays, or Nothing when no stock feature exists
        ' or no part path is found.
        Dim DependenciesV As Object = Nothing
        Dim DependenciesA As Object = Nothing
        Dim ReferencesCount As Integer
        Dim ExtRefName As String 'Get the name of the part being mated to the assembly
        Dim FilePaths As Object = Nothing
        Dim FileNames As Object = Nothing
        Dim LockedReference As Object = Nothing
        Dim FileStatus As Object = Nothing
        Dim FeatureNames As Object = Nothing 'Muss Postioniert sein sonst Crash, wenn nicht verwendet.
        Dim Dependencies As Object = Nothing
        Dim Feature As Feature
        Dim FeatureName As String
        Dim FeatureTypeName As String 'Feature Type Name anstatt  Typ ;-)
        Dim TmpStockFeatures As Object = Nothing

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not (IsNothing(Part)) Then
            ' The part's external reference name is passed on unchanged; a blank name is ignored
            ' later.
            ExtRefName = Part.GetExternalReferenceName()

            ' The list call is made only for a positive count, so a part with no external
            ' references passes Nothing as ExtRefs.
            ReferencesCount = Part.ListExternalFileReferencesCount2()
            If ReferencesCount > 0 Then
                'swModelDoc muss immer mit .swPart aufgerufen werden zugänglich zu sein->denn swModelDoc ist nur eine Oberklasse->in swModelDoc kann nicht alles drin sein.
                Part.ListExternalFileReferences2(FilePaths, DependenciesV, LockedReference, FileNames, FileStatus, DependenciesA, FeatureNames)
                ' DependenciesV and FilePaths are both filtered against the same FileStatus array
                ' with status 0. JoinArrays then combines them into the list handed on as ExtRefs.
                DependenciesV = FilterReferencesByStatus(DependenciesV, FileStatus, CType(0, swExternalReferenceStatus_e))
                FilePaths = FilterReferencesByStatus(FilePaths, FileStatus, CType(0, swExternalReferenceStatus_e))
                Dependencies = JoinArrays(FilePaths, DependenciesV)
            End If

            'Get the first feature
            Feature = Part.FirstFeature()
            ' Traverse through all features and see which one is a Stock Feature (Might be more then 1)
            While Not Feature Is Nothing
                'Get the type of the feature
                FeatureName = Feature.Name
                FeatureTypeName = Feature.GetTypeName()

                ' Only the four stock feature type names are collected, because more than one
                ' stock feature may exist; every other feature is passed over.
                Select Case FeatureTypeName

                    'Einzig der StockFeature ist das wichtig -> bei den Subparts handelt es sich um ExternalReferences
                    Case "Stock", "FeatureStock", "MirrorStock", "XformStock"
                        If IsNothing(TmpStockFeatures) Then
                            ' The first match creates a one-element array, and each later match
                            ' grows it by one with ReDim Preserve.
                            TmpStockFeatures = New Object(0) {}
                        Else
                            ReDim Preserve TmpStockFeatures(UBound(TmpStockFeatures) + 1)
                        End If

                        ' Entries have the form {name, "", "", name}; GetPartNamesFromFeatureNames
                        ' reads only element 0.
                        TmpStockFeatures(UBound(TmpStockFeatures)) = New String() {FeatureName, "", "", FeatureName}

                End Select
                Feature = Feature.GetNextFeature()
            End While


            'Hole PartNamen aus Featurenamen wie z.B. Bohren3-1
            If Not IsNothing(TmpStockFeatures) Then
                ' Without stock features the function is left unassigned and returns Nothing, even
                ' when external references were found.
                SW_GetPartDependencies = GetPartNamesFromFeatureNames(TmpStockFeatures, Dependencies, ExtRefName)
            End If
        End If

        MyLogger.End("")
        Exit Function

ErrorHandler:
        ' Errors are reported and skipped, so a failing feature call does not end the feature
        ' loop.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Function

#Region ":: GetPartNamesFromFeatureNames"
    '==============================================================================================================================================================================
    '   GetPartNamesFromFeatureNames Traversal -> Main (not as much as the function name indicates i.e. old function name remained)
    '   Interface:
    '		1 StockFeatures
    '			1		- Array ( names )
    '       2 ExtRefs
    '           1       - Array ( Refpaths )	-> Calls GetSeparateNames with name of reference
    '==============================================================================================================================================================================
    Private Function GetPartNamesFromFeatureNames(ByRef StockFeatures As Object, ByRef ExtRefs As Object, ByRef ExtRefName As String) As Object
        'All Kompletter Desaster und Quatsch wenn Arrays, wenn nicht als Object deklariert werden-> Struggle until you make it!
        Dim UnknownDependencies As Object = Nothing
        ' Builds lookup lists and then resolves each stock feature name to a path.
        ' UnknownDependencies holds the split names of the external reference name and of each
        ' ExtRefs entry whose element 0 is new. KnownInternalDependencies holds the entries whose
        ' extension marks an assembly. KnownComponents caches each resolved feature. Each feature
        ' is tried once by name, then once more with a mirror suffix removed. Only resolved
        ' features whose path is a part file are returned, as {feature name, path, instance}; if
        ' there are none, the result is Nothing.
        Dim Doctype As swDocumentTypes_e
        Dim DependencyPath As String
        Dim KnownDependencies As String()() = Nothing
        Dim KnownInternalDependencies As String()() = Nothing
        Dim AssemblyDependencies As Object
        Dim StockFeature As String
        Dim affix As String = ""
        Dim Instance As String
        Dim Sep() As String = Nothing
        Dim Index As Integer
        Dim StaticQuantifier As String
        Dim n As Integer
        Dim DepIndex As Integer
        Dim AtPos As Integer
        Dim OpenDoc As SwModelDocWrapper
        Dim tmpNames() As String
        Dim RefNames() As String
        Dim AlreadyListed As Boolean
        Dim IsMirrorRetry As Boolean
        Dim KnownComponents As String()() = Nothing
        Dim AssemblyName As String
        Dim ComponentName As String
        Dim LastIndex As Integer

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        ' Workaround für ExtRefs-Bug -> Die Component enh. auch die Configuration/-en des XRefs!!!!!!!!
        'Falls Ebene Unterabgruppen, enh. der ExtRefName das Verzeichnis
        '------------------------------------------------------------------------------------------------------------------
        If Trim(ExtRefName) <> "" Then
            ' GetSeparateNames splits a name into an array. Element 0 is used as the path,
            ' elements 1 and 2 as further names to match, and element 3 as the extension; entries
            ' with a fifth element, an array of names, are handled further down.
            Sep = GetSeparateNames(ExtRefName, False, True, True, True, True, True)
            If Not IsNothing(Sep(0)) Then
                ReDim UnknownDependencies(0)
                ' Only the first four names are stored for the external reference name. It becomes
                ' the first entry, so a later ExtRefs entry with the same element 0 is not added
                ' again.
                UnknownDependencies(0) = New String() {Sep(0), Sep(1), Sep(2), Sep(3)}

                ' An assembly reference name also seeds KnownInternalDependencies, keeping all of
                ' its split names.
                Doctype = GetDocTypeByExtension(Sep(3))

                Select Case Doctype
                    Case swDocumentTypes_e.swDocASSEMBLY
                        ReDim KnownInternalDependencies(0)
                        KnownInternalDependencies(0) = Sep
                End Select
            End If
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------

        ' Par Einträge können NULL sein-> wenn nur spezifizierter Name von Part übergeben wurde.
        If Not IsNothing(ExtRefs) Then
            ' ExtRefs is Nothing when the part has no external references. Each entry is split in
            ' the same way and added unless an entry with the same element 0 is already listed.
            For Index = LBound(ExtRefs) To UBound(ExtRefs)
                If Not IsNothing(Trim(ExtRefs(Index))) Then
                    Sep = GetSeparateNames(CStr(ExtRefs(Index)), False, True, True, True, True, True)
                    If Not IsNothing(Sep(0)) Then
                        AlreadyListed = False 'Überprüft ob schon in UnKnown Documents vorhanden
                        If IsNothing(UnknownDependencies) Then
                            ReDim UnknownDependencies(0)
                        Else
                            LastIndex = UBound(UnknownDependencies)
                            For n = 0 To LastIndex
                                ' Duplicates are detected by element 0 only. Example: two
                                ' references that split to the same element 0 leave one entry, the
                                ' earlier one.
                                If Sep(0) = UnknownDependencies(n)(0) Then
                                    AlreadyListed = True
                                    Exit For
                                End If
                            Next
                            If AlreadyListed = False Then
                                ' The array grows only when the name is new, so no empty slot is
                                ' left behind for a duplicate.
                                ReDim Preserve UnknownDependencies(LastIndex + 1)
                            End If
                        End If

                        If AlreadyListed = False Then
                            LastIndex = UBound(UnknownDependencies)
                            UnknownDependencies(LastIndex) = Sep
                        End If
                    End If
                End If
            Next
        End If


        ' Aufbereitung Taskpane
        '------------------------------------------------------------------------------------------------------------------
        If Not IsNothing(UnknownDependencies) Then
            LastIndex = UBound(UnknownDependencies)
            For Index = 0 To LastIndex
                ' Entries with five elements carry an array of extra names at index 4. Only the
                ' first four are copied into Sep for the type check.
                Select Case UBound(UnknownDependencies(Index))
                    Case 3
                        Sep = UnknownDependencies(Index)
                    Case 4
                        Sep = New String() {UnknownDependencies(Index)(0), UnknownDependencies(Index)(1), UnknownDependencies(Index)(2), UnknownDependencies(Index)(3)}
                End Select
                ' Element 3 decides the document type. Only assemblies go into
                ' KnownInternalDependencies, which is used later to look components up by
                ' assembly.
                Doctype = GetDocTypeByExtension(Sep(3))

                Select Case Doctype

                    Case swDocumentTypes_e.swDocASSEMBLY
                        If IsNothing(KnownInternalDependencies) Then
                            ReDim KnownInternalDependencies(0)
                        Else
                            ReDim Preserve KnownInternalDependencies(UBound(KnownInternalDependencies) + 1)
                        End If
                        KnownInternalDependencies(UBound(KnownInternalDependencies)) = Sep

                End Select

            Next
        End If


        'Article for understanding the following several times copy coding:
        '"How To Programmatically Get Info from External References Using the SolidWorks APIs"
        If Not IsNothing(StockFeatures) Then
            For Index = LBound(StockFeatures) To UBound(StockFeatures)
                ' Only element 0, the feature name, is used. It is set again for each feature,
                ' while KnownComponents keeps growing across features.
                StockFeature = StockFeatures(Index)(0)
                IsMirrorRetry = False
                ' The Do loop runs at most twice: once with the name as given and, after a miss,
                ' once with a mirror suffix removed.
                Do
                    DependencyPath = ""
                    AssemblyName = ""
                    ComponentName = ""
                    StaticQuantifier = ""
                    Instance = ""
                    'Test for Mirrored Documents to determine if normal or mirrored part is known
                    If IsMirrorRetry = True Then
                        ' The three suffixes are tried in order, and only the first one found at
                        ' the end of the name is removed. Example: "Bracket_Mirrored" ends neither
                        ' in "-" nor in "_Gespiegelt" but does end in "_Mirrored", so it becomes
                        ' "Bracket". A name no longer than the suffix stays as it is.
                        For n = 0 To 2 'Added 20070412 for another version of mirror naming formats
                            Select Case n
                                Case 0
                                    affix = "-"
                                Case 1
                                    affix = "_Gespiegelt"
                                Case 2
                                    affix = "_Mirrored"
                            End Select
                            If Len(StockFeature) > Len(affix) Then
                                If Right(StockFeature, Len(affix)) = affix Then
                                    StockFeature = Left(StockFeature, Len(StockFeature) - Len(affix))
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    'Check if DependencyPath is known to last level
                    If Not IsNothing(KnownComponents) Then
                        For n = LBound(KnownComponents) To UBound(KnownComponents)
                            ' A name containing "@" leaves this loop at once. Only plain names are
                            ' answered from the cache; names qualified by an assembly are always
                            ' resolved again.
                            If InStrRev(StockFeature, "@", -1, vbBinaryCompare) > 0 Then
                                Exit For
                            End If
                            ' A cache hit copies the path and instance and skips every other
                            ' lookup.
                            If StockFeature = KnownComponents(n)(0) Then
                                DependencyPath = KnownComponents(n)(1)
                                Instance = KnownComponents(n)(2)
                                GoTo ShortCut_Exit_In_Case_PathKnown
                            End If
                        Next
                    End If

                    'Abgleich Documents
                    If Not IsNothing(UnknownDependencies) Then
                        ' The feature name is compared with the first three names of each entry,
                        ' and also with the first three extra names when the entry has five
                        ' elements. The first match gives element 0 as the path.
                        For n = 0 To UBound(UnknownDependencies)
                            Select Case UBound(UnknownDependencies(n))
                                Case 3
                                    tmpNames = UnknownDependencies(n)
                                    Select Case StockFeature
                                        Case tmpNames(0), tmpNames(1), tmpNames(2)
                                            DependencyPath = tmpNames(0)
                                            GoTo ShortCut_Exit_In_Case_PathKnown
                                    End Select
                                Case 4
                                    tmpNames = New String() {UnknownDependencies(n)(0), UnknownDependencies(n)(1), UnknownDependencies(n)(2), UnknownDependencies(n)(3)}
                                    RefNames = UnknownDependencies(n)(4)
                                    Select Case StockFeature
                                        Case tmpNames(0), tmpNames(1), tmpNames(2), RefNames(0), RefNames(1), RefNames(2)
                                            DependencyPath = tmpNames(0)
                                            GoTo ShortCut_Exit_In_Case_PathKnown
                                    End Select
                            End Select
                        Next
                    End If

                    ' Example: "Bolt-1@Frame" has its last "@" at position 7, which gives
                    ' AssemblyName "Frame" and ComponentName "Bolt-1". CutInstanceNumber is then
                    ' called on "Bolt-1" with StaticQuantifier, which is later appended to the
                    ' instance.
                    AtPos = InStrRev(StockFeature, "@", -1, vbBinaryCompare)
                    If AtPos > 0 Then
                        AssemblyName = Right(StockFeature, Len(StockFeature) - AtPos)
                        ComponentName = Left(StockFeature, AtPos - 1)
                        ComponentName = CutInstanceNumber(ComponentName, True, StaticQuantifier)
                    End If

                    ' Without an assembly name, the dependency list of each known assembly is
                    ' searched. An open assembly answers from its document, and a closed one
                    ' through the application by file name.
                    If AssemblyName = "" Then
                        If Not IsNothing(KnownInternalDependencies) Then
                            For n = 0 To UBound(KnownInternalDependencies)
                                AssemblyName = KnownInternalDependencies(n)(0)
                                OpenDoc = SW_GetOpenDocumentByName(AssemblyName)
                                If OpenDoc Is Nothing Then
                                    AssemblyDependencies = SwGlobals.SwApp.GetDocumentDependencies2(AssemblyName, False, False, False)
                                Else
                                    AssemblyDependencies = OpenDoc.GetDependencies2(True, True, False)
                                End If
                                If Not IsNothing(AssemblyDependencies) Then
                                    ' Stepping by 2 from index 1 reads every second entry of the
                                    ' returned list, the path half of its name/path pairs. Each
                                    ' path is split and compared like the reference entries above.
                                    For DepIndex = 1 To UBound(AssemblyDependencies) Step 2
                                        tmpNames = GetSeparateNames(CStr(AssemblyDependencies(DepIndex)), False, True, True, True, True, True)
                                        Select Case StockFeature
                                            Case tmpNames(0), tmpNames(1), tmpNames(2)
                                                DependencyPath = tmpNames(0)
                                                GoTo ShortCut_Exit_In_Case_PathKnown
                                        End Select
                                    Next
                                End If
                            Next
                        End If

                    Else
                        If Not IsNothing(KnownInternalDependencies) Then
                            For n = 0 To UBound(KnownInternalDependencies)
                                ' AssemblyName may match any of the first three names of a known
                                ' assembly. It is replaced by element 0 before the path lookup.
                                Select Case AssemblyName
                                    Case KnownInternalDependencies(n)(0), KnownInternalDependencies(n)(1), KnownInternalDependencies(n)(2)
                                        AssemblyName = KnownInternalDependencies(n)(0)
                                        Exit For
                                End Select
                            Next
                            ' After a For loop that ran to its end, n is UBound + 1, so n <=
                            ' UBound means Exit For fired and AssemblyName holds the element 0 of
                            ' a known assembly. Example: with two known assemblies and no match, n
                            ' ends at 2, and the Else branch tries both assemblies in turn.
                            If n <= UBound(KnownInternalDependencies) Then
                                DependencyPath = GetComponentsPathNameFromAssembly(AssemblyName, ComponentName)
                                ' Once the assembly is identified, a miss goes straight to the
                                ' retry label instead of trying the other assemblies.
                                If Not IsNothing(DependencyPath) Then
                                    GoTo ShortCut_Exit_In_Case_PathKnown
                                Else
                                    GoTo ShortCut_Exit_In_Case_PathUnknown
                                End If
                            Else
                                ' When the name matches no known assembly, the component is looked
                                ' up in each known assembly in turn, and the first path found is
                                ' used.
                                For n = 0 To UBound(KnownInternalDependencies)
                                    AssemblyName = KnownInternalDependencies(n)(0)
                                    DependencyPath = GetComponentsPathNameFromAssembly(AssemblyName, ComponentName)
                                    If Not IsNothing(DependencyPath) Then
                                        GoTo ShortCut_Exit_In_Case_PathKnown
                                    End If
                                Next
                            End If

                        End If
                    End If

' Reached when a pass finds nothing. The first miss sets IsMirrorRetry and retries with a mirror
' suffix removed. The second miss leaves DependencyPath empty, and the feature is dropped.
ShortCut_Exit_In_Case_PathUnknown:
                    If IsMirrorRetry = True Then
                        Exit Do
                    End If
                    IsMirrorRetry = True
                Loop
' Every GoTo to this label leaves the Do loop early. IsMirrorRetry tells which pass found the
' name: False for the name as written, True for the name with one mirror suffix removed.
ShortCut_Exit_In_Case_PathKnown:

                ' A feature without a path is dropped. Example: "Bracket_Mirrored" found on the
                ' retry as "Bracket" is stored under "Bracket-".
                If DependencyPath <> "" Then
                    If IsMirrorRetry = True Then
                        StockFeature = StockFeature & "-"
                    End If

                    If Instance = "" Then
                        ' Without an instance from the cache, the instance is built by
                        ' GetShortName from the file name of the path.
                        Instance = GetShortName(GetFileName(DependencyPath))
                        ' n must still point at the KnownInternalDependencies entry that the
                        ' assembly lookup matched. AssemblyName is non-empty only on that path,
                        ' because it is reset at the start of each pass.
                        If AssemblyName <> "" Then
                            Instance = Instance & StaticQuantifier & "@" & KnownInternalDependencies(n)(2) 'Instance=Filename of Path + Instance Quantifier =  Part to be opened with extended Name
                        End If
                    End If

                    '--------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    'KnownComponents a Array defined yet?
                    If IsNothing(KnownComponents) Then
                        ' Each resolved feature enters KnownComponents, part or not, so a later
                        ' plain feature with the same stored name reuses its path and instance.
                        ReDim KnownComponents(0)
                    Else
                        ReDim Preserve KnownComponents(UBound(KnownComponents) + 1)
                    End If
                    'To list KnownComponents
                    KnownComponents(UBound(KnownComponents)) = New String() {StockFeature, DependencyPath, Instance}

                    ' Only paths whose file name marks a part are returned; resolved assemblies
                    ' stay only in the cache.
                    Doctype = GetDocTypeByFileName(DependencyPath)

                    Select Case Doctype
                        Case swDocumentTypes_e.swDocPART
                            If IsNothing(KnownDependencies) Then
                                ReDim KnownDependencies(0)
                            Else
                                ReDim Preserve KnownDependencies(UBound(KnownDependencies) + 1)
                            End If
                            KnownDependencies(UBound(KnownDependencies)) = New String() {StockFeature, DependencyPath, Instance}
                    End Select
                End If
            Next
        End If

        MyLogger.End("")
        ' KnownDependencies is assigned after logging, and it is Nothing when no feature resolved
        ' to a part.
        GetPartNamesFromFeatureNames = KnownDependencies
        Exit Function

ErrorHandler:
        ' Errors are reported and the next statement runs, so one failing lookup does not abandon
        ' the remaining features.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Function
#End Region

    '====================================================================================================================================================================================================
    '   Traverse Drawing refering Documents
    '====================================================================================================================================================================================================
    Public Function SW_GetDrawingChildDocuments(ByRef DrawingDoc As SwDrawingDocWrapper) As Object
        ' SW_GetDrawingChildDocuments collects, over all sheets of a drawing, each view that
        ' references a model, as {view name, model name, configuration}. It first steps back to
        ' the first sheet, then steps forward sheet by sheet, and finally activates the sheet that
        ' was current on entry. The result is Nothing when no view references a model.
        Dim OtherDependencies As String()() = Nothing

        Dim Sheet As Sheet
        Dim View As View 'View object
        Dim status As Boolean
        Dim CurrentSheet As String = "" 'Sheet name
        Dim tmpSheet As String
        Dim StartSheet As String
        Dim Vname As String
        Dim RefConfig As String
        Dim RefModel As String

        On Error GoTo ErrorHandler
        MyLogger.Start("")

        If Not DrawingDoc Is Nothing Then
            Sheet = DrawingDoc.GetCurrentSheet()
            If Not Sheet Is Nothing Then
                ' Without a current sheet, CurrentSheet stays empty and is still passed to
                ' ActivateSheet at the end.
                CurrentSheet = Sheet.GetName()
            End If

            StartSheet = CurrentSheet ' after this While CurrentSheet is the last sheet
            ' SheetPrevious is repeated until the sheet name stops changing, which happens once
            ' the first sheet is active. Example: starting on the third of three sheets, the names
            ' seen are the second, the first and the first again, and the loop ends.
            Do
                tmpSheet = StartSheet
                DrawingDoc.SheetPrevious() ' may be called on the first page, no effect
                Sheet = DrawingDoc.GetCurrentSheet()
                If Sheet Is Nothing Then Exit Do
                StartSheet = Sheet.GetName()
            Loop Until StartSheet = tmpSheet


            ' From here on, tmpSheet holds the name of the sheet handled in the previous pass.
            tmpSheet = Nothing
            Do
                ' Get the first view.  This view is the sheet itself, so
                ' get the next view to get the first view of a model
                View = DrawingDoc.GetFirstView()
                If View Is Nothing Then Exit Do
                ' The first view is the sheet itself, so its name identifies the sheet. When
                ' SheetNext had no effect on the last sheet, the same name comes back and the loop
                ' ends.
                StartSheet = View.Name
                If StartSheet = tmpSheet Then Exit Do

                While (Not View Is Nothing)
                    ' Loop through all views on the sheet.
                    View = View.GetNextView()
                    If Not View Is Nothing Then
                        RefModel = View.GetReferencedModelName()
                        RefConfig = View.ReferencedConfiguration
                        Vname = View.Name

                        ' Views without a referenced model name add nothing. Every other view adds
                        ' an entry, so a model shown in several views appears several times.
                        If RefModel <> "" Then 'View has .SLDDRW file as parent

                            If IsNothing(OtherDependencies) Then
                                ReDim OtherDependencies(0)
                            Else
                                ReDim Preserve OtherDependencies(UBound(OtherDependencies) + 1)
                            End If
                            OtherDependencies(UBound(OtherDependencies)) = New String() {Vname, RefModel, RefConfig}
                        End If
                    End If
                End While
                tmpSheet = StartSheet
                ' SheetNext moves to the following sheet; on the last sheet it leaves that sheet
                ' active, which the name check at the top of the loop detects.
                DrawingDoc.SheetNext()
            Loop

            ' Reactivates the sheet that was current on entry, since both loops moved the active
            ' sheet.
            status = DrawingDoc.ActivateSheet(CurrentSheet)
        End If

        MyLogger.End("")
        ' The result is always assigned; with a Nothing drawing it is Nothing.
        SW_GetDrawingChildDocuments = OtherDependencies
        Exit Function

ErrorHandler:
        ' Errors are reported and the next statement runs, so the sheet loops continue after a
        ' failing view call.
        CentralErrorHandler(True)
        'aber weitermachen -> bei EveryResume -> Systematischer Error
        Resume Next
    End Function

End Module
