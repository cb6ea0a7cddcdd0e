' Declares a COM-visible printing class that keeps process-wide state and a just-in-time cache of
' form page bitmaps loaded from a file-based resource set. A request to GetBitmapJIT scans the
' cached FormImage array. On a miss, CreateImageEntryInDictionary builds the shared resource
' manager once, using the folder GetResourcePath picks, then loads the bitmap and appends it.
' GetBitmap only reads the cache and DisposeAllFormImages empties it, so what GetBitmap can return
' depends on the order of loading and disposal. The status-wait flag and timeout are shared by all
' instances and have instance-level twins for COM callers, while the constructor sets up the data
' set and default image location and records system information.
Option Strict On
Option Explicit On

Imports System.Math
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports RLECOMPRESSLib
Imports Microsoft.VisualBasic.Compatibility

<ComClass _
("1A86D542-2006-1100-B2C8-A05B5162A499", _
 "9AC88A5F-2006-1100-9637-166CE8255867", _
 "D514DB08-2006-1100-A1CB-017507E9D525")> _
Partial Public NotInheritable Class EFASTPrint2006
    Implements IDisposable


    ''' <summary>
    ''' With ComClass these events make up the source interface identified by EventsId, which is how
    ''' COM clients sink them alongside ordinary .NET handlers.
    ''' </summary>
    Public Event ELFCreated As ELFCreatedEventHandler
    Public Event EncryptionComplete As EncryptionCompleteEventHandler
    Public Event Message As MessageEventHandler
    Public Event EFASTProcessJobOutcome As EFASTProcessJobOutcomeEventHandler
    Public Event PagePrinted As PagePrintedEventHandler

#Region " ClassAttribute definitions"
    ''' <summary>
    ''' These three values repeat the ComClass attribute strings exactly; registered COM clients
    ''' bind to them, so changing one here or in the attribute breaks that binding.
    ''' </summary>
    Public Const ClassId As String = "1A86D542-2006-1100-B2C8-A05B5162A499"
    Public Const InterfaceId As String = "9AC88A5F-2006-1100-9637-166CE8255867"
    Public Const EventsId As String = "D514DB08-2006-1100-A1CB-017507E9D525"
