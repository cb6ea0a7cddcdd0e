' Encrypts a finished DOL filing, reports print-job outcomes, and draws the filing separator page.
' EncryptDOL reads the filing through ReadfromFile, which also detects an existing encryption
' marker. It then moves the file to a temporary folder, hands it to the encryptor, and writes a
' .RDY sentinel on success. Every outcome goes through RaiseProcessStatusEvent, which uses
' SetJobCompletionStatus to set the shared myIsPrintJobComplete flag and decide on error logging,
' raises EFASTProcessJobOutcome, and can block until myStatusIsUpdated is set again. The two
' separator-page methods render one layout, once onto a bitmap with scaled coordinates and once
' onto a print page.
Imports System.Drawing
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public NotInheritable Class EFASTPrint2006

  'Event raised with the outcome of a print job

  Private Const m_def_DraftFontName As String = "Arial"

  ''' <summary>
  ''' Returns True when the filing at m_ELFCreateLocation + m_FilingName + .DOL ends up encrypted,
  ''' either because it already carried the marker or because the encryptor returned 0. Each failure
  ''' path raises an UnableToEncryptFiling status and returns False. The outer Catch reports
  ''' unexpected exceptions through the same outcome instead of letting them propagate.
  ''' </summary>
  Public Function EncryptDOL(ByVal theJobNumber As Integer) As Boolean
    Dim i As Long
    Dim strDOLHeader As String, strFileContent As String
    Dim blnEncrypt As Boolean

    Dim strDOLExtension As String
    Try
      strDOLExtension = ".DOL"
      ' ReadfromFile fills blnEncrypt and strFileContent only when it returns True; when it
      ' returns False it has already raised its own UnableToReadFileForELFAppend status.
      If ReadfromFile(theJobNumber, m_ELFCreateLocation + m_FilingName + strDOLExtension, blnEncrypt, strFileContent) Then
        If Not blnEncrypt Then
          If (Len(strFileContent)) > 0 Then
            ' Only the first 64 characters are kept as the header; the check below reads a single
            ' character from it.
            strDOLHeader = Microsoft.VisualBasic.Left(strFileContent, 64)
          Else
            ' An empty file has no header to inspect, so it is reported with error 20011, the same
            ' code used when the file cannot be read.
            RaiseMessage(CONST_ERROR_20011)
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
            EncryptDOL = False
            Exit Try
          End If

          ' Mid is 1-based, so this tests the 35th header character case-insensitively. A header
          ' shorter than 35 characters yields an empty string and falls through to the 20012
          ' branch.
          If UCase$(Mid(strDOLHeader, 35, 1)) = "M" Then
            ' Mid drops the last character of m_ELFTempCreateLocation, so the folder test and
            ' MkDir expect that path to end in a separator; Dir returns an empty string when the
            ' folder does not exist.
            If Dir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1), vbDirectory) = "" Then
              MkDir(Mid(m_ELFTempCreateLocation, 1, Len(m_ELFTempCreateLocation) - 1))
            End If
            Try
              ' The file is moved, not copied, so nothing exists at the original path until the
              ' encryptor writes its output back into m_ELFCreateLocation under the same name.
              ' File.Move throws if that name already exists in the temp folder, which lands in
              ' the inner Catch.
              File.Move(m_ELFCreateLocation + m_FilingName + strDOLExtension, m_ELFTempCreateLocation + m_FilingName + strDOLExtension)
              ' The temp location is passed as the source folder and the create location as the
              ' destination; only a return value of 0 counts as success.
              i = EFCryp32.EFAST_EncryptDOL(m_strEncryptionKey, m_ELFTempCreateLocation, m_ELFCreateLocation, m_FilingName & strDOLExtension)

              If i = 0 Then
                ' The unencrypted copy in the temp folder is deleted only after a successful
                ' encryption; on a nonzero result it stays there.
                Kill(m_ELFTempCreateLocation + m_FilingName + strDOLExtension)

                ' The .RDY file is written only after the temp copy is deleted, so it appears only
                ' after a completed encryption; its content is the two characters JF followed by a
                ' line break.
                Dim Sw1 As StreamWriter
                'Insert sentinel file in ELF folder (eg. mmddyyhhmmss.RDY)
                Sw1 = New StreamWriter(m_ELFCreateLocation + m_FilingName + ".RDY")
                Sw1.WriteLine("JF")
                Sw1.Flush()
                Sw1.Close()
                ' Listeners receive the full path of the encrypted DOL and the bare filing name.
                RaiseEvent EncryptionComplete(m_ELFCreateLocation + m_FilingName + strDOLExtension, m_FilingName)
                EncryptDOL = True
              Else
                RaiseMessage(CONST_ERROR_20009)
                RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20009(1), Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
                EncryptDOL = False
                Exit Try
              End If

            Catch ex As Exception

              ' Any exception from the move, the encryptor call, the delete or the sentinel write
              ' ends here as error 20010, so a failure even after encryption reports
              ' UnableToEncryptFiling.
              RaiseMessage(CONST_ERROR_20010)
              RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20010(1), Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
              EncryptDOL = False
              Exit Try
            End Try
          Else
            'Error encountered in encrypting filing output
            RaiseMessage(CONST_ERROR_20012)
            ' A 35th header character other than M leaves the file where it is, unencrypted, and
            ' reports error 20012.
            RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20012(1), Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
            EncryptDOL = False
            Exit Try
          End If
        Else
          'Already encrypted
          RaiseEvent EncryptionComplete(m_ELFCreateLocation + m_FilingName + strDOLExtension, m_FilingName)
          ' For an already encrypted file, no move or encryption happens. Both the
          ' EncryptionComplete event and an EncryptionComplete status are raised, and
          ' SetJobCompletionStatus treats that status as neither complete nor an error.
          RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", Now.ToString, ePrintJobOutcome.EncryptionComplete)
          EncryptDOL = True
          Exit Try
        End If
      Else
        ' Reached when ReadfromFile returns False, so this status follows the
        ' UnableToReadFileForELFAppend status that method already raised.
        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, CONST_ERROR_20011(1), Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
        RaiseMessage(CONST_ERROR_20011)
        EncryptDOL = False
        Exit Try
      End If
    Catch ex As Exception
      ' Err is filled from the caught exception, so Err.Number and Err.Description describe ex.
      RaiseMessage(Err.Number, "EncrptDOL method failed with - Description: " + Err.Description)
      RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, ex.Message & " in EncryptDOL", Now.ToString, ePrintJobOutcome.UnableToEncryptFiling)
      EncryptDOL = False
    End Try

  End Function

  '
  ' This function is used to read any file
  '
  Private Function ReadfromFile(ByVal theJobNumber As Integer, ByVal strFilename As String, ByRef blnEncrypt As Boolean, ByRef strFileContent As String) As Boolean
    ' Reads the whole file as text and returns True, setting blnEncrypt when the marker text is
    ' found. For a missing file it logs, raises UnableToReadFileForELFAppend and returns False,
    ' leaving both ByRef arguments as the caller passed them.
    Dim fs As StreamReader

    Try
      If Not (File.Exists(strFilename)) Then
        LogThis("Unable to read file " & strFilename & " to append ELF. File does not exist.")
        RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "Unable to read file " & strFilename & " to append ELF. File does not exist.", Now.ToString, ePrintJobOutcome.UnableToReadFileForELFAppend)
        ReadfromFile = False
        Exit Try
      End If
      fs = New StreamReader(File.OpenRead(strFilename))
      strFileContent = fs.ReadToEnd()

      ' blnEncrypt is reset here, so an empty file reports not encrypted whatever value the caller
      ' passed in.
      blnEncrypt = False
      If Len(strFileContent) > 0 Then
        ' InStr treats the asterisks as literal characters, not wildcards; the exact text
        ' 0040****CRYPT at any position in the content sets blnEncrypt.
        If InStr(1, strFileContent, "0040****CRYPT") > 0 Then
          blnEncrypt = True
        Else
          blnEncrypt = False
        End If
      End If

      fs.Close()
      ReadfromFile = True
    Catch ex As Exception

      LogThis("Unable to read file " & strFilename & " to append ELF")
      RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "Unable to read file " & strFilename & " to append ELF" & "  " & ex.Message, Now.ToString, ePrintJobOutcome.UnableToReadFileForELFAppend)
      ReadfromFile = False
    End Try


  End Function
  ' Use this method to set job completion status based on what type for event is being logged.
  Private Sub SetJobCompletionStatus(ByVal anOutcome As ePrintJobOutcome, ByRef isAnErrorOutcome As Boolean)
    'Set isAnErrorOutcome to false if we do not want to write a log entry for a certain event.
    Select Case anOutcome
      ' Each outcome sets two values: isAnErrorOutcome, returned to the caller to choose error
      ' logging, and the field myIsPrintJobComplete, which marks whether the job has reached a
      ' final state. Progress outcomes such as PrintingStarted or EncryptionComplete leave the job
      ' incomplete; most error outcomes mark it complete.
      Case ePrintJobOutcome.ELFCreated
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.EncryptionComplete
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.FilingProcessed
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.FilingSaved
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.HorizontalPrinterResolutionTooLow
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InEFASTQueue
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.Invalidformidentificationnumber
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinForm5500
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinForm5500EZ
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleA
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleB
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleC
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleG
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleH
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleI
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleP
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleR
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleSSA
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinScheduleT
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidpagenumberinSystemForms
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InValidParentForFieldsClass
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidPrinterSettings
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.MaxFieldLengthExceeded
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.NumericValueExpectedForField
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.PaperSourceNotFound
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.PrintingSeparaterPage
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.PrintingStarted
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.PrintJobCancelled
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.SpooledNowSaving
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.SpooledToPrinter
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      ' An error that leaves the job incomplete; the two barcode Save failures and
      ' ELFFieldNotOnPage behave the same way.
      Case ePrintJobOutcome.UnableToCompressImage
        isAnErrorOutcome = True
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.UnableToCreateOrAppendELF
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToEncryptFiling
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnabletoLoadFieldsClass
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToOpenELFFile
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToPrintFiling
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToProcessFiling
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToRender1DBarcode
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToRender2DBarcode
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnsubmittedForProcessing
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.VerticalPrinterResolutionTooLow
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.ZeroPageCountInPrintJob
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.UnableToRender1DBarcodeSave
        isAnErrorOutcome = True
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.UnableToRender2DBarcodeSave
        isAnErrorOutcome = True
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.UnableToSaveImage
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidOrMissingCreationTypeForDOL
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.CreatedFolderForDOLFile
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.FailedToCreatedFolderForDOLFile
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.FailedToWriteToELFFile
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.ELFFilingSaved
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.SpooledNowELF
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.FilingSavedNowELF
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.UnableToReadFileForELFAppend
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.PrinterIsNotValid
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidEFXTextLine
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.PrintJobCancelledByUser
        isAnErrorOutcome = False
        myIsPrintJobComplete = True
      ' Classed as neither an error nor a completion, so it is traced at Info and not written
      ' through LogErrorOutcomeEvent.
      Case ePrintJobOutcome.UnknownFieldValidationError
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.ParsingFilingInEFXFile
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.InvalidFormID
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidPYB_PYELength
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.InvalidPYB_PYEYear
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
      Case ePrintJobOutcome.ELFFieldNotOnPage
        isAnErrorOutcome = True
        myIsPrintJobComplete = False
      Case ePrintJobOutcome.AlphanumericFieldTruncated
        isAnErrorOutcome = False
        myIsPrintJobComplete = False
      ' An outcome without its own Case is traced as unknown and then handled as a completed
      ' error, so a new enum member ends the job with a logged error until it gets a Case here.
      Case Else
        If DoTrace(TraceLevel.Error) Then
          Dim t As New System.Diagnostics.StackTrace(True)
          Dim sf As StackFrame = t.GetFrame(0)
          TracePrintCom("DA trace error: unknown ePrintOutCome.", TraceLevel.Error, sf.GetMethod().Name)
        End If
        isAnErrorOutcome = True
        myIsPrintJobComplete = True
    End Select

    ' The trace level follows the error flag: Warning for errors, Info otherwise.
    If isAnErrorOutcome Then
      If DoTrace(TraceLevel.Warning) Then
        Dim t As New System.Diagnostics.StackTrace(True)
        Dim sf As StackFrame = t.GetFrame(0)
        TracePrintCom("Set job completion status (error outcome) to " & myIsPrintJobComplete.ToString, TraceLevel.Warning, sf.GetMethod().Name)
      End If
    Else
      If DoTrace(TraceLevel.Info) Then
        Dim t As New System.Diagnostics.StackTrace(True)
        Dim sf As StackFrame = t.GetFrame(0)
        TracePrintCom("Set job completion status to " & myIsPrintJobComplete.ToString, TraceLevel.Info, sf.GetMethod().Name)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Writes the message through LogThis, substituting Unknown error event for a null or empty
  ''' string so no blank entry is logged.
  ''' </summary>
  Private Sub LogErrorOutcomeEvent(ByVal s As String)
    If s Is Nothing OrElse s.Length = 0 Then
      s = "Unknown error event"
    End If
    LogThis(s)
    If DoTrace(TraceLevel.Warning) Then
      Dim t As New System.Diagnostics.StackTrace(True)
      Dim sf As StackFrame = t.GetFrame(0)
      TracePrintCom("Logging error outcome event to '" & s & "'", TraceLevel.Warning, sf.GetMethod().Name)
    End If
  End Sub

  Friend Sub RaiseProcessStatusEvent(ByVal theJobNumber As String, ByVal thePrintJobName As String, ByVal theComments As String, ByVal dt As String, ByVal anOutcome As ePrintJobOutcome)
    ' Order matters: the flag is cleared before the event is raised, so a handler that sets it
    ' during or after EFASTProcessJobOutcome releases the wait loop below. SetJobCompletionStatus
    ' runs before the event, so myIsPrintJobComplete already reflects this outcome when handlers
    ' run.
    myStatusIsUpdated = False
    Dim theErrorLoggingMessage As String = "Job name: " & thePrintJobName & ", Date Time: " & dt & ", ePrintJobOutcome: " & anOutcome.ToString & ", Comments: " & theComments
    Dim doErrorLogging As Boolean
    SetJobCompletionStatus(anOutcome, doErrorLogging)
    Dim myDefaultTraceLevel As TraceLevel = TraceLevel.Info
    If doErrorLogging Then
      LogErrorOutcomeEvent(theErrorLoggingMessage)
      myDefaultTraceLevel = TraceLevel.Warning
    End If
    ' Integer.Parse throws on a job number that is not an integer string; callers in this file
    ' pass Integer.ToString() values.
    RaiseEvent EFASTProcessJobOutcome(Integer.Parse(theJobNumber), thePrintJobName, theComments, dt, anOutcome, myFolder, myPrinter)
    If DoTrace(myDefaultTraceLevel) Then
      Dim t As New System.Diagnostics.StackTrace(True)
      Dim sf As StackFrame = t.GetFrame(0)
      TracePrintCom(theErrorLoggingMessage, myDefaultTraceLevel, sf.GetMethod().Name)
    End If
    ' Without myWaitForStatusUpdateIndicator the method returns as soon as the event has been
    ' raised and traced.
    If Not myWaitForStatusUpdateIndicator Then Exit Sub
    Dim myWaitCount As Integer = 0
    Dim mySleepTimeInMilliseconds As Integer = 25
    ' Polls every 25 ms. A timeout of 0 or less waits with no limit until the flag is set.
    ' Otherwise the loop exits once total sleep reaches the timeout: a 100 ms timeout exits after
    ' the fourth sleep (4 × 25 = 100), and a 110 ms timeout after the fifth (125).
    While Not myStatusIsUpdated
      myWaitCount = myWaitCount + 1
      Thread.Sleep(mySleepTimeInMilliseconds)
      If Not myWaitForStatusUpdateTimeOutInterval <= 0 Then
        If myWaitCount*mySleepTimeInMilliseconds >= myWaitForStatusUpdateTimeOutInterval Then Exit Sub
      End If
    End While
  End Sub
  ''' <summary>
  ''' Draws the separator layout of PrintSeparator onto aBitmap, with every coordinate multiplied by
  ''' fpointx or fpointy. A null bitmap is only traced, and myPrintSeparatorPageComplete is not set
  ''' in that case.
  ''' </summary>
  Private Sub DrawSeparatorPageOnBitmap(ByRef aBitmap As Bitmap)
    If aBitmap Is Nothing Then
      If DoTrace(TraceLevel.Error) Then
        Dim t As New System.Diagnostics.StackTrace(True)
        Dim sf As StackFrame = t.GetFrame(0)
        TracePrintCom("DA trace error: Bitmap is nothing", TraceLevel.Error, sf.GetMethod().Name)
      End If
      Exit Sub
    End If
    Dim myFont As Font
    Dim DrawingGraphic As Graphics = Graphics.FromImage(aBitmap)
    With DrawingGraphic
      ' With PageUnit set to Document, every coordinate and size below is in 1/300-inch units
      ' rather than pixels.
      .PageUnit = GraphicsUnit.Document
      myFont = New Font(m_def_DraftFontName, 26, FontStyle.Bold)
      ' Whites out the area from 0,0 spanning 2550 by 3300 units before any text is drawn, hiding
      ' earlier bitmap contents there.
      Dim rect1 As New Rectangle(0, 0, 2550, 3300)
      'bitmap's height and width
      .FillRectangle(Brushes.White, rect1)
      Dim s As String = "EFASTBridge"
      ' Scale factors applied to the layout coordinates shared with PrintSeparator: the title x =
      ' 300 × 3.0722892 ≈ 921.7 and y = 50 × 3.3 = 165.
      Dim fpointx As Single = 3.0722892
      Dim fpointy As Single = 3.3
      'coordinates for text to be printed
      Dim x As Single = 300.0 * fpointx
      Dim y As Single = 50.0 * fpointy
      .DrawString("EFASTBridge", myFont, Brushes.Black, x, y)
      myFont.Dispose()
      myFont = New Font(m_def_DraftFontName, 10, FontStyle.Bold)
      ' TM sits right of and slightly above the title: x = 530 × 3.0722892 ≈ 1628.3 and y = 45 ×
      ' 3.3 = 148.5.
      x = 530.0 * fpointx : y = 45.0 * fpointy
      .DrawString("TM", myFont, Brushes.Black, x, y)
      myFont.Dispose()
      myFont = New Font(m_def_DraftFontName, 26, FontStyle.Bold)
      x = 240.0 * fpointx : y = 150.0 * fpointy
      .DrawString("Filing Separator Page", myFont, Brushes.Black, x, y)
      'Draw a rectangle around the text printed on page
      ' on bitmap aBitmap
      .DrawRectangle(Pens.Black, 100.0F * fpointx, 250.0F * fpointy, 650.0F * fpointx, 400.0F * fpointy)
      myFont.Dispose()
      myFont = New Font(m_def_DraftFontName, 20, FontStyle.Bold)
      ' The EIN and PN labels start at layout x 150, and their values at x 250 on the same rows.
      x = 150.0 * fpointx : y = 300.0 * fpointy
      .DrawString("EIN:", myFont, Brushes.Black, x, y)
      x = 250.0 * fpointx
      .DrawString(myEIN, myFont, Brushes.Black, x, y)
      x = 150.0 * fpointx : y = 400.0 * fpointy
      .DrawString("PN:", myFont, Brushes.Black, x, y)
      x = 250.0 * fpointx
      .DrawString(myPlanNumber, myFont, Brushes.Black, x, y)
      Dim aRectangleF As New RectangleF
      ' The plan name uses RectangleF, so DrawString wraps the text within the box width and clips
      ' it at the height; the label box is 100 layout units wide and the value box 350.
      aRectangleF.X = 150.0 * fpointx : aRectangleF.Y = 500.0 * fpointy
      aRectangleF.Width = 100.0 * fpointx : aRectangleF.Height = 200.0 * fpointy
      .DrawString("Plan Name:", myFont, Brushes.Black, aRectangleF)
      aRectangleF.X = 250.0 * fpointx : aRectangleF.Y = 500.0 * fpointy
      aRectangleF.Width = 350.0 * fpointx : aRectangleF.Height = 200.0 * fpointy
      .DrawString(myPlanName, myFont, Brushes.Black, aRectangleF)
      ' Marks the separator as drawn; PrintSeparator sets the same flag.
      myPrintSeparatorPageComplete = True
      If DoTrace(TraceLevel.Verbose) Then
        Dim t As New System.Diagnostics.StackTrace(True)
        Dim sf As StackFrame = t.GetFrame(0)
        TracePrintCom("Printing separator page.", TraceLevel.Verbose, sf.GetMethod().Name)
      End If
      myFont.Dispose()
    End With
    ' Disposing the Graphics releases the drawing surface but not aBitmap, which stays with the
    ' caller.
    DrawingGraphic.Dispose()
  End Sub
  ''' <summary>
  ''' PrintPage handler that draws the separator layout with unscaled coordinates in the page
  ''' Graphics' own units. Positions here must stay in step with the scaled copies in
  ''' DrawSeparatorPageOnBitmap. It leaves e.HasMorePages at its default.
  ''' </summary>
  Private Sub PrintSeparator(ByVal Sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    Dim myFont As Font = New Font(m_def_DraftFontName, 26.0, FontStyle.Bold)
    Dim s As String = "EFASTBridge"
    Dim x As Single
    'X coordinate of text to be printed
    Dim y As Single
    'Y coordinate of text to be printed

    x = 300.0 : y = 50.0
    'coordinates for text to be printed on the page
    e.Graphics.DrawString("EFASTBridge", myFont, Brushes.Black, x, y)
    ' Each font is disposed before the next is created, so only one is alive at a time.
    myFont.Dispose()
    'TM to be placed after EFASTBridge
    myFont = New Font(m_def_DraftFontName, 10.0, FontStyle.Bold)
    x = 530.0 : y = 45.0
    'coordinates for text to be printed on the page
    e.Graphics.DrawString("TM", myFont, Brushes.Black, x, y)
    myFont.Dispose()
    'Filing separator page
    myFont = New Font(m_def_DraftFontName, 26.0, FontStyle.Bold)
    x = 240.0 : y = 150.0
    'coordinates for text to be printed on the page
    e.Graphics.DrawString("Filing Separator Page", myFont, Brushes.Black, x, y)
    'Draw a rectangle around the text printed on page
    e.Graphics.DrawRectangle(Pens.Black, 100, 250, 650, 400)
    myFont.Dispose()

    'Display EIN, PN
    myFont = New Font(m_def_DraftFontName, 20.0, FontStyle.Bold)
    ' The EIN row at y 300 and the PN row at y 400 both fall inside the frame drawn from y 250 to
    ' 650.
    x = 150.0 : y = 300.0
    e.Graphics.DrawString("EIN:", myFont, Brushes.Black, x, y)
    x = 250
    'coordinates for text to be printed on the page
    e.Graphics.DrawString(myEIN, myFont, Brushes.Black, x, y)
    'Plan number
    x = 150.0 : y = 400
    'coordinates for text to be printed on the page
    e.Graphics.DrawString("PN:", myFont, Brushes.Black, x, y)
    x = 250
    'coordinates for text to be printed on the page
    e.Graphics.DrawString(myPlanNumber, myFont, Brushes.Black, x, y)
    'Plan Name
    Dim aRectangle As RectangleF
    ' The plan name label and value each get a box 200 high starting at y 500, so a long plan name
    ' wraps within 350 units of width.
    aRectangle.X = 150.0 : aRectangle.Y = 500
    aRectangle.Width = 100 : aRectangle.Height = 200
    'coordinates for text to be printed on the page
    e.Graphics.DrawString("Plan Name:", myFont, Brushes.Black, aRectangle)
    aRectangle.X = 250 : aRectangle.Y = 500
    aRectangle.Width = 350 : aRectangle.Height = 200
    'coordinates for text to be printed on the page
    e.Graphics.DrawString(myPlanName, myFont, Brushes.Black, aRectangle)
    ' Marks the separator as printed, the same flag DrawSeparatorPageOnBitmap sets.
    myPrintSeparatorPageComplete = True
    If DoTrace(TraceLevel.Verbose) Then
      Dim t As New System.Diagnostics.StackTrace(True)
      Dim sf As StackFrame = t.GetFrame(0)
      TracePrintCom("Printing separator page.", TraceLevel.Verbose, sf.GetMethod().Name)
    End If
    myFont.Dispose()
  End Sub
End Class
