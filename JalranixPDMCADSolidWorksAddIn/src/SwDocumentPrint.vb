' Prints SolidWorks documents through a page-setup-and-print path that is driven either by
' arguments or by print definitions read from an INI file. PrintDocByIniDefs reads a global
' section and one section per drawing sheet size. It then picks the drawing sheets to print by
' page list or name patterns, groups them by sheet size into definitions, runs an optional macro
' per definition, and hands each definition to PrintDocument. PrintDocument checks the printer
' against SwGlobals.Printers, edits the chosen page setup (paper, scale, orientation, source,
' headers, footers, resolution) and calls PrintOut2 on the document or on its extension. Paper is
' matched against the printer's paper list by code, then by name, then by extent, and a
' user-defined size must lie within the driver's minimum and maximum extent from
' DeviceCapabilities. Methods log their start and end through MyLogger, and in the On Error
' methods a runtime error goes to CentralErrorHandler and leaves the result as it stood.
Imports log4net
Imports Jalranix.Logging
Imports System.Runtime.InteropServices  'Marshal, StructLayout
Imports System.ComponentModel           'Win32Exception
Imports System.Drawing.Printing         'PrinterSettings

''' <summary>
''' Holds only the logger as instance state; all print settings travel between the methods as
''' arguments and as Object arrays indexed by the enumerations below.
''' </summary>
Friend Class SwDocumentPrint

#Region "Class Wrapper for Printing Documents"

#Region "Class Members"

    ''' <summary>
    ''' Set by the constructor. The instance methods write Start and End entries through it, so it
    ''' must exist before any of them runs; the shared GetPrinterInfo does not use it.
    ''' </summary>
    Private MyLogger As ICADLog

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Windows paper-bin codes that CheckPaperSourceSupported compares with PaperSource.RawKind.
    ''' DMBIN_ONLYONE and DMBIN_UPPER share the value 1, and DMBIN_FIRST and DMBIN_LAST are aliases
    ''' of existing members, not extra bins.
    ''' </summary>
    Private Enum PrinterPaperSources As Integer
        'PrinterSources
        DMBIN_ONLYONE = 1

        DMBIN_UPPER = 1
        DMBIN_LOWER = 2
        DMBIN_MIDDLE = 3
        DMBIN_MANUAL = 4
        DMBIN_ENVELOPE = 5
        DMBIN_ENVMANUAL = 6
        DMBIN_AUTO = 7
        DMBIN_TRACTOR = 8
        DMBIN_SMALLFMT = 9
        DMBIN_LARGEFMT = 10
        DMBIN_LARGECAPACITY = 11
        DMBIN_CASSETTE = 14
        DMBIN_USER = &H100  ' device specific bins start here

        DMBIN_FIRST = DMBIN_UPPER
        DMBIN_LAST = DMBIN_CASSETTE
    End Enum

    ''' <summary>
    ''' Windows paper-size codes, compared against PaperSize.RawKind in the printer's paper list.
    ''' Members are not in numeric order, DMPAPER_FIRST and DMPAPER_LAST are aliases of LETTER and
    ''' FANFOLD_LGL_GERMAN, and the value 0, which has no member, stands for "no paper size"
    ''' throughout this class.
    ''' </summary>
    Private Enum PrinterPaperSizes As Integer
        'PrinterSizes
        DMPAPER_10X11 = 45

        DMPAPER_10X14 = 16
        DMPAPER_11X17 = 17
        DMPAPER_12X11 = 90
        DMPAPER_15X11 = 46
        DMPAPER_9X11 = 44
        DMPAPER_A_PLUS = 57
        DMPAPER_A2 = 66
        DMPAPER_A3 = 8
        DMPAPER_A3_EXTRA = 63
        DMPAPER_A3_EXTRA_TRANSVERSE = 68
        DMPAPER_A3_ROTATED = 76
        DMPAPER_A3_TRANSVERSE = 67
        DMPAPER_A4 = 9
        DMPAPER_A4_EXTRA = 53
        DMPAPER_A4_PLUS = 60
        DMPAPER_A4_ROTATED = 77
        DMPAPER_A4_TRANSVERSE = 55
        DMPAPER_A4SMALL = 10
        DMPAPER_A5 = 11
        DMPAPER_A5_EXTRA = 64
        DMPAPER_A5_ROTATED = 78
        DMPAPER_A5_TRANSVERSE = 61
        DMPAPER_A6 = 70
        DMPAPER_A6_ROTATED = 83
        DMPAPER_B_PLUS = 58
        DMPAPER_B4 = 12
        DMPAPER_B4_JIS_ROTATED = 79
        DMPAPER_B5 = 13
        DMPAPER_B5_EXTRA = 65
        DMPAPER_B5_JIS_ROTATED = 80
        DMPAPER_B5_TRANSVERSE = 62
        DMPAPER_B6_JIS = 88
        DMPAPER_B6_JIS_ROTATED = 89
        DMPAPER_CSHEET = 24
        DMPAPER_DBL_JAPANESE_POSTCARD = 69
        DMPAPER_DBL_JAPANESE_POSTCARD_ROTATED = 82
        DMPAPER_DSHEET = 25
        DMPAPER_ENV_10 = 20
        DMPAPER_ENV_11 = 21
        DMPAPER_ENV_12 = 22
        DMPAPER_ENV_14 = 23
        DMPAPER_ENV_9 = 19
        DMPAPER_ENV_B4 = 33
        DMPAPER_ENV_B5 = 34
        DMPAPER_ENV_B6 = 35
        DMPAPER_ENV_C3 = 29
        DMPAPER_ENV_C4 = 30
        DMPAPER_ENV_C5 = 28
        DMPAPER_ENV_C6 = 31
        DMPAPER_ENV_C65 = 32
        DMPAPER_ENV_DL = 27
        DMPAPER_ENV_INVITE = 47
        DMPAPER_ENV_ITALY = 36
        DMPAPER_ENV_MONARCH = 37
        DMPAPER_ENV_PERSONAL = 38
        DMPAPER_ESHEET = 26
        DMPAPER_EXECUTIVE = 7
        DMPAPER_FANFOLD_LGL_GERMAN = 41
        DMPAPER_FANFOLD_STD_GERMAN = 40
        DMPAPER_FANFOLD_US = 39
        DMPAPER_FIRST = DMPAPER_LETTER
        DMPAPER_FOLIO = 14
        DMPAPER_ISO_B4 = 42
        DMPAPER_JAPANESE_POSTCARD = 43
        DMPAPER_JAPANESE_POSTCARD_ROTATED = 81
        DMPAPER_JENV_CHOU3 = 73
        DMPAPER_JENV_CHOU3_ROTATED = 86
        DMPAPER_JENV_CHOU4 = 74
        DMPAPER_JENV_CHOU4_ROTATED = 87
        DMPAPER_JENV_KAKU2 = 71
        DMPAPER_JENV_KAKU2_ROTATED = 84
        DMPAPER_JENV_KAKU3 = 72
        DMPAPER_JENV_KAKU3_ROTATED = 85
        DMPAPER_JENV_YOU4 = 91
        DMPAPER_JENV_YOU4_ROTATED = 92
        DMPAPER_LAST = DMPAPER_FANFOLD_LGL_GERMAN
        DMPAPER_LEDGER = 4
        DMPAPER_LEGAL = 5
        DMPAPER_LEGAL_EXTRA = 51
        DMPAPER_LETTER = 1
        DMPAPER_LETTER_EXTRA = 50
        DMPAPER_LETTER_EXTRA_TRANSVERSE = 56
        DMPAPER_LETTER_PLUS = 59
        DMPAPER_LETTER_ROTATED = 75
        DMPAPER_LETTER_TRANSVERSE = 54
        DMPAPER_LETTERSMALL = 2
        DMPAPER_NOTE = 18
        DMPAPER_P16K = 93
        DMPAPER_P16K_ROTATED = 106
        DMPAPER_P32K = 94
        DMPAPER_P32K_ROTATED = 107
        DMPAPER_P32KBIG = 95
        DMPAPER_P32KBIG_ROTATED = 108
        DMPAPER_PENV_1 = 96
        DMPAPER_PENV_1_ROTATED = 109
        DMPAPER_PENV_10 = 105
        DMPAPER_PENV_10_ROTATED = 118
        DMPAPER_PENV_2 = 97
        DMPAPER_PENV_2_ROTATED = 110
        DMPAPER_PENV_3 = 98
        DMPAPER_PENV_3_ROTATED = 111
        DMPAPER_PENV_4 = 99
        DMPAPER_PENV_4_ROTATED = 112
        DMPAPER_PENV_5 = 100
        DMPAPER_PENV_5_ROTATED = 113
        DMPAPER_PENV_6 = 101
        DMPAPER_PENV_6_ROTATED = 114
        DMPAPER_PENV_7 = 102
        DMPAPER_PENV_7_ROTATED = 115
        DMPAPER_PENV_8 = 103
        DMPAPER_PENV_8_ROTATED = 116
        DMPAPER_PENV_9 = 104
        DMPAPER_PENV_9_ROTATED = 117
        DMPAPER_QUARTO = 15
        DMPAPER_RESERVED_48 = 48
        DMPAPER_RESERVED_49 = 49
        DMPAPER_STATEMENT = 6
        DMPAPER_TABLOID = 3
        DMPAPER_TABLOID_EXTRA = 52
        ''' <summary>
        ''' GetSupportedPaperSizeByExtent falls back to the first printer paper carrying this code,
        ''' and GetSupportedPaperSizeByAll then checks the extent against the driver's limits.
        ''' </summary>
        DMPAPER_USER = &H100  ' User-defined paper/media size
    End Enum

    ''' <summary>
    ''' Decides whether the printer name is written into the document's own Printer property before
    ''' the page setup is edited, is passed only to PrintOut2, or both. PrintDocument sets the mode
    ''' to SetPrintOutPrinter, so the other members only matter in its Select Case branches.
    ''' </summary>
    Private Enum PrinterSetModes As Integer
        SetPrinterDefaultMode = 0
        SetPrintOutPrinter = 1
        SetDocumentPrinter = 2
        SetBothPrinter = 3
    End Enum

    ''' <summary>
    ''' Index values for DeviceCapabilities; only DC_MINEXTENT and DC_MAXEXTENT are passed in this
    ''' class.
    ''' </summary>
    Private Enum PrinterDeviceDriverCapabilities As Integer
        '/WinAPI DeviceCapabilities/
        DC_BINADJUST = 19
        DC_BINNAMES = 12
        DC_BINS = 6
        DC_COLLATE = 22
        DC_COPIES = 18
        DC_DATATYPE_PRODUCED = 21
        DC_DRIVER = 11
        DC_DUPLEX = 7
        DC_EMF_COMPLIANT = 20
        DC_ENUMRESOLUTIONS = 13
        DC_EXTRA = 9
        DC_FIELDS = 1
        DC_FILEDEPENDENCIES = 14
        DC_HASDEFID = &H534
        DC_MAXEXTENT = 5
        DC_MINEXTENT = 4
        DC_ORIENTATION = 17
        DC_PAPERNAMES = 16
        DC_PAPERS = 2
        DC_PAPERSIZE = 3
        DC_SIZE = 8
        DC_TRUETYPE = 15
        DC_VERSION = 10
    End Enum

    ''' <summary>
    ''' Indices into the 29-element option array (0 to 28) built from one INI section. The readers
    ''' size that array and run their loops up to SheetNameExcludeString, so a new option must go
    ''' at the end.
    ''' </summary>
    Private Enum AppPrintOptions As Integer
        'Application-Printoptions
        PrinterName = 0
        PrintToFileName = 1
        ''' <summary>
        ''' Read from the PagesArray key, but for drawings PrintDocByIniDefs overwrites it with the
        ''' ranges it builds from Pages and the sheet-name patterns.
        ''' </summary>
        PageNumbersArray = 2
        numCopies = 3
        collate = 4
        PageSetupToUse = 5
        PrintOrientation = 6
        PrintScaleToFit = 7
        PrintScale = 8

        PaperSource = 9
        PaperSize = 10
        PaperLength = 11
        PaperWidth = 12

        LeftHeader = 13
        CenterHeader = 14
        RightHeader = 15
        LeftFooter = 16
        CenterFooter = 17
        RightFooter = 18

        SetFullHeader = 19
        SetFullFooter = 20
        SetPageSetupResolution = 21
        SetDrwViewDisplayMode = 22

        MacroFile = 23
        MacroModule = 24
        MacroProcedure = 25

        ''' <summary>
        ''' The comma list from the Pages key, turned into sheet numbers and ranges only for
        ''' drawings.
        ''' </summary>
        PageNumbersString = 26
        SheetNameIncludeString = 27
        SheetNameExcludeString = 28
    End Enum

    ''' <summary>
    ''' Slots of the section array returned by the INI readers: 0 is the global section, and 1 to 13
    ''' hold one section per drawing sheet size. ReadDrawingPrintDefsFromStandardIni builds each
    ''' section name as sw plus the member name, and PrintDocByIniDefs reaches a slot by adding one
    ''' to a sheet's paper-size code, so renaming or reordering members changes both the INI format
    ''' and that mapping.
    ''' </summary>
    Private Enum AppPrintSetup As Integer
        'Application-PrintSetup
        DwgGlobal = 0
        DwgPaperAsize = 1
        DwgPaperAsizeVertical = 2
        DwgPaperBsize = 3
        DwgPaperCsize = 4
        DwgPaperDsize = 5
        DwgPaperEsize = 6
        DwgPaperA4size = 7
        DwgPaperA4sizeVertical = 8
        DwgPaperA3size = 9
        DwgPaperA2size = 10
        DwgPaperA1size = 11
        DwgPaperA0size = 12
        DwgPapersUserDefined = 13
    End Enum

#End Region

#Region "Structures"
    Private Structure POINT
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Two 16-bit values, used as the DeviceCapabilities output type and as the paper extent passed
    ''' between PrintDocument and the paper lookups. PrintDocument fills it from sheet sizes in
    ''' tenths of a millimetre, and a value above 32767 does not fit.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure POINTS
        Public x As Short
        Public y As Short
    End Structure

    ''' <summary>
    ''' Managed layout of the Win32 PRINTER_INFO_2 record that GetPrinter writes at level 2. Field
    ''' order and types must match it so that PtrToStructure reads each field at the right offset;
    ''' only pPortName is read in this class.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure PRINTER_INFO_2
        Public pServerName As String
        Public pPrinterName As String
        Public pShareName As String
        Public pPortName As String
        Public pDriverName As String
        Public pComment As String
        Public pLocation As String
        Public pDevMode As IntPtr
        Public pSepFile As String
        Public pPrintProcessor As String
        Public pDatatype As String
        Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As UInteger
        Public Priority As UInteger
        Public DefaultPriority As UInteger
        Public StartTime As UInteger
        Public UntilTime As UInteger
        Public Status As UInteger
        Public cJobs As UInteger
        Public AveragePPM As UInteger
    End Structure

#End Region

