''' <summary>
''' Most routines log their start and end and pass errors to CentralErrorHandler. Most then use
''' Resume Next, so they return partial or default results instead of raising.
''' </summary>
Friend Module CommonHelperFuncs
  Private MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
  ''' <summary>
  ''' RtlMoveMemory copies Length bytes from Source to Destination.
  ''' </summary>
  Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" ( _
    ByRef Destination As Long, _
    ByRef Source As Long, _
    ByVal Length As Long)

  Sub AddItemToArray(ByRef ArrayToRedim As Object, ByVal AddItem As Object)
    'INPUT:
    '   ArraytoRedmin - Object
    '   AddItem - Item to be added to object (making it bigger by 1)
    On Error GoTo ErrorHandler
    MyLogger.Start()
    Dim WorkArray As Object
    ' A non-array value other than Nothing or DBNull leaves the argument untouched. Nothing or
    ' DBNull becomes a new one-element array.
    Select Case True
      Case IsArray(ArrayToRedim)
        Exit Select
      Case IsNothing(ArrayToRedim), IsDBNull(ArrayToRedim)
      Case Else
        GoTo Done
    End Select
    WorkArray = ArrayToRedim
    Select Case True
      Case IsArray(WorkArray)
        ReDim Preserve WorkArray(UBound(WorkArray) + 1)
      Case IsNothing(WorkArray), IsDBNull(WorkArray)
        ReDim WorkArray(0)
      Case Else
        Exit Sub
    End Select
    WorkArray(UBound(WorkArray)) = AddItem
    ' ReDim produces a new array, so the result must be written back to the ByRef argument. For
    ' example, {1, 2} plus 3 becomes {1, 2, 3}.
    ArrayToRedim = WorkArray
Done:
    MyLogger.End()
    Exit Sub
ErrorHandler:
    CentralErrorHandler()
    ' Resume Next carries on after the failing statement, so the caller never sees an exception
    ' from here.
    Resume Next
  End Sub

  Function JoinArrays(ByRef Array1 As Object, ByRef Array2 As Object) As Object
    'Warning: This function only works for ONE-Dimensional Arrays
    'Join Array1 to Array2 into Merged Array
    On Error GoTo ErrorHandler
    MyLogger.Start()
    Dim Index As Integer = 0
    Dim MaxIndex As Integer
    Dim Array1MinIndex As Integer
    Dim Array1Count As Integer
    Dim Array2MinIndex As Integer
    Dim Array2Count As Integer
    Dim JoinedArray As Object = Nothing

    ' The result is zero-based whatever the inputs' lower bounds are. For example, {a, b} joined
    ' with {c} gives {a, b, c}. If neither argument is an array, Nothing is returned.
    If IsArray(Array1) Then
      If Not IsNothing(Array1) Then
        Array1MinIndex = LBound(Array1)
        Array1Count = UBound(Array1) - Array1MinIndex + 1
        ReDim JoinedArray(Array1Count - 1)
        For Index = 0 To Array1Count - 1
          JoinedArray(Index) = Array1(Array1MinIndex + Index)
        Next Index
      End If
    End If

    If IsArray(Array2) Then
      If Not IsNothing(Array2) Then
        Array2MinIndex = LBound(Array2)
        Array2Count = UBound(Array2) - Array2MinIndex + 1
        MaxIndex = Array1Count + Array2Count
        ' When Array1 contributed nothing, the result is sized fresh instead of preserved.
        If MaxIndex = Array2Count Then
          ReDim JoinedArray(MaxIndex - 1)
        Else
          ReDim Preserve JoinedArray(MaxIndex - 1)
        End If
        For Index = Array1Count To MaxIndex - 1
          JoinedArray(Index) = Array2(Array2MinIndex + (Index - Array1Count))
        Next Index
      End If
    End If

CleanUp:
    MyLogger.End()
    Return JoinedArray

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Public Sub CopyArray(ByVal fr_array(,) As Long, _
    ByVal to_array(,) As Long, _
    ByVal fr_r1 As Integer, _
    ByVal fr_r2 As Integer, _
    ByVal fr_c1 As Integer, _
    ByVal fr_c2 As Integer, _
    ByVal to_r As Integer, _
    ByVal to_c As Integer)
    Dim copy_len As Long
    Dim fr_r As Integer

    ' Bytes per row segment are the column count times the 8-byte size of a Long. For example,
    ' columns 2 to 4 give 3 × 8 = 24.
    copy_len = (fr_c2 - fr_c1 + 1) * Len(copy_len)

    ' Copy the rows one by one.
    For fr_r = fr_r1 To fr_r2
      CopyMemory( _
          to_array(to_r, to_c), _
          fr_array(fr_r, fr_c1), _
          copy_len)
      ' Each source row lands on the next target row, starting at to_r, while the target column
      ' stays at to_c.
      to_r = to_r + 1
    Next fr_r
  End Sub

  Function GetSeparateNames(ByRef FullFileName As String, Optional ByRef Path As Boolean = False, Optional ByRef Large As Boolean = False, Optional ByRef Short_Renamed As Boolean = False, Optional ByRef Ext As Boolean = False, Optional ByRef All As Boolean = True, Optional ByRef BSlash As Boolean = True) As String()
    'INPUT:
    '   FileName - Name of File to be decoded:   Contains File name and full path.
    '   Each variable is optional, default is false
    '   Path - True if FilePath is desired       False otherwise
    '   Large - True if FileName (w/o Extension) False otherwise
    '   Short - True if Short Name (w/o Path and Extension) False otherwise
    '   Ext - True if Extension is desired       False otherwise
    'OUTPUT:
    '   FilePath - Path Only                     Empty if (!Path)
    '   FileNameLarge - FileNameOnly w/o Exten   Empty if (!Large)
    '   FileNameShort - FileName w/o Path & Exten Empty if (!Short)
    '   Extention - Extension only               Empty if (!Ext)
    Dim Count As Integer
    Dim FilePath As String = ""
    Dim FileNameLarge As String = ""
    Dim FileNameShort As String = ""
    Dim FileExtension As String = ""
    Dim LastSlash As Integer
    Dim Dot As Integer
    On Error GoTo ErrorHandler
    MyLogger.Start("FullFileName=""" & FullFileName & """")
    Count = 0
    ' Boolean flags count as -1 when added, so Abs of the sum counts the True ones. For example,
    ' Path and Ext True gives Abs(-2) = 2.
    Count = Math.Abs(Path + Large + Short_Renamed + Ext)
    'IF 1 or more are "true" then All = False
    If Count > 0 Then All = False
    ' All applies only when no single part was asked for. Because the flags are ByRef, a caller
    ' that passes variables sees them all set to True here.
    If All Then
      Count = 4
      Path = True
      Large = True
      Short_Renamed = True
      Ext = True
    End If
    Dim Index As Integer

    ' There are Count + 1 slots. Slot 0 always holds the input, and the requested parts follow in
    ' the fixed order path, name, short name, extension. For example, "C:\a\b.txt" with Path and
    ' Ext gives {"C:\a\b.txt", "C:\a\", "txt"}.
    Dim OutNames(Count) As String
    OutNames(0) = FullFileName
    If Count > 0 Then
      Index = 0
      LastSlash = InStrRev(FullFileName, "\")
      If LastSlash > 0 Then
        If BSlash Then
          FilePath = Left(FullFileName, LastSlash)
        Else
          FilePath = Left(FullFileName, LastSlash - 1)
        End If
      Else
        If BSlash Then
          ' With no backslash in the input, the path part is a lone "\" when BSlash is set, unlike
          ' GetFilePath, which returns "" in that case.
          FilePath = "\"
        Else
          FilePath = ""
        End If
      End If
      If Path Then
        Index = Index + 1
        OutNames(Index) = FilePath
      End If
      ' This is everything after the last backslash, extension included, or the whole input when
      ' there is no backslash. For example, "C:\a\b.txt" gives "b.txt".
      FileNameLarge = Right(FullFileName, Len(FullFileName) - LastSlash)
      If Large Then
        Index = Index + 1
        OutNames(Index) = FileNameLarge
      End If
      If Short_Renamed Or Ext Then
        ' The dot is looked for in the name part only, so dots in folder names are ignored. The
        ' last dot wins, so "x.tar.gz" splits into "x.tar" and "gz".
        Dot = InStrRev(FileNameLarge, ".")
        If Dot > 0 Then
          FileNameShort = Left(FileNameLarge, Dot - 1)
          FileExtension = Right(FileNameLarge, Len(FileNameLarge) - Dot)
        Else
          FileNameShort = FileNameLarge
          FileExtension = ""
        End If
        If Short_Renamed Then
          Index = Index + 1
          OutNames(Index) = FileNameShort
        End If
        If Ext Then
          Index = Index + 1
          OutNames(Index) = FileExtension
        End If
      End If
    End If
    MyLogger.End("FullFileName=""" & FullFileName & """" & vbTab & _
                  "FilePathName=""" & FilePath & """" & vbTab & _
                  "FileNameLarge=""" & FileNameLarge & """" & vbTab & _
                  "FileNameShort=""" & FileNameShort & """" & vbTab & _
                  "FileExtension=""" & FileExtension & """" _
                 )
    Return OutNames

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Function GetFileName(ByRef FullFileName As String) As String
    'Gets FileName Only, including Extenstion
    'FullFileName:  Filename and full path of desired file
    'FileName:  FileName ONLY, as well as Extension
    Dim LastSlash As Integer
    On Error GoTo ErrorHandler
    MyLogger.Start("FullFileName=""" & FullFileName & """")
    LastSlash = InStrRev(FullFileName, "\")
    ' An input with no backslash gives the whole string, and a trailing backslash gives "".
    GetFileName = Right(FullFileName, Len(FullFileName) - LastSlash)
    MyLogger.End("FileName=""" & GetFileName & """")
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Function GetFilePath(ByRef FullFileName As String, Optional ByRef BSlash As Boolean = True) As String
    'Gets FilePath (directory) of Full FileName:
    'FullFileName: Input name/path of file
    'FilePath:  Output path to file...
    'BSlash:  True places backslash at end of FilePath
    'BSlash:  False omits backslash
    '(Note: Has no real effect on Root "C:\" directories
    Dim LastSlash As Integer
    On Error GoTo ErrorHandler
    MyLogger.Start("FullFileName=""" & FullFileName & """")
    LastSlash = InStrRev(FullFileName, "\")
    If BSlash Then
      ' With no backslash, Left with length 0 returns "".
      GetFilePath = Left(FullFileName, LastSlash)
    Else  'No Bslash
      If LastSlash > 0 Then
        ' Drops the final backslash: "C:\a\b.txt" gives "C:\a", and "C:\" gives "C:".
        GetFilePath = Left(FullFileName, LastSlash - 1)
      Else
        'There is a filename with no path...
        GetFilePath = ""
      End If
    End If
    MyLogger.End("FilePath=""" & GetFilePath & """")
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Public Function GetShortName(ByRef FileName As String) As String
    'Gets Short FileName Only, no filepath or Extension
    'FileName:  Filename and full path of desired file
    'ShortName:  FileName ONLY, NO Extension
    Dim Dot As Integer
    Dim LargeName As String
    On Error GoTo ErrorHandler
    MyLogger.Start("FileName=""" & FileName & """")
    ' The folder part is cut off first so that a dot in a folder name is not taken as the
    ' extension dot.
    LargeName = GetFileName(FileName)
    Dot = InStrRev(LargeName, ".")
    If Dot > 0 Then
      GetShortName = Left(LargeName, Dot - 1)
    Else
      GetShortName = LargeName
    End If
    MyLogger.End("ShortName=""" & GetShortName & """")
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Function GetExtension(ByRef FileName As String) As String
    'Gets File Extension only (without Dot):
    'FileName:  Filename and full path of desired file
    'Extension: Extension ONLY, not including "."
    Dim Dot As Integer
    On Error GoTo ErrorHandler
    MyLogger.Start("FileName=""" & FileName & """")
    ' Uses the last dot in the whole string, so "a.b.c" gives "c". No dot gives "".
    Dot = InStrRev(FileName, ".")
    If Dot > 0 Then
      GetExtension = Right(FileName, Len(FileName) - Dot)
    Else
      GetExtension = ""
    End If
    MyLogger.End("Extension=""" & GetExtension & """")
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function


  Sub MkSuperDir(ByRef DocPath As String)
    'Create Directory Recursively
    'DocPath:  Input (Desired) DocPath
    'SuperDocPath = Existing Path to Parent of Directory to be created...
    Dim SuperDocPath As String
    On Error GoTo ErrorHandler
    MyLogger.Start("DocPath=""" & DocPath & """")
    ' What gets created is the parent of DocPath, not DocPath itself. For "C:\a\b\c" this makes
    ' sure "C:\a\b" exists.
    SuperDocPath = GetFilePath(DocPath, False)
    If Dir(SuperDocPath, FileAttribute.Directory) = "" Then
      ' Ancestors are made first, because MkDir needs the parent folder to exist already.
      MkSuperDir(SuperDocPath)
      MkDir(SuperDocPath)
    End If
    MyLogger.End("SuperDocPath=""" & SuperDocPath & """")
    Exit Sub

ErrorHandler:
    Select Case Err.Number
      ' Error 76 resumes at the next statement. Any other error is logged and the Sub ends,
      ' leaving the remaining folders uncreated.
      Case 76  'Path not found...Should never happen, but just in case
        Resume Next
    End Select
    CentralErrorHandler()
  End Sub

  ''' <summary>
  ''' Sets or clears only the ReadOnly flag of an existing file. Returns True when the file is
  ''' missing and False for an empty name.
  ''' </summary>
  Function SetReadOnlyAttribute(ByVal FullFileName As String, ByVal SetReadOnly As Boolean) As Boolean
    Dim DocFileInfo As System.IO.FileInfo = Nothing
    On Error GoTo ErrorHandler
    MyLogger.Start("FullFileName=""" & FullFileName & _
    """" & vbTab & "SetReadOnly=" & SetReadOnly)
    If FullFileName <> "" Then
      DocFileInfo = New System.IO.FileInfo(FullFileName)
      If DocFileInfo.Exists Then
        MyLogger.Info("FileAttributes(Before)=" & DocFileInfo.Attributes.ToString)
        If SetReadOnly Then
          ' Or keeps every other attribute as it was.
          DocFileInfo.Attributes = DocFileInfo.Attributes Or System.IO.FileAttributes.ReadOnly
        Else
          ' And Not clears only the ReadOnly bit.
          DocFileInfo.Attributes = DocFileInfo.Attributes And (Not System.IO.FileAttributes.ReadOnly)
        End If
        MyLogger.Info("FileAttributes(After)=" & DocFileInfo.Attributes.ToString)
        ' The result is True only when the flag, read back, matches the request.
        SetReadOnlyAttribute = (SetReadOnly = ((DocFileInfo.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly))
      Else
        SetReadOnlyAttribute = True
      End If
    End If
    MyLogger.End("FullFileName=""" & FullFileName & _
    """" & vbTab & "SetSuccess=" & SetReadOnlyAttribute)
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Function FormatFilePath(ByVal FilePath As String, Optional ByVal BSlash As Boolean = True) As String
    'Removes Trailing 1 or more (by "design" the last...) Backslashes
    '  Does not change the actual path.
    'PurposeL Make paths "consistent"
    On Error GoTo ErrorHandler
    MyLogger.Start("FilePath=""" & FilePath & """")
    FilePath = Trim(FilePath)
    ' Only one trailing backslash is looked at, so with BSlash False "C:\a\\" becomes "C:\a\". The
    ' input is trimmed first, and "" with BSlash becomes "\".
    If Right(FilePath, 1) = "\" Then
      If BSlash Then
        FormatFilePath = FilePath
      Else
        FormatFilePath = Left(FilePath, Len(FilePath) - 1)
      End If
    Else
      If BSlash Then
        FormatFilePath = FilePath & "\"
      Else
        FormatFilePath = FilePath
      End If
    End If
    MyLogger.End("FormattedFilePath=""" & FormatFilePath & """")
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  ''' <summary>
  ''' Returns the first frame's method name that differs from IgnoreProcName, followed by "() ". The
  ''' walk starts at frame 1, the caller; frame 0 is this method itself.
  ''' </summary>
  Function GetCallingProcName(Optional ByVal IgnoreProcName As String = "") As String
    Dim fr As System.Diagnostics.StackFrame
    Dim m As System.Reflection.MethodBase

    Dim ProcName As String = ""
    Dim st As New Diagnostics.StackTrace

    On Error GoTo ErrorHandler

    Dim Frame As Integer
    For Frame = 1 To st.FrameCount - 1
      fr = st.GetFrame(Frame)
      m = fr.GetMethod()
      If Not (m Is Nothing) Then
        ProcName = m.Name
        If IgnoreProcName = "" Then
          Exit For
        Else
          If ProcName <> IgnoreProcName Then Exit For
        End If
      End If
    Next Frame

    GetCallingProcName = ProcName & "() "
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  ''' <summary>
  ''' Gets the name of calling module and procedure
  ''' </summary>
  ''' <param name="IgnoreModuleName">Name of module to ignore in Call stack</param>
  ''' <param name="IgnoreProcName">Name of procedure to ignore in Call Stack</param>
  Public Function GetCallingProcAndModule(Optional ByVal IgnoreModuleName As String = "", Optional ByVal IgnoreProcName As String = "") As String
    Dim fr As System.Diagnostics.StackFrame
    Dim m As System.Reflection.MethodBase
    Dim st As Diagnostics.StackTrace
    Dim ModuleName As String = ""
    Dim ProcName As String = ""
    st = New Diagnostics.StackTrace
    On Error GoTo ErrorHandler
    Dim Frame As Integer
    ' Frame 0 is this method itself, so the walk starts at its caller.
    For Frame = 1 To st.FrameCount - 1
      fr = st.GetFrame(Frame)
      m = fr.GetMethod()
      If Not (m Is Nothing) Then
        If m.ReflectedType Is Nothing Then
          ModuleName = ""
        Else
          ModuleName = m.ReflectedType.Name
        End If
        ProcName = m.Name

        ' With both names given, a frame is skipped when either its module or its method matches.
        ' With neither given, the caller is returned.
        If IgnoreModuleName <> "" And IgnoreProcName <> "" Then
          If ModuleName <> IgnoreModuleName And ProcName <> IgnoreProcName Then
            Exit For
          Else
            'Ignore this stack item and continue with next, etc...
          End If
        ElseIf IgnoreModuleName <> "" Then
          If ModuleName <> IgnoreModuleName Then
            Exit For
          Else
            'Ignore this stack item and continue with next, etc...
          End If
        ElseIf IgnoreProcName <> "" Then
          If ProcName <> IgnoreProcName Then
            Exit For
          Else
            'Ignore this stack item and continue with next, etc...
          End If
        Else
          Exit For
        End If
      End If
    Next Frame

    GetCallingProcAndModule = ModuleName & "." & ProcName & "() "
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  Function ShowMsg(ByVal Msg As Object, _
   Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
   Optional ByVal Title As Object = Nothing _
   ) As MsgBoxResult
    'Replicate MsgBox function, adding logging and allows Title Parameter to add to first line of message
    On Error GoTo ErrorHandler
    Dim CallingProcAndModule As String
    Dim ChunksString As Object
    Dim LastParagraph As Integer
    Dim DefaultTitle As Object = My.Application.Info.Title
    Dim VbResult As MsgBoxResult
    Dim MsgString As Object
    Dim RemainingString As Object
    Select Case True
      Case IsNothing(Title)
        MsgString = Msg
      Case Else
        ' The "&" accelerator marks are removed from the title, which then heads the text followed
        ' by two tabs. Its length therefore counts toward the first 1024-character piece.
        MsgString = Replace(CStr(Title), "&", "") & ":" & vbTab & vbTab & Msg
    End Select
    Buttons = Buttons Or MsgBoxStyle.MsgBoxSetForeground
    If Len(MsgString) > 1024 Then
      RemainingString = MsgString
      Do
        ' Find some appropriate place to break the Message
        ChunksString = Left(RemainingString, 1024)
        ' Each piece ends just after its last tab, with the tab kept. A piece with no tab is cut
        ' at 1024. For example, 2500 characters with no tabs are shown as 1024, 1024 and 452.
        LastParagraph = InStrRev(ChunksString, vbTab)
        If LastParagraph > 0 Then
          ChunksString = Left(ChunksString, LastParagraph)
        Else
          LastParagraph = Len(ChunksString)
        End If
        ' Intermediate pieces offer OK only. The caller's buttons appear on the last piece, so
        ' only that answer is returned.
        VbResult = MsgBox(ChunksString, MsgBoxStyle.MsgBoxSetForeground, DefaultTitle)
        RemainingString = Mid(RemainingString, LastParagraph + 1)
      Loop While Len(RemainingString) > 1024
      VbResult = MsgBox(RemainingString, Buttons, DefaultTitle)
    Else
      VbResult = MsgBox(MsgString, Buttons, DefaultTitle)
    End If

    With System.Reflection.MethodBase.GetCurrentMethod
      ' Passing this module and method name makes the log name the code that called ShowMsg, not
      ' ShowMsg itself.
      CallingProcAndModule = GetCallingProcAndModule(.DeclaringType.Name, .Name)
    End With
    ' Line breaks are replaced by markers so the log entry stays on one line.
    MyLogger.Warn("Msg=""" & Replace(MsgString, vbCrLf, " [vbCrLf] ") & """" & _
    vbTab & "VbResult=" & VbResult.ToString & _
    vbTab & "CallingProcAndModule=" & CallingProcAndModule _
   )

    ShowMsg = VbResult
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    Resume Next
  End Function

  ''' <summary>
  ''' Logs the current Err state: the exception it holds when there is one, otherwise the Err
  ''' object. Clearing by default lets a following Resume Next carry on with no error pending.
  ''' </summary>
  Public Sub CentralErrorHandler(Optional ByVal ClearErr As Boolean = True)
    Dim excError As Exception
    excError = Err.GetException()
    If IsNothing(excError) Then
      MyLogger.Error(Err())
    Else
      MyLogger.Error(excError)
    End If
    If ClearErr Then Err.Clear()
  End Sub

  ''' <summary>
  ''' Removes one pair of double quotes, and only when the text both starts and ends with one. Inner
  ''' quotes stay. For example, ' "ab" ' gives ab after trimming, and a"b is returned as it is.
  ''' </summary>
  Function UnQuoteString(ByRef StringToUnQuote As String, _
    Optional ByRef TrimInput As Boolean = True) As String
    On Error GoTo ErrorHandler
    Dim intermediateString As String
    Dim wasQuoted As Boolean
    If TrimInput Then
      intermediateString = Trim(StringToUnQuote)
    Else
      intermediateString = StringToUnQuote
    End If
    If Len(intermediateString) > 1 And Left(intermediateString, 1) = """" Then
      If Right(intermediateString, 1) = """" Then
        wasQuoted = True
      End If
    End If
    If wasQuoted Then
      intermediateString = Mid(intermediateString, 2, Len(intermediateString) - 2)
    End If
    Return intermediateString

ErrorHandler:
    CentralErrorHandler()
    ' After logging, the function returns Nothing.
    Exit Function
    Resume Next

  End Function

  Function GetEncloseCharPair(ByVal Expression As String, _
   ByVal EncloseOpenChar As String, _
   ByVal EncloseCloseChar As String, _
   ByVal EncloseOpenPos As Integer _
   ) As Integer
    'Given a string with a [EncloseOpenChar] at character position [EncloseOpenPos], find corresponding [EncloseCloseChar]
    ' Handles nested [OpenChar]...[CloseChar] character pairs
    'Returns EncloseCloseChar Character position (1-based)...If not error, then returns 0
    'INPUT:
    '   Expression - String to evaluate for matching "Enclose" character pairs
    '   EncloseOpenChar - Open enclose character (or string) (pair with EncloseCloseChar)
    '   EncloseClosePos - Close enclose character (or string) (pair with EncloseOpenChar)
    '     *** Note:  OpenChar and CloseChar strings can be different lengths
    '   EncloseOpenPos - Position of OpenChar for which to find corresponding CloseChar
    'OUTPUT:
    '   Function Return - Position of corresponding EncloseCloseChar
    '   EncloseClosePos - Same as Function return
    'VALIDATION:
    '   *** TRAP for error cases in Expression where EncloseClose character(s) is in "wrong spot"
    On Error GoTo ErrorHandler
    MyLogger.Start("Expression=""" & Expression & """" & vbTab & _
                  "EncloseOpenChar=""" & EncloseOpenChar & """" & vbTab & _
                  "EncloseCloseChar=""" & EncloseCloseChar & """" & vbTab & _
                  "EncloseOpenPos=" & EncloseOpenPos _
                 )
    Dim EncloseCloseNextPos As Integer
    Dim EncloseOpenNextPos As Integer
    Dim EncloseOpenCharLen As Integer
    Dim EncloseCloseCharLen As Integer
    Dim ExpressionLen As Integer
    Dim EncloseSearchPos As Integer
    Dim WasNestedLevel As Integer
    Dim NestedLevel As Integer
    ' 0 means no match or invalid input. A match is the 1-based position of the close string.
    GetEncloseCharPair = 0
    If IsNothing(Expression) Then GoTo CleanUp
    If IsNothing(EncloseOpenChar) Then GoTo CleanUp
    If IsNothing(EncloseCloseChar) Then GoTo CleanUp
    EncloseOpenCharLen = Len(EncloseOpenChar)
    EncloseCloseCharLen = Len(EncloseCloseChar)
    ExpressionLen = Len(Expression)
    If EncloseOpenCharLen > ExpressionLen Then GoTo CleanUp
    If EncloseOpenPos > ExpressionLen Then GoTo CleanUp
    ' Positions are 1-based, so an opening position of 0 or less, or one past the end, returns 0.
    If EncloseOpenPos < 0 Then GoTo CleanUp
    If EncloseOpenPos = 0 Then GoTo CleanUp
    EncloseSearchPos = EncloseOpenPos + EncloseOpenCharLen
    ' NestedLevel counts the openers seen, the first one included, and WasNestedLevel counts the
    ' closers. The match is the closer that makes them equal. For "(a(b)c)" from position 1: the
    ' "(" at 3 raises the level to 2, the ")" at 5 closes it, and 7 is returned.
    NestedLevel = 1
    WasNestedLevel = 0  'False
    Do
      EncloseCloseNextPos = InStr(EncloseSearchPos, Expression, EncloseCloseChar)
      If EncloseCloseNextPos > 0 Then
        'Search for "next [CloseChar]" starting at EncloseSearchPos"
        GetEncloseCharPair = EncloseCloseNextPos
      End If
      EncloseOpenNextPos = InStr(EncloseSearchPos, Expression, EncloseOpenChar)
      Select Case EncloseOpenNextPos
      ' Search for "next [OpenChar]" starting at EncloseSearchPos" and assign to EncloseOpenNextPos
        Case 0, Is >= EncloseCloseNextPos
          If EncloseCloseNextPos > 0 Then
            WasNestedLevel = WasNestedLevel + 1
            EncloseSearchPos = EncloseCloseNextPos + EncloseCloseCharLen
          Else
            ' No closer is left, so the result is 0.
            Exit Do
          End If
        Case Is < EncloseCloseNextPos
          ' OK, so we found an [OpenChar] nested within the one we're enclosing
          ' So, we Increment the nesting levels and search anew for the closing enclose character
          NestedLevel = NestedLevel + 1
          EncloseSearchPos = EncloseOpenNextPos + EncloseOpenCharLen
          EncloseCloseNextPos = 0
      End Select
    Loop Until WasNestedLevel = NestedLevel Or EncloseSearchPos > ExpressionLen
    ' Success: Return EncloseClosePos; a search that ran past the end with an opener left open
    ' returns 0.
    GetEncloseCharPair = IIf(WasNestedLevel = NestedLevel, EncloseCloseNextPos, 0)

CleanUp:
    On Error Resume Next
    MyLogger.End("EncloseClosePos=" & GetEncloseCharPair)
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    GetEncloseCharPair = 0
    GoTo CleanUp
  End Function

  Function GetEnumFromString(ByVal CompoundString As String, _
   ByVal Separator As String, _
   Optional ByVal EvaluateEnclose As Boolean = False, _
   Optional ByVal EncloseStartChar As String = """", _
   Optional ByVal EncloseEndChar As String = """", _
   Optional ByVal UnEnclosedNumericConvertType As VariantType = Microsoft.VisualBasic.VariantType.String, _
   Optional ByVal UnEnclosedElseConvertType As VariantType = Microsoft.VisualBasic.VariantType.String, _
   Optional ByVal IgnoreSeparatorInUnEnclosedItem As Boolean = False _
     ) As Object
    ' Parses out objects in "CompoundString" at each instance of "Separator"
    ' Returns Object values with non-enclosed content converted to value type specified in "xxxConvertType" arguments
    ' Stores the List in an Object Array
    ' Returns Empty array if NO Separator found in "CompoundString"
    'INPUT:
    '   CompoundString - String to be Parsed into one or more strings of components
    '   Separator - Character or String signifying end of one component and start of next
    '   EvaluateEnclose - "False" - Separator is "honored" everywhere in case of "nested" separators in "EncloseChar" "EncloseCharEnd" region - Nested uses count as 1
    '                   - "True" - only Separators "Outside of nested EncloseChar" "EncloseCharEnd" region are honored
    '                   - (Ex1:"""SomeString,More"",X,""Other"",Y" broken up "separator string" has 4 components:
    '                        ""SomeString,More"", X, ""Other"", Y
    '   EncloseStartChar - Character or String used to "Enclose" Expressions (may contain "Separator string(s)")
    '   EncloseEndChar - Character or String used to "End Enclose"...(may be the same as "CharStart"
    '   ***NOTE:  "TheSame"(when both StartCharEnd and EndCharEnd are Identical) Nested works...
    '   UnEnclosedNumericConvertType - Optional variant type (default=vbString) for conversion
    '                   - Used if(numeric(Component)
    '                   - Ignored if (not EvaluateEnclose)
    '                   - <or> if (Component within Enclose Start/Stop Chars")
    '   UnEnclosedElseConvertType - Variant type (default=vbString) for conversion
    '                   - Used if (NOT Numeric(Component)
    '                   - Ignored if (not EvaluateEnclose)
    '                   - <or> if (Component within Enclose Start/Stop Chars")
    '   IgnoreSeparatorInUnEnclosedItem - Don't break a separator that occurs between the start and the first occurance of the corresponding End Character
    '       - if False (Default): Break at first separator in unenclosed and search for next pair
    '       - if True  " Don't..." Assume the rest goes to "end of enclosed expression"
    '  (Example) "WAS" 1,"CA"P,"CAP"Sixteen" Interpret as number "1,", enclose "CA"P, and convert to `CAP`Sixteen`
    'OUTPUT:
    '   Function Return Object Array - one object per parameter passed in CompoundString...
    Dim EncloseCharPos As Integer
    Dim WasEnclose As Boolean
    Dim EncloseNextEndCharPos As Integer
    Dim SeparatorPos As Integer
    Dim SearchStart As Integer
    Dim Component As String
    Dim ConvertedComponent As Object
    On Error GoTo ErrorHandler
    MyLogger.Start("CompoundString=""" & CompoundString & """" & vbTab & _
                    "Separator=""" & Separator & """" & vbTab & _
                    "EvaluateEnclose=" & EvaluateEnclose & vbTab & _
                    "EncloseStartChar=""" & EncloseStartChar & """" & vbTab & _
                    "EncloseEndChar=""" & EncloseEndChar & """" & vbTab & _
                    "UnEnclosedNumericConvertType=" & UnEnclosedNumericConvertType.ToString & vbTab & _
                    "UnEnclosedElseConvertType=" & UnEnclosedElseConvertType.ToString & vbTab & _
                    "IgnoreSeparatorInUnEnclosedItem=" & IgnoreSeparatorInUnEnclosedItem _
                   )
    Dim ResultArray As Object = Nothing
    'Strip off beginning and ending spaces...does not get rid of separators
    CompoundString = Trim(CompoundString)
    If Not IsNothing(CompoundString) Then
      SearchStart = 1
      Do
        WasEnclose = False
        ' After the fallback below, SeparatorPos is always positive, so this is the only way out
        ' of the loop. A trailing separator therefore adds no empty item: "a,b," gives {"a","b"},
        ' while "a,,b" gives {"a","","b"}.
        If SearchStart > Len(CompoundString) Then Exit Do ' Give up!
        SeparatorPos = InStr(SearchStart, CompoundString, Separator)
        ' When no separator is left, the rest of the string is the last item.
        SeparatorPos = IIf(SeparatorPos > 0, SeparatorPos, Len(CompoundString) + 1)
        ' EvaluateEnclose = True, then check for enclosing [Start/End character(s)] and handling
        If EvaluateEnclose Then
          ' An opener that lies after the next separator does not affect the current item.
          EncloseCharPos = InStr(SearchStart, CompoundString, EncloseStartChar)
          If EncloseCharPos > 0 Then
            'Is first separator within the enclosing start/end?
            If EncloseCharPos < SeparatorPos Then
              'Yes, find the end (even A nested... = 1 type "Substring" - Separator + Enclose string
              EncloseNextEndCharPos = GetEncloseCharPair(CompoundString, EncloseStartChar, EncloseEndChar, EncloseCharPos)
              WasEnclose = (EncloseNextEndCharPos > 0)
              If WasEnclose Then
                'SeparatorPos within SearchStartandEncloseNextEnd
                If SeparatorPos < EncloseNextEndCharPos Then
                  'Look for next Separator Pos that match EncloseEndChar Pos...Handling "SearchStart" & "Eof"
                  '  (Disregard any separators contained within "EncloseStartChar" - "EncloseEndChar" bounds
                  ' and be aware of end of file - handle the "Else" Case
                  SeparatorPos = InStr(EncloseNextEndCharPos + 1, CompoundString, Separator)
                  ' When no separator follows the closer, the item ends just past the closer. Text
                  ' between the closer and the next separator is never part of the item.
                  SeparatorPos = IIf(SeparatorPos > 0, SeparatorPos, EncloseNextEndCharPos + 1)
                End If
              End If
            End If
          Else
            'Unenclosed Item...
            If IgnoreSeparatorInUnEnclosedItem Then
              ' This is reached only when no opener remains, so the whole rest of the string forms
              ' one item.
              SeparatorPos = 0
            End If
          End If
        End If
        SeparatorPos = IIf(SeparatorPos > 0, SeparatorPos, Len(CompoundString) + 1)
        ' Unenclosed items are trimmed, so "a, 2 ,b" gives "a", "2" and "b".
        Component = Trim(Mid(CompoundString, SearchStart, SeparatorPos - SearchStart))
        If EvaluateEnclose Then
          If WasEnclose Then
            ' Enclosed items keep the raw text between the enclose characters, untrimmed and never
            ' converted. With EvaluateEnclose, "x,y",3 gives "x,y" and then 3 converted per
            ' UnEnclosedNumericConvertType.
            Component = Mid(CompoundString, EncloseCharPos + 1, EncloseNextEndCharPos - (EncloseCharPos + 1))
            'Simply remove the EncloseStart and EncloseEnd Strings (exclude from ConvertedComponent
            ConvertedComponent = Component
          Else
            'Check for MACROS...macro will occur as single unsplit entity
            If IsMacro(Component) Then
              ' Text shaped like a macro is kept as a string and never converted.
              ConvertedComponent = Component
            Else
              If IsNumericX(Component) Then
                'A number or number "like" case, so convert according to ...Convert type
                Select Case UnEnclosedNumericConvertType
                  Case VariantType.Boolean : ConvertedComponent = CBool(Component)
                  Case VariantType.Byte : ConvertedComponent = CByte(Component)
                  Case VariantType.Short : ConvertedComponent = CShort(Component)
                  Case VariantType.Integer : ConvertedComponent = CInt(Component)
                  Case VariantType.Decimal : ConvertedComponent = CDec(Component)
                  Case VariantType.Single : ConvertedComponent = CSng(Component)
                  Case VariantType.Double : ConvertedComponent = CDbl(Component)
                  Case VariantType.Object : ConvertedComponent = Component
                  Case VariantType.Empty : ConvertedComponent = Nothing
                  Case VariantType.String : ConvertedComponent = Component
                  Case Else : ConvertedComponent = Component
                End Select
              Else
                Select Case UnEnclosedElseConvertType
                  ' A non-numeric case, (i.e. keyword/uint32), so convert to the ...Convert type
                  Case VariantType.Boolean : ConvertedComponent = CBool(Component)
                    ' Will not normally have dates as components, but do provide for it.
                  Case VariantType.Date : ConvertedComponent = CDate(Component)
                  Case VariantType.Object : ConvertedComponent = Component
                  Case VariantType.Empty : ConvertedComponent = Nothing
                  Case VariantType.String : ConvertedComponent = Component
                  Case Else : ConvertedComponent = Component
                End Select
              End If
            End If
          End If
        Else
          'Independent of Substrings
          'Assume that "Items" are squares...(single variable or something like:[1,2,4])
          ConvertedComponent = Component
        End If

        ' Place this converted component or "key" in the "ParameterNames" Array...ALWAYS
        AddItemToArray(ResultArray, ConvertedComponent)
        ' The next item begins right after the separator, which may be several characters long.
        SearchStart = SeparatorPos + Len(Separator)
      Loop While SeparatorPos > 0
    End If

CleanUp:
    On Error Resume Next
    MyLogger.End()
    Return ResultArray

ErrorHandler:
    CentralErrorHandler()
    ' Any conversion error, such as CByte on "300", discards the whole list, and Nothing is
    ' returned.
    ResultArray = Nothing
    GoTo CleanUp
  End Function

  Function IsMacro(ByVal Expression As String) As Boolean
    'Is Expression of the form <$....()>
    'Input:  ' <$....()>
    'Output: ' <True>, if form matches <$....()>
    'CAUTION:  Does not generically check for "Macro" existence...just form is is "like" a macro
    On Error GoTo ErrorHandler
    MyLogger.Start("Expression=""" & Expression & """")
    IsMacro = False
    ' Only the first two characters and the last one are checked, so "$(x)" and "$()" qualify but
    ' "$x()" does not.
    If Left(Expression, 1) = "$" Then
      If Mid(Expression, 2, 1) = "(" Then
        If Right(Expression, 1) = ")" Then
          IsMacro = True
        End If
      End If
    End If

CleanUp:
    On Error Resume Next
    MyLogger.End("IsMacro=" & IsMacro)
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    GoTo CleanUp
  End Function

  Function IsNumericX(ByVal Expression As Object) As Boolean
    'Supplements the intrinsic IsNUmeric function
    'Takes an Object expression and if it is one of the known VBNumerics, enters IsNumeric, else returns (IsNumericX = False)
    On Error GoTo ErrorHandler
    MyLogger.Start()
    Dim ExprString As String
    ' ExprString and the type details only feed the log. The result comes from IsNumeric alone.
    Dim ExprVarType As Microsoft.VisualBasic.VariantType = VarType(Expression)
    Dim ExprTypeName As String = TypeName(Expression)
    Select Case ExprVarType
      Case VariantType.Empty
        ExprString = "[Empty]"
      Case VariantType.Null
        ExprString = "[Null]"
      ' An array's VarType is the Array flag plus the element type, so it compares above
      ' VariantType.Array.
      Case Is > VariantType.Array  ' Array Stuff
        ExprString = "[Array]"
      Case VariantType.String
        ExprString = """" & CStr(Expression) & """"
      Case Else
        ExprString = CStr(Expression)
    End Select
    IsNumericX = IsNumeric(Expression)

CleanUp:
    On Error Resume Next
    MyLogger.End("Expression=" & ExprString & vbTab & _
                  "IsNumeric=" & IsNumericX & vbTab & _
                  "ExprVarType=" & ExprVarType & vbTab & _
                  "ExprTypeName=" & ExprTypeName _
                 )
    Exit Function

ErrorHandler:
    CentralErrorHandler()
    GoTo CleanUp
  End Function

End Module
