' Holds stateless helpers for SolidWorks files: filtering a document's external references by
' status, and mapping between file names, extensions and SolidWorks document types. The type
' mappings work as a pair. GetDocTypeByFileName reduces a name to its extension before
' GetDocTypeByExtension classifies it, and GetExtensionByDocType goes back the other way. Each
' function logs its input and result, sends errors to CentralErrorHandler and then carries on with
' Resume Next.
Imports log4net
Imports SldWorks
Imports SwConst
Imports Jalranix.PDM.Addins.logger
Imports Jalranix.PDM.Addins.Logging

Friend Module SwFileFuncs
#Region " constants "

    Private MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#End Region

#Region " methods - document references "

    ''' <summary>
    ''' Refs and RefsStatus are parallel arrays: the status at index i belongs to the reference at
    ''' index i. If either one is not an array, or their bounds differ, nothing is filtered and
    ''' Nothing is returned. Example: with statuses {S, E, S} and ExcludeStatus E, only the first
    ''' and third references are passed to AddItemToArray.
    ''' </summary>
    Public Function FilterReferencesByStatus(ByRef Refs As Object, _
                                             ByRef RefsStatus As Object, _
                                             ByRef ExcludeStatus As SwConst.swExternalReferenceStatus_e) As Object

        Dim i As Integer
        ' Stays Nothing unless AddItemToArray is called, so when every reference is excluded the
        ' result is Nothing rather than an empty array.
        Dim Ret As Object = Nothing

        On Error GoTo ErrorHandler : MyLogger.Start("ExcludeStatus=" & cstr(ExcludeStatus))

        If IsArray(Refs) Then
            If IsArray(RefsStatus) Then
                ' Both the lower and the upper bounds must match, so RefsStatus(i) exists for
                ' every i the loop visits.
                If LBound(Refs, 1) = LBound(RefsStatus, 1) Then
                    If UBound(Refs, 1) = UBound(RefsStatus, 1) Then

                        For i = LBound(Refs, 1) To UBound(Refs, 1)

                            If Not (RefsStatus(i) = ExcludeStatus) Then

                                Call AddItemToArray(Ret, Refs(i))

                            End If

                        Next

                    End If
                End If
            End If
        End If

        MyLogger.End("")
        Return Ret
ErrorHandler:
        Call CentralErrorHandler(True)
        Resume Next
    End Function

#End Region

#Region " methods - file & type collections "

    Public Function GetDocTypeByFileName(ByRef FileName As String) As SwConst.swDocumentTypes_e

        On Error GoTo ErrorHandler : MyLogger.Start("FileName=""" & FileName & """")

        ' GetDocTypeByExtension compares against names with no dot, so only a bare extension can
        ' match; anything else maps to swDocNONE.
        Dim FileExt As String = GetExtension(FileName)

        GetDocTypeByFileName = GetDocTypeByExtension(FileExt)

        MyLogger.End("DocType=" & cstr(GetDocTypeByFileName))
        Exit Function
ErrorHandler:
        Call CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Matching ignores case through UCase, and each current name and its three-letter name map to
    ''' the same type: "sldasm" and "ASM" both give swDocASSEMBLY.
    ''' </summary>
    Public Function GetDocTypeByExtension(ByRef FileExt As String) As SwConst.swDocumentTypes_e

        'NOTE: exclude LGS, GraphOnly from add-ins

        On Error GoTo ErrorHandler : MyLogger.Start("FileExt=""" & FileExt & """")

        Select Case UCase(FileExt)

            Case "SLDPRT", "PRT"
                GetDocTypeByExtension = swDocumentTypes_e.swDocPART

            Case "SLDASM", "ASM"
                GetDocTypeByExtension = swDocumentTypes_e.swDocASSEMBLY

            Case "SLDDRW", "DRW"
                GetDocTypeByExtension = swDocumentTypes_e.swDocDRAWING

            Case "SDM"
                GetDocTypeByExtension = swDocumentTypes_e.swDocSDM

            ' Exchange formats, the empty string and every unlisted extension all give swDocNONE,
            ' the same result as Case Else.
            Case "DXF", "DWG", _
                 "IGS", "SAT", _
                 "STEP", "VDA", _
                 "WRL", "DLL"
                GetDocTypeByExtension = swDocumentTypes_e.swDocNONE

            Case ""
                GetDocTypeByExtension = swDocumentTypes_e.swDocNONE

            Case Else
                GetDocTypeByExtension = swDocumentTypes_e.swDocNONE

        End Select

        MyLogger.End("DocType=" & cstr(GetDocTypeByExtension))
        Exit Function
ErrorHandler:
        Call CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' Reverses GetDocTypeByExtension and returns upper-case names without a dot, with GetOldExt
    ''' selecting the three-letter form. Traced: "drw" gives swDocDRAWING, which comes back as
    ''' "SLDDRW", or as "DRW" when GetOldExt is True.
    ''' </summary>
    Public Function GetExtensionByDocType(ByRef DocType As SwConst.swDocumentTypes_e, _
                                          Optional ByRef GetOldExt As Boolean = False) As String

        'NOTE: exclude LGS, GraphOnly from add-ins

        On Error GoTo ErrorHandler : MyLogger.Start("DocType=" & cstr(DocType))

        Select Case DocType

            Case swDocumentTypes_e.swDocPART
                If GetOldExt Then
                    GetExtensionByDocType = "PRT"
                Else
                    GetExtensionByDocType = "SLDPRT"
                End If

            Case swDocumentTypes_e.swDocASSEMBLY
                If GetOldExt Then
                    GetExtensionByDocType = "ASM"
                Else
                    GetExtensionByDocType = "SLDASM"
                End If

            Case swDocumentTypes_e.swDocDRAWING
                If GetOldExt Then
                    GetExtensionByDocType = "DRW"
                Else
                    GetExtensionByDocType = "SLDDRW"
                End If

            ' SDM has only one extension, so GetOldExt is ignored here; swDocNONE and unknown
            ' types give an empty string.
            Case swDocumentTypes_e.swDocSDM
                GetExtensionByDocType = "SDM"

            Case swDocumentTypes_e.swDocNONE
                GetExtensionByDocType = ""

            Case Else
                GetExtensionByDocType = ""

        End Select

        MyLogger.End("FileExt=""" & GetExtensionByDocType & """")
        Exit Function
ErrorHandler:
        Call CentralErrorHandler(True)
        Resume Next
    End Function

#End Region

End Module
