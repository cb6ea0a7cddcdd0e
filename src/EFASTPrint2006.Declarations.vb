' Declares the print engine's shared types and two helpers. PrintSeparatorPage sends a separate
' print job, blocks until the myPrintSeparatorPageComplete flag is set back to True, and only then
' disposes the document. SetDefaultImageLocation points m_strImageLocation at an Images folder
' under the startup path and creates that folder if needed. The remaining declarations cover
' native interop (a memory copy, DEVMODE layout, encryption entry points), event delegates, and
' outcome and error codes. RaiseProcessStatusEvent reports progress with ePrintJobOutcome values,
' and callers see these values as numbers.
Option Strict On
Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class EFASTPrint2006

    ''' <summary>
    ''' Prints one separator page as its own job and does not return until that page is done. The
    ''' caller's job number and ThePrintJobName are used only for status reporting and the spooler
    ''' document name.
    ''' </summary>
    Private Sub PrintSeparatorPage(ByVal theJobNumber As Integer)
        Dim aPrintDocument As New PrintDocument
        AddHandler aPrintDocument.PrintPage, AddressOf PrintSeparator

        RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", System.DateTime.Now.ToString, ePrintJobOutcome.PrintingSeparaterPage)
        ' The flag is cleared before Print so that a True left over from an earlier separator
        ' cannot end the wait below at once.
        myPrintSeparatorPageComplete = False
        aPrintDocument.DocumentName = "Separator Page for " & ThePrintJobName
        Try
            ' If Print throws, the document is disposed and the exception is rethrown, so the wait
            ' loop is skipped and the caller sees the failure.
            aPrintDocument.Print()
        Catch
            aPrintDocument.Dispose()
            Throw
        End Try
        ' This polls every 10 ms on the calling thread and only ends once the flag is True again.
        ' Disposing the document before then could cut the page short.
        While Not myPrintSeparatorPageComplete
            Threading.Thread.Sleep(10)
        End While
        If DoTrace(TraceLevel.Verbose) Then
            ' Frame 0 of a new StackTrace is the current method, so its name labels the trace
            ' entry. The same pattern appears in the other trace blocks.
            Dim myStack As New StackTrace(True)
            Dim sf As StackFrame = myStack.GetFrame(0)
            TracePrintCom("Printing separator page.", TraceLevel.Verbose, sf.GetMethod.Name)
        End If

        aPrintDocument.Dispose()
        aPrintDocument = Nothing
    End Sub


    ''' <summary>
    ''' Returns True when the Images folder already exists or was just created, and False if the
    ''' check or creation throws.
    ''' </summary>
    Private Function SetDefaultImageLocation() As Boolean

        ' The field is assigned before the Try, so it holds the path even when the method returns
        ' False.
        m_strImageLocation = Application.StartupPath & "\Images"
        Try
            If Not Directory.Exists(m_strImageLocation) Then
                Directory.CreateDirectory(m_strImageLocation)
            End If
            If DoTrace(TraceLevel.Verbose) Then
                Dim myStack As New StackTrace(True)
                Dim sf As StackFrame = myStack.GetFrame(0)
                TracePrintCom("Images folder '" & Application.StartupPath & "\Images' exists.", TraceLevel.Verbose, sf.GetMethod.Name)
            End If
            Return True
        Catch ex As Exception
            If DoTrace(TraceLevel.Error) Then
                Dim myStack As New StackTrace(True)
                Dim sf As StackFrame = myStack.GetFrame(0)
                TracePrintCom("Unable to create the images folder '" & Application.StartupPath & "\Images'", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Groups the native kernel memory copy used to write a byte array to a raw address.
    ''' </summary>
    Public Class Win32API
        ''' <summary>
        ''' Copies cbCopy bytes from hpvSource to the address in hpvDest. The destination is passed
        ''' as a 64-bit integer. cbCopy must not exceed the length of the array or the space at the
        ''' destination.
        ''' </summary>
        Declare Auto Sub CopyArrayTo Lib "KERNEL32.DLL" _
            Alias "RtlMoveMemory" (<MarshalAs(UnmanagedType.I8)> ByVal hpvDest As Int64, _
                ByVal hpvSource As Byte(), ByVal cbCopy As Int32)

    End Class

    ''' <summary>
    ''' Pairs a key with a private copy of a bitmap.
    ''' </summary>
    Private NotInheritable Class FormImage
        Private myKey As String
        Private myBitmap As Drawing.Bitmap
        Private myRLEBitmap As Drawing.Bitmap

        ''' <summary>
        ''' An empty or null key logs an error and exits, and a null bitmap exits silently. In both
        ''' cases the instance is left with TheKey and TheBitmap as Nothing, so callers must check
        ''' for that.
        ''' </summary>
        Public Sub New(ByVal aKey As String, ByVal aBitmap As Drawing.Bitmap)
            If aKey Is Nothing OrElse aKey.Length = 0 Then
                If DoTrace(TraceLevel.Error) Then
                    Dim myStack As New StackTrace(True)
                    Dim sf As StackFrame = myStack.GetFrame(0)
                    TracePrintCom("The bitmap aKey is nothing or is zero length.", TraceLevel.Error, sf.GetMethod.Name)
                End If
                Exit Sub
            End If
            If aBitmap Is Nothing Then
                Exit Sub
            End If
            myKey = aKey
            ' Cloning means the caller can dispose its own bitmap without affecting this instance.
            myBitmap = DirectCast(aBitmap.Clone, Drawing.Bitmap)
        End Sub

        Public ReadOnly Property TheBitmap() As Drawing.Bitmap
            Get
                TheBitmap = myBitmap
            End Get
        End Property

        Public ReadOnly Property TheKey() As String
            Get
                TheKey = myKey
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Mirrors the native device mode record in field order for marshaling. Both name fields are
    ''' inline 32-character buffers.
    ''' </summary>
    Private Structure DEVMODE
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32), VBFixedString(32)> Public dmDeviceName As String
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        Public dmSize As Short
        Public dmDriverExtra As Short
        Public dmFields As Int32
        Public dmOrientation As Short
        Public dmPaperSize As Short
        Public dmPaperLength As Short
        Public dmPaperWidth As Short
        Public dmScale As Short
        Public dmCopies As Short
        Public dmDefaultSource As Short
        Public dmPrintQuality As Short
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32), VBFixedString(32)> Public dmFormName As String
        Public dmUnusedPadding As Short
        Public dmBitsPerPel As Int32
        Public dmPelsWidth As Int32
        Public dmPelsHeight As Int32
        Public dmDisplayFlags As Int32
        Public dmDisplayFrequency As Int32
        ''' <summary>
        ''' Pads the marshaled structure with 2048 characters after the public fields, so the buffer
        ''' is larger than those fields alone.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2048), VBFixedString(2048)> Public dmSpacer As String
    End Structure


    ''' <summary>
    ''' Signature for job status events. The outcome argument is one of the ePrintJobOutcome codes,
    ''' and the date and time are passed as text.
    ''' </summary>
    Public Delegate Sub EFASTProcessJobOutcomeEventHandler(ByVal TheJobNumber As Integer, ByVal ThePrintJobName As String, ByVal Comments As String, ByVal TheDateTime As String, ByVal ThePrintJobOutcome As ePrintJobOutcome, ByVal theFolder As String, ByVal thePrinter As String)
    Public Delegate Sub ELFCreatedEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    Public Delegate Sub EncryptionCompleteEventHandler(ByVal FullFilePath As String, ByVal FilingName As String)
    ''' <summary>
    ''' Memory statistics record with eight fields. Each field is a VB Long, which is 64 bits.
    ''' </summary>
    Private Structure MEMORYSTATUS
        Dim dwLength As Long
        Dim dwMemoryLoad As Long
        Dim dwTotalPhys As Long
        Dim dwAvailPhys As Long
        Dim dwTotalPageFile As Long
        Dim dwAvailPageFile As Long
        Dim dwTotalVirtual As Long
        Dim dwAvailVirtual As Long
    End Structure

    ''' <summary>
    ''' Holds numeric major, minor and extra version parts, with the patch level kept as text.
    ''' </summary>
    Private Structure MYVERSION
        Dim lMajorVersion As Long
        Dim lMinorVersion As Long
        Dim lExtraInfo As Long
        Dim sPatchLevel As String
    End Structure
    Public Delegate Sub MessageEventHandler(ByVal MsgNum As Integer, ByVal MsgDesc As String)
    Public Delegate Sub PagePrintedEventHandler(ByVal PageNumber As Integer)

    ''' <summary>
    ''' NoELFOption (100) sits outside the 0 to 2 range of the real choices, so it can be told apart
    ''' from NoELF (0).
    ''' </summary>
    Public Enum eELF
        NoELFOption = 100
        NoELF = 0
        CreateELF = 1
        AppendELF = 2
    End Enum

    ''' <summary>
    ''' Each member has an explicit number because status events carry these values. Renumbering a
    ''' member would change what existing handlers receive.
    ''' </summary>
    Public Enum ePrintJobOutcome
        UnsubmittedForProcessing = 0
        ZeroPageCountInPrintJob = 1
        InvalidPrinterSettings = 2
        HorizontalPrinterResolutionTooLow = 3
        VerticalPrinterResolutionTooLow = 4
        PaperSourceNotFound = 5
        SpooledToPrinter = 6
        UnableToPrintFiling = 7
        PrintingStarted = 8
        InEFASTQueue = 9
        PrintJobCancelled = 10
        PrintingSeparaterPage = 11
        FilingSaved = 12
        ELFCreated = 13
        UnableToProcessFiling = 14
        FilingProcessed = 15
        UnableToOpenELFFile = 16
        UnableToCreateOrAppendELF = 17
        UnableToEncryptFiling = 18
        EncryptionComplete = 19
        SpooledNowSaving = 20
        UnableToRender1DBarcode = 21
        UnableToRender2DBarcode = 22
        UnableToCompressImage = 23
        MaxFieldLengthExceeded = 24
        NumericValueExpectedForField = 25
        UnabletoLoadFieldsClass = 26
        InValidParentForFieldsClass = 27
        InvalidpagenumberinForm5500 = 28
        InvalidpagenumberinForm5500EZ = 29
        InvalidpagenumberinScheduleA = 30
        InvalidpagenumberinScheduleB = 31
        InvalidpagenumberinScheduleC = 32
        InvalidpagenumberinScheduleD = 33
        InvalidpagenumberinScheduleE = 34
        InvalidpagenumberinScheduleG = 35
        InvalidpagenumberinScheduleH = 36
        InvalidpagenumberinScheduleI = 37
        InvalidpagenumberinScheduleP = 38
        InvalidpagenumberinScheduleR = 39
        InvalidpagenumberinScheduleSSA = 40
        InvalidpagenumberinScheduleT = 41
        InvalidpagenumberinSystemForms = 42
        Invalidformidentificationnumber = 43
        UnableToSaveImage = 44
        UnableToRender1DBarcodeSave = 45
        UnableToRender2DBarcodeSave = 46
        InvalidOrMissingCreationTypeForDOL = 47
        CreatedFolderForDOLFile = 48
        FailedToCreatedFolderForDOLFile = 49
        FailedToWriteToELFFile = 50
        ELFFilingSaved = 51
        SpooledNowELF = 52
        FilingSavedNowELF = 53
        UnableToReadFileForELFAppend = 54
        PrinterIsNotValid = 55
        InvalidEFXTextLine = 56
        PrintJobCancelledByUser = 57
        UnknownFieldValidationError = 58
        ParsingFilingInEFXFile = 59
        InvalidFormID = 60
        InvalidPYB_PYELength = 61
        InvalidPYB_PYEYear = 62
        ELFFieldNotOnPage = 63
        AlphanumericFieldTruncated = 64
    End Enum
    Public Enum ePrintJobType
        InValidPrintJobType = -1
        PrintOnly = 0
        PrintWithOptions = 1
        CreateElfJobType = 2
    End Enum

    ''' <summary>
    ''' TALErr_UnknownError and TALErr_InvalidMessage share the value 1, so converting 1 back to a
    ''' name gives only one of them. No member uses 11.
    ''' </summary>
    Public Enum eTalBarErrCode
        TALErr_UnknownError = 1
        TALErr_InvalidMessage = 1
        TALErr_InvalidMsgLen = 2
        TALErr_InvalidCommentLen = 3
        TALErr_InvalidSupplement = 4
        TALErr_InvalidSupplementLen = 5
        TALErr_InvalidBarWidth = 6
        TALErr_InvalidBarWidthReduction = 7
        TALErr_InvalidHeight = 8
        TALErr_InvalidColor = 9
        TALErr_InvalidOrientation = 10
        TALErr_InvalidNarrowToWideRatio = 12
        TALErr_InvalidFontSize = 13
        TALErr_BarCodeTooLarge = 14
        TALErr_InvalidPrinterResolution = 15
        TALErr_MissingFileName = 16
        TALErr_UnableToCreateMetafile = 17
        TALErr_InvalidDeviceContext = 18
        TALErr_InvalidOutputOption = 19
    End Enum