#End Region

    ''' <summary>
    ''' Both declarations bind the ANSI DeviceCapabilitiesA entry point, so strings are marshalled
    ''' as ANSI; this form receives a list of 16-bit values into a caller-sized Short array, while
    ''' the next form writes text into a caller-sized String buffer.
    ''' </summary>
    Private Declare Function DeviceCapabilitiesBin Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput() As Short, ByVal lpDevMode As Integer) As Integer
    Private Declare Function DeviceCapabilities Lib "winspool.drv" Alias "DeviceCapabilitiesA" (ByVal lpDeviceName As String, ByVal lpPort As String, ByVal iIndex As Integer, ByVal lpOutput As String, ByVal dev As Integer) As Integer
    ''' <summary>
    ''' Public so callers can free a GDI handle they own; a handle must be freed once and not used
    ''' after this returns True.
    ''' </summary>
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Shared fields from here on live for the whole process and are seen by every instance, so one
    ''' instance changing them affects all the others.
    ''' </summary>
    Private Shared myValidationDS As DataSet = New DataSet("FieldValidation")
    Private Shared myWaitForStatusUpdateIndicator As Boolean = False
    Private Shared myWaitForStatusUpdateTimeOutInterval As Integer = 0
    ''' <summary>
    ''' Lists 37 resource keys; CreatedImageDictionaryx loads them in this order, and
    ''' IsImageDictionaryFull uses this count as the cache capacity.
    ''' </summary>
    Private Shared myImageKeys() As String = {"F10P1", "F10P2", "F10P3", "F12P1", "F12P2", "F12P3", "F14P1", "F14P2", "F14P3", _
                               "F18P1", "F18P2", "F18P3", "F18P4", "F20P1", "F20P2", "F22P1", "F24P1", "F24P2", "F24P3", "F24P4", _
                               "F2P1", "F2P2", "F2P3", "F30P1", "F30P2", "F4P1", "F4P2", "F4P3", "F6P1", "F6P2", "F6P3", "F6P4", _
                               "F8P1", "F8P2", "F8P3", "F8P4", "F8P5"}
    Private Shared myDoPrintCopyOnlyWaterMark As Boolean = True

    Private Const myUsePageByPagePaperSource As String = "UsePageByPagePaperSource"
    Private myIsUsePageByPagePaperSource As Boolean = False
    ''' <summary>
    ''' Created on the first cache miss by CreateImageEntryInDictionary and reused for every later
    ''' miss, so the resource folder is chosen only once.
    ''' </summary>
    Private Shared myResourceManager As Resources.ResourceManager
    Private Shared myEFAST_DS As DataSet
    ''' <summary>
    ''' Cache of loaded form images, grown one slot at a time with ReDim Preserve; Nothing means
    ''' empty, and DisposeAllFormImages resets it to Nothing.
    ''' </summary>
    Private Shared myFormImages() As FormImage
    Private Shared myEFASTrm As Resources.ResourceManager
    Private myIsValidFormID As Boolean
    Private myImageCodecInfo As System.Drawing.Imaging.ImageCodecInfo
    Private myEncoder As System.Drawing.Imaging.Encoder
    Private myEncoderParameters As System.Drawing.Imaging.EncoderParameters
    Private myIsLandscapeOrientation As Boolean = False
    Private myPrintToFile As Boolean = False
    Private myImageFileName As String = ""
    Private multiPageTIFBitmap As Bitmap
    ''' <summary>
    ''' Evaluated when each instance is created, giving a Log folder under the application's startup
    ''' folder.
    ''' </summary>
    Private myLoggingPath As String = Application.StartupPath & "\Log"
    Private myIsPrintJobComplete As Boolean = False
    Private myRLECompress As New Compress
    Private myPrintJobType As ePrintJobType = ePrintJobType.InValidPrintJobType
    Private myPD As New System.Drawing.Printing.PrintDocument
    Private myStatusIsUpdated As Boolean = False
    Private myPrintSeparatorPage As Boolean = False
    Private myPrintSeparatorPageComplete As Boolean = False
    Private myEIN As String
    Private myPlanNumber As String
    Private myPlanName As String


    Private myPrintJobIsReleased As Boolean = False
    Private myCompressImage As Boolean
    Private myDisposed As Boolean
    Private EFASTrm As SpoolerResource

    Private _Pages As Pages
    Private _Attachments As Attachments
    Private _Schedules As Schedules
    Private _VendorID As String
    Private PRINT_PAGEINDEX As Short
    Private PRINT_IMAGE As System.Drawing.Image

    Private gblnAppend As Boolean
    Private gblnSaveImages As Boolean

    ''' <summary>
    ''' Reserves 4096 * 1024 = 4,194,304 bytes up front so writes of up to about 4 MB don't make the
    ''' stream reallocate; the stream still starts with length zero.
    ''' </summary>
    Private myMemoryStream As New System.IO.MemoryStream(4096 * 1024) 'set the initial capacity
    Private myImgGraphicPrintFast As Graphics
    Private myPrintJobNumber As Integer
    Private myPrintJobName As String = ""
    Private myPrinter As String = ""
    Private myELFOption As eELF = eELF.NoELFOption
    Private myPrintWithOptionsJobTypeSaveImages As Boolean
    Private myPrintWithOptionsJobTypePrintImages As Boolean
    Private myFolder As String
    Private myDOLEncrypt As Boolean

    Private Const VALID_YEAR As Integer = 2006

    'added for the set the form lock
    Private Const mciFormCount As Integer = 15
    Private Const mcTestingLineBreak As String = ""
    ''' <summary>
    ''' Declared with upper bound mciFormCount, so it holds 16 flags, indexes 0 through 15.
    ''' </summary>
    Private maryFormLock(mciFormCount) As Boolean
    Private PRINTER_TopMargin As Short
    Private PRINTER_LeftMargin As Short

    Private Const HSP_PROCESSED_OK As Integer = 1
    Private Const HSP_ERROR As Integer = -1
    Private Const HSP_NOT_PROCESSED As Integer = 2
    Private Const HSP_PROCESSED_FINISHED As Integer = 3
    Private Const CCHFORMNAME As Integer = 32
    Private Const CCHDEVICENAME As Integer = 32


    ''' <summary>
    ''' Holds 33 entries: space-only strings alternating with codes padded with trailing spaces to
    ''' three characters, plus one empty string before the last code; any comparison against these
    ''' depends on that padding, so it must be kept when editing.
    ''' </summary>
    Private msForms() As String = {"                              ", "                              ", "5  ", _
                                   "                              ", "Z  ", _
                                   "                              ", "A  ", _
                                   "                              ", "B  ", _
                                   "                              ", "C  ", _
                                   "                              ", "D  ", _
                                   "                              ", "E  ", _
                                   "                              ", "F  ", _
                                   "                              ", "H  ", _
                                   "                              ", "I  ", _
                                   "                              ", "R  ", _
                                   "                              ", "G  ", _
                                   "                              ", "P  ", _
                                   "                              ", "T  ", "", "SSA"}


    Private msTransTypes() As String = {"D", "M", "T", "C"}
    ''' <summary>
    ''' Padded to three characters like the form codes; "Z  " appears twice, at indexes 2 and 3, so
    ''' a reverse lookup by value finds index 2 first.
    ''' </summary>
    Private msAtt_Types() As String = {"B  ", "A  ", "Z  ", "Z  "}
    Private msAtt_Formats() As String = {"DOC", "TXT", "XLS", "WPD", "PDF", "HTM", "WKx"}
    ''' <summary>
    ''' Both record type strings are five characters including a trailing space.
    ''' </summary>
    Private msRecordTypes() As String = {"TEST ", "LIVE "}

    Private Const TEXT_ATT As Integer = 7
    Private Const AttachTo_Field As Integer = 3
    Private Const AttachTo_Page As Integer = 2
    Private Const AttachTo_Schedule As Integer = 1
    Private Const AttachTo_Filing As Integer = 0


    Private gstrSpecialField() As String
    Private gstrSpecialFieldValue As String

    Private FormsInMemoryx As New System.Collections.ArrayList

    'VARIABLES REQUIRED TO KEEP TRACK OF THE FILING BEING PROCESSED AND INSERTION OF DEFAULT FIELD VALUES
    Private mintSchedule_Page_Count As Integer        '# of pages in a 5500, 5500 EZ filing

    Private mint5500_Page_Count As Integer
    Private mintCount_5500 As Integer           '# of filings
    Private mintCount_5500EZ As Integer         '# of filings
    Private mintCount_SCHA As Integer           '# of filings
    Private mintCount_SCHB As Integer           '# of filings
    Private mintCount_SCHC As Integer           '# of filings
    Private mintCount_SCHD As Integer           '# of filings
    Private mintCount_SCHE As Integer           '# of filings
    Private mintCount_SCHF As Integer           '# of filings
    Private mintCount_SCHG As Integer           '# of filings
    Private mintCount_SCHH As Integer           '# of filings
    Private mintCount_SCHI As Integer           '# of filings
    Private mintCount_SCHR As Integer           '# of filings
    Private mintCount_SCHP As Integer           '# of filings
    Private mintCount_SCHT As Integer           '# of filings
    Private mintCount_SCHSSA As Integer         '# of filings
    Private mintCount_UAT As Integer            '# of filings
    Private mintCount_UAI As Integer            '# of filings


    'END OF VARIABLES REQUIRED TO KEEP TRACK OF THE FILING BEING PROCESSED
    Private mstrEFIN As String
    Private mstrEIN As String
    Private mintRecordTypeIND As RecordType         'LIVE or TEST record identifier
    Private mintTransType As TransType              'DELETE/MODIFY/TEST/CANCEL
    Private mintRecordCount As Integer              '# of filings (MULTIPLE FILINGS ONLY)
    Private mint5500FilingCount As Integer          '# of filings for the type - 5500/5500EZ
    Private mint5500EZFilingCount As Integer
    Private mstrELFFilingType As String             'Filing tpe
    Private mint5500EZ_Page_Count As Integer
    Private mintFilings_Count As Integer
    '--------------------------------------------------------------------
    '   START: Print Fast Specific Properties
    '--------------------------------------------------------------------
    Private m_PrinterHDC As Long
    Private m_DraftAlignment As DraftAlignmentValues
    Private m_DraftMessage As String
    Private m_EnableLogging As Boolean
    Private m_PrinterName As String 'Stores the name of the printer for printing selection in the People
    Private m_PrinterTray As String
    Private m_OutputFilename As String
    Private m_MsgNum As Integer
    Private m_MsgDesc As String
    Private m_VendorKey As String
    Private m_Year As Integer
    Private m_DoneLoading As Boolean
    Private m_bPreview As Boolean
    Private m_intLastPageViewed As Integer
    Private m_bIgnorePaint As Boolean
    Private m_ELFCreateLocation As String
    Private m_ELFTempCreateLocation As String
    Private m_FilingName As String
    Private m_strSignerID1 As String
    Private m_strSignerID2 As String
    Private m_strPin1 As String
    Private m_strPin2 As String
    Private m_strSDID As String
    Private m_strEncryptionKey As String
    Private m_bCreateDOL As Boolean
    Private m_strImageLocation As String
    Private m_strSysInfo As String
    Private m_strCustomField As String
    Private m_intDraftAlign As EFAST.DraftAlignmentValues
    Private m_blnDraftFontBold As Boolean
    Private m_intDraftFontColor As Integer
    Private m_strDraftFontName As String
    Private m_intDraftFontSize As Short
    Private m_strDraftMessage As String
    '   END: Print Fast Specific Properties
    Private myAppendELF As Boolean = False

