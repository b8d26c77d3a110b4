Imports SldWorks
Imports SWPublished

Imports Jalranix.PDM.TypeLibrary
Imports Jalranix.Logging
Imports Microsoft.VisualBasic.FileIO


Friend Module SwDocStructure
  ''' <summary>
  ''' The logger is keyed to this module's type, found through reflection.
  ''' </summary>
  Dim MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

  ''' <summary>
  ''' Builds document structure from a SW model doc.
  ''' Return nothing if there was an error.
  ''' </summary>
  ''' <param name="IsAnyDocPDMUnKnown">True if any document in the structure is not known to PDM</param>
  ''' <param name="WritePropertiesToPDM">True if write the CAD file properties to PDM</param>
  ''' <param name="WriteBackPropertiesFromPDM">True if write the PDM file properties back to CAD</param>
  ''' <returns>Document structure, or nothing on error.</returns>

  Public Function GetDocumentStructure(ByVal ModelDoc As SwModelDocWrapper, Optional ByRef IsAnyDocPDMUnKnown As Boolean = False, Optional ByVal WritePropertiesToPDM As Boolean = False, Optional ByVal WriteBackPropertiesFromPDM As Boolean = False) As IDocument
    ' Stays Nothing when ModelDoc is Nothing.
    GetDocumentStructure = Nothing
    Dim DocType As SwConst.swDocumentTypes_e
    Dim DocPath As String
    Dim UnknownDocument As Boolean

    ' Level 1 marks the top model, where the traversal starts.
    Dim level As Integer = 1

    ' This handler calls CentralErrorHandler and then uses Resume Next, so
    ' execution continues with the statement after the one that failed and the remaining steps
    ' still run.
    On Error GoTo Err_Renamed
    MyLogger.Start("IsAnyDocPDMUnKnown=" + CType(IsAnyDocPDMUnKnown, String) + ControlChars.Tab + "WritePropertiesToPDM=" + _
      CType(WritePropertiesToPDM, String) + ControlChars.Tab + "WriteBackPropertiesFromPDM=" + _
      CType(WriteBackPropertiesFromPDM, String))

    If Not IsNothing(ModelDoc) Then

      DocType = ModelDoc.Get_Type
      DocPath = ModelDoc.GetPathName

      'get PDM document, update its reference state (we ignore the permissions here)
      GetDocumentStructure = SwGlobals.PDM.GetDocument(DocPath)
      UnknownDocument = Not SwGlobals.PDM.IsKnown(GetDocumentStructure)
      ' Starts from the top document's own state and is passed on to the traversal, which
      ' handles the referenced documents.
      IsAnyDocPDMUnKnown = UnknownDocument

      Select Case DocType
        Case SwConst.swDocumentTypes_e.swDocPART
          ' The three Traverse calls take their flags by position only; the part, assembly and
          ' drawing calls must keep the same argument order.
          TraversePart(CType(ModelDoc, SwPartDocWrapper), GetDocumentStructure, level, True, True, IsAnyDocPDMUnKnown, WritePropertiesToPDM, WriteBackPropertiesFromPDM, _
            False, False, False, False, False, False, False, False, False)
        Case SwConst.swDocumentTypes_e.swDocASSEMBLY
          TraverseAssembly(CType(ModelDoc, SwAssemblyDocWrapper), GetDocumentStructure, level, True, True, IsAnyDocPDMUnKnown, WritePropertiesToPDM, WriteBackPropertiesFromPDM, _
            False, False, False, False, False, False, False, False, False)
        Case SwConst.swDocumentTypes_e.swDocDRAWING
          TraverseDrawing(CType(ModelDoc, SwDrawingDocWrapper), GetDocumentStructure, level, True, True, IsAnyDocPDMUnKnown, WritePropertiesToPDM, WriteBackPropertiesFromPDM, _
            False, False, False, False, False, False, False, False, False)
        Case Else
          'nothing to do
      End Select

    End If

Exit_Renamed:
    MyLogger.End("IsAnyDocPDMUnKnown=" + CType(IsAnyDocPDMUnKnown, String) + ControlChars.Tab + "WritePropertiesToPDM=" + _
    CType(WritePropertiesToPDM, String) + ControlChars.Tab + "WriteBackPropertiesFromPDM=" + _
    CType(WriteBackPropertiesFromPDM, String))

    Exit Function
Err_Renamed:
    CentralErrorHandler(True)
    Resume Next
  End Function

  ''' <summary>
  ''' Adds all still unknown referenced files in the structure of a model to the PDM system.
  ''' </summary>
  ''' <returns>True is nothing went wrong.</returns>
  Public Function ImportUnknownDocsAndTransferStructure(ByVal ModelDoc As SwModelDocWrapper) As Boolean
    Dim WritePropertiesToPDM As Boolean = False
    ' This overload never writes CAD properties to PDM.
    ImportUnknownDocsAndTransferStructure = ImportUnknownDocsAndTransferStructure(ModelDoc, WritePropertiesToPDM)
  End Function

  Public Function ImportUnknownDocsAndTransferStructure(ByVal ModelDoc As SwModelDocWrapper, ByVal WritePropertiesToPDM As Boolean) As Boolean
    ' Assigning Nothing to a Boolean gives False, so the result is False unless the success line
    ' is reached.
    ImportUnknownDocsAndTransferStructure = Nothing
    Dim IsAnyDocPDMUnKnown As Boolean
    Dim PDMDoc As IDocument = Nothing

    Dim level As Integer = 1

    ' Properties are never written back from PDM during an import.
    Dim WriteBackPropertiesFromPDM As Boolean = False

    On Error GoTo Err_Renamed
    MyLogger.Start("WritePropertiesToPDM=" + CType(WritePropertiesToPDM, String))

    If Not IsNothing(ModelDoc) Then

      PDMDoc = GetDocumentStructure(ModelDoc, IsAnyDocPDMUnKnown, WritePropertiesToPDM, WriteBackPropertiesFromPDM)
      ' Nothing is added when every document in the structure is already known.
      If IsAnyDocPDMUnKnown Then
        ' The root of the whole structure is passed, not only the unknown documents.
        SwGlobals.PDM.AddDocument(PDMDoc, True) 'just "reference" flagged (never overwritten)
      End If
      ImportUnknownDocsAndTransferStructure = True 'success

    End If

Exit_Renamed:
    MyLogger.End("IsAnyDocPDMUnKnown=" + CType(IsAnyDocPDMUnKnown, String) + ControlChars.Tab + "WritePropertiesToPDM=" + CType(WritePropertiesToPDM, String))
    Exit Function
Err_Renamed:
    ' Unlike the other handlers here, an error ends the import, which then reports failure.
    CentralErrorHandler(True)
    Resume Exit_Renamed
  End Function

  ''' <summary>
  ''' Checks for referenced files which yet are not in PDM database.
  ''' </summary>
  ''' <returns>True if any referenced file yet is not in PDM system.</returns>
  Public Function CheckForUnknownDocs(ByVal ModelDoc As SwModelDocWrapper) As Boolean
    CheckForUnknownDocs = Nothing
    Dim DocType As SwConst.swDocumentTypes_e
    Dim DocPath As String
    Dim PDMDoc As IDocument = Nothing
    Dim UnknownDocument As Boolean

    Dim level As Integer = 1

    On Error GoTo Err_Renamed
    MyLogger.Start("")

    If Not IsNothing(ModelDoc) Then

      DocType = ModelDoc.Get_Type
      DocPath = ModelDoc.GetPathName

      'get PDM document, update its reference state (we ignore the permissions here)
      PDMDoc = SwGlobals.PDM.GetDocument(DocPath)
      '//UnknownDocument=TRUE if not in PDMDatabase
      UnknownDocument = Not SwGlobals.PDM.IsKnown(PDMDoc)
      ' An unknown top document already answers the question, so its references are not walked.
      CheckForUnknownDocs = UnknownDocument

      If Not UnknownDocument Then
        ' CheckForUnknownDocs is passed by reference, and GetDocumentStructure first overwrites
        ' it with the top document's state.
        PDMDoc = GetDocumentStructure(ModelDoc, CheckForUnknownDocs, False, False)
      End If

    End If

Exit_Renamed:
    MyLogger.End("")
    Exit Function
Err_Renamed:
    CentralErrorHandler(True)
    Resume Next
  End Function

#Region "Readonly-related stuff"
  ''' <summary>
  ''' Sets ReadOnly state of all documents in the model structure and 
  ''' optionally set file attributes in run time to readonly or not.
  ''' </summary>
  ''' <param name="SetReadOnly">New readonly state. </param>
  ''' <param name="SetReadOnlyIfNotCheckedOutByMe">True, if SetReadOnly parameter has no effect,
  '''    but ReadOnly state must be set to True if 
  '''  * Document is not checked out, or
  '''  * Document is checked out by wemyself.
  ''' </param>
  ''' <param name="SetAttributes">True, if set file attributes in file run time.
  '''   Documents don't changes ReadOnly state , when it's open in SW GUI!</param>
  ''' <param name="WriteBackPropertiesFromPDM">True, if File Property DB values should be 
  ''' stored back to file run time (this value is NOT published to Add-in, and
  ''' always set to false)</param>
  ''' <param name="AnyStateChanged">True, if more at least of the referenced file changed read-only state.</param>
  ''' <returns>True, if didn't face error. The SolidWorks error that has happened this time is
  ''' changed and Add-in specific error code is returned to the Eni function.</returns>
  Public Function SetReadOnlyStateInStructure(ByVal ModelDoc As SwModelDocWrapper, _
                    Optional ByVal SetReadOnly As Boolean = False,
                    Optional ByVal SetReadOnlyIfNotCheckedOutByMe As Boolean = False,
                    Optional ByVal SetAttributes As Boolean = False,
                    Optional ByVal WriteBackPropertiesFromPDM As Boolean = False,
                    Optional ByRef AnyStateChanged As Boolean = False) As Boolean

    Dim FilePath As String = ""
    Dim fileName As String = ""
    Dim DocType As SwConst.swDocumentTypes_e
    Dim DocToProcess As Jalranix.PDM.TypeLibrary.IDocument
    Dim Err_SW_Changed As Boolean
    Dim SuspendReadOnlySettings As Boolean
    Dim ModelDocAsReadOnly As Boolean
    Dim ModelDocAsViewOnly As Boolean

    Dim level As Integer = 1

    On Error GoTo Err_Renamed

    MyLogger.Start("SetAttributes=" + CType(SetAttributes, String) + ControlChars.Tab + _
    "SetReadOnlyIfNotCheckedOutByMe=" + CType(SetReadOnlyIfNotCheckedOutByMe, String) + ControlChars.Tab + _
    "SetReadOnly=" + CType(SetReadOnly, String) + ControlChars.Tab + _
    "WriteBackPropertiesFromPDM=" + CType(WriteBackPropertiesFromPDM, String))

    If Not IsNothing(ModelDoc) Then

      FilePath = ModelDoc.GetPathName()
      If SetReadOnlyIfNotCheckedOutByMe Then
        ' An unsaved model has an empty path, so it is looked up in PDM by its title instead.
        If FilePath = "" Then 'Model has not been saved before.
          fileName = ModelDoc.GetTitle()
          DocToProcess = SwGlobals.PDM.GetDocument(fileName)
        Else
          DocToProcess = SwGlobals.PDM.GetDocument(FilePath)
        End If

        ' For a document PDM doesn't return, SetReadOnly keeps the value passed in, and the flag
        ' is only written to the log.
        If IsNothing(DocToProcess) Then
          '//UnknownDocument=TRUE if not in PDMDatabase: can move it?
          SuspendReadOnlySettings = True
        Else
          ' Checked out by the current user gives writable; any other state gives read-only.
          SetReadOnly = Not SwGlobals.PDM.IsCheckedOutByMe(DocToProcess)
        End If
      End If

      If SetAttributes Then
        CommonHelperFuncs.SetReadOnlyAttribute(FilePath, SetReadOnly)
      End If

      ModelDocAsReadOnly = ModelDoc.IsOpenedReadOnly
      ModelDocAsViewOnly = ModelDoc.IsOpenedViewOnly

      ' View-only counts as read-only. For example, SetReadOnly = False on a view-only model
      ' gives False <> True, so a change is requested.
      If SetReadOnly <> (ModelDocAsReadOnly Or ModelDocAsViewOnly) Then
        SetReadOnlyStateInStructure = ModelDoc.SetReadOnlyState(SetReadOnly)
        ' Records only the top document's change here; the traversal receives the same flag for
        ' the referenced documents.
        AnyStateChanged = SetReadOnlyStateInStructure
        Err_SW_Changed = Not SetReadOnlyStateInStructure

      Else
        ' No change needed counts as success.
        SetReadOnlyStateInStructure = True
      End If

      ' Referenced documents are processed only when the top document reached the requested
      ' state or was already in it.
      If SetReadOnlyStateInStructure Then
        DocType = ModelDoc.Get_Type
        Select Case DocType
          Case SwConst.swDocumentTypes_e.swDocPART
            ' No PDM structure is needed here, so Nothing is passed for it.
            TraversePart(CType(ModelDoc, SwPartDocWrapper), Nothing, level, False, False, False, False, WriteBackPropertiesFromPDM, False, False, True, _
              SetAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, Err_SW_Changed, False)
          Case SwConst.swDocumentTypes_e.swDocASSEMBLY
            TraverseAssembly(CType(ModelDoc, SwAssemblyDocWrapper), Nothing, level, False, False, False, False, WriteBackPropertiesFromPDM, _
              False, False, True, SetAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, Err_SW_Changed, False)
          Case SwConst.swDocumentTypes_e.swDocDRAWING
            TraverseDrawing(CType(ModelDoc, SwDrawingDocWrapper), Nothing, level, False, False, False, False, WriteBackPropertiesFromPDM, _
              False, False, True, SetAttributes, SetReadOnly, SetReadOnlyIfNotCheckedOutByMe, AnyStateChanged, Err_SW_Changed, False)
          Case Else
            'nothing to do
        End Select
      End If

    End If

Exit_Renamed:
    MyLogger.End("SuspendReadOnlySettings=" + CType(SuspendReadOnlySettings, String) + ControlChars.Tab + _
    "AnyStateChanged=" + CType(AnyStateChanged, String) + ControlChars.Tab + _
    "AnyStateChangedFailed=" + CType(Err_SW_Changed, String))

    ' The result is derived again from Err_SW_Changed alone, replacing any value assigned above.
    SetReadOnlyStateInStructure = Not Err_SW_Changed
    Exit Function
Err_Renamed:
    CentralErrorHandler(True)
    Resume Next

  End Function

  Public Function IsAnyStateMustChangeFileInStructure(ByVal ModelDoc As SwModelDocWrapper, Optional ByVal SetReadOnly As Boolean = False) As Boolean
    ' Nothing gives False, so the result is False unless a difference is found.
    IsAnyStateMustChangeFileInStructure = Nothing

    Dim docType As SwConst.swDocumentTypes_e
    Dim ModelDocAsReadOnly As Boolean
    Dim ModelDocAsViewOnly As Boolean

    Dim level As Integer = 1

    On Error GoTo Err_Renamed
    MyLogger.Start("SetReadOnly=" + CType(SetReadOnly, String))
    '//"traverses" PDM structure to dermine if PDM state "can move" structure

    If Not IsNothing(ModelDoc) Then

      ModelDocAsReadOnly = ModelDoc.IsOpenedReadOnly
      ModelDocAsViewOnly = ModelDoc.IsOpenedViewOnly
      ' Same comparison as in SetReadOnlyStateInStructure, but nothing is changed; the
      ' difference is only reported.
      If SetReadOnly <> (ModelDocAsReadOnly Or ModelDocAsViewOnly) Then
        IsAnyStateMustChangeFileInStructure = True
      End If

      ' Once the top document must change, the answer is already True and the structure is not
      ' walked.
      If Not IsAnyStateMustChangeFileInStructure Then
        docType = ModelDoc.Get_Type

        Select Case docType
          Case SwConst.swDocumentTypes_e.swDocPART
            TraversePart(CType(ModelDoc, SwPartDocWrapper), Nothing, level, False, False, False, False, False, False, True, False, False, SetReadOnly, IsAnyStateMustChangeFileInStructure, False, False, False)
          Case SwConst.swDocumentTypes_e.swDocASSEMBLY
            TraverseAssembly(CType(ModelDoc, SwAssemblyDocWrapper), Nothing, level, False, False, False, False, False, False, True, False, False, SetReadOnly, IsAnyStateMustChangeFileInStructure, False, False, False)
          Case SwConst.swDocumentTypes_e.swDocDRAWING
            TraverseDrawing(CType(ModelDoc, SwDrawingDocWrapper), Nothing, level, False, False, False, False, False, False, True, False, False, SetReadOnly, IsAnyStateMustChangeFileInStructure, False, False, False)
          Case Else
            'nothing to do
        End Select
      End If
    End If

Exit_Renamed:
    MyLogger.End("AnyStateMustChange=" + CType(IsAnyStateMustChangeFileInStructure, String))
    Exit Function
Err_Renamed:
    CentralErrorHandler(True)
    Resume Next
  End Function

  ''' <summary>
  ''' Traverse the structure to determine if
  ''' any file is dirty at it's run location.
  ''' </summary>
  Public Function IsDirtyFileInStructure(ByVal ModelDoc As SwModelDocWrapper, Optional ByVal SetReadOnly As Boolean = False) As Boolean
    IsDirtyFileInStructure = Nothing

    Dim docType As SwConst.swDocumentTypes_e
    Dim ModelDocIsDirty As Boolean

    Dim level As Integer = 1

    On Error GoTo Err_Renamed
    MyLogger.Start("")

    If Not IsNothing(ModelDoc) Then

      ModelDocIsDirty = ModelDoc.GetSaveFlag
      IsDirtyFileInStructure = ModelDocIsDirty
      ' A dirty top document already answers the question, so the traversal is skipped.
      If Not IsDirtyFileInStructure Then

        docType = ModelDoc.Get_Type

        Select Case docType
          Case SwConst.swDocumentTypes_e.swDocPART
            TraversePart(CType(ModelDoc, SwPartDocWrapper), Nothing, level, False, False, False, False, False, True, False, False, False, False, False, False, IsDirtyFileInStructure, False)
          Case SwConst.swDocumentTypes_e.swDocASSEMBLY
            TraverseAssembly(CType(ModelDoc, SwAssemblyDocWrapper), Nothing, level, False, False, False, False, False, True, False, False, False, False, False, False, IsDirtyFileInStructure, False)
          Case SwConst.swDocumentTypes_e.swDocDRAWING
            TraverseDrawing(CType(ModelDoc, SwDrawingDocWrapper), Nothing, level, False, False, False, False, False, True, False, False, False, False, False, False, IsDirtyFileInStructure, False)
          Case Else
            'nothing to do
        End Select
      End If
    End If

Exit_Renamed:
    MyLogger.End("AnyFileDirty=" + CType(IsDirtyFileInStructure, String))
    Exit Function
Err_Renamed:
    CentralErrorHandler(True)
    Resume Next
  End Function
#End Region

End Module