#Region "DLL-Declarations"

    ''' <summary>
    ''' Declared with a POINTS output because both callers ask for extent values; the extent itself
    ''' comes back packed in the return value, and both callers pass zero as the last argument.
    ''' </summary>
    Private Declare Unicode Function _
        DeviceCapabilities Lib "winspool.drv" _
            Alias "DeviceCapabilitiesW" ( _
                ByVal lpDeviceName As String, _
                ByVal lpPort As String, _
                ByVal iIndex As Integer, _
                ByRef lpOutput As POINTS, _
                ByVal dev As Int32) As Int32

    ''' <summary>
    ''' SetLastError lets GetPrinterInfo report a failed open through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("winspool.drv", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function OpenPrinter(ByVal pPrinterName As String, ByRef hPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Takes a raw buffer pointer so the caller can first ask for the size with a zero buffer and
    ''' then pass memory it allocated itself.
    ''' </summary>
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function GetPrinter(ByVal hPrinter As IntPtr, ByVal dwLevel As Int32, ByVal pPrinter As IntPtr, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32) As Boolean
    End Function

#End Region

    Public Sub New()
        ' Binding the logger to the declaring type makes the log entries name this class.
        MyLogger = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    End Sub
#End Region

#Region "Public Shared Native Functions"
    ''' <summary>
    ''' Shared and logger-free, so it throws instead of logging: a failed open or read raises
    ''' Win32Exception with the Windows error code, and a zero size raises a plain Exception. The
    ''' callers in this class run under On Error, so such an exception lands in their error handler.
    ''' </summary>
    Public Shared Function GetPrinterInfo(ByVal PrinterName As String) As PRINTER_INFO_2
        Dim hPrinter As IntPtr = Nothing

        '1. Open Printer and get handle to it:
        If OpenPrinter(PrinterName, hPrinter, IntPtr.Zero) = False Then
            ' When the open fails no handle exists, so the throw happens before the Try block and
            ' ClosePrinter is not reached.
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If

        Dim dwNeeded As Int32 = Nothing
        Dim pInfo2 As IntPtr = IntPtr.Zero
        Dim dwReturned As Int32 = Nothing
        Try
            '2. Call GetPrinter once to get the required size for the output buffer.
            GetPrinter(hPrinter, 2, IntPtr.Zero, 0, dwNeeded)
            If dwNeeded <= 0 Then
                ' A size of zero or less means the query gave nothing to allocate; the Finally
                ' block still closes the handle.
                Throw New Exception("GetPrinter Exception")
            End If
            ' The block must be as large as dwNeeded, since the strings the record points to are
            ' stored in the same block after the fixed fields.
            pInfo2 = Marshal.AllocHGlobal(dwNeeded)

            '3. Call GetPrinter again with the output buffer and get the type structure.
            If GetPrinter(hPrinter, 2, pInfo2, dwNeeded, dwReturned) = False Then
                ' The second call fills the buffer; a failure here reports the Windows error code
                ' of that call.
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' PtrToStructure copies the pointed-to strings into managed strings, so the returned
            ' value stays usable after Finally frees the buffer. pDevMode and pSecurityDescriptor
            ' remain raw pointers into that freed block.
            GetPrinterInfo = CType(Marshal.PtrToStructure(pInfo2, GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
        Finally
            ' Runs on every exit after a successful open, including the throws above; FreeHGlobal
            ' does nothing while pInfo2 is still IntPtr.Zero after the size check failed.
            ClosePrinter(hPrinter)
            Marshal.FreeHGlobal(pInfo2)
        End Try

    End Function
#End Region

#Region "Internal Document Functions"

    '---------------------------------------------------------------------------------
    ' Procedure:        PrintDocument
    ' Function:         Prints all pages or a specific page range of a solidworks 
    '                       document
    '---------------------------------------------------------------------------------
    Private Function PrintDocument(ByVal PrintDoc As SwModelDocWrapper, _
                  ByVal PrintDocFullName As String, _
                  Optional ByVal PrinterName As String = "", _
                  Optional ByVal PrintToFileName As String = "", _
                  Optional ByVal FromPage As Integer = 1, _
                  Optional ByVal ToPage As Integer = 1, _
                  Optional ByVal numCopies As Integer = 1, _
                  Optional ByVal collate As Boolean = False, _
                  Optional ByVal PageSetupToUse As SwConst.swPageSetupInUse_e = Nothing, _
                  Optional ByVal PrintOrientation As SwConst.swPageSetupOrientation_e = Nothing, _
                  Optional ByVal PrintScaleToFit As Boolean = False, _
                  Optional ByVal PrintScale As Double = Nothing, _
                  Optional ByVal PaperSource As PrinterPaperSources = Nothing, _
                  Optional ByVal PaperSize As Object = Nothing, _
                  Optional ByVal PaperLength As Integer = Nothing, _
                  Optional ByVal PaperWidth As Integer = Nothing, _
                  Optional ByVal LeftHeader As String = "", _
                  Optional ByVal CenterHeader As String = "", _
                  Optional ByVal RightHeader As String = "", _
                  Optional ByVal LeftFooter As String = "", _
                  Optional ByVal CenterFooter As String = "", _
                  Optional ByVal RightFooter As String = "", _
                  Optional ByVal SetFullHeader As Boolean = False, _
                  Optional ByVal SetFullFooter As Boolean = False, _
                  Optional ByVal PageSetupSetResolution As Integer = Nothing, _
                  Optional ByVal RangesArray As Object = Nothing _
                  ) As Boolean

        ' Line break used inside the message-box texts.
        Const InfoCrLf As String = Chr(13) & Chr(10)

        ' Counts the printers walked in the printer loop and is reused later as an index into page
        ' arrays and printer names.
        Dim PrinterNumber As Integer
        ' Windows paper code to request; 0 means no code was given.
        Dim PaperSizeToUse As PrinterPaperSizes
        Dim PrintToFile As Boolean
        ' True only for drawings with PageSetupToUse -2 or -3; the current sheet's size,
        ' orientation, extent and scale then replace the passed values.
        Dim ProcessBaseContainer As Boolean
        ' Set when any page-setup value was passed or derived; without it the page setup is left
        ' as it is and only PrintOut2 runs.
        Dim ProcessSetPageSetup As Boolean
        Dim UsePrinterName As Boolean

        ' Page argument for ModelDocExtension.PrintOut2: an Integer array of from/to pairs, a
        ' single page number, or Nothing.
        Dim MyPrintPageArray As Object
        Dim PrintPageArrayText As String

        Dim PrintDoc_Extension As SldWorks.ModelDocExtension
        Dim PrintDoc_Type As SwConst.swDocumentTypes_e
        Dim PrintSheet As SldWorks.Sheet = Nothing
        Dim PrintSheetProperties As Object
        Dim PrintSheetPaperWidth As Double
        Dim PrintSheetPaperHeight As Double
        Dim PrintSheetScale1 As Double
        Dim PrintSheetScale2 As Double
        Dim PrintSheetPaperSize As SwConst.swDwgPaperSizes_e

        Dim PagesArray() As Integer

        ' Requested extent with x as width and y as length; GetSupportedPaperSizeByAll may replace
        ' it with the extent of the printer paper it finds.
        Dim Print_PrinterPaperSizePointsNew As POINTS

        Dim PrintProperty_new As Object
        Dim PrintProperty_old As Object
        Dim PrintMsg_Part01 As String
        Dim PrintMsg_Part02 As String

        Dim PageSetup_Res_old As Integer

        Dim MyPrintPageSetup As SldWorks.PageSetup = Nothing

        Dim PrintSetMode As PrinterSetModes
        Dim ActPrinterSettings As PrinterSettings
        Dim ActPrinterName As String
        Dim PrinterPaperSizeName As String
        Dim PaperSizeName As String
        Dim Msg As String
        Dim PaperSize_old As PrinterPaperSizes
        Dim PrinterNames As Object = Nothing

        MyPrintPageArray = Nothing
        PaperSizeName = ""

        ' From here a runtime error jumps to error_handler, which reports it and leaves through
        ' get_out with PrintDocument not yet set to True.
        On Error GoTo error_handler
        Msg = "Document=""" & PrintDocFullName & """" & vbTab & _
              "Printer= """ & PrinterName & """" & vbTab & _
              "ToFile= """ & PrintToFileName & """" & vbTab & _
              "FromPage= " & FromPage & vbTab & _
              "ToPage= " & ToPage & vbTab & _
              "numCopies= " & numCopies & vbTab & _
              "collate= " & collate
        ' The request is logged before any check, so the entry exists even when PrintDoc is
        ' Nothing and nothing happens.
        MyLogger.Start(Msg)
        Msg = ""

        '0. Check if doc is valid
        If Not IsNothing(PrintDoc) Then

            'Printer-Info
            If IsNothing(PaperSize) Then
                PaperSizeToUse = 0
                PaperSizeName = ""
            ElseIf IsNumericX(PaperSize) = True Then
                PaperSizeToUse = CInt(PaperSize)
            Else
                PaperSizeName = UnQuoteString(CStr(PaperSize), True)
            End If

            ' A non-empty file name switches PrintOut2 to file output; PrintToFile stays False
            ' otherwise.
            If Not PrintToFileName = "" Then
                PrintToFile = True
            End If

            '1. Print document by set the right PagePrinterOptions: Printer, PaperSize, PaperOrientation, PageScale
            PrintDoc_Type = PrintDoc.Get_Type
            PrintDoc_Extension = PrintDoc.Extension
            ' Without an extension, UsePageSetup cannot be read or set, and printing later goes
            ' through the document's own PrintOut2.
            If Not PrintDoc_Extension Is Nothing Then

                'modelDoc2.UsePageSetup has a precedence over page setup settings
                Select Case True
                    ' A scale or a resolution needs the page setup edited whatever PageSetupToUse
                    ' is; the other settings only count for the page-setup kinds checked further
                    ' down.
                    Case PrintScale > 0
                        ProcessSetPageSetup = True
                    Case PageSetupSetResolution > 0
                        ProcessSetPageSetup = True
                End Select

                'modelDoc2.UsePageSetup
                PrintProperty_old = PrintDoc_Extension.UsePageSetup
                If System.Math.Abs(PageSetupToUse) <> PrintProperty_old Then
                    PrintDoc_Extension.UsePageSetup = System.Math.Abs(PageSetupToUse)
                    PrintProperty_new = PrintDoc_Extension.UsePageSetup
                    If PrintProperty_new = System.Math.Abs(PageSetupToUse) Then
                        PrintMsg_Part02 = "UsePageSetup=" & CStr(PrintProperty_new) & vbTab
                        PrintMsg_Part01 = "UsePageSetup=" & CStr(PrintProperty_old) & vbTab
                        PrintMsg_Part01 = "UpDated ModelExtension properties - old values:" & vbTab & PrintMsg_Part01
                        PrintMsg_Part02 = "UpDated ModelExtension properties - new values:" & vbTab & PrintMsg_Part02
                        MyLogger.Info(PrintMsg_Part01)
                        MyLogger.Info(PrintMsg_Part02)
                    Else
                        ' The message names the requested value and the value the document kept;
                        ' get_out then ends the method with PrintDocument still False.
                        Msg = SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_0 & """" & System.Math.Abs(PageSetupToUse) & """" & InfoCrLf & _
                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_1 & InfoCrLf & _
                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_2 & """" & CStr(System.Math.Abs(PrintProperty_old)) & """." & InfoCrLf & _
                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_3 & InfoCrLf
                        Call ShowMsg(Msg, MsgBoxStyle.Exclamation, Nothing)
                        GoTo get_out
                    End If
                End If
            End If

            ' First pass, deciding whether the page setup must be edited. Codes -3 and -2 mark
            ' sheet-based printing but only act for drawings; for other document types they add
            ' nothing here.
            Select Case PageSetupToUse
                Case -3, -2

                    'If Multi-sheeted drawing, then take the sheet properties as base
                    Select Case PrintDoc_Type
                        Case SwConst.swDocumentTypes_e.swDocDRAWING
                            ProcessSetPageSetup = True
                            ProcessBaseContainer = True
                    End Select

                Case SwConst.swPageSetupInUse_e.swPageSetupInUse_Application, _
                     SwConst.swPageSetupInUse_e.swPageSetupInUse_Document, _
                     SwConst.swPageSetupInUse_e.swPageSetupInUse_DrawingSheet
                    ' Any single given setting is enough to edit the setup. A header or footer
                    ' that is an empty string counts as given, since only Nothing is tested, so a
                    ' direct call with the default "" arguments sets ProcessSetPageSetup; only
                    ' Nothing, as passed from PrintDocByIniDefs for a missing INI key, leaves them
                    ' out.
                    Select Case True
                        Case PrintScale > 0, _
                             PrintScaleToFit, _
                             PrintOrientation > 0, _
                             PaperSource > 0, _
                             PaperSizeToUse > 0, _
                             PaperSizeName <> "", _
                             PaperLength > 0, _
                             PaperWidth > 0, _
                             SetFullHeader, _
                             SetFullFooter, _
                             Not IsNothing(LeftHeader), _
                             Not IsNothing(CenterHeader), _
                             Not IsNothing(RightHeader), _
                             Not IsNothing(LeftFooter), _
                             Not IsNothing(CenterFooter), _
                             Not IsNothing(RightFooter)
                            ProcessSetPageSetup = True
                    End Select
            End Select

            ' Second pass: drawings with -3, -2 or 3 fetch their current sheet, because both the
            ' sheet-based values and the sheet's own page setup come from it. Other codes leave
            ' PrintSheet Nothing, and a sheet page setup then cannot be fetched below.
            Select Case PageSetupToUse
                Case -3, -2, 3

                    'If Multi-sheeted drawing, then set the ActivatedSheet for PageSetup
                    Select Case PrintDoc_Type
                        Case SwConst.swDocumentTypes_e.swDocDRAWING
                            ' The cast needs the wrapper to be a SwDrawingDocWrapper whenever the
                            ' document type is swDocDRAWING; a failing cast goes to error_handler.
                            PrintSheet = DirectCast(DirectCast(PrintDoc, SwDrawingDocWrapper).GetCurrentSheet(), SldWorks.Sheet)
                    End Select
            End Select

            'Get Printer Width/Height from Drawing-PaperSheet
            If ProcessBaseContainer = True Then
                If Not IsNothing(PrintSheet) Then
                    PrintSheetProperties = PrintSheet.GetProperties            'ARRAY(8)
                    If Not IsNothing(PrintSheetProperties) Then
                        If IsArray(PrintSheetProperties) Then
                            ' Values are read by position: 0 is the paper-size code, 2 and 3 are
                            ' the two scale terms, 5 and 6 are width and height.
                            PrintSheetPaperSize = PrintSheetProperties(0)
                            PrintSheetScale1 = PrintSheetProperties(2)
                            PrintSheetScale2 = PrintSheetProperties(3)
                            PrintSheetPaperWidth = PrintSheetProperties(5)  'metres
                            PrintSheetPaperHeight = PrintSheetProperties(6)  'metres

                            ' These sheet-derived values replace any passed paper code,
                            ' orientation, extent and scale, so explicit arguments have no effect
                            ' on this path. A0 and A1 sheets map to code 0 and are then matched by
                            ' extent alone.
                            PaperSizeToUse = GetWinStdPaperSize(PrintSheetPaperSize)
                            PrintOrientation = GetPaperOrientation(PrintSheetProperties)
                            ' Metres times 10000 gives tenths of a millimetre, and the side along
                            ' the orientation becomes the length. Example: a landscape sheet of
                            ' 0.42 by 0.297 m gives PaperLength 4200 and PaperWidth 2970; an
                            ' orientation of 0 leaves both values as passed.
                            Select Case PrintOrientation
                                Case SwConst.swPageSetupOrientation_e.swPageSetupOrient_Portrait
                                    PaperLength = PrintSheetPaperHeight * 10000
                                    PaperWidth = PrintSheetPaperWidth * 10000
                                Case SwConst.swPageSetupOrientation_e.swPageSetupOrient_Landscape
                                    PaperLength = PrintSheetPaperWidth * 10000
                                    PaperWidth = PrintSheetPaperHeight * 10000
                            End Select
                            ' The sheet scale becomes a percentage rounded to one decimal: terms 1
                            ' and 2 give 50, terms 1 and 3 give 33.3. A zero second term keeps the
                            ' passed scale.
                            If PrintSheetScale2 <> 0 Then
                                PrintScale = Math.Round(PrintSheetScale1 * 100 / PrintSheetScale2, 1)
                            End If

                        End If
                    End If
                End If
            End If

            'Check whether it is any or all settings set to PrintOutPrinter or DocumentPrinter
            PrintSetMode = PrinterSetModes.SetPrintOutPrinter
            ' IsNothing is False for an empty string, so the printer check also runs for "", which
            ' matches no printer and ends in the not-found message. Only Nothing, from a missing
            ' Printer key, skips the check.
            If Not IsNothing(PrinterName) Then

                Msg = ""
                ' Names are compared without regard to case. The loop stops at the first match
                ' before counting it, so PrinterNumber equals the printer count only when nothing
                ' matched: with three printers and a match at the second it ends at 1, with no
                ' match at 3.
                For Each ActPrinterSettings In SwGlobals.Printers
                    ActPrinterName = ActPrinterSettings.PrinterName
                    ' Every name seen is collected so that the not-found message can list the
                    ' installed printers.
                    Call AddItemToArray(PrinterNames, ActPrinterName)
                    Select Case UCase(ActPrinterName)
                        Case UCase(PrinterName)

                            ' When the document already uses the requested printer, nothing is
                            ' written and the search ends.
                            PrintProperty_old = PrintDoc.Printer
                            If PrinterName <> PrintProperty_old Then

                                Select Case PrintSetMode
                                    Case PrinterSetModes.SetPrinterDefaultMode
                                        UsePrinterName = ProcessSetPageSetup

                                    Case PrinterSetModes.SetPrintOutPrinter
                                        UsePrinterName = False

                                    Case PrinterSetModes.SetDocumentPrinter
                                        UsePrinterName = True

                                    Case PrinterSetModes.SetBothPrinter
                                        UsePrinterName = True

                                    Case Else
                                        UsePrinterName = ProcessSetPageSetup

                                End Select

                                ' The printer is written and read back. A printer the document
                                ' refuses produces a warning; under SetBothPrinter printing goes
                                ' on, and in every other mode the method ends without printing.
                                If UsePrinterName Then

                                    'Set the Document´s Printer
                                    PrintDoc.Printer = PrinterName
                                    PrintProperty_new = PrintDoc.Printer

                                    If UCase(PrintProperty_new) = UCase(PrinterName) Then
                                        PrintMsg_Part02 = "Printer=" & CStr(PrintProperty_new) & vbTab
                                        PrintMsg_Part01 = "Printer=" & CStr(PrintProperty_old) & vbTab
                                        PrintMsg_Part01 = "UpDated ModelDoc2 properties - old values:" & vbTab & PrintMsg_Part01
                                        PrintMsg_Part02 = "UpDated ModelDoc2 properties - new values:" & vbTab & PrintMsg_Part02
                                        MyLogger.Info(PrintMsg_Part01)
                                        MyLogger.Info(PrintMsg_Part02)
                                    Else
                                        Msg = SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_4 & """" & PrinterName & """" & InfoCrLf & _
                                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_5 & InfoCrLf & _
                                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_6 & InfoCrLf & """" & _
                                              PrintDocFullName & """." & InfoCrLf & _
                                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_7 & """" & _
                                              CStr(PrintProperty_new) & """."
                                        Call ShowMsg(Msg, MsgBoxStyle.Exclamation, Nothing)
                                        Select Case PrintSetMode
                                            Case PrinterSetModes.SetBothPrinter
                                                Msg = ""
                                            Case Else
                                                GoTo get_out
                                        End Select

                                    End If
                                End If
                                Exit For
                            Else
                                Exit For
                            End If
                    End Select

                    PrinterNumber = PrinterNumber + 1
                Next

                ' No installed printer, or no match among them, shows a message and ends without
                ' printing. Case 0 is tested before PrinterNumber, so an empty printer list gets
                ' the no-printer text even though PrinterNumber is also 0 then.
                Select Case SwGlobals.Printers.Count
                    Case 0
                        Msg = SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_8 & InfoCrLf
                    Case PrinterNumber
                        Msg = SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_4 & """" & _
                              PrinterName & """" & InfoCrLf & _
                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_9 & InfoCrLf & _
                              InfoCrLf & _
                              SwGlobals.SWADDIN_PRINT_DOCUMENT_TEXT_10 & InfoCrLf

                        ' PrinterNumber is reused here as an index into the collected names.
                        For PrinterNumber = LBound(PrinterNames) To UBound(PrinterNames)
                            Msg = Msg & InfoCrLf & """" & CStr(PrinterNames(PrinterNumber)) & """"
                        Next

                End Select
                If Not Msg = "" Then
                    Call ShowMsg(Msg, MsgBoxStyle.Exclamation, Nothing)
                    GoTo get_out
                End If

            End If

            'set pageSetup
            If ProcessSetPageSetup Then
                ' Picks the page-setup object to edit: the application one through the extension,
                ' the document's own, or the fetched sheet's. When none is available,
                ' MyPrintPageSetup stays Nothing, the edits below are skipped, and printing still
                ' follows.
                Select Case Math.Abs(PageSetupToUse)
                    Case SwConst.swPageSetupInUse_e.swPageSetupInUse_Application 'current
                        If Not PrintDoc_Extension Is Nothing Then
                            MyPrintPageSetup = PrintDoc_Extension.AppPageSetup
                        End If

                    Case SwConst.swPageSetupInUse_e.swPageSetupInUse_Document 'print
                        MyPrintPageSetup = CType(PrintDoc.PageSetup, SldWorks.PageSetup)

                    Case SwConst.swPageSetupInUse_e.swPageSetupInUse_DrawingSheet 'general
                        If Not PrintSheet Is Nothing Then
                            MyPrintPageSetup = CType(PrintSheet.PageSetup, SldWorks.PageSetup)
                        End If

                End Select

                If Not IsNothing(MyPrintPageSetup) Then
                    PrintMsg_Part02 = ""
                    PrintMsg_Part01 = ""

                    Select Case True
                        ' A resolution of 0 or less leaves the current one untouched; a different
                        ' positive value is written with False as the first SetResolution
                        ' argument.
                        Case PageSetupSetResolution > 0
                            PageSetup_Res_old = MyPrintPageSetup.GetResolution()
                            If PageSetupSetResolution <> PageSetup_Res_old Then
                                'resValue: In pixels per inch
                                MyPrintPageSetup.SetResolution(False, PageSetupSetResolution)
                                PrintMsg_Part02 = PrintMsg_Part02 & "Resolution=" & PageSetupSetResolution & vbTab
                                PrintMsg_Part01 = PrintMsg_Part01 & "Resolution=" & PageSetup_Res_old & vbTab
                            End If
                    End Select

                    ' The fields are Short, so a width or length above 32767 overflows here and
                    ' the error goes to error_handler.
                    Print_PrinterPaperSizePointsNew.x = PaperWidth
                    Print_PrinterPaperSizePointsNew.y = PaperLength

                    ' The requested code and name are kept so that the warning below can show what
                    ' was asked for after the lookup has replaced them.
                    PaperSize_old = PaperSizeToUse
                    PrinterPaperSizeName = PaperSizeName
                    ' The paper lookup uses the printer PrintOut2 will receive in the modes that
                    ' pass PrinterName, and the document's current printer in the others.
                    Select Case PrintSetMode
                        Case PrinterSetModes.SetPrintOutPrinter, _
                             PrinterSetModes.SetBothPrinter
                            ' The lookup may change the extent and PaperSizeName by reference and
                            ' returns 0 when the printer has no fitting paper.
                            PaperSizeToUse = GetSupportedPaperSizeByAll(PrinterName, PaperSize_old, Print_PrinterPaperSizePointsNew, PaperSizeName)

                        Case PrinterSetModes.SetPrinterDefaultMode, _
                             PrinterSetModes.SetDocumentPrinter
                            PaperSizeToUse = GetSupportedPaperSizeByAll(PrintDoc.Printer, PaperSize_old, Print_PrinterPaperSizePointsNew, PaperSizeName)

                    End Select

                    ' An unsupported paper is only logged as a warning. The document is not
                    ' printed and PrintDocument returns False. Without a requested code, name or
                    ' extent there is no paper to check, and the paper settings stay as they are.
                    If PaperSizeToUse = 0 And (PaperSize_old > 0 Or PrinterPaperSizeName <> "" Or PaperWidth > 0 Or PaperLength > 0) Then
                        Msg = "PaperSize unsupported!" & vbTab & _
                              "PaperSizeName=""" & PrinterPaperSizeName & """" & vbTab & _
                              "PaperSizeConst=" & PaperSize_old & vbTab & _
                              "PaperWidth=" & PaperWidth & vbTab & _
                              "PaperLength=" & PaperLength
                        MyLogger.Warn(Msg)
                        GoTo get_out
                    End If

                    ' The extent is stored with its longer side as length, whatever orientation it
                    ' came in. Example: x 4200 and y 2970 give PaperLength 4200 and PaperWidth
                    ' 2970, and so do x 2970 and y 4200.
                    If Print_PrinterPaperSizePointsNew.y >= Print_PrinterPaperSizePointsNew.x Then
                        PaperLength = Print_PrinterPaperSizePointsNew.y
                        PaperWidth = Print_PrinterPaperSizePointsNew.x
                    Else
                        PaperLength = Print_PrinterPaperSizePointsNew.x
                        PaperWidth = Print_PrinterPaperSizePointsNew.y
                    End If

                    ' Each property below follows one pattern: only a positive or given value is
                    ' applied, it is written only when it differs from the current one, and the
                    ' old and new values are appended to the two log texts.
                    If PaperSizeToUse > 0 Then
                        PrintProperty_old = MyPrintPageSetup.PrinterPaperSize
                        If PaperSizeToUse <> PrintProperty_old Then
                            MyPrintPageSetup.PrinterPaperSize = PaperSizeToUse
                            PrintMsg_Part02 = PrintMsg_Part02 & "PrinterPaperSize=" & PaperSizeToUse & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "PrinterPaperSize=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    If PaperLength > 0 Then
                        PrintProperty_old = MyPrintPageSetup.PrinterPaperLength
                        If PaperLength <> PrintProperty_old Then
                            MyPrintPageSetup.PrinterPaperLength = PaperLength
                            PrintMsg_Part02 = PrintMsg_Part02 & "PrinterPaperLength=" & PaperLength & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "PrinterPaperLength=" & CStr(PrintProperty_old) & vbTab
                        End If

                    End If

                    If PaperWidth > 0 Then
                        PrintProperty_old = MyPrintPageSetup.PrinterPaperWidth
                        If PaperWidth <> PrintProperty_old Then
                            MyPrintPageSetup.PrinterPaperWidth = PaperWidth
                            PrintMsg_Part02 = PrintMsg_Part02 & "PrinterPaperWidth=" & PaperWidth & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "PrinterPaperWidth=" & CStr(PrintProperty_old) & vbTab
                        End If

                    End If

                    If PrintScale > 0 Then
                        PrintProperty_old = MyPrintPageSetup.Scale2
                        If PrintScale <> PrintProperty_old Then
                            MyPrintPageSetup.Scale2 = PrintScale
                            PrintMsg_Part02 = PrintMsg_Part02 & "Scale2=" & PrintScale & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "Scale2=" & CStr(PrintProperty_old) & vbTab
                        End If

                    End If

                    ' ScaleToFit is written whenever a scale or the flag is given, so a scale of
                    ' 50 with the flag False also clears a ScaleToFit that was set before.
                    If PrintScaleToFit Or (PrintScale > 0) Then
                        PrintProperty_old = MyPrintPageSetup.ScaleToFit
                        If PrintScaleToFit <> PrintProperty_old Then
                            MyPrintPageSetup.ScaleToFit = PrintScaleToFit
                            PrintMsg_Part02 = PrintMsg_Part02 & "ScaleToFit=" & PrintScaleToFit & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "ScaleToFit=" & CStr(PrintProperty_old) & vbTab
                        End If

                    End If

                    If PrintOrientation > 0 Then
                        PrintProperty_old = MyPrintPageSetup.Orientation
                        If PrintOrientation <> PrintProperty_old Then
                            MyPrintPageSetup.Orientation = PrintOrientation
                            PrintMsg_Part02 = PrintMsg_Part02 & "Orientation=" & PrintOrientation & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "Orientation=" & CStr(PrintProperty_old) & vbTab
                        End If

                    End If

                    ' The bin is checked against the document's current printer, not PrinterName;
                    ' a bin that printer does not list is skipped without a log entry or message.
                    If PaperSource > 0 Then
                        PrintProperty_old = MyPrintPageSetup.PrinterPaperSource
                        If PaperSource <> PrintProperty_old Then
                            If CheckPaperSourceSupported(PrintDoc.Printer, PaperSource) Then
                                MyPrintPageSetup.PrinterPaperSource = PaperSource
                                PrintMsg_Part02 = PrintMsg_Part02 & "PrinterPaperSource=" & PaperSource & vbTab
                                PrintMsg_Part01 = PrintMsg_Part01 & "PrinterPaperSource=" & CStr(PrintProperty_old) & vbTab
                            End If
                        End If
                    End If

                    ' SetFullHeader makes all three header parts be written, so a part given as
                    ' Nothing is written as well.
                    If SetFullHeader Or Not IsNothing(LeftHeader) Then
                        PrintProperty_old = MyPrintPageSetup.LeftHeader
                        If LeftHeader <> PrintProperty_old Then
                            MyPrintPageSetup.LeftHeader = LeftHeader
                            PrintMsg_Part02 = PrintMsg_Part02 & "LeftHeader=" & LeftHeader & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "LeftHeader=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    If SetFullHeader Or Not IsNothing(CenterHeader) Then
                        PrintProperty_old = MyPrintPageSetup.CenterHeader
                        If CenterHeader <> PrintProperty_old Then
                            MyPrintPageSetup.CenterHeader = CenterHeader
                            PrintMsg_Part02 = PrintMsg_Part02 & "CenterHeader=" & CenterHeader & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "CenterHeader=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    If SetFullHeader Or Not IsNothing(RightHeader) Then
                        PrintProperty_old = MyPrintPageSetup.RightHeader
                        If RightHeader <> PrintProperty_old Then
                            MyPrintPageSetup.RightHeader = RightHeader
                            PrintMsg_Part02 = PrintMsg_Part02 & "RightHeader=" & RightHeader & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "RightHeader=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    ' As with the headers, SetFullFooter makes all three footer parts be written
                    ' even when one of them is Nothing.
                    If SetFullFooter Or Not IsNothing(LeftFooter) Then
                        PrintProperty_old = MyPrintPageSetup.LeftFooter
                        If LeftFooter <> PrintProperty_old Then
                            MyPrintPageSetup.LeftFooter = LeftFooter
                            PrintMsg_Part02 = PrintMsg_Part02 & "LeftFooter=" & LeftFooter & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "LeftFooter=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    If SetFullFooter Or Not IsNothing(CenterFooter) Then
                        PrintProperty_old = MyPrintPageSetup.CenterFooter
                        If CenterFooter <> PrintProperty_old Then
                            MyPrintPageSetup.CenterFooter = CenterFooter
                            PrintMsg_Part02 = PrintMsg_Part02 & "CenterFooter=" & CenterFooter & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "CenterFooter=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    If SetFullFooter Or Not IsNothing(RightFooter) Then
                        PrintProperty_old = MyPrintPageSetup.RightFooter
                        If RightFooter <> PrintProperty_old Then
                            MyPrintPageSetup.RightFooter = RightFooter
                            PrintMsg_Part02 = PrintMsg_Part02 & "RightFooter=" & RightFooter & vbTab
                            PrintMsg_Part01 = PrintMsg_Part01 & "RightFooter=" & CStr(PrintProperty_old) & vbTab
                        End If
                    End If

                    ' PrintMsg_Part02 was set to an empty string above, so this test is met and
                    ' both log lines are written even when no value changed.
                    If Not IsNothing(PrintMsg_Part02) Then
                        PrintMsg_Part01 = "UpDated PageSetup properties - old values:" & vbTab & PrintMsg_Part01
                        MyLogger.Info(PrintMsg_Part01)
                        PrintMsg_Part02 = "UpDated PageSetup properties - new values:" & vbTab & PrintMsg_Part02
                        MyLogger.Info(PrintMsg_Part02)
                    End If
                End If
            End If

            'Print
            Select Case PrintSetMode
                ' For the print call, SetPrintOutPrinter and SetBothPrinter pass PrinterName to
                ' PrintOut2, SetDocumentPrinter an empty name, and SetPrinterDefaultMode PrinterName
                ' only when no page setup was edited.
                Case PrinterSetModes.SetPrinterDefaultMode
                    UsePrinterName = Not ProcessSetPageSetup

                Case PrinterSetModes.SetPrintOutPrinter
                    UsePrinterName = True

                Case PrinterSetModes.SetDocumentPrinter
                    UsePrinterName = False

                Case PrinterSetModes.SetBothPrinter
                    UsePrinterName = True

                Case Else
                    UsePrinterName = Not ProcessSetPageSetup

            End Select

            MyLogger.Info("SW Print-command wil be launched now!")

            ' Without an extension, the document's own PrintOut2 gets the from/to pages and the
            ' scale; RangesArray is not used on this path.
            If PrintDoc_Extension Is Nothing Then
                If UsePrinterName Then
                    PrintDoc.PrintOut2(FromPage, ToPage, numCopies, collate, PrinterName, PrintScale, PrintToFile, PrintToFileName)
                Else
                    PrintDoc.PrintOut2(FromPage, ToPage, numCopies, collate, "", PrintScale, PrintToFile, PrintToFileName)
                End If

                Msg = "ModelDoc.PrintOut2(FromPage:=" & FromPage & ", ToPage:=" & ToPage & ", numCopies:=" & numCopies & _
                      ", collate:=" & collate & ", PrinterName:=""" & CStr(IIf(UsePrinterName, PrinterName, "")) & """" & _
                      ", PrintScale:=" & PrintScale & ", PrintToFile:=" & PrintToFile & ", PrintToFileName:=""" & PrintToFileName & """"
            Else
                ' The page argument is built from FromPage and ToPage when no ranges are given: 2
                ' and 5 give the pair array {2, 5}, 4 and 1 give the single page 4, 0 and 3 give
                ' page 3. PrintDocByIniDefs passes -1 and -1, which gives Nothing.
                If IsNothing(RangesArray) Then
                    If FromPage > 0 Then
                        If ToPage >= FromPage Then
                            ReDim PagesArray(1)
                            PagesArray(0) = FromPage
                            PagesArray(1) = ToPage
                            MyPrintPageArray = PagesArray
                        Else
                            MyPrintPageArray = FromPage
                        End If
                    ElseIf ToPage > 0 Then
                        MyPrintPageArray = ToPage
                    Else
                        MyPrintPageArray = Nothing
                    End If
                ElseIf IsArray(RangesArray) Then
                    ' Ranges are flattened into one array with two slots per range. Example:
                    ' {{1,2},{4}} gives {1, 2, 4, 4}, a single page standing as its own end. A
                    ' range item that is not an array leaves its slots at 0, and a RangesArray
                    ' that is neither Nothing nor an array leaves MyPrintPageArray at Nothing.
                    ReDim PagesArray(UBound(RangesArray) * 2 + 1)
                    For PrinterNumber = LBound(RangesArray) To UBound(RangesArray)
                        If IsArray(RangesArray(PrinterNumber)) Then
                            PagesArray(PrinterNumber * 2) = RangesArray(PrinterNumber)(0)

                            Select Case UBound(RangesArray(PrinterNumber))
                                Case 0
                                    PagesArray(PrinterNumber * 2 + 1) = RangesArray(PrinterNumber)(0)
                                Case 1
                                    PagesArray(PrinterNumber * 2 + 1) = RangesArray(PrinterNumber)(1)
                            End Select
                        End If
                    Next
                    MyPrintPageArray = PagesArray
                End If

                If UsePrinterName Then
                    PrintDoc_Extension.PrintOut2(MyPrintPageArray, numCopies, collate, PrinterName, PrintToFileName)
                Else
                    PrintDoc_Extension.PrintOut2(MyPrintPageArray, numCopies, collate, "", PrintToFileName)
                End If

                ' The page argument is logged in readable form: every array slot, [Empty] for
                ' Nothing, [Null] for DBNull, or the single value.
                If IsArray(MyPrintPageArray) Then
                    PrintPageArrayText = "[Array(" & LBound(MyPrintPageArray) & " To " & UBound(MyPrintPageArray) & "):"
                    For PrinterNumber = LBound(MyPrintPageArray) To UBound(MyPrintPageArray)
                        PrintPageArrayText = PrintPageArrayText & " Array(" & PrinterNumber & ")=" & CStr(MyPrintPageArray(PrinterNumber))
                    Next
                    PrintPageArrayText = PrintPageArrayText & "]"
                ElseIf IsNothing(MyPrintPageArray) Then
                    PrintPageArrayText = "[Empty]"
                ElseIf IsDBNull(MyPrintPageArray) Then
                    PrintPageArrayText = "[Null]"
                Else
                    PrintPageArrayText = CStr(MyPrintPageArray)
                End If
                Msg = "ModelDocExtension.PrintOut2(PageArray:=" & PrintPageArrayText & ", numCopies:=" & numCopies & _
                      ", collate:=" & collate & ", PrinterName:=""" & CStr(IIf(UsePrinterName, PrinterName, "")) & """" & _
                      ", PrintToFileName:=""" & PrintToFileName & """)"

            End If

            ' True is set only after PrintOut2 was called without a runtime error; every earlier
            ' exit through get_out leaves the result False.
            PrintDocument = True
            MyLogger.Info(Msg)
        End If

get_out:
        ' From here errors are ignored so that the End log entry is written on every path,
        ' including after error_handler.
        On Error Resume Next 'Not Goto....

        MyLogger.End("Success:=" & PrintDocument & vbTab & _
                     "Document=""" & PrintDocFullName & """")
        Exit Function

error_handler:
        ' Reports the error, then leaves through get_out with the result as it stood when the
        ' error happened.
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the result of the last PrintDocument call it makes, so with several sheet-size
    ''' definitions an earlier False is replaced by a later result. It returns False when PrintDoc
    ''' is Nothing or no definition has any pages.
    ''' </summary>
    Public Function PrintDocByIniDefs(ByVal PrintDoc As SwModelDocWrapper, _
                                      ByVal PrintDocFullName As String, _
                                      ByVal IniFileName As String, _
                                      Optional ByVal PrintToFileName As String = "" _
                                      ) As Boolean

        Dim CurrentSheetIndex As Integer
        Dim PagesRangeStart As Integer
        Dim PagesRangeEnd As Integer
        Dim PagesRangeProcess As Boolean
        Dim PageRangeFrom As Integer
        Dim PageRangeTo As Integer
        Dim PageRangeDashPos As Integer
        Dim PageRangeFromText As String
        Dim PageRangeToText As String
        Dim SheetPrintProcess As Boolean
        Dim SheetFound As Boolean
        Dim PrintDoc_Type As SwConst.swDocumentTypes_e
        Dim ActDrawing As SwDrawingDocWrapper
        Dim CurrentSheet As SldWorks.Sheet
        Dim CurrentSheetProperties As Object
        Dim CurrentSheetNumber As Integer
        Dim CurrentSheetName As String
        Dim PrintMsg As String
        Dim newSheetProperties As Object
        Dim MySheetNames As Object
        Dim PageSetupToUse As AppPrintSetup
        Dim MyPrintOption As AppPrintOptions
        Dim PageSizeToUse As SwConst.swDwgPaperSizes_e
        Dim ReadItem As Object
        Dim ReadIniDefValues As Object
        Dim SheetPrintDefs As Object
        Dim PageNumbers As Object
        Dim PagesRanges As Object = Nothing

        PageNumbers = Nothing

        On Error GoTo error_handler
        PrintMsg = "Document=""" & PrintDocFullName & """" & vbTab & _
                   "IniFile= """ & IniFileName & """" & vbTab & _
                   "PrintToFileName= """ & PrintToFileName & """"
        MyLogger.Start(PrintMsg)
        PrintMsg = ""

        If Not IsNothing(PrintDoc) Then
            PageSetupToUse = AppPrintSetup.DwgGlobal
            ' One slot per AppPrintOptions value, 0 to 28. Copies default to 1 and collate to
            ' False; every other option stays Nothing unless the global section sets it.
            ReDim newSheetProperties(AppPrintOptions.SheetNameExcludeString)      '28 index elements --> 29 elements
            newSheetProperties(AppPrintOptions.numCopies) = 1
            newSheetProperties(AppPrintOptions.collate) = False

            ' The type decides below whether sheets are split by size (drawings) or the document
            ' prints once with the global values.
            PrintDoc_Type = PrintDoc.Get_Type

            '0. Read IniDefValues
            ReadIniDefValues = ReadDrawingPrintDefsFromStandardIni(IniFileName)
            If IsArray(ReadIniDefValues) Then
                ' The AppPrintSetup variable serves as the section index in this loop and again in
                ' the sorting and printing loops further down.
                For PageSetupToUse = LBound(ReadIniDefValues) To UBound(ReadIniDefValues)
                    ReadItem = Nothing
                    Select Case PageSetupToUse
                        Case AppPrintSetup.DwgGlobal
                            'global values for all sheets
                            If IsArray(ReadIniDefValues(PageSetupToUse)) Then
                                ' Every global value given overwrites the default; a missing key
                                ' (Nothing) keeps it, and array-valued items are skipped.
                                For MyPrintOption = LBound(ReadIniDefValues(PageSetupToUse)) To UBound(ReadIniDefValues(PageSetupToUse))
                                    Select Case MyPrintOption
                                        ' Items outside 0 to 28 are ignored, so a longer item
                                        ' array cannot write past newSheetProperties.
                                        Case AppPrintOptions.PrinterName To AppPrintOptions.SheetNameExcludeString
                                            ReadItem = ReadIniDefValues(PageSetupToUse)(MyPrintOption)
                                            If Not IsArray(ReadItem) And Not IsNothing(ReadItem) Then
                                                newSheetProperties(MyPrintOption) = ReadItem
                                            End If
                                    End Select
                                Next
                            End If

                        Case AppPrintSetup.DwgPaperAsize, _
                             AppPrintSetup.DwgPaperAsizeVertical, _
                             AppPrintSetup.DwgPaperBsize, _
                             AppPrintSetup.DwgPaperCsize, _
                             AppPrintSetup.DwgPaperDsize, _
                             AppPrintSetup.DwgPaperEsize, _
                             AppPrintSetup.DwgPaperA4size, _
                             AppPrintSetup.DwgPaperA4sizeVertical, _
                             AppPrintSetup.DwgPaperA3size, _
                             AppPrintSetup.DwgPaperA2size, _
                             AppPrintSetup.DwgPaperA1size, _
                             AppPrintSetup.DwgPaperA0size, _
                             AppPrintSetup.DwgPapersUserDefined
                            'sheet size values: keep only sections with at least one value
                            If IsArray(ReadIniDefValues(PageSetupToUse)) Then
                                For MyPrintOption = LBound(ReadIniDefValues(PageSetupToUse)) To UBound(ReadIniDefValues(PageSetupToUse))
                                    Select Case MyPrintOption
                                        Case AppPrintOptions.PrinterName To AppPrintOptions.SheetNameExcludeString
                                            ReadItem = ReadIniDefValues(PageSetupToUse)(MyPrintOption)
                                            If Not IsArray(ReadItem) Then
                                                If Not IsNothing(ReadItem) Then
                                                    SheetPrintProcess = True
                                                    Exit For
                                                End If
                                            End If
                                    End Select
                                Next
                                ' A For loop that runs to its end leaves its counter one past the
                                ' upper bound, so 29 here means no Exit For happened and the
                                ' section had no value; it is dropped so that its sheets fall back
                                ' to the global definition. A section with any value sets
                                ' SheetPrintProcess for the whole drawing.
                                If MyPrintOption = AppPrintOptions.SheetNameExcludeString + 1 Then
                                    ReadIniDefValues(PageSetupToUse) = Nothing
                                End If
                            End If
                    End Select
                Next
            End If

            ' Drawings are split into sheet selections and print definitions; every other document
            ' type prints once with the global values.
            Select Case PrintDoc.Get_Type
                Case SwConst.swDocumentTypes_e.swDocDRAWING

                    'change PageNumbers into array
                    If newSheetProperties(AppPrintOptions.PageNumbersString) <> "" Then
                        PageNumbers = GetEnumFromString( _
                            newSheetProperties(AppPrintOptions.PageNumbersString), _
                            ",", _
                            False, _
                            """", """", _
                            VariantType.String, VariantType.String, _
                            False _
                        )
                        ' Once split at the commas, each item becomes a page number, a {from, to}
                        ' pair or Nothing. Example: 1, 3-5, 8-6, x gives 1, {3,5}, {6,8} and
                        ' Nothing, a reversed range being swapped.
                        If IsArray(PageNumbers) Then
                            For CurrentSheetIndex = LBound(PageNumbers) To UBound(PageNumbers)
                                If IsNumeric(PageNumbers(CurrentSheetIndex)) Then
                                    PageNumbers(CurrentSheetIndex) = CInt(PageNumbers(CurrentSheetIndex))
                                Else
                                    ' A side that is not numeric keeps the value left from an
                                    ' earlier item, or 0 for the first one.
                                    PageRangeDashPos = InStr(1, PageNumbers(CurrentSheetIndex), "-")
                                    If PageRangeDashPos > 0 Then
                                        PageRangeFromText = Trim(Left(PageNumbers(CurrentSheetIndex), PageRangeDashPos - 1))
                                        PageRangeToText = Trim(Mid(PageNumbers(CurrentSheetIndex), PageRangeDashPos + 1))
                                        If IsNumeric(PageRangeFromText) Then
                                            PageRangeFrom = CInt(PageRangeFromText)
                                        End If
                                        If IsNumeric(PageRangeToText) Then
                                            PageRangeTo = CInt(PageRangeToText)
                                        End If

                                        If PageRangeTo >= PageRangeFrom Then
                                            PageNumbers(CurrentSheetIndex) = New Object() {PageRangeFrom, PageRangeTo}
                                        Else
                                            PageNumbers(CurrentSheetIndex) = New Object() {PageRangeTo, PageRangeFrom}
                                        End If
                                    Else
                                        PageNumbers(CurrentSheetIndex) = Nothing
                                    End If
                                End If
                            Next
                        End If
                    End If

                    '1. Collect the ranges of the sheets to print
                    ActDrawing = DirectCast(PrintDoc, SwDrawingDocWrapper)
                    ' Sheet numbers are 1-based positions in this name list: the loop runs from
                    ' LBound + 1 and reads the name at number - 1.
                    MySheetNames = ActDrawing.GetSheetNames

                    For CurrentSheetNumber = LBound(MySheetNames) + 1 To UBound(MySheetNames) + 1
                        SheetFound = False
                        CurrentSheetName = MySheetNames(CurrentSheetNumber - 1)

                        'Check if it is a Sheet that should be processed [AppPrintOptions.PageNumbersString]
                        If IsArray(PageNumbers) Then
                            For CurrentSheetIndex = LBound(PageNumbers) To UBound(PageNumbers)
                                If IsArray(PageNumbers(CurrentSheetIndex)) Then
                                    If UBound(PageNumbers(CurrentSheetIndex)) = 1 Then
                                        PageRangeFrom = PageNumbers(CurrentSheetIndex)(0)
                                        PageRangeTo = PageNumbers(CurrentSheetIndex)(1)

                                        Select Case CurrentSheetNumber
                                            Case PageRangeFrom To PageRangeTo
                                                SheetFound = True
                                                Exit For
                                        End Select
                                    End If
                                ElseIf Not IsNothing(PageNumbers(CurrentSheetIndex)) Then
                                    Select Case CurrentSheetNumber
                                        Case PageNumbers(CurrentSheetIndex)
                                            SheetFound = True
                                            Exit For
                                    End Select
                                End If
                            Next

                        Else
                            If newSheetProperties(AppPrintOptions.SheetNameIncludeString) = "" Then
                                SheetFound = True
                            Else
                                SheetFound = IsPatternConform(CurrentSheetName, CStr(newSheetProperties(AppPrintOptions.SheetNameIncludeString)))
                            End If

                        End If

                        ' The exclude pattern applies on both paths, so it can drop a sheet the
                        ' page list selected.
                        If SheetFound Then
                            If newSheetProperties(AppPrintOptions.SheetNameExcludeString) <> "" Then
                                SheetFound = Not IsPatternConform(CurrentSheetName, CStr(newSheetProperties(AppPrintOptions.SheetNameExcludeString)))
                            End If
                        End If

                        ' Consecutive selected sheets merge into {start, end} ranges; a run closes
                        ' at the first unselected sheet or at the last sheet. Example: five sheets
                        ' with 1, 2 and 4 selected give {1,2} and {4,4}.
                        If SheetFound Then
                            If Not PagesRangeProcess Then
                                PagesRangeProcess = True
                                PagesRangeStart = CurrentSheetNumber
                            End If
                            PagesRangeEnd = CurrentSheetNumber
                        End If

                        If PagesRangeProcess Then
                            Select Case True
                                Case Not SheetFound, _
                                     CurrentSheetNumber = UBound(MySheetNames) + 1
                                    PagesRangeProcess = False
                                    Call AddItemToArray(PagesRanges, New Object() {PagesRangeStart, PagesRangeEnd})
                            End Select
                        End If
                    Next CurrentSheetNumber
                    ' These ranges become the global definition's pages; when size sections are in
                    ' use they are cleared again below and kept only in PagesRanges for the
                    ' membership test.
                    newSheetProperties(AppPrintOptions.PageNumbersArray) = PagesRanges

                    '2. Assign the sheets to the print definitions of their sheet sizes
                    ReDim SheetPrintDefs(AppPrintSetup.DwgPapersUserDefined)

                    ' SheetPrintProcess is set only when at least one size section holds a value.
                    ' In that case each selected sheet is sorted under its size section or, if
                    ' that section was dropped or is missing, under the global definition. Each
                    ' definition is a copy of the global values that starts without ranges and
                    ' collects the pages of its own sheets.
                    If SheetPrintProcess Then
                        ' Clearing the pages before the copies are made lets each definition
                        ' collect only the pages of its own sheets.
                        newSheetProperties(AppPrintOptions.PageNumbersArray) = Nothing
                        For CurrentSheetNumber = LBound(MySheetNames) To UBound(MySheetNames)
                            CurrentSheetName = MySheetNames(CurrentSheetNumber)
                            If IsPageInRanges(CurrentSheetNumber + 1, PagesRanges) Then
                                ' Each selected sheet is activated to read its paper size, so the
                                ' drawing's active sheet changes in this loop and stays on the
                                ' last selected sheet, which PrintDocument later reads as the
                                ' current sheet.
                                ActDrawing.ActivateSheet(CurrentSheetName)
                                CurrentSheet = DirectCast(ActDrawing.GetCurrentSheet(), SldWorks.Sheet)
                                CurrentSheetProperties = CurrentSheet.GetProperties
                                PageSizeToUse = CurrentSheetProperties(0)
                                ' Adding one skips the DwgGlobal slot, so the sheet's paper-size
                                ' code must follow the order of the AppPrintSetup members after
                                ' DwgGlobal.
                                PageSetupToUse = PageSizeToUse + 1
                                If IsArray(ReadIniDefValues(PageSetupToUse)) Then
                                    ' The first sheet of a size builds that definition: a copy of
                                    ' the global values in which every value given in the size
                                    ' section replaces its global one.
                                    If IsNothing(SheetPrintDefs(PageSetupToUse)) Then
                                        SheetPrintDefs(PageSetupToUse) = newSheetProperties.Clone()
                                        For MyPrintOption = AppPrintOptions.PrinterName To AppPrintOptions.SheetNameExcludeString
                                            If Not IsNothing(ReadIniDefValues(PageSetupToUse)(MyPrintOption)) Then
                                                SheetPrintDefs(PageSetupToUse)(MyPrintOption) = ReadIniDefValues(PageSetupToUse)(MyPrintOption)
                                            End If
                                        Next
                                    End If
                                    ' AddPageToRanges grows the definition's page list one sheet
                                    ' at a time, extending a neighbouring range when the page is
                                    ' adjacent to it.
                                    AddPageToRanges( _
                                        CurrentSheetNumber + 1, _
                                        SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PageNumbersArray) _
                                    )
                                Else
                                    ' Sheets whose size has no section, or whose section was
                                    ' dropped as empty, share the global definition.
                                    If IsNothing(SheetPrintDefs(AppPrintSetup.DwgGlobal)) Then
                                        'GlobalValues for ALL Sheets
                                        SheetPrintDefs(AppPrintSetup.DwgGlobal) = newSheetProperties.Clone()
                                    End If
                                    AddPageToRanges( _
                                        CurrentSheetNumber + 1, _
                                        SheetPrintDefs(AppPrintSetup.DwgGlobal)(AppPrintOptions.PageNumbersArray) _
                                    )
                                End If
                            End If
                        Next
                    Else
                        ' The global definition prints all selected sheets with the ranges above.
                        If IsNothing(SheetPrintDefs(AppPrintSetup.DwgGlobal)) Then
                            'GlobalValues for ALL Sheets
                            SheetPrintDefs(AppPrintSetup.DwgGlobal) = newSheetProperties
                        End If
                    End If

                    ' The view display mode comes only from the global section and is applied to
                    ' every sheet once, before any printing; a size section's value for it is not
                    ' used.
                    If Not IsNothing(newSheetProperties(AppPrintOptions.SetDrwViewDisplayMode)) Then
                        Call SetDrwViewsDisplayMode(ActDrawing, _
                                                    PrintDocFullName, _
                                                    newSheetProperties(AppPrintOptions.SetDrwViewDisplayMode))
                    End If

                    '3. Print the sheets of each print definition
                    PageSizeToUse = CType(-1, SwConst.swDwgPaperSizes_e)
                    ' Definitions print in slot order, global first and then the sizes in
                    ' AppPrintSetup order, with one PrintDocument call each; a definition without
                    ' pages is skipped.
                    For PageSetupToUse = AppPrintSetup.DwgGlobal To AppPrintSetup.DwgPapersUserDefined
                        If IsArray(SheetPrintDefs(PageSetupToUse)) Then
                            If Not IsNothing(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PageNumbersArray)) Then

                                'If a special macro is defined, run it first
                                If Not IsNothing(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroFile)) Then
                                    If Not IsNothing(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroModule)) Then
                                        If Not IsNothing(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroProcedure)) Then
                                            Call RunMacro(CStr(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroFile)), _
                                                          CStr(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroModule)), _
                                                          CStr(SheetPrintDefs(PageSetupToUse)(AppPrintOptions.MacroProcedure)) _
                                                         )
                                        End If
                                    End If
                                End If

                                ' -1 for FromPage and ToPage leaves the page choice to the ranges.
                                ' INI values arrive as strings and are converted by late binding
                                ' to the parameter types, Nothing becoming 0, False or Nothing;
                                ' text that cannot convert, such as a non-numeric Copies, raises
                                ' an error handled by error_handler. A PrintToFileName argument
                                ' overrides the section's PrintToFile.
                                PrintDocByIniDefs = PrintDocument(PrintDoc, _
                                                                PrintDocFullName, _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PrinterName), _
                                                                IIf(Not (PrintToFileName = ""), _
                                                                    PrintToFileName, _
                                                                    SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PrintToFileName)), _
                                                                -1, _
                                                                -1, _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.numCopies), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.collate), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PageSetupToUse), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PrintOrientation), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PrintScaleToFit), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PrintScale), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PaperSource), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PaperSize), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PaperLength), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PaperWidth), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.LeftHeader), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.CenterHeader), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.RightHeader), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.LeftFooter), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.CenterFooter), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.RightFooter), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.SetFullHeader), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.SetFullFooter), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.SetPageSetupResolution), _
                                                                SheetPrintDefs(PageSetupToUse)(AppPrintOptions.PageNumbersArray) _
                                                               )
                            End If
                        End If
                    Next PageSetupToUse

                Case Else
                    ' Parts and assemblies run the global macro, then print once; the PagesArray
                    ' value reaches PrintDocument as read from the file.
                    If Not IsNothing(newSheetProperties(AppPrintOptions.MacroFile)) Then
                        If Not IsNothing(newSheetProperties(AppPrintOptions.MacroModule)) Then
                            If Not IsNothing(newSheetProperties(AppPrintOptions.MacroProcedure)) Then
                                Call RunMacro(CStr(newSheetProperties(AppPrintOptions.MacroFile)), _
                                              CStr(newSheetProperties(AppPrintOptions.MacroModule)), _
                                              CStr(newSheetProperties(AppPrintOptions.MacroProcedure)) _
                                             )
                            End If
                        End If
                    End If

                    PrintDocByIniDefs = PrintDocument( _
                                    PrintDoc, _
                                    PrintDocFullName, _
                                    newSheetProperties(AppPrintOptions.PrinterName), _
                                    IIf(Not (PrintToFileName = ""), _
                                        PrintToFileName, _
                                        newSheetProperties(AppPrintOptions.PrintToFileName)), _
                                    -1, _
                                    -1, _
                                    newSheetProperties(AppPrintOptions.numCopies), _
                                    newSheetProperties(AppPrintOptions.collate), _
                                    newSheetProperties(AppPrintOptions.PageSetupToUse), _
                                    newSheetProperties(AppPrintOptions.PrintOrientation), _
                                    newSheetProperties(AppPrintOptions.PrintScaleToFit), _
                                    newSheetProperties(AppPrintOptions.PrintScale), _
                                    newSheetProperties(AppPrintOptions.PaperSource), _
                                    newSheetProperties(AppPrintOptions.PaperSize), _
                                    newSheetProperties(AppPrintOptions.PaperLength), _
                                    newSheetProperties(AppPrintOptions.PaperWidth), _
                                    newSheetProperties(AppPrintOptions.LeftHeader), _
                                    newSheetProperties(AppPrintOptions.CenterHeader), _
                                    newSheetProperties(AppPrintOptions.RightHeader), _
                                    newSheetProperties(AppPrintOptions.LeftFooter), _
                                    newSheetProperties(AppPrintOptions.CenterFooter), _
                                    newSheetProperties(AppPrintOptions.RightFooter), _
                                    newSheetProperties(AppPrintOptions.SetFullHeader), _
                                    newSheetProperties(AppPrintOptions.SetFullFooter), _
                                    newSheetProperties(AppPrintOptions.SetPageSetupResolution), _
                                    newSheetProperties(AppPrintOptions.PageNumbersArray) _
                                   )

            End Select

        End If

get_out:
        On Error Resume Next 'Not Goto....

        MyLogger.End("Success=" & PrintDocByIniDefs & vbTab & _
                     "Document=""" & PrintDocFullName & """" & vbTab & _
                     "PrintToFileName=""" & PrintToFileName & """")
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    Private Sub SetDrwViewsDisplayMode(ByVal Drawing As SwDrawingDocWrapper, _
                                       ByVal DrawingFullName As String, _
                                       ByVal DrwViewDisplayMode As SwConst.swDisplayMode_e _
                                      )
        ' Walks all views returned by GetFirstView and GetNextView on each sheet in turn and sets
        ' each to the given display mode; the sheet that was current is activated again at the end.
        ' ResultBool, and with it the logged success, reflects only the last view.
        Dim DrwView As SldWorks.View
        Dim ResultBool As Boolean
        Dim CurrentSheetName As String

        On Error GoTo error_handler
        MyLogger.Start("DrawingFullName=""" & DrawingFullName & """" & vbTab & _
                       "DrwViewDisplayMode=" & CInt(DrwViewDisplayMode) _
                      )

        If Not Drawing Is Nothing Then
            ' The starting sheet's name is kept so it can be activated again after the walk; an
            ' error during the walk leaves whichever sheet was active last.
            CurrentSheetName = DirectCast(Drawing.GetCurrentSheet(), SldWorks.Sheet).GetName()
            For Each SheetName As String In Drawing.GetSheetNames()
                Drawing.ActivateSheet(SheetName)
                DrwView = DirectCast(Drawing.GetFirstView(), SldWorks.View)

                While Not DrwView Is Nothing
                    Dim DrwViewName As String = DrwView.Name
                    ' Each view is handled separately, and a view already in the requested mode is
                    ' left as it is.
                    ResultBool = SetDrwViewDisplayMode(DrwView, DrwViewName, DrwViewDisplayMode)

                    DrwView = DirectCast(DrwView.GetNextView(), SldWorks.View)
                End While
            Next
            Drawing.ActivateSheet(CurrentSheetName)
        End If

get_out:
        On Error Resume Next
        MyLogger.End("Success=" & ResultBool)
        Exit Sub

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns True without any call when the view already shows the requested mode, otherwise
    ''' whatever SetDisplayMode3 reports; a view that is Nothing gives False.
    ''' </summary>
    Private Function SetDrwViewDisplayMode(ByVal DrwView As SldWorks.View, _
                                           ByVal DrwViewName As String, _
                                           ByVal DrwViewDisplayMode As SwConst.swDisplayMode_e) As Boolean
        Dim DrwViewDisplayModeOld As SwConst.swDisplayMode_e

        On Error GoTo error_handler
        MyLogger.Start("DrwViewName=""" & DrwViewName & """" & vbTab & _
                      "DrwViewDisplayMode=" & CInt(DrwViewDisplayMode) _
                      )

        If Not DrwView Is Nothing Then
            DrwViewDisplayModeOld = CType(DrwView.GetDisplayMode2(), SwConst.swDisplayMode_e)
            If DrwViewDisplayMode = DrwViewDisplayModeOld Then
                SetDrwViewDisplayMode = True
            Else
                'SetDisplayMode3(AllViews, DisplayMode, AllowAutoSwitch, UseSpecifiedColor)
                SetDrwViewDisplayMode = DrwView.SetDisplayMode3(False, _
                                                                CInt(DrwViewDisplayMode), _
                                                                False, _
                                                                False)
            End If
        End If

get_out:
        On Error Resume Next
        MyLogger.End("Success=" & SetDrwViewDisplayMode & vbTab & _
                     "DrwViewName=""" & DrwViewName & """" & vbTab & _
                     "DrwViewDisplayMode=" & CInt(DrwViewDisplayMode) & vbTab & _
                     "DrwViewOldDisplayMode=" & CInt(DrwViewDisplayModeOld))
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Case-insensitive match of a sheet name against a pattern in which only the first "*" acts as
    ''' a wildcard; any later "*" is compared as a plain character. A pattern or name of one
    ''' character or less never matches.
    ''' </summary>
    Private Function IsPatternConform(ByVal CheckString As String, _
                                      ByRef Pattern As String _
                                      ) As Boolean

        Dim WildcardPos As Integer

        Const Wildcard As String = "*"

        On Error GoTo error_handler

        MyLogger.Start("CheckString=""" & CheckString & """" & vbTab &
                       "Pattern=""" & Pattern & """")

        If Len(Pattern) > 1 Then
            If Len(CheckString) > 1 Then
                ' A name shorter than the pattern without its "*" cannot match, so the comparisons
                ' are skipped. Example: pattern 851* needs at least three characters.
                If Len(CheckString) >= Len(Pattern) - 1 Then
                    WildcardPos = InStr(1, Pattern, Wildcard, CompareMethod.Text)

                    Select Case WildcardPos
                        'Pattern without a "*"
                        Case 0
                            ' Without a wildcard the whole name must equal the pattern, ignoring
                            ' case.
                            Select Case UCase(CheckString)
                                Case = UCase(Pattern)
                                    IsPatternConform = True
                            End Select

                        'Pattern starts with a "*", e.g. "*851"
                        Case 1
                            ' Suffix test: *851 matches AB851 because the last three characters
                            ' agree.
                            Select Case UCase(Right(CheckString, Len(Pattern) - 1))
                                Case = UCase(Right(Pattern, Len(Pattern) - 1))
                                    IsPatternConform = True
                            End Select

                        'Pattern ends with a "*", e.g. "851*"
                        Case Len(Pattern)
                            ' Prefix test: 851* matches 851-A because the first three characters
                            ' agree.
                            Select Case UCase(Left(CheckString, Len(Pattern) - 1))
                                Case = UCase(Left(Pattern, Len(Pattern) - 1))
                                    IsPatternConform = True
                            End Select

                        'Pattern with a "*" inside, e.g. "851-*-A"
                        Case 2 To Len(Pattern) - 1
                            ' Prefix and suffix must both agree around the "*", and the middle may
                            ' be anything, even empty. Example: 851-*-A has its "*" at position 5,
                            ' so 851-12-A and 851--A match through the prefix 851- and the suffix
                            ' -A.
                            Select Case UCase(Left(CheckString, WildcardPos - 1))
                                Case = UCase(Left(Pattern, WildcardPos - 1))
                                    Select Case UCase(Right(CheckString, Len(Pattern) - WildcardPos))
                                        Case = UCase(Right(Pattern, Len(Pattern) - WildcardPos))
                                            IsPatternConform = True
                                    End Select
                            End Select

                    End Select
                End If
            End If
        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("Success=" & IsPatternConform & vbTab &
                     "CheckString=""" & CheckString & """" & vbTab &
                     "Pattern=""" & Pattern & """"
                     )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Tells whether a 1-based page is covered by a range list as built by PrintDocByIniDefs: pairs
    ''' match inclusively, single numbers exactly, and a single 0 matches every page. Example:
    ''' {{1,2},{5,5}} covers 2 and 5 but not 3; a list that is Nothing or not an array gives False.
    ''' </summary>
    Private Function IsPageInRanges(ByVal Page As Integer, ByVal Ranges As Object) As Boolean

        Dim ArrayItem As Object = Nothing
        Dim RangeStart As Integer = Nothing
        Dim RangeEnd As Integer = Nothing
        Dim ArrayIndex As Integer = Nothing

        On Error GoTo error_handler

        MyLogger.Start("Page=" & Page)

        If IsArray(Ranges) Then
            For ArrayIndex = LBound(Ranges) To UBound(Ranges)
                ArrayItem = Ranges(ArrayIndex)
                If IsArray(ArrayItem) Then
                    ' Only two-element items count as ranges; array items of any other length are
                    ' ignored.
                    If UBound(ArrayItem) = 1 Then
                        RangeStart = ArrayItem(0)
                        RangeEnd = ArrayItem(1)

                        Select Case Page
                            Case RangeStart To RangeEnd
                                IsPageInRanges = True
                                Exit For
                        End Select

                    End If

                ElseIf Not IsNothing(ArrayItem) Then
                    ' CInt on a non-numeric item raises an error, which goes to error_handler and
                    ' returns False.
                    Select Case CInt(ArrayItem)
                        Case Page
                            IsPageInRanges = True
                            Exit For

                        Case 0
                            IsPageInRanges = True
                            Exit For

                    End Select

                End If

            Next ArrayIndex
        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("Page=" & Page)

        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Adds one page to a range list in place, through the ByRef parameter. A page inside a pair
    ''' changes nothing, one next to either end extends that pair, and a page below a pair's start
    ''' that is not adjacent is inserted as its own pair. A page beyond every item is appended, and
    ''' a list that is not an array starts as {{page, page}}.
    ''' </summary>
    Private Sub AddPageToRanges(ByVal Page As Integer, _
                                ByRef Ranges As Object)

        Dim ArrayItem As Object = Nothing
        Dim RangeStart As Integer = Nothing
        Dim RangeEnd As Integer = Nothing
        Dim ArrayIndex As Integer = Nothing
        Dim ArrayIndex_1 As Integer = Nothing

        On Error GoTo error_handler

        MyLogger.Start("Page=" & Page)

        If IsArray(Ranges) Then
            For ArrayIndex = LBound(Ranges) To UBound(Ranges)
                ArrayItem = Ranges(ArrayIndex)
                If IsArray(ArrayItem) Then
                    If UBound(ArrayItem) = 1 Then
                        RangeStart = ArrayItem(0)
                        RangeEnd = ArrayItem(1)

                        ' Example: adding 3 to {{1,2},{5,6}} extends the first pair to {1,3};
                        ' adding 4 afterwards gives {1,4}, and {5,6} stays a separate item.
                        Select Case Page
                            Case RangeStart To RangeEnd
                                Exit For

                            Case RangeStart - 1
                                ' ArrayItem refers to the same inner array as Ranges(ArrayIndex),
                                ' so the write-back only restates it.
                                ArrayItem(0) = RangeStart - 1
                                Ranges(ArrayIndex) = ArrayItem
                                Exit For

                            Case RangeEnd + 1
                                ArrayItem(1) = RangeEnd + 1
                                Ranges(ArrayIndex) = ArrayItem
                                Exit For

                            ' The array grows by one and the items from ArrayIndex upward move one
                            ' slot right, walking down from the end, before the new pair takes
                            ' slot ArrayIndex. Example: adding 2 to {{5,6}} gives {{2,2},{5,6}}.
                            Case Is < RangeStart
                                ArrayItem = New Object() {Page, Page}
                                ReDim Preserve Ranges(UBound(Ranges) + 1)
                                For ArrayIndex_1 = UBound(Ranges) To LBound(Ranges) Step -1
                                    Select Case ArrayIndex_1
                                        Case ArrayIndex
                                            Ranges(ArrayIndex_1) = ArrayItem
                                            Exit For

                                        Case ArrayIndex + 1 To UBound(Ranges)
                                            Ranges(ArrayIndex_1) = Ranges(ArrayIndex_1 - 1)

                                    End Select
                                Next ArrayIndex_1
                                Exit For

                        End Select

                    End If

                ElseIf Not IsNothing(ArrayItem) Then
                    ' A single-number item becomes a pair when the page is adjacent to it: item 5
                    ' with page 4 gives {4,5}, with page 6 gives {5,6}.
                    Select Case Page
                        Case CInt(ArrayItem)
                            Exit For

                        Case CInt(ArrayItem) - 1
                            ArrayItem = New Object() {Page, Page + 1}
                            Ranges(ArrayIndex) = ArrayItem
                            Exit For

                        Case CInt(ArrayItem) + 1
                            ArrayItem = New Object() {Page - 1, Page}
                            Ranges(ArrayIndex) = ArrayItem
                            Exit For

                    End Select

                End If

                ' Reached only when the last item did not take the page. The appended pair is not
                ' read again, because the For bound was evaluated once when the loop started.
                If ArrayIndex = UBound(Ranges) Then
                    ReDim Preserve Ranges(UBound(Ranges) + 1)
                    Ranges(UBound(Ranges)) = New Object() {Page, Page}
                End If

            Next ArrayIndex
        Else
            ' An empty list starts with the page as its only range.
            ReDim Ranges(0)
            ArrayItem = New Object() {Page, Page}
            Ranges(0) = ArrayItem
        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("Page=" & Page)

        Exit Sub

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Sub

    ''' <summary>
    ''' Maps a drawing sheet size to a Windows paper code. A0, A1 and any unlisted size give 0,
    ''' which PrintDocument treats as "no code", leaving the sheet's extent as the only paper
    ''' criterion; user-defined sheets give DMPAPER_USER, which also sends the lookup to the extent
    ''' match.
    ''' </summary>
    Private Function GetWinStdPaperSize(ByVal DwgSheetPaperSize As SwConst.swDwgPaperSizes_e) As PrinterPaperSizes

        On Error GoTo error_handler
        MyLogger.Start("DwgSheetPaperSize=" & DwgSheetPaperSize.ToString)

        Select Case DwgSheetPaperSize
            Case SwConst.swDwgPaperSizes_e.swDwgPaperA0size
                GetWinStdPaperSize = 0

            Case SwConst.swDwgPaperSizes_e.swDwgPaperA1size
                GetWinStdPaperSize = 0

            Case SwConst.swDwgPaperSizes_e.swDwgPaperA2size
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_A2

            Case SwConst.swDwgPaperSizes_e.swDwgPaperA3size
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_A3

            Case SwConst.swDwgPaperSizes_e.swDwgPaperA4size, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA4sizeVertical
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_A4

            Case SwConst.swDwgPaperSizes_e.swDwgPaperAsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperAsizeVertical
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_LETTERSMALL

            Case SwConst.swDwgPaperSizes_e.swDwgPaperBsize
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_TABLOID

            Case SwConst.swDwgPaperSizes_e.swDwgPaperCsize
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_CSHEET

            Case SwConst.swDwgPaperSizes_e.swDwgPaperDsize
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_DSHEET

            Case SwConst.swDwgPaperSizes_e.swDwgPaperEsize
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_ESHEET

            Case SwConst.swDwgPaperSizes_e.swDwgPapersUserDefined
                GetWinStdPaperSize = PrinterPaperSizes.DMPAPER_USER

            Case Else
                GetWinStdPaperSize = 0

        End Select

get_out:
        MyLogger.End("WinStdPaperSize=" & GetWinStdPaperSize.ToString)

        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Orientation of a drawing sheet from its properties: landscape for the standard sizes,
    ''' portrait for the two vertical sizes, and for user-defined sheets portrait only when the
    ''' height exceeds the width, so a square sheet counts as landscape. Other codes give 0, and
    ''' PrintDocument then keeps the passed length and width.
    ''' </summary>
    Private Function GetPaperOrientation(ByVal SheetProperties As Object) As SwConst.swPageSetupOrientation_e

        Dim DwgSheetPaperWidth As Double
        Dim DwgSheetPaperHeight As Double
        Dim DwgSheetPaperSize As SwConst.swDwgPaperSizes_e

        On Error GoTo error_handler
        MyLogger.Start("")

        If Not IsNothing(SheetProperties) Then
            If IsArray(SheetProperties) Then
                DwgSheetPaperSize = SheetProperties(0)
                DwgSheetPaperWidth = SheetProperties(5)
                DwgSheetPaperHeight = SheetProperties(6)
            End If
        End If

        Select Case DwgSheetPaperSize
            Case SwConst.swDwgPaperSizes_e.swDwgPaperAsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperBsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperCsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperDsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperEsize, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA4size, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA3size, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA2size, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA1size, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA0size
                GetPaperOrientation = SwConst.swPageSetupOrientation_e.swPageSetupOrient_Landscape

            Case SwConst.swDwgPaperSizes_e.swDwgPaperAsizeVertical, _
                 SwConst.swDwgPaperSizes_e.swDwgPaperA4sizeVertical
                GetPaperOrientation = SwConst.swPageSetupOrientation_e.swPageSetupOrient_Portrait

            Case SwConst.swDwgPaperSizes_e.swDwgPapersUserDefined
                If DwgSheetPaperHeight > DwgSheetPaperWidth Then
                    GetPaperOrientation = SwConst.swPageSetupOrientation_e.swPageSetupOrient_Portrait
                Else
                    GetPaperOrientation = SwConst.swPageSetupOrientation_e.swPageSetupOrient_Landscape
                End If

            Case Else
                GetPaperOrientation = 0

        End Select

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("DwgSheetPaperSize=" & DwgSheetPaperSize & vbTab & _
               "DwgSheetPaperWidth=" & DwgSheetPaperWidth & vbTab & _
               "DwgSheetPaperHeight=" & DwgSheetPaperHeight & vbTab & _
               "PageSetupOrientation=" & GetPaperOrientation)

        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Finds a paper the printer offers, preferring the code, then the name, then the extent, and
    ''' returns its code or 0. A code other than DMPAPER_USER is looked up in the printer's list;
    ''' without a code the name is tried; a result of 0 or DMPAPER_USER then tries the extent.
    ''' PaperSizeExtent and PaperSizeName are updated by reference.
    ''' </summary>
    Private Function GetSupportedPaperSizeByAll _
        (ByVal PrinterDeviceName As String, _
         ByVal CheckPaperSizeNumber As PrinterPaperSizes, _
         ByRef PaperSizeExtent As POINTS, _
         ByRef PaperSizeName As String _
        ) As PrinterPaperSizes

        Dim PaperSizeHeight As Integer
        Dim PaperSizeItem As System.Drawing.Printing.PaperSize
        Dim PaperSizeNumber As Integer
        Dim PaperSizeWidth As Integer
        Dim PaperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection
        Dim PaperMinExtent As POINTS
        Dim PaperMaxExtent As POINTS

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName & vbTab & _
                "CheckPaperSizeNumber=" & CheckPaperSizeNumber.ToString & vbTab & _
                "CheckPaperSizeName=" & PaperSizeName & vbTab & _
                "CheckPaperExtent.x=" & PaperSizeExtent.x & vbTab & _
                "CheckPaperExtent.y=" & PaperSizeExtent.y _
                )

        'get the Supported PaperSizes by PrinterDeviceName
        PaperSizes = GetSupportedPaperSizes(PrinterDeviceName)

        If CheckPaperSizeNumber > 0 Then
            If CheckPaperSizeNumber = PrinterPaperSizes.DMPAPER_USER Then
                'Do not do named user defined paper size
            Else
                'Check if paper Number supported
                If IsNothing(PaperSizes) = False Then
                    ' The result is filled with each item's code and reset to 0 unless the item
                    ' matched, so leaving early keeps the match and finishing the loop leaves 0.
                    ' The extent written here is the item's Width and Height as the collection
                    ' reports them, without the 2.54 factor the other lookups apply.
                    For PaperSizeNumber = 0 To PaperSizes.Count - 1
                        PaperSizeItem = PaperSizes.Item(PaperSizeNumber)
                        GetSupportedPaperSizeByAll = CType(PaperSizeItem.RawKind, PrinterPaperSizes)
                        Select Case GetSupportedPaperSizeByAll
                            Case CheckPaperSizeNumber
                                PaperSizeWidth = PaperSizeItem.Width
                                PaperSizeHeight = PaperSizeItem.Height
                                PaperSizeExtent.x = PaperSizeWidth
                                PaperSizeExtent.y = PaperSizeHeight
                                PaperSizeName = PaperSizeItem.PaperName
                                Exit For
                        End Select
                        GetSupportedPaperSizeByAll = 0
                    Next PaperSizeNumber
                End If
            End If
        Else
            ' With neither a code nor a name, the extent alone decides in the next step.
            If PaperSizeName = "" Then
                'do nothing
            Else
                'Check if paper Name supported
                GetSupportedPaperSizeByAll = GetSupportedPaperSizeByName _
                    ( _
                        PrinterDeviceName, _
                        PaperSizeName, _
                        PaperSizes, _
                        PaperSizeExtent _
                    )
            End If
        End If

        ' A name not in the list comes back as DMPAPER_USER and also lands here, so the extent
        ' decides for it.
        Select Case GetSupportedPaperSizeByAll
            Case 0, _
                 PrinterPaperSizes.DMPAPER_USER
                'Current PaperSize is not supported; try to find a PaperSize with the same extent
                GetSupportedPaperSizeByAll = GetSupportedPaperSizeByExtent _
                    ( _
                        PrinterDeviceName, _
                        PaperSizeExtent, _
                        PaperSizes, _
                        PaperSizeName _
                    )

        End Select

        ' A user-defined size is accepted only when both sides lie within the driver's minimum and
        ' maximum extent, inclusive. When GetPrinterInfo or DeviceCapabilities fails, both limits
        ' read 0, so any positive extent is rejected.
        If GetSupportedPaperSizeByAll = PrinterPaperSizes.DMPAPER_USER Then
            'user defined paper size must fit between the printer's minimum and maximum extent
            PaperMinExtent = GetSupportedPaperMinExtent(PrinterDeviceName)
            PaperMaxExtent = GetSupportedPaperMaxExtent(PrinterDeviceName)

            Select Case PaperSizeExtent.x
                Case PaperMinExtent.x To PaperMaxExtent.x
                    Select Case PaperSizeExtent.y
                        Case PaperMinExtent.y To PaperMaxExtent.y

                        Case Else
                            GetSupportedPaperSizeByAll = 0
                    End Select

                Case Else
                    GetSupportedPaperSizeByAll = 0
            End Select

        End If
        ' A rejected size clears the extent, so the caller reads 0 for both sides.
        If GetSupportedPaperSizeByAll = 0 Then
            PaperSizeExtent.x = Nothing
            PaperSizeExtent.y = Nothing
        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PrinterDeviceName=" & PrinterDeviceName & vbTab & _
                "FoundPaperSizeNumber=" & GetSupportedPaperSizeByAll.ToString & vbTab & _
                "FoundPaperSizeName=" & PaperSizeName & vbTab & _
                "FoundPaperSizeWidth=" & PaperSizeWidth & vbTab & _
                "FoundPaperSizeHeight=" & PaperSizeHeight & vbTab & _
                "FoundPaperExtent.x=" & PaperSizeExtent.x & vbTab & _
                "FoundPaperExtent.y=" & PaperSizeExtent.y _
                )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Looks for a printer paper whose size equals the extent exactly, in either orientation, and
    ''' otherwise falls back to the printer's first user-defined paper. Returns 0 when the extent is
    ''' not positive on both sides, the printer is not found, or it offers neither. PaperSizes is
    ''' filled by reference when the caller passed Nothing.
    ''' </summary>
    Private Function GetSupportedPaperSizeByExtent _
        (ByVal PrinterDeviceName As String, _
         ByRef Extent As POINTS, _
         ByRef PaperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection, _
         ByRef PaperSizeName As String _
        ) As PrinterPaperSizes

        Dim ConvertedPaperSize As POINTS
        Dim PaperSizeHeight As Integer
        Dim PaperSizeItem As System.Drawing.Printing.PaperSize
        Dim PaperSizeNumber As Integer
        Dim PaperSizeWidth As Integer

        On Error GoTo error_handler
        MyLogger.Start("PaperExtent.x=" & Extent.x & vbTab & "PaperExtent.y=" & Extent.y)

        If Extent.x > 0 And Extent.y > 0 Then
            GetSupportedPaperSizeByExtent = 0
            PaperSizeName = ""

            If IsNothing(PaperSizes) = True Then
                PaperSizes = GetSupportedPaperSizes(PrinterDeviceName)
            End If

            If IsNothing(PaperSizes) = False Then
                'Try to find a PaperSize with the same extent, in both orientations
                For PaperSizeNumber = 0 To PaperSizes.Count - 1
                    PaperSizeItem = PaperSizes.Item(PaperSizeNumber)
                    PaperSizeWidth = PaperSizeItem.Width
                    PaperSizeHeight = PaperSizeItem.Height

                    ' PaperSize reports hundredths of an inch; times 2.54 gives tenths of a
                    ' millimetre, rounded when stored in the Short fields. Example: a width of
                    ' 1000 gives 2540.
                    ConvertedPaperSize.x = PaperSizeWidth * 2.54
                    ConvertedPaperSize.y = PaperSizeHeight * 2.54

                    If ConvertedPaperSize.x = Extent.x Then
                        If ConvertedPaperSize.y = Extent.y Then
                            GetSupportedPaperSizeByExtent = CType(PaperSizeItem.RawKind, PrinterPaperSizes)
                            PaperSizeName = PaperSizeItem.PaperName
                            Exit For
                        End If

                    ElseIf ConvertedPaperSize.x = Extent.y Then
                        If ConvertedPaperSize.y = Extent.x Then

                            Extent = ConvertedPaperSize
                            GetSupportedPaperSizeByExtent = CType(PaperSizeItem.RawKind, PrinterPaperSizes)
                            PaperSizeName = PaperSizeItem.PaperName

                            Exit For
                        End If
                    End If

                Next

                'PaperSize unsupported: take the user defined paper size
                If GetSupportedPaperSizeByExtent = 0 Then
                    For PaperSizeNumber = 0 To PaperSizes.Count - 1
                        PaperSizeItem = PaperSizes.Item(PaperSizeNumber)
                        GetSupportedPaperSizeByExtent = CType(PaperSizeItem.RawKind, PrinterPaperSizes)
                        If GetSupportedPaperSizeByExtent = PrinterPaperSizes.DMPAPER_USER Then
                            PaperSizeName = PaperSizeItem.PaperName
                            Exit For
                        End If
                        GetSupportedPaperSizeByExtent = 0

                    Next
                End If

            End If

        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PaperSizeNumber=" & GetSupportedPaperSizeByExtent.ToString & vbTab & _
                "PaperSizeName=" & PaperSizeName & vbTab & _
                "PaperSizeWidth=" & PaperSizeWidth & vbTab & _
                "PaperSizeHeight=" & PaperSizeHeight & vbTab & _
                "PaperExtent.x=" & Extent.x & vbTab & _
                "PaperExtent.y=" & Extent.y _
                )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Looks a paper up by its exact name in the printer's list. A non-empty name returns
    ''' DMPAPER_USER when nothing matches, which makes the caller try the extent; on a match it
    ''' returns the paper's code and writes its extent in tenths of a millimetre. An empty name
    ''' returns 0 and changes nothing.
    ''' </summary>
    Private Function GetSupportedPaperSizeByName _
        (ByVal PrinterDeviceName As String, _
         ByVal PaperSizeName As String, _
         ByRef PaperSizes As System.Drawing.Printing.PrinterSettings.PaperSizeCollection, _
         ByRef FoundPaperSizeExtent As POINTS _
        ) As PrinterPaperSizes

        Dim PaperSizeHeight As Integer
        Dim PaperSizeItem As System.Drawing.Printing.PaperSize
        Dim PaperSizeNumber As Integer
        Dim PaperSizeWidth As Integer

        On Error GoTo error_handler
        MyLogger.Start("PaperSizeName=" & PaperSizeName)

        If Not PaperSizeName = "" Then
            GetSupportedPaperSizeByName = PrinterPaperSizes.DMPAPER_USER

            If IsNothing(PaperSizes) Then
                PaperSizes = GetSupportedPaperSizes(PrinterDeviceName)
            End If

            If IsNothing(PaperSizes) = False Then
                For PaperSizeNumber = 0 To PaperSizes.Count - 1
                    PaperSizeItem = PaperSizes.Item(PaperSizeNumber)
                    Select Case PaperSizeItem.PaperName
                        Case = PaperSizeName
                            GetSupportedPaperSizeByName = CType(PaperSizeItem.RawKind, PrinterPaperSizes)

                            PaperSizeWidth = PaperSizeItem.Width
                            PaperSizeHeight = PaperSizeItem.Height

                            FoundPaperSizeExtent.x = PaperSizeWidth * 2.54
                            FoundPaperSizeExtent.y = PaperSizeHeight * 2.54

                            Exit For

                    End Select
                Next
            End If

        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PaperSizeNumber=" & GetSupportedPaperSizeByName & vbTab & _
                "PaperSizeWidth=" & PaperSizeWidth & vbTab & _
                "PaperSizeHeight=" & PaperSizeHeight & vbTab & _
                "PaperExtent.x=" & FoundPaperSizeExtent.x & vbTab & _
                "PaperExtent.y=" & FoundPaperSizeExtent.y _
                )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the PaperSizes of the first entry in SwGlobals.Printers whose name matches without
    ''' regard to case, or Nothing when none does. With info logging on, the list is also written as
    ''' a table of code, kind, name and size.
    ''' </summary>
    Private Function GetSupportedPaperSizes _
        (ByVal PrinterDeviceName As String _
        ) As System.Drawing.Printing.PrinterSettings.PaperSizeCollection

        Dim PaperSize As System.Drawing.Printing.PaperSize
        Dim PaperSizeNumber As Integer
        Dim _PrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim _PageSettings As System.Drawing.Printing.PageSettings
        Dim msg As String

        'Amount of paper sizes found.
        Dim PaperSizesCount As Integer
        Dim PrinterDeviceNameFound As String = ""

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName)

        For Each _PrinterSettings In SwGlobals.Printers
            PaperSizesCount = 0
            PrinterDeviceNameFound = _PrinterSettings.PrinterName
            Select Case UCase(PrinterDeviceNameFound)
                Case = UCase(PrinterDeviceName)
                    _PageSettings = _PrinterSettings.DefaultPageSettings
                    msg = "FoundDeviceName=""" & PrinterDeviceNameFound & """" & vbTab & _
                          "DefaultPageSettings:" & vbTab & _
                          "Landscape=" & _PageSettings.Landscape & vbTab & _
                          "PaperSource=" & _PageSettings.PaperSource.SourceName & vbTab & _
                          "PaperSize=" & _PageSettings.PaperSize.PaperName & vbTab & _
                          "PaperWidth=" & _PageSettings.PaperSize.Width & vbTab & _
                          "PaperHeight=" & _PageSettings.PaperSize.Height

                    MyLogger.Info(msg)

                    ' The result is assigned before the table is written, so an error while
                    ' logging still returns the collection.
                    GetSupportedPaperSizes = _PrinterSettings.PaperSizes
                    PaperSizesCount = GetSupportedPaperSizes.Count

                    If MyLogger.IsInfoEnabled Then
                        msg = "Supported paper sizes (" & PaperSizesCount & "):"
                        MyLogger.Info(msg)
                        For PaperSizeNumber = 0 To PaperSizesCount - 1
                            PaperSize = GetSupportedPaperSizes.Item(PaperSizeNumber)

                            ' Columns are padded with Space to fixed widths of 3, 7, 65 and 6
                            ' characters so that the logged rows line up.
                            msg = Space(3 - Len(CStr(PaperSize.RawKind))) & PaperSize.RawKind & "  " & Space(7 - Len(PaperSize.Kind.ToString())) _
                                & PaperSize.Kind.ToString() & "  " & PaperSize.PaperName & Space(65 - Len(PaperSize.PaperName)) _
                                & Space(6 - Len(CStr(PaperSize.Width))) & PaperSize.Width & " X" & Space(6 - Len(CStr(PaperSize.Height))) _
                                & PaperSize.Height

                            msg = "[" & Space(3 - Len(CStr(PaperSizeNumber + 1))) & (PaperSizeNumber + 1) & "]" & Space(3) & msg
                            MyLogger.Info(msg)

                        Next
                    End If
                    Exit For

            End Select
        Next

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PaperSizesCount=" & PaperSizesCount & vbTab & _
                     "PrinterDeviceName=" & PrinterDeviceNameFound _
                    )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Same printer lookup as GetSupportedPaperSizes, returning the paper sources; the source list
    ''' is logged at info level without an IsInfoEnabled check.
    ''' </summary>
    Private Function GetSupportedPaperSources _
        (ByVal PrinterDeviceName As String _
        ) As System.Drawing.Printing.PrinterSettings.PaperSourceCollection

        Dim PaperSource As System.Drawing.Printing.PaperSource
        Dim PaperSourceNumber As Integer
        Dim _PrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim msg As String

        'Amount of paper sources found.
        Dim PaperSourcesCount As Integer
        Dim PrinterDeviceNameFound As String = ""

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName)

        For Each _PrinterSettings In SwGlobals.Printers
            PaperSourcesCount = 0
            PrinterDeviceNameFound = _PrinterSettings.PrinterName
            Select Case UCase(PrinterDeviceNameFound)
                Case = UCase(PrinterDeviceName)
                    msg = "FoundDeviceName=""" & PrinterDeviceNameFound & """"
                    MyLogger.Info(msg)

                    GetSupportedPaperSources = _PrinterSettings.PaperSources
                    PaperSourcesCount = GetSupportedPaperSources.Count

                    msg = "Supported paper sources (" & PaperSourcesCount & "):"
                    MyLogger.Info(msg)
                    For PaperSourceNumber = 0 To PaperSourcesCount - 1
                        PaperSource = GetSupportedPaperSources.Item(PaperSourceNumber)
                        msg = Space(6 - Len(PaperSource.Kind.ToString())) & PaperSource.Kind.ToString() & Space(2) & PaperSource.SourceName
                        MyLogger.Info(msg)
                    Next

                    Exit For

            End Select
        Next

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PaperSourcesCount=" & PaperSourcesCount & vbTab & _
                     "PrinterDeviceName=" & PrinterDeviceNameFound _
                    )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' True when a paper source of the named printer has a RawKind equal to the requested bin code;
    ''' an unknown printer or an empty source list gives False.
    ''' </summary>
    Private Function CheckPaperSourceSupported _
        (ByVal PrinterDeviceName As String, _
         ByVal CheckPaperSourceNumber As PrinterPaperSources _
        ) As Boolean

        Dim PaperSource As System.Drawing.Printing.PaperSource
        Dim PaperSourceNumber As Integer
        Dim PaperSources As System.Drawing.Printing.PrinterSettings.PaperSourceCollection

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName & vbTab & _
            "CheckPaperSourceNumber=" & CInt(CheckPaperSourceNumber) _
        )

        PaperSources = GetSupportedPaperSources(PrinterDeviceName)

        If Not IsNothing(PaperSources) Then
            For PaperSourceNumber = 0 To PaperSources.Count - 1
                PaperSource = PaperSources.Item(PaperSourceNumber)
                Select Case PaperSource.RawKind
                    Case = CInt(CheckPaperSourceNumber)
                        CheckPaperSourceSupported = True
                        Exit For

                End Select

            Next

        End If

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("Supported=" & CheckPaperSourceSupported _
        )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Asks the printer driver for its smallest paper extent, finding the printer by
    ''' case-insensitive name in SwGlobals.Printers and its port through GetPrinterInfo. An unknown
    ''' printer, an exception from GetPrinterInfo or a return of -1 leaves both sides at 0.
    ''' </summary>
    Private Function GetSupportedPaperMinExtent _
        (ByVal PrinterDeviceName As String _
        ) As POINTS

        Dim WinApiReturn As Integer
        Dim PrinterSettingsObj As System.Drawing.Printing.PrinterSettings
        Dim PrinterDeviceNameFound As String = ""
        Dim PrinterPortName As String = ""
        Dim PrinterError As String
        Dim PrinterInfoStruct As PRINTER_INFO_2

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName)

        For Each PrinterSettingsObj In SwGlobals.Printers
            PrinterDeviceNameFound = PrinterSettingsObj.PrinterName
            Select Case UCase(PrinterDeviceNameFound)
                Case = UCase(PrinterDeviceName)
                    PrinterInfoStruct = GetPrinterInfo(PrinterDeviceNameFound)
                    PrinterPortName = PrinterInfoStruct.pPortName
                    ' The function's own result variable is passed as the output argument; the
                    ' extent is taken from the return value below.
                    WinApiReturn = DeviceCapabilities( _
                        PrinterDeviceNameFound, _
                        PrinterPortName, _
                        PrinterDeviceDriverCapabilities.DC_MINEXTENT, _
                        GetSupportedPaperMinExtent, _
                        Nothing _
                    )

                    If WinApiReturn = -1 Then
                        PrinterError = "WinAPI function ""DeviceCapabilities"" failed on DC_MINEXTENT of """ & _
                            PrinterDeviceName & """." & vbTab & "LastDllError = " & Err.LastDllError
                        MyLogger.Info(PrinterError)
                    Else
                        ' The extent comes packed in the return value: the width in the low
                        ' word, the length in the high word.
                        GetSupportedPaperMinExtent.x = WinApiReturn And &HFFFF
                        GetSupportedPaperMinExtent.y = WinApiReturn >> 16
                    End If

                    Exit For
            End Select
        Next

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PrinterDeviceName=" & PrinterDeviceNameFound & vbTab & _
                     "PrinterPort=" & PrinterPortName & vbTab & _
                     "WinAPIReturn=" & WinApiReturn & vbTab & _
                     "PaperMinExtent.x=" & GetSupportedPaperMinExtent.x & vbTab & _
                     "PaperMinExtent.y=" & GetSupportedPaperMinExtent.y _
                    )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

    ''' <summary>
    ''' Same steps as GetSupportedPaperMinExtent with DC_MAXEXTENT; the result is the upper bound
    ''' for user-defined paper in GetSupportedPaperSizeByAll.
    ''' </summary>
    Private Function GetSupportedPaperMaxExtent _
        (ByVal PrinterDeviceName As String _
        ) As POINTS

        Dim WinApiReturn As Integer
        Dim PrinterSettingsObj As System.Drawing.Printing.PrinterSettings
        Dim PrinterDeviceNameFound As String
        Dim PrinterPortName As String = ""
        Dim PrinterError As String
        Dim PrinterInfoStruct As PRINTER_INFO_2

        PrinterDeviceNameFound = ""

        On Error GoTo error_handler
        MyLogger.Start("PrinterDeviceName=" & PrinterDeviceName)

        For Each PrinterSettingsObj In SwGlobals.Printers
            PrinterDeviceNameFound = PrinterSettingsObj.PrinterName
            Select Case UCase(PrinterDeviceNameFound)
                Case = UCase(PrinterDeviceName)
                    PrinterInfoStruct = GetPrinterInfo(PrinterDeviceNameFound)
                    PrinterPortName = PrinterInfoStruct.pPortName
                    WinApiReturn = DeviceCapabilities( _
                        PrinterDeviceNameFound, _
                        PrinterPortName, _
                        PrinterDeviceDriverCapabilities.DC_MAXEXTENT, _
                        GetSupportedPaperMaxExtent, _
                        Nothing _
                    )

                    If WinApiReturn = -1 Then
                        PrinterError = "WinAPI function ""DeviceCapabilities"" failed on DC_MAXEXTENT of """ & _
                            PrinterDeviceName & """." & vbTab & "LastDllError = " & Err.LastDllError
                        MyLogger.Info(PrinterError)
                    Else
                        ' The extent comes packed in the return value: the width in the low
                        ' word, the length in the high word.
                        GetSupportedPaperMaxExtent.x = WinApiReturn And &HFFFF
                        GetSupportedPaperMaxExtent.y = WinApiReturn >> 16
                    End If
                    Exit For
            End Select
        Next

get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("PrinterDeviceName=" & PrinterDeviceNameFound & vbTab & _
                     "PrinterPort=" & PrinterPortName & vbTab & _
                     "WinAPIReturn=" & WinApiReturn & vbTab & _
                     "PaperMaxExtent.x=" & GetSupportedPaperMaxExtent.x & vbTab & _
                     "PaperMaxExtent.y=" & GetSupportedPaperMaxExtent.y _
                    )
        Exit Function

error_handler:
        Call CentralErrorHandler(True)
        GoTo get_out
        Resume Next

    End Function

#End Region

#Region "External Document Functions"

    '---------------------------------------------------------------------------------
    ' Procedure:    RunMacro
    ' Function:     Runs a specified macro file in SOLIDWORKS.
    '---------------------------------------------------------------------------------
    Public Function RunMacro(ByRef FullFileName As String, _
                             ByRef MdlName As String, _
                             ByRef ProcName As String _
                             ) As Boolean

        ' Compared against each argument below; in VB string comparison Nothing equals the empty
        ' string, so a missing value counts as empty too.
        Const cSwDefault = ""

        On Error GoTo error_handler
        MyLogger.Start("FullFileName=""" & FullFileName & """" & vbTab & _
                "MdlName=""" & MdlName & """" & vbTab & _
                "ProcName=""" & ProcName & """")
        If Not SwGlobals.SwApp Is Nothing Then
            ' The first Case matches when any of the three names is empty; then no macro runs and
            ' the result stays False.
            Select Case cSwDefault
                Case = FullFileName, _
                       MdlName, _
                       ProcName
                Case Else
                    RunMacro = SwGlobals.SwApp.RunMacro(FullFileName, _
                                                        MdlName, _
                                                        ProcName)

            End Select

        End If

        ' Skips the handler on the normal path; after an error the handler falls through into
        ' get_out, so the End entry is written either way.
        GoTo get_out
error_handler:
        Call CentralErrorHandler(True)
get_out:
        On Error Resume Next 'Not Goto....

        MyLogger.End("Success=" & RunMacro)

    End Function

    '---------------------------------------------------------------------------------
    ' Procedure:    ReadPrintDefsFromStandardIniSection
    ' Function:     Reads the print definitions of one section of the ini file.
    '---------------------------------------------------------------------------------
    Public Function ReadPrintDefsFromStandardIniSection(ByVal IniFileName As String, _
        ByVal SectionName As String) As Object

        Dim MyIni As New IniReader(IniFileName)
        Dim ResultPageSizeSection As Object = Nothing
        Dim ActSectionValues As Object = Nothing
        Dim AppPrintOption As AppPrintOptions

        On Error GoTo error_handler
        MyLogger.Start("FullFileName=""" & IniFileName & """" & vbTab & _
                       "SectionName=""" & SectionName)

        If Not IsNothing(MyIni) Then
            ' Returns the same 14-slot shape as ReadDrawingPrintDefsFromStandardIni, with the
            ' named section in slot DwgGlobal and the size slots left Nothing.
            ReDim ResultPageSizeSection(0 To AppPrintSetup.DwgPapersUserDefined)
            ReDim ActSectionValues(0 To AppPrintOptions.SheetNameExcludeString)

            ' [Nothing] is the default for each key so that a missing key can be told apart from
            ' one set to an empty string.
            ActSectionValues(AppPrintOptions.PrinterName) = MyIni.ReadString(SectionName, "Printer", "[Nothing]")
            ActSectionValues(AppPrintOptions.PrintToFileName) = MyIni.ReadString(SectionName, "PrintToFile", "[Nothing]")
            ActSectionValues(AppPrintOptions.PageNumbersArray) = MyIni.ReadString(SectionName, "PagesArray", "[Nothing]")
            ActSectionValues(AppPrintOptions.numCopies) = MyIni.ReadString(SectionName, "Copies", "[Nothing]")
            ActSectionValues(AppPrintOptions.collate) = MyIni.ReadString(SectionName, "Collate", "[Nothing]")
            ActSectionValues(AppPrintOptions.PageSetupToUse) = MyIni.ReadString(SectionName, "PageSetupToUse", "[Nothing]")
            ActSectionValues(AppPrintOptions.PrintOrientation) = MyIni.ReadString(SectionName, "Orientation", "[Nothing]")
            ActSectionValues(AppPrintOptions.PrintScaleToFit) = MyIni.ReadString(SectionName, "ScaleToFit", "[Nothing]")
            ActSectionValues(AppPrintOptions.PrintScale) = MyIni.ReadString(SectionName, "Scale", "[Nothing]")
            ActSectionValues(AppPrintOptions.PaperSource) = MyIni.ReadString(SectionName, "PaperSource", "[Nothing]")
            ActSectionValues(AppPrintOptions.PaperSize) = MyIni.ReadString(SectionName, "PaperSize", "[Nothing]")
            ActSectionValues(AppPrintOptions.PaperLength) = MyIni.ReadString(SectionName, "PaperLength", "[Nothing]")
            ActSectionValues(AppPrintOptions.PaperWidth) = MyIni.ReadString(SectionName, "PaperWidth", "[Nothing]")
            ActSectionValues(AppPrintOptions.LeftHeader) = MyIni.ReadString(SectionName, "LeftHeader", "[Nothing]")
            ActSectionValues(AppPrintOptions.CenterHeader) = MyIni.ReadString(SectionName, "CenterHeader", "[Nothing]")
            ActSectionValues(AppPrintOptions.RightHeader) = MyIni.ReadString(SectionName, "RightHeader", "[Nothing]")
            ActSectionValues(AppPrintOptions.LeftFooter) = MyIni.ReadString(SectionName, "LeftFooter", "[Nothing]")
            ActSectionValues(AppPrintOptions.CenterFooter) = MyIni.ReadString(SectionName, "CenterFooter", "[Nothing]")
            ActSectionValues(AppPrintOptions.RightFooter) = MyIni.ReadString(SectionName, "RightFooter", "[Nothing]")
            ActSectionValues(AppPrintOptions.SetFullHeader) = MyIni.ReadString(SectionName, "SetFullHeader", "[Nothing]")
            ActSectionValues(AppPrintOptions.SetFullFooter) = MyIni.ReadString(SectionName, "SetFullFooter", "[Nothing]")
            ActSectionValues(AppPrintOptions.SetPageSetupResolution) = MyIni.ReadString(SectionName, "SetPageSetupResolution", "[Nothing]")
            ActSectionValues(AppPrintOptions.SetDrwViewDisplayMode) = MyIni.ReadString(SectionName, "SetDrwViewDisplayMode", "[Nothing]")
            ActSectionValues(AppPrintOptions.MacroFile) = MyIni.ReadString(SectionName, "MacroFile", "[Nothing]")
            ActSectionValues(AppPrintOptions.MacroModule) = MyIni.ReadString(SectionName, "MacroModule", "[Nothing]")
            ActSectionValues(AppPrintOptions.MacroProcedure) = MyIni.ReadString(SectionName, "MacroProcedure", "[Nothing]")
            ActSectionValues(AppPrintOptions.PageNumbersString) = MyIni.ReadString(SectionName, "Pages", "[Nothing]")
            ActSectionValues(AppPrintOptions.SheetNameIncludeString) = MyIni.ReadString(SectionName, "SheetNameIncludeString", "[Nothing]")
            ActSectionValues(AppPrintOptions.SheetNameExcludeString) = MyIni.ReadString(SectionName, "SheetNameExcludeString", "[Nothing]")

            ' Missing keys become Nothing, which the callers treat as "not set"; a key whose value
            ' is literally [Nothing] is treated as missing too, while an empty value stays an
            ' empty string.
            For AppPrintOption = AppPrintOptions.PrinterName To AppPrintOptions.SheetNameExcludeString
                If ActSectionValues(AppPrintOption) = "[Nothing]" Then
                    ActSectionValues(AppPrintOption) = Nothing
                End If
            Next

            ResultPageSizeSection(AppPrintSetup.DwgGlobal) = ActSectionValues

        End If

        GoTo get_out
error_handler:
        Call CentralErrorHandler(True)
get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("")
        Return ResultPageSizeSection
    End Function

    '---------------------------------------------------------------------------------
    ' Procedure:    ReadDrawingPrintDefsFromStandardIni
    ' Function:     Reads print-Definitions for the different sheet sizes
    '---------------------------------------------------------------------------------
    Public Function ReadDrawingPrintDefsFromStandardIni(ByVal IniFileName As String) As Object

        Dim MyIni As New IniReader(IniFileName)

        Dim ResultDrawingSheetFormatSize As Object = Nothing
        Dim ActSectionValues As Object = Nothing
        Dim ActSectionFound As System.Collections.ArrayList = Nothing
        Dim ActSectionNumber As Integer
        Dim SheetItem As AppPrintSetup
        Dim AppPrintOption As AppPrintOptions
        Dim ActSectionText As String = ""
        Dim ActSectionFoundtext As String = ""

        On Error GoTo error_handler
        MyLogger.Start("FullFileName=""" & IniFileName & """" & vbTab & _
                       "SectionName=""" & ActSectionText)

        If Not IsNothing(MyIni) Then
            ' The file's section list decides which sections are read; when it is Nothing the
            ' whole result is Nothing.
            ActSectionFound = MyIni.GetSectionNames

            If Not IsNothing(ActSectionFound) Then

                ReDim ResultDrawingSheetFormatSize(0 To AppPrintSetup.DwgPapersUserDefined)
                For SheetItem = AppPrintSetup.DwgGlobal To AppPrintSetup.DwgPapersUserDefined
                    ' Section names are sw plus the AppPrintSetup member name, for example
                    ' swDwgGlobal or swDwgPaperA4sizeVertical, and are compared with = against the
                    ' listed names.
                    ActSectionText = "sw" & [Enum].GetName(SheetItem.GetType(), SheetItem)

                    For ActSectionNumber = 0 To ActSectionFound.Count - 1
                        If Not IsNothing(ActSectionFound.Item(ActSectionNumber)) Then
                            ActSectionFoundtext = ActSectionFound.Item(ActSectionNumber)

                            Select Case ActSectionText
                                Case = ActSectionFoundtext

                                    ' A fresh array is made for each section, so the slots share
                                    ' no values.
                                    ReDim ActSectionValues(0 To AppPrintOptions.SheetNameExcludeString)

                                    ActSectionValues(AppPrintOptions.PrinterName) = MyIni.ReadString(ActSectionText, "Printer", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.PrintToFileName) = MyIni.ReadString(ActSectionText, "PrintToFile", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PageNumbersArray) = MyIni.ReadString(ActSectionText, "PagesArray", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.numCopies) = MyIni.ReadString(ActSectionText, "Copies", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.collate) = MyIni.ReadString(ActSectionText, "Collate", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PageSetupToUse) = MyIni.ReadString(ActSectionText, "PageSetupToUse", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.PrintOrientation) = MyIni.ReadString(ActSectionText, "Orientation", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PrintScaleToFit) = MyIni.ReadString(ActSectionText, "ScaleToFit", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PrintScale) = MyIni.ReadString(ActSectionText, "Scale", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.PaperSource) = MyIni.ReadString(ActSectionText, "PaperSource", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PaperSize) = MyIni.ReadString(ActSectionText, "PaperSize", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PaperLength) = MyIni.ReadString(ActSectionText, "PaperLength", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.PaperWidth) = MyIni.ReadString(ActSectionText, "PaperWidth", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.LeftHeader) = MyIni.ReadString(ActSectionText, "LeftHeader", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.CenterHeader) = MyIni.ReadString(ActSectionText, "CenterHeader", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.RightHeader) = MyIni.ReadString(ActSectionText, "RightHeader", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.LeftFooter) = MyIni.ReadString(ActSectionText, "LeftFooter", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.CenterFooter) = MyIni.ReadString(ActSectionText, "CenterFooter", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.RightFooter) = MyIni.ReadString(ActSectionText, "RightFooter", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.SetFullHeader) = MyIni.ReadString(ActSectionText, "SetFullHeader", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.SetFullFooter) = MyIni.ReadString(ActSectionText, "SetFullFooter", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.SetPageSetupResolution) = MyIni.ReadString(ActSectionText, "SetPageSetupResolution", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.SetDrwViewDisplayMode) = MyIni.ReadString(ActSectionText, "SetDrwViewDisplayMode", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.MacroFile) = MyIni.ReadString(ActSectionText, "MacroFile", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.MacroModule) = MyIni.ReadString(ActSectionText, "MacroModule", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.MacroProcedure) = MyIni.ReadString(ActSectionText, "MacroProcedure", "[Nothing]")

                                    ActSectionValues(AppPrintOptions.PageNumbersString) = MyIni.ReadString(ActSectionText, "Pages", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.SheetNameIncludeString) = MyIni.ReadString(ActSectionText, "SheetNameIncludeString", "[Nothing]")
                                    ActSectionValues(AppPrintOptions.SheetNameExcludeString) = MyIni.ReadString(ActSectionText, "SheetNameExcludeString", "[Nothing]")

                                    ' As in ReadPrintDefsFromStandardIniSection, the marker is
                                    ' replaced by Nothing so that missing keys read as "not set".
                                    For AppPrintOption = AppPrintOptions.PrinterName To AppPrintOptions.SheetNameExcludeString
                                        If ActSectionValues(AppPrintOption) = "[Nothing]" Then
                                            ActSectionValues(AppPrintOption) = Nothing
                                        End If
                                    Next

                                    'Set the parameters for the PageSetup-Defaults ActSheetFormat
                                    ResultDrawingSheetFormatSize(SheetItem) = ActSectionValues
                                    ' Only the first listed section with this name is read; a
                                    ' section with no matching name leaves its slot Nothing.
                                    Exit For

                            End Select
                        End If
                    Next

                Next

            End If
        End If

        GoTo get_out
error_handler:
        Call CentralErrorHandler(True)
get_out:
        On Error Resume Next 'Not Goto....
        MyLogger.End("")
        Return ResultDrawingSheetFormatSize
    End Function

#End Region

End Class