#Region " picFlatten() Fields and Enumerations "
    Private m_RowSizeBytes As Integer
    Private m_PixBytes() As Byte
    Private m_BitmapData As System.Drawing.Imaging.BitmapData
#End Region


#Region " Default Constants and Variables "
    Const m_def_DraftAlignment As Boolean = False
    Const m_def_DraftMessage As String = ""
    Const m_def_EnableLogging As Boolean = False
    Const m_def_PrinterName As String = ""
    Const m_def_PrinterTray As String = ""
    Const m_def_OutputFilename As String = ""
    Const m_def_MsgNum As Integer = 0
    Const m_def_MsgDesc As String = ""
    Const m_def_VendorKey As String = ""
    Const m_def_DraftFontBold As Boolean = False
    Const m_def_DraftFontColor As Integer = 0
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Returns a copy of the same length in which every character IsControlCharacterToBeStripped
    ''' flags becomes a space; Nothing and empty input both give "". For example, "A|B" followed by
    ''' a tab becomes "A B " with all four characters kept.
    ''' </summary>
    Private Shared Function ParseTextLineStrippingControlChars(ByVal TextLine As String) As String
        Dim index As Integer
        Dim TheString As String = ""
        Dim CharArray() As Char
        Dim TempChar As Char

        If TextLine Is Nothing Then Return ""
        If TextLine.Length = 0 Then Return ""

        'Get the character array for all the characters.
        CharArray = TextLine.ToCharArray

        ' Inside the block .Length is TextLine.Length, which equals CharArray's length, so each
        ' index is valid.
        With TextLine

            For index = 0 To .Length - 1
                'Get next char
                TempChar = CharArray(index)
                If IsControlCharacterToBeStripped(TempChar) Then
                    TheString = TheString & " " 'put a space in it's place
                Else
                    TheString = TheString & CStr(TempChar)
                End If

            Next

        End With

        Return TheString

    End Function

    ''' <summary>
    ''' Flags any character whose Asc code is below 32, such as tab, carriage return or line feed,
    ''' plus the vertical bar; the space (32) and all other printable characters are kept.
    ''' </summary>
    Private Shared Function IsControlCharacterToBeStripped(ByVal c As Char) As Boolean
        Dim intCharAsciiVal As Integer = Asc(c)
        Select Case intCharAsciiVal
            Case Is < 32 ' below hex 20 is a control char
                Return True
            ' The vertical bar is treated like a control character, so a "|" never survives into
            ' the cleaned line.
            Case Asc("|"c)
                Return True
            Case Else
                Return False
        End Select

    End Function


#End Region

#Region " Methods for setting report text attributes of the report line "

    ''' <summary>
    ''' Returns the same shared FieldValidation data set to every caller, so changes made through it
    ''' are seen by all instances.
    ''' </summary>
    Public Shared ReadOnly Property TheValidationDS() As System.Data.DataSet
        Get
            Return myValidationDS
        End Get
    End Property

    ''' <summary>
    ''' Clamps negatives to zero: setting -5 stores 0, while setting 30 stores 30. The field is
    ''' shared, so the value applies to every instance.
    ''' </summary>
    Public Shared Property TheWaitForStatusUpdateTimeOutInterval() As Integer

        Get
            Return myWaitForStatusUpdateTimeOutInterval
        End Get

        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set

    End Property

    ''' <summary>
    ''' Instance twin of the shared property, with the same clamping and backing field; ComClass
    ''' exposes only instance members to COM, so COM callers reach the shared value through this
    ''' one.
    ''' </summary>
    Public Property TheWaitForStatusUpdateTimeOutInterval_() As Integer

        Get
            Return myWaitForStatusUpdateTimeOutInterval
        End Get

        Set(ByVal Value As Integer)
            If Value < 0 Then
                myWaitForStatusUpdateTimeOutInterval = 0
            Else
                myWaitForStatusUpdateTimeOutInterval = Value
            End If
        End Set

    End Property

    ''' <summary>
    ''' Plain shared flag; unlike the instance twin below, setting it writes no trace.
    ''' </summary>
    Public Shared Property TheWaitForStatusUpdateIndicator() As Boolean

        Get
            Return myWaitForStatusUpdateIndicator
        End Get

        Set(ByVal Value As Boolean)

            myWaitForStatusUpdateIndicator = Value

        End Set

    End Property

    ''' <summary>
    ''' Writes the same shared field as TheWaitForStatusUpdateIndicator, but setting it here also
    ''' records the new value when verbose tracing is on.
    ''' </summary>
    Public Property TheWaitForStatusUpdateIndicator_() As Boolean

        Get
            Return myWaitForStatusUpdateIndicator
        End Get

        Set(ByVal Value As Boolean)

            myWaitForStatusUpdateIndicator = Value

            ' Frame 0 of the new stack trace is this setter, so the trace line carries the
            ' setter's own method name.
            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True) '(True) true=need file info
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("The TheWaitForStatusUpdateIndicator_ is " & CStr(myWaitForStatusUpdateIndicator), _
                             TraceLevel.Verbose, sf.GetMethod.Name)
            End If


        End Set

    End Property

    ''' <summary>
    ''' Returns the cached bitmap for a key and loads it on first request. A Nothing key is traced
    ''' and gives Nothing, while an empty cache or a miss goes to CreateImageEntryInDictionary. A
    ''' hit returns the cached Bitmap itself, shared with every other caller, so callers must not
    ''' dispose it.
    ''' </summary>
    Private Shared Function GetBitmapJIT(ByVal aBitmapKey As String) As Bitmap

        Dim aFormImage As FormImage
        If aBitmapKey Is Nothing Then
            If DoTrace(TraceLevel.Error) Then
                Dim aStackTrace As StackTrace = New StackTrace(True)
                Dim aStackFrame As StackFrame = aStackTrace.GetFrame(0)
                TracePrintCom("The bitmap key is nothing.", TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Return Nothing
        End If

        ' With no cache yet there is nothing to scan, so the image is loaded directly.
        If myFormImages Is Nothing Then
            Return CreateImageEntryInDictionary(aBitmapKey)
        End If

        For Each aFormImage In myFormImages
            If aFormImage.TheKey = aBitmapKey Then
                Return aFormImage.TheBitmap
            End If
        Next

        Return CreateImageEntryInDictionary(aBitmapKey)

    End Function
    ''' <summary>
    ''' Lookup-only counterpart of GetBitmapJIT that never loads. It returns Nothing, with an error
    ''' trace, when the key is Nothing, when nothing is cached yet, or when the key hasn't been
    ''' loaded. It is only useful after GetBitmapJIT or CreatedImageDictionaryx has filled the
    ''' cache, and not after DisposeAllFormImages until images are loaded again.
    ''' </summary>
    Private Shared Function GetBitmap(ByVal aBitmapKey As String) As Bitmap

        Dim aFormImage As FormImage
        ' Or evaluates both tests; neither has side effects, and both cases log the same message.
        If aBitmapKey Is Nothing Or myFormImages Is Nothing Then
            If DoTrace(TraceLevel.Error) Then
                Dim aStackTrace As StackTrace = New StackTrace(True)
                Dim aStackFrame As StackFrame = aStackTrace.GetFrame(0)
                TracePrintCom("The bitmap key is nothing.", _
                TraceLevel.Error, aStackFrame.GetMethod.Name)
            End If
            Return Nothing
        End If
        For Each aFormImage In myFormImages
            If aFormImage.TheKey = aBitmapKey Then
                Return aFormImage.TheBitmap
            End If
        Next

        If DoTrace(TraceLevel.Error) Then
            Dim aStackTrace As StackTrace = New StackTrace(True)
            Dim aStackFrame As StackFrame = aStackTrace.GetFrame(0)
            TracePrintCom("The bitmap key was not found.", _
            TraceLevel.Error, aStackFrame.GetMethod.Name)
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Instance wrapper so COM callers can clear the shared cache; it empties the cache for every
    ''' instance, not just this one.
    ''' </summary>
    Public Function DisposeAllFormImages_() As Boolean

        Return DisposeAllFormImages()

    End Function
    ''' <summary>
    ''' Disposes every cached bitmap and returns False when nothing is cached. The cache is emptied
    ''' with them, so a later lookup loads the image again.
    ''' </summary>
    Public Shared Function DisposeAllFormImages() As Boolean

        Dim aFormImage As FormImage

        If myFormImages Is Nothing OrElse myFormImages.GetLength(0) = 0 Then
            Return False
        End If

        ' Each cached bitmap is disposed before the array is dropped, and any reference handed out
        ' earlier now points at a disposed object, so callers must not keep bitmaps across this
        ' call.
        For Each aFormImage In myFormImages
            If aFormImage.TheBitmap IsNot Nothing Then
                aFormImage.TheBitmap.Dispose()
                aFormImage = Nothing
            End If
        Next
        myFormImages = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Eagerly loads every key in myImageKeys, in order, through a local resource manager that
    ''' reads TheImageResourcePath directly, without GetResourcePath's fallbacks, and then releases
    ''' that manager's resources. Writing starts at index 0, so existing entries are overwritten in
    ''' place rather than appended. Any exception returns False, and entries stored before the
    ''' failure stay in the cache.
    ''' </summary>
    Private Shared Function CreatedImageDictionaryx() As Boolean
        '-------------------------------------------------------
        'this routine populates an array of all the form images
        '-------------------------------------------------------
        Dim anImageKey As String
        Dim i As Integer
        ' This local shadows the shared myResourceManager, so the manager used for just-in-time
        ' loading is left untouched.
        Dim myResourceManager As Resources.ResourceManager
        Dim aBitmap As Bitmap
        Dim aFormImage As FormImage


        Try

            'create the resource manager
            myResourceManager = Resources.ResourceManager.CreateFileBasedResourceManager _
                                        ("EFAST_RES", PrintSpooler.TheImageResourcePath, Nothing)

            'loop through the keys
            For Each anImageKey In myImageKeys
                aBitmap = CType(myResourceManager.GetObject(anImageKey), Bitmap)
                aFormImage = New FormImage(anImageKey, aBitmap)
                'reallocate the form image array
                ReDim Preserve myFormImages(0 To i)
                myFormImages(i) = aFormImage
                i = i + 1
            Next

            myResourceManager.ReleaseAllResources()

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Picks the folder holding name &amp; ".resources". It tries TheImageResourcePath with a
    ''' trailing backslash first, then GetAssemblyPath(), then the application base directory. If
    ''' none holds the file, the backslash-terminated first folder is returned anyway. For example,
    ''' with TheImageResourcePath "C:\Res" and the file only in the base directory, the base
    ''' directory is returned. The later candidates are joined to the name with no separator added.
    ''' On an exception TheImageResourcePath comes back exactly as set, without the added backslash.
    ''' </summary>
    Private Shared Function GetResourcePath(ByVal inFileName As String) As String
        '-----------------------------------------------------------------------
        'this routine determines the proper resource path/assembly path
        '-----------------------------------------------------------------------
        Dim AssembyPath As String
        Dim myResourcePath As String

        Try

            'set this to the resource location
            myResourcePath = PrintSpooler.TheImageResourcePath
            If Right(myResourcePath, 1) <> "\" Then
                myResourcePath = myResourcePath & "\"
            End If

            'if the resx file is not there, check the assembly path
            If File.Exists(myResourcePath & inFileName & ".resources") = False Then
                AssembyPath = GetAssemblyPath()
                If File.Exists(AssembyPath & inFileName & ".resources") Then
                    myResourcePath = AssembyPath
                ElseIf File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & inFileName & ".resources") Then
                    myResourcePath = System.AppDomain.CurrentDomain.BaseDirectory
                End If
            End If

        Catch ex As Exception
            myResourcePath = PrintSpooler.TheImageResourcePath
        End Try

        Return myResourcePath

    End Function

    ''' <summary>
    ''' Reports full once the cache has at least as many entries as myImageKeys has keys (37), and
    ''' an empty cache is never full. It counts entries rather than distinct listed keys, so any 37
    ''' loaded keys count as full.
    ''' </summary>
    Private Shared Function IsImageDictionaryFull() As Boolean
        '------------------------------------------------------------------------
        'this routine determines if the image array is at its capacity
        '------------------------------------------------------------------------
        If myFormImages Is Nothing Then
            Return False
        End If

        Return (myImageKeys.GetLength(0) <= myFormImages.GetLength(0))

    End Function


    ''' <summary>
    ''' Appends one entry for the key at the end of the cache and returns its bitmap. It doesn't
    ''' check whether the key already exists, which is why GetBitmapJIT searches first. The shared
    ''' resource manager is created on the first call from GetResourcePath("EFAST_RES"). An
    ''' exception while loading, such as a missing resource file or an object that isn't a Bitmap,
    ''' returns Nothing before the cache is resized, so the next request tries again.
    ''' </summary>
    Private Shared Function CreateImageEntryInDictionary(ByVal aBitmapKey As String) As Bitmap
        '------------------------------------------------------------------------
        'this routine adds an entry (just in time)
        'to the dictionary of bitmaps
        '------------------------------------------------------------------------
        Dim i As Integer
        Dim aBitmap As Bitmap
        Dim aFormImage As FormImage

        If myFormImages Is Nothing Then
            i = 0
        Else
            i = myFormImages.GetLength(0)
        End If

        ' The index for the new entry is the current cache length, so with 3 cached images the new
        ' one goes to index 3 and the array grows to 4.
        Try

            'this is the first time in
            If myResourceManager Is Nothing Then
                'make sure that we store the images in the correct
                'resource path
                myResourceManager = _
                Resources.ResourceManager.CreateFileBasedResourceManager _
                    ("EFAST_RES", GetResourcePath("EFAST_RES"), Nothing)
            End If

            'capture the image
            aBitmap = CType(myResourceManager.GetObject(aBitmapKey), Bitmap)
            'create the image objects
            aFormImage = New FormImage(aBitmapKey, aBitmap)
            'extend the image array
            ReDim Preserve myFormImages(0 To i)
            'set the appropriate member
            myFormImages(i) = aFormImage

            ' When the cache reaches capacity, the manager's open resource sets are released; a
            ' later GetObject call on the same manager reopens them if another key is requested.
            If IsImageDictionaryFull() Then
                myResourceManager.ReleaseAllResources()
            End If

            Return myFormImages(i).TheBitmap

        Catch ex As Exception

            Return Nothing

        End Try


    End Function

