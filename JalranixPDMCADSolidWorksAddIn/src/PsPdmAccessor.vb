' Loads a PDM connection object at run time from a library beside the add-in's own assembly and
' exposes it through a single, lazily created shared instance. The status checks map a document's
' FileStatus.StatusKey to yes or no answers. The structure methods edit a parent's SubDocuments
' and BOMElements lists, and the close methods release documents through the connection.
' InitializeStrings fetches localized UI text through the same connection into SwGlobals fields.
' Each method wraps its work in logger Start/End calls and sends runtime errors to
' CommonHelperFuncs.CentralErrorHandler, then resumes at the next statement, so failures are
' reported there rather than thrown to the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Reflection
Imports Jalranix.Logging
Imports Jalranix.PDM.TypeLibrary
Imports log4net
Imports System.Runtime.CompilerServices


Public Class PsPdmAccessor
    ''' <summary>
    ''' The one shared instance, created on the first read of GetPsPdmAccessor and returned on every
    ''' later read.
    ''' </summary>
    Private Shared MyPsPdmAccessor As PsPdmAccessor
    ''' <summary>
    ''' Set only in the constructor. It stays Nothing if the library could not be loaded, which is
    ''' why CloseAllDocuments and InitializeStrings test it before use.
    ''' </summary>
    Private MyConnection As IConnection

    ''' <summary>
    ''' One logger shared by all instances, keyed by the declaring type found through reflection, so
    ''' its entries carry this class's name.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Private, so instances come only through GetPsPdmAccessor.
    ''' </summary>
    Private Sub New()
        ' The connection library is looked up in the folder of the running assembly, so it must be
        ' deployed beside it.
        Dim AssemblyFile As New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim ConnectionClass As System.Runtime.Remoting.ObjectHandle

        On Error GoTo Err_

        Dim Name As String = My.Computer.FileSystem.CombinePath(AssemblyFile.DirectoryName, "Jalranix.PDM.ProductstreamLibrary.dll")

        ' CreateInstanceFrom loads the assembly from that path and creates the named type by its
        ' full name, returning an ObjectHandle rather than the object itself.
        ConnectionClass = System.Activator.CreateInstanceFrom(Name, "Jalranix.PDM.ProductstreamLibrary.Connection")
        ' Unwrap yields the created object, which is then held as IConnection. An object that does
        ' not implement IConnection fails here and goes to the error handler.
        MyConnection = ConnectionClass.Unwrap

        ' Exit Sub keeps the normal path from falling into the handler below; the same role is
        ' played by Exit Sub or Return before Err_ in every method.
        Exit Sub