End Class

''' <summary>
''' Return codes and native entry points for encrypting and decrypting DOL files. Each call's
''' Integer result is compared with the giCRYPTO constants.
''' </summary>
Module EFCryp32
    'EFAST Cryptography return codes
    Public Const giCRYPTO_SUCCESS As Integer = 0
    ''' <summary>
    ''' Any nonzero result is a failure. For example, a result of 4 matches
    ''' giCRYPTO_DOL_OPEN_FAILURE.
    ''' </summary>
    Public Const giCRYPTO_UNKNOWN_FAILURE As Integer = 1
    Public Const giCRYPTO_INVALID_KEY As Integer = 2
    Public Const giCRYPTO_INVALID_DOL_FILE As Integer = 3
    Public Const giCRYPTO_DOL_OPEN_FAILURE As Integer = 4
    Public Const giCRYPTO_DOL_CREATE_FAILURE As Integer = 5
    Public Const giCRYPTO_ATTACHMENT_OPEN_FAILURE As Integer = 6
    Public Const giCRYPTO_ATTACHMENT_CREATE_FAILURE As Integer = 7
    Public Const giCRYPTO_INVALID_ATTACHMENT As Integer = 8
    Public Const giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM As Integer = 9
    Public Const giCRYPTO_FAILED_TO_LOAD_BOKLER_DLL As Integer = 10

    ''' <summary>
    ''' The strings use the default ANSI marshaling of a Declare without Auto or Unicode. The key
    ''' comes first, then the plaintext input path, the ciphertext output path, and the batch file
    ''' name.
    ''' </summary>
    Public Declare Function EFAST_EncryptDOL Lib "efcryp32" (ByVal KEY As String, _
                            ByVal PlainTextPath As String, ByVal CipherTextPath As String, _
                            ByVal DOLBatchFile As String) As Integer

    ''' <summary>
    ''' Takes the same parameters as the encrypt call, but the ciphertext path now comes before the
    ''' plaintext path because the ciphertext is the input.
    ''' </summary>
    Public Declare Function EFAST_DecryptDOL Lib "efcryp32" (ByVal KEY As String, _
                            ByVal CipherTextPath As String, _
                            ByVal PlainTextPath As String, _
                            ByVal DOLBatchFile As String) As Integer
End Module