#End Region

#Region " Methods - Public "

    ''' <summary>
    ''' Runs SetTheDataSet and then SetDefaultImageLocation. A False result from either is only
    ''' traced, so construction still succeeds with that step incomplete. An exception from any
    ''' step, including SysInfo, is traced and rethrown, so the object is not created.
    ''' </summary>
    Public Sub New()
        Try
            If SetTheDataSet(Me) = False Then
                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True) '(True) true=need file info
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to creat main print com object. Unable to set the data set.", _
                    TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If

            If Me.SetDefaultImageLocation() = False Then
                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to creat main print com object. Unable to set the default image location.", _
                    TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If

            ' System information is read once here, so later changes to the machine are not
            ' reflected in the stored text.
            m_strSysInfo = SysInfo()

        Catch ex As Exception
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to creat main print com object: " & ex.Message, _
                TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw ex
        End Try
    End Sub

    Public Property OutputFilename() As String
        Get
            '--------------------------------------------------
            'Returns the file path and name of the tiff file
            '--------------------------------------------------

            OutputFilename = m_OutputFilename

        End Get
        Set(ByVal Value As String)
            '--------------------------------------------------
            'The path and name of the tiff file
            '--------------------------------------------------
            m_OutputFilename = Value
        End Set

    End Property


    ''' <summary>
    ''' Read-only for callers; only code inside the class can set the completion flag.
    ''' </summary>
    Public ReadOnly Property TheIsPrintJobComplete() As Boolean
        Get
            Return myIsPrintJobComplete
        End Get

    End Property
    Public Property TheDOLEncrypt() As Boolean

        Get
            TheDOLEncrypt = myDOLEncrypt
        End Get

        Set(ByVal Value As Boolean)
            myDOLEncrypt = Value
        End Set

    End Property
    Public Property TheAppendELF() As Boolean

        Get
            '--------------------------------------------------------------------------------------------------------------
            'TheAppendELF property decides wheteher Elf to be appeneded or create a new elf file
            '--------------------------------------------------------------------------------------------------------------
            TheAppendELF = myAppendELF
        End Get

        Set(ByVal Value As Boolean)
            myAppendELF = Value
        End Set

    End Property

    ''' <summary>
    ''' Both getter and setter write a verbose trace line, so every read of the folder logs when
    ''' verbose tracing is on.
    ''' </summary>
    Public Property TheFolder() As String

        Get
            TheFolder = myFolder

            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom( _
                             "The TheFolder property is " & myFolder, _
                             TraceLevel.Verbose, sf.GetMethod.Name)
            End If

        End Get

        Set(ByVal Value As String)
            myFolder = Value

            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom( _
                             "The TheFolder property is " & myFolder, _
                             TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End Set

    End Property

    Public Property ThePrintWithOptionsJobTypeSaveImages() As Boolean

        Get
            '--------------------------------------------------------------------------------------------------------------
            'PrintWithOptionsJobTypeSaveImages property to represent the save images job type for the print with options 
            '--------------------------------------------------------------------------------------------------------------
            ThePrintWithOptionsJobTypeSaveImages = myPrintWithOptionsJobTypeSaveImages
        End Get

        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypeSaveImages = Value
        End Set

    End Property

    Public Property ThePrintWithOptionsJobTypePrintImages() As Boolean

        Get
            '--------------------------------------------------------------------------------------------------------------
            'PrintWithOptionsJobTypePrintImages property to represent the print images job type for the print with options 
            '--------------------------------------------------------------------------------------------------------------
            ThePrintWithOptionsJobTypePrintImages = myPrintWithOptionsJobTypePrintImages
        End Get

        Set(ByVal Value As Boolean)
            myPrintWithOptionsJobTypePrintImages = Value
        End Set

    End Property


    Public Property TheELFOption() As EFASTPrint2006.eELF

        Get
            '---------------------------------------------------------------------------
            'TheELFOption property to represent the elf option (No elf/Create ELF/Append ELF)
            '---------------------------------------------------------------------------
            TheELFOption = myELFOption
        End Get

        Set(ByVal Value As EFASTPrint2006.eELF)
            '---------------------------------------------------------------------
            'TheELFOption property to represent the ELF Option (No elf/Create ELF/Append ELF)
            '---------------------------------------------------------------------
            myELFOption = Value
        End Set

    End Property

    ''' <summary>
    ''' Holds InValidPrintJobType until a caller sets a job type, so code checking this value can
    ''' tell that no type has been chosen.
    ''' </summary>
    Public Property ThePrintJobType() As EFASTPrint2006.ePrintJobType
        Get
            ThePrintJobType = myPrintJobType
        End Get
        Set(ByVal Value As EFASTPrint2006.ePrintJobType)
            myPrintJobType = Value
        End Set
    End Property

#End Region

End Class