Err_:
        ' After the error is reported, Resume Next continues after the failing statement, so
        ' construction still completes and leaves MyConnection as Nothing.
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    Public ReadOnly Property Connection() As IConnection
        Get
            Return MyConnection
        End Get
    End Property
    ''' <summary>
    ''' The instance is built on first access. If the connection failed to load, the same instance
    ''' is still returned, with a Nothing Connection.
    ''' </summary>
    Public Shared ReadOnly Property GetPsPdmAccessor() As PsPdmAccessor
        Get
            If MyPsPdmAccessor Is Nothing Then
                MyPsPdmAccessor = New PsPdmAccessor
            End If

            Return MyPsPdmAccessor
        End Get
    End Property


    ''' <summary>
    ''' A Nothing document skips the Select and returns the Boolean default, False.
    ''' </summary>
    Public Function IsKnown(ByVal Document As IDocument) As Boolean
        Dim IsPDMKnown As Boolean

        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(Document) Then
            Select Case Document.FileStatus.StatusKey
                ' Documents outside the vault, read only or of unknown status count as unknown to
                ' PDM. Every other status counts as known.
                Case FileStatusKey.fsk_File_Not_In_Vault, FileStatusKey.fsk_Read_Only_File, FileStatusKey.fsk_Unknown_File
                    IsPDMKnown = False
                Case Else
                    IsPDMKnown = True
            End Select
        End If

        MyLogger.End("IsPDMKnown=" & IsPDMKnown)

        Return IsPDMKnown

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
    ''' <summary>
    ''' A Nothing document returns False.
    ''' </summary>
    Public Function IsInWorkingFolder(ByVal Document As IDocument) As Boolean
        Dim IsInWorkingFolder_ As Boolean

        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(Document) Then
            With Document.FileStatus
                Select Case .StatusKey
                    ' The listed statuses answer False and all others True. fsk_Read_Only_File is
                    ' in this list, so a read only file never counts as being in the working
                    ' folder.
                    Case FileStatusKey.fsk_Checked_In_with_Children, FileStatusKey.fsk_Checked_Out_by_Another_User, _
                         FileStatusKey.fsk_Checked_Out_by_Current_User, FileStatusKey.fsk_Newer_File_In_Vault, _
                         FileStatusKey.fsk_Unmodified_Checked_Out_by_Current_User, _
                         FileStatusKey.fsk_Read_Only_File
                        IsInWorkingFolder_ = False
                    Case Else
                        IsInWorkingFolder_ = True
                End Select
            End With
        End If

        MyLogger.End("IsInWorkingFolder=" & IsInWorkingFolder_)

        Return IsInWorkingFolder_

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
    Public Function IsCheckedOutByMe(ByVal Document As IDocument) As Boolean
        Dim IsCheckedOutByMe_ As Boolean
        ' The status and full name are kept as strings only for the End log line. They stay empty
        ' when Document is Nothing.
        Dim MyFileStatus As String = ""
        Dim MyAbsoluteFilename As String = ""

        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(Document) Then
            MyAbsoluteFilename = Document.FullName

            With Document.FileStatus
                MyFileStatus = .StatusKey.ToString

                Select Case .StatusKey
                    ' These three statuses count as checked out by the current user. Every other
                    ' status, and a Nothing document, gives False. fsk_Checked_In_with_Children is
                    ' checked in: only a sub-document is checked out by this user.
                    Case FileStatusKey.fsk_Checked_Out_by_Current_User, _
                         FileStatusKey.fsk_Corrupted_File, FileStatusKey.fsk_Unmodified_Checked_Out_by_Current_User
                        IsCheckedOutByMe_ = True
                End Select
            End With
        End If

        MyLogger.End("FullFileName=""" & MyAbsoluteFilename & """" & vbTab & "PDMFileStatus=" & MyFileStatus & vbTab & "IsCheckedOutByMe=" & IsCheckedOutByMe_)

        Return IsCheckedOutByMe_

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function

    ''' <summary>
    ''' True only for the four listed statuses. Any other status, or a Nothing document, gives
    ''' False.
    ''' </summary>
    Public Function IsCheckedIn(ByVal Document As IDocument) As Boolean
        Dim IsCheckedIn_ As Boolean
        Dim MyFileStatus As String = ""
        Dim MyAbsoluteFilename As String = ""

        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(Document) Then
            MyAbsoluteFilename = Document.FullName

            With Document.FileStatus
                MyFileStatus = .StatusKey.ToString

                Select Case .StatusKey
                    ' fsk_Read_Only_File counts as checked in here, although IsKnown reports the
                    ' same status as not known.
                    Case FileStatusKey.fsk_Checked_In_Consistent, FileStatusKey.fsk_Checked_In_with_Children, _
                         FileStatusKey.fsk_Newer_File_In_Vault, FileStatusKey.fsk_Read_Only_File
                        IsCheckedIn_ = True
                End Select
            End With
        End If

        MyLogger.End("FullFileName=""" & MyAbsoluteFilename & """" & vbTab & "PDMFileStatus=" & MyFileStatus & vbTab & "IsCheckedIn=" & IsCheckedIn_)

        Return IsCheckedIn_

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
    Public Function IsLatestVersion(ByVal Document As IDocument) As Boolean
        Dim IsLatestVersion_ As Boolean

        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(Document) Then
            With Document.FileStatus
                Select Case .StatusKey
                    ' The listed statuses give False: the vault holds a newer version, or the working
                    ' file is no vault version at all. Checked in consistent and checked out by the
                    ' current user give True, and a Nothing document gives False.
                    Case FileStatusKey.fsk_Read_Only_File, FileStatusKey.fsk_Corrupted_File, _
                         FileStatusKey.fsk_File_Not_In_Vault, FileStatusKey.fsk_Unknown_File, _
                         FileStatusKey.fsk_Checked_Out_by_Another_User, FileStatusKey.fsk_Newer_File_In_Vault
                        IsLatestVersion_ = False
                    Case Else
                        IsLatestVersion_ = True
                End Select
            End With
        End If

        MyLogger.End("IsLatestVersion=" & IsLatestVersion_)

        Return IsLatestVersion_

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns Nothing when no connection is available, or when the connection finds no document
    ''' for the name.
    ''' </summary>
    Public Function GetDocument(ByVal FullFileName As String) As IDocument
        Dim Document As IDocument = Nothing

        On Error GoTo Err_

        MyLogger.Start("FullFileName=""" & FullFileName & """")

        ' The lookup goes through SwGlobals.PDM.Connection, not through this instance's
        ' MyConnection field.
        If Not IsNothing(SwGlobals.PDM.Connection) Then
            Document = SwGlobals.PDM.Connection.GetDocument(FullFileName)
        End If

        MyLogger.End("IsNothing(Document)=" & IsNothing(Document))

        Return Document

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
    ''' <summary>
    ''' Does nothing unless SwGlobals.PDM_Connected is set and a document is given. Recursive is
    ''' passed through unchanged to the document's own AddDocument.
    ''' </summary>
    Public Sub AddDocument(ByVal Document As IDocument, ByVal Recursive As Boolean)
        On Error GoTo Err_

        MyLogger.Start("Recursive=" & Recursive)

        If SwGlobals.PDM_Connected Then
            If Not IsNothing(Document) Then
                Document.AddDocument(Recursive)
            End If
        End If

        MyLogger.End("IsNothing(Document)=" & IsNothing(Document))

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Empties both the sub-document list and the BOM element list, so the parent loses both kinds
    ''' of link in one call. There is no Nothing test here: with a Nothing document each access
    ''' raises an error, which goes to the handler.
    ''' </summary>
    Public Sub ClearAllChildren(ByVal Document As IDocument)
        On Error GoTo Err_

        MyLogger.Start("")

        Document.SubDocuments.Clear()
        Document.BOMElements.Clear()

        MyLogger.End("")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' The arguments are ByRef but never reassigned. The child is added whenever the parent exists,
    ''' even if the child is Nothing; the inner test only decides whether a child name is logged.
    ''' </summary>
    Public Sub AddChildDocToParent(ByRef ParentDocument As IDocument, ByRef ChildDocument As IDocument)
        Dim ParentDocFileName As String = ""
        Dim ChildDocFileName As String = ""

        On Error GoTo Err_

        MyLogger.Start("IsNothing(ParentDocument)=" & IsNothing(ParentDocument) & vbTab & _
                       "IsNothing(ChildDocument)=" & IsNothing(ChildDocument))

        If Not IsNothing(ParentDocument) Then
            ParentDocFileName = ParentDocument.FileName
            If Not IsNothing(ChildDocument) Then
                ChildDocFileName = ChildDocument.FileName
            End If
            ParentDocument.SubDocuments.Add(ChildDocument)
        End If

        MyLogger.End("ParentDocFileName=""" & ParentDocFileName & """" & vbTab & "ChildDocFileName=""" & ChildDocFileName & """")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' Same pattern as AddChildDocToParent, but it writes to BOMElements instead of SubDocuments. A
    ''' Nothing element is still added when the parent exists.
    ''' </summary>
    Public Sub AddElementToBOM(ByRef BOM_Parent As IDocument, ByRef BOM_Element As IDocument)
        Dim BOM_ParentFileName As String = ""
        Dim BOM_ElementFileName As String = ""

        On Error GoTo Err_

        MyLogger.Start("IsNothing(BOM_Parent)=" & IsNothing(BOM_Parent) & vbTab & _
                       "IsNothing(BOM_Element)=" & IsNothing(BOM_Element))

        If Not IsNothing(BOM_Parent) Then
            BOM_ParentFileName = BOM_Parent.FileName
            If Not IsNothing(BOM_Element) Then
                BOM_ElementFileName = BOM_Element.FileName
            End If
            BOM_Parent.BOMElements.Add(BOM_Element)
        End If

        MyLogger.End("BOM_ParentFileName=""" & BOM_ParentFileName & """" & vbTab & "BOM_ElementFileName=""" & BOM_ElementFileName & """")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' The child is removed by its FullName, not by reference. The name is read only from a
    ''' non-Nothing child.
    ''' </summary>
    Public Sub RemoveChildDocFromParent(ByRef ParentDocument As IDocument, ByRef ChildDocument As IDocument)
        Dim ParentDocFileName As String = ""
        Dim ChildDocFileName As String = ""
        Dim ChildDocFullName As String = ""

        On Error GoTo Err_

        MyLogger.Start("IsNothing(ParentDocument)=" & IsNothing(ParentDocument) & vbTab & _
                       "IsNothing(ChildDocument)=" & IsNothing(ChildDocument))

        If Not IsNothing(ParentDocument) Then
            ParentDocFileName = ParentDocument.FileName
            If Not IsNothing(ChildDocument) Then
                ChildDocFileName = ChildDocument.FileName
                ChildDocFullName = ChildDocument.FullName
            End If
            ' An empty full name, from a Nothing child or a child without a name, skips the Remove
            ' call entirely, so the parent is left unchanged.
            If ChildDocFullName <> "" Then
                ParentDocument.SubDocuments.Remove(ChildDocFullName)
            End If
        End If

        MyLogger.End("ParentDocFileName=""" & ParentDocFileName & """" & vbTab & "ChildDocFileName=""" & ChildDocFileName & """")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' Same pattern as RemoveChildDocFromParent, but it removes the element from BOMElements by its
    ''' FullName.
    ''' </summary>
    Public Sub RemoveElementFromBOM(ByRef BOM_Parent As IDocument, ByRef BOM_Element As IDocument)
        Dim BOM_ParentFileName As String = ""
        Dim BOM_ElementFileName As String = ""
        Dim BOM_ElementFullName As String = ""

        On Error GoTo Err_

        MyLogger.Start("IsNothing(BOM_Parent)=" & IsNothing(BOM_Parent) & vbTab & _
                       "IsNothing(BOM_Element)=" & IsNothing(BOM_Element))

        If Not IsNothing(BOM_Parent) Then
            BOM_ParentFileName = BOM_Parent.FileName
            If Not IsNothing(BOM_Element) Then
                BOM_ElementFileName = BOM_Element.FileName
                BOM_ElementFullName = BOM_Element.FullName
            End If
            If BOM_ElementFullName <> "" Then
                BOM_Parent.BOMElements.Remove(BOM_ElementFullName)
            End If
        End If

        MyLogger.End("BOM_ParentFileName=""" & BOM_ParentFileName & """" & vbTab & "BOM_ElementFileName=""" & BOM_ElementFileName & """")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' ByRef lets the method set the caller's variable to Nothing after closing, so the caller
    ''' cannot use the closed document again.
    ''' </summary>
    Public Sub CloseDocument(ByRef Document As IDocument)
        Dim FullFileName As String = ""

        On Error GoTo Err_

        MyLogger.Start("IsNothing(Document)=" & IsNothing(Document))

        If Not IsNothing(Document) Then
            ' The name is read before Close so that it can still be logged after the document is
            ' released.
            FullFileName = Document.FullName

            Document.Close()
            Document = Nothing
        End If

        MyLogger.End("FullFileName=""" & FullFileName & """")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' Closes documents through this instance's MyConnection. A connection that failed to load
    ''' turns the call into a logged no-op.
    ''' </summary>
    Public Sub CloseAllDocuments()
        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(MyConnection) Then
            MyConnection.CloseAllDocuments()
        End If

        MyLogger.End("")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Without a connection no field is assigned and the SwGlobals strings keep their current
    ''' values. Each lookup key is the same text as the name of the field it fills, so a missing
    ''' translation yields the key's last segment, for example "LOGIN" for
    ''' SWADDIN_GUI_CMD_NAME_LOGIN.
    ''' </summary>
    Public Sub InitializeStrings()
        On Error GoTo Err_

        MyLogger.Start("")

        If Not IsNothing(MyConnection) Then
            SwGlobals.SWADDIN_GUI_MENU_NAME = GetLocalizedString("SWADDIN_GUI_MENU_NAME")
            SwGlobals.SWADDIN_GUI_CMD_NAME_LOGIN = GetLocalizedString("SWADDIN_GUI_CMD_NAME_LOGIN")
            SwGlobals.SWADDIN_GUI_CMD_NAME_LOGOUT = GetLocalizedString("SWADDIN_GUI_CMD_NAME_LOGOUT")
            SwGlobals.SWADDIN_GUI_CMD_NAME_CHECKIN = GetLocalizedString("SWADDIN_GUI_CMD_NAME_CHECKIN")
            SwGlobals.SWADDIN_GUI_CMD_NAME_CHECKOUT = GetLocalizedString("SWADDIN_GUI_CMD_NAME_CHECKOUT")
            SwGlobals.SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT = GetLocalizedString("SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT")
            SwGlobals.SWADDIN_GUI_CMD_NAME_ADDFILES = GetLocalizedString("SWADDIN_GUI_CMD_NAME_ADDFILES")
            SwGlobals.SWADDIN_GUI_CMD_NAME_OPENFILE = GetLocalizedString("SWADDIN_GUI_CMD_NAME_OPENFILE")
            SwGlobals.SWADDIN_GUI_CMD_NAME_PLACEFILE = GetLocalizedString("SWADDIN_GUI_CMD_NAME_PLACEFILE")
            SwGlobals.SWADDIN_GUI_CMD_NAME_REFRESHBROWSER = GetLocalizedString("SWADDIN_GUI_CMD_NAME_REFRESHBROWSER")
            SwGlobals.SWADDIN_GUI_CMD_NAME_GETLATESTVERSION = GetLocalizedString("SWADDIN_GUI_CMD_NAME_GETLATESTVERSION")
            SwGlobals.SWADDIN_GUI_CMD_NAME_SHOWHISTORY = GetLocalizedString("SWADDIN_GUI_CMD_NAME_SHOWHISTORY")
            SwGlobals.SWADDIN_GUI_CMD_NAME_LAUNCHPRODUCTSTREAM = GetLocalizedString("SWADDIN_GUI_CMD_NAME_LAUNCHPRODUCTSTREAM")
            SwGlobals.SWADDIN_GUI_CMD_NAME_GOTOWORKINGFOLDER = GetLocalizedString("SWADDIN_GUI_CMD_NAME_GOTOWORKINGFOLDER")
            SwGlobals.SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN = GetLocalizedString("SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN")
            SwGlobals.SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN = GetLocalizedString("SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN")
            SwGlobals.SWADDIN_GUI_CMD_NAME_INFO = GetLocalizedString("SWADDIN_GUI_CMD_NAME_INFO")

            SwGlobals.SWADDIN_GUI_CMD_DESC_LOGIN = GetLocalizedString("SWADDIN_GUI_CMD_DESC_LOGIN")
            SwGlobals.SWADDIN_GUI_CMD_DESC_LOGOUT = GetLocalizedString("SWADDIN_GUI_CMD_DESC_LOGOUT")
            SwGlobals.SWADDIN_GUI_CMD_DESC_CHECKIN = GetLocalizedString("SWADDIN_GUI_CMD_DESC_CHECKIN")
            SwGlobals.SWADDIN_GUI_CMD_DESC_CHECKOUT = GetLocalizedString("SWADDIN_GUI_CMD_DESC_CHECKOUT")
            SwGlobals.SWADDIN_GUI_CMD_DESC_UNDOCHECKOUT = GetLocalizedString("SWADDIN_GUI_CMD_DESC_UNDOCHECKOUT")
            SwGlobals.SWADDIN_GUI_CMD_DESC_ADDFILES = GetLocalizedString("SWADDIN_GUI_CMD_DESC_ADDFILES")
            SwGlobals.SWADDIN_GUI_CMD_DESC_OPENFILE = GetLocalizedString("SWADDIN_GUI_CMD_DESC_OPENFILE")
            SwGlobals.SWADDIN_GUI_CMD_DESC_PLACEFILE = GetLocalizedString("SWADDIN_GUI_CMD_DESC_PLACEFILE")
            SwGlobals.SWADDIN_GUI_CMD_DESC_REFRESHBROWSER = GetLocalizedString("SWADDIN_GUI_CMD_DESC_REFRESHBROWSER")
            SwGlobals.SWADDIN_GUI_CMD_DESC_GETLATESTVERSION = GetLocalizedString("SWADDIN_GUI_CMD_DESC_GETLATESTVERSION")
            SwGlobals.SWADDIN_GUI_CMD_DESC_SHOWHISTORY = GetLocalizedString("SWADDIN_GUI_CMD_DESC_SHOWHISTORY")
            SwGlobals.SWADDIN_GUI_CMD_DESC_LAUNCHPRODUCTSTREAM = GetLocalizedString("SWADDIN_GUI_CMD_DESC_LAUNCHPRODUCTSTREAM")
            SwGlobals.SWADDIN_GUI_CMD_DESC_GOTOWORKINGFOLDER = GetLocalizedString("SWADDIN_GUI_CMD_DESC_GOTOWORKINGFOLDER")
            SwGlobals.SWADDIN_GUI_CMD_DESC_EXPANDALLCHILDREN = GetLocalizedString("SWADDIN_GUI_CMD_DESC_EXPANDALLCHILDREN")
            SwGlobals.SWADDIN_GUI_CMD_DESC_COLLAPSEALLCHILDREN = GetLocalizedString("SWADDIN_GUI_CMD_DESC_COLLAPSEALLCHILDREN")
            SwGlobals.SWADDIN_GUI_CMD_DESC_INFO = GetLocalizedString("SWADDIN_GUI_CMD_DESC_INFO")

            SwGlobals.SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_TITLE = GetLocalizedString("SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_TITLE")
            SwGlobals.SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_MESSAGE = GetLocalizedString("SWADDIN_PDM_BEFORE_WRITE_EVENT_DIALOG_MESSAGE")

            SwGlobals.SWADDIN_DWF_NOTLOADED = GetLocalizedString("SWADDIN_DWF_NOTLOADED")

            SwGlobals.SWADDIN_GUI_BROWSER_TOOLTIP = GetLocalizedString("SWADDIN_GUI_BROWSER_TOOLTIP")

            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_0 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_0")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_1 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_1")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_2 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_2")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_3 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_3")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_4 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_4")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_5 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_5")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_6 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_6")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_7 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_7")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_8 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_8")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_9 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_9")
            SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_10 = GetLocalizedString("SWADDIN_PRINT_DOCUMENT_TEXT_10")
        End If

        MyLogger.End("")

        Exit Sub

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Sub
    ''' <summary>
    ''' Fetches one localized string through MyConnection and applies a fallback and a placeholder
    ''' substitution. Callers reach it only after checking that MyConnection is not Nothing.
    ''' </summary>
    Private Function GetLocalizedString(ByVal StringName As String) As String
        Dim StringValue As String = ""
        Dim ReturnString As String = ""

        On Error GoTo Err_

        MyLogger.Start("StringName=""" & StringName & """")

        StringValue = MyConnection.GetLocalizedString(StringName)
        ' The connection answers "#UNKNOWN#" for a name it has no text for. The fallback keeps
        ' everything after the last underscore: for "SWADDIN_GUI_CMD_NAME_LOGIN", InStrRev returns
        ' 21, so Mid starts at 22 and gives "LOGIN". A name without an underscore makes InStrRev
        ' return 0, so the whole name is returned.
        If StringValue = "#UNKNOWN#" Then
            '! Get rid of a _ prefix
            ReturnString = Mid(StringName, InStrRev(StringName, "_") + 1)
        Else
            ' Each literal "[Space]" placeholder in the stored text becomes a single space
            ' character. All other text is returned unchanged.
            ReturnString = Replace(StringValue, "[Space]", Space(1))
        End If

        ' Line breaks are shown as visible markers so that the log entry stays on one line. vbCrLf
        ' is replaced first, so a CR LF pair becomes one marker instead of separate vbCr and vbLf
        ' markers.
        MyLogger.End("StringValue=""" & Replace(Replace(Replace(StringValue, vbCrLf, " [vbCrLf] "), vbCr, " [vbCr] "), vbLf, " [vbLf] ") & _
                     """" & vbTab & "ReturnString=""" & _
                     Replace(Replace(Replace(ReturnString, vbCrLf, " [vbCrLf] "), vbCr, " [vbCr] "), vbLf, " [vbLf] ") & _
                     """")

        Return ReturnString

Err_:
        CommonHelperFuncs.CentralErrorHandler(True)
        Resume Next
    End Function
End Class
