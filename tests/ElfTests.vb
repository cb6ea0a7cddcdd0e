Imports System.IO
Imports EFAST
Imports Xunit

''' <summary>
''' Has CreateELF write a FIL or DOL file into a sample filing's folder, then parses the file back
''' to check its record kinds, its contents and the refusal codes. Records splits the text into
''' records and Kinds joins their kind names, which most assertions compare against. For the append
''' tests, the first filing must have written its DOL before the second filing is pointed at the
''' same folder.
''' </summary>
Public Class ElfTests
    ''' <summary>
    ''' Each record begins with a four-digit length that counts itself, so "0060..." yields a
    ''' 60-character record and the scan moves 60 characters on. A prefix that is not a number makes
    ''' CInt throw.
    ''' </summary>
    Private Shared Function Records(ByVal data As String) As List(Of String)
        Dim result As New List(Of String)
        Dim at As Integer = 0
        While at < data.Length
            Dim length As Integer = CInt(data.Substring(at, 4))
            result.Add(data.Substring(at, length))
            at += length
        End While
        Return result
    End Function

    Private Shared Function Kinds(ByVal records As List(Of String)) As String
        ' Characters 4 to 12 hold the kind, padded with asterisks, a bracket or spaces: "****[FIL
        ' " trims to "FIL" and "****TRANS" to "TRANS".
        Return String.Join(",", records.ConvertAll(Function(r) r.Substring(4, 9).Trim("*"c, "["c, " "c)))
    End Function

    ''' <summary>
    ''' Adds a text attachment on page index 3 and a PDF attachment for the whole filing. The PDF
    ''' file is written first so that it exists, and its content later turns up in ACME.002.
    ''' </summary>
    Private Shared Sub Attach(ByVal f As Filing)
        f.Job.Attachments.Add(New Attachment With {.Attachment_Format = Att_Format.TEXT_ATTACHMENT, .AttachTo = Att_To.Page, .PageIndex = 3, .AttText = New String("T"c, 100)})
        Dim pdf As String = f.Folder & "opinion.pdf"
        File.WriteAllText(pdf, "%PDF-1.4")
        f.Job.Attachments.Add(New Attachment With {.Attachment_Format = Att_Format.PDF, .Attachment_Type = Att_Types.AccountantsOpinion, .AttachTo = Att_To.Filing, .FileName = pdf})
    End Sub

    <Fact>
    Public Sub CreatesTheFilFileWithItsRecordsAndAttachments()
        Dim f As Filing = Filing.Sample()
        Attach(f)
        Dim created As String = Nothing
        AddHandler f.Job.ELFCreated, Sub(path, name) created = path
        ' CreateELF returns 0 on success; otherwise it returns the message number it raised, such
        ' as 20008.
        Assert.Equal(0, f.Job.CreateELF(1, False))
        Dim fil As List(Of String) = Records(File.ReadAllText(f.Folder & "ACME.FIL"))
        ' The text attachment becomes the UAT record holding its T characters. The PDF becomes the
        ' UAI record that names the ACME.002 file.
        Assert.Equal("HDR,FIL,FIL,FIL,SCH,SCH,UAT,UAI,SUM", Kinds(fil))
        Assert.StartsWith("0060****[FIL       55    PG003 ][0140]1234567", fil(3))
        Assert.StartsWith("****[SCH  001A  0001 PG001 ][0200]0", fil(4).Substring(4))
        Assert.Contains("[2295]120", fil(5))
        Assert.Contains("001A  0001PG001FD0000 ][100]TTTT", fil(6))
        Assert.Contains("ACME.002", fil(7))
        Assert.Equal(100, fil(7).Length)
        Assert.Equal("%PDF-1.4", File.ReadAllText(f.Folder & "ACME.002"))
        Assert.Equal(112, fil(8).Length)
        ' The ELFCreated path ends in .DOL, even though only a FIL file is checked in this test.
        Assert.Equal(f.Folder & "ACME.DOL", created)
        Assert.Contains(EFASTPrint2006.ePrintJobOutcome.ELFFilingSaved, f.Outcomes)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AMissingAttachmentFileFailsTheFilingWith20008(ByVal modem As Boolean)
        Dim f As Filing = Filing.Sample()
        ' The same failure is expected whether a FIL file or an encrypted modem DOL is being
        ' written.
        If modem Then
            f.Job.TransmissionType = TransType.Modem
            f.Job.EncryptionKey = "SECRET"
            f.Job.CreateDOL = True
        End If
        f.Job.Attachments.Add(New Attachment With {.Attachment_Format = Att_Format.PDF, .AttachTo = Att_To.Filing, .FileName = f.Folder & "missing.pdf"})
        Assert.Equal(20008, f.Job.CreateELF(1, False))
        Assert.Contains(20008, f.Messages)
        Assert.Contains(EFASTPrint2006.ePrintJobOutcome.UnableToCreateOrAppendELF, f.Outcomes)
        Assert.DoesNotContain(EFASTPrint2006.ePrintJobOutcome.ELFFilingSaved, f.Outcomes)
    End Sub

    <Fact>
    Public Sub CreatesTheDolAndAppendsKeepingOneTransmissionAndARecapOfBoth()
        Dim first As Filing = Filing.Sample()
        first.Job.CreateDOL = True
        Assert.Equal(0, first.Job.CreateELF(1, False))
        Dim created As List(Of String) = Records(File.ReadAllText(first.Folder & "ACME.DOL"))
        ' The sample gives three FIL records (one per Form 5500 page) and two SCH records, which
        ' sit between HDR and SUM.
        Assert.Equal("TRANS,HDR,FIL,FIL,FIL,SCH,SCH,SUM,RECAP", Kinds(created))
        Assert.Equal("0064****TRANSTEST 654321123456789 DOCX 2006", created(0).TrimEnd(" "c, "#"c))
        ' After one filing the recap counts 1 filing and 7 records: HDR, three FIL, two SCH and
        ' SUM, the records between TRANS and RECAP.
        Assert.Equal("0064****RECAPTEST 654321123456789" & "000001" & "000000" & "0000" & "000000000007  #", created(8))
        Dim second As Filing = Filing.Sample()
        second.Job.ELFCreateLocation = first.Folder
        ' With the folder pointed at the first filing's DOL, this call adds to that file instead
        ' of starting a new one.
        Assert.Equal(0, second.Job.CreateELF(2, True))
        Dim dol As List(Of String) = Records(File.ReadAllText(first.Folder & "ACME.DOL"))
        ' One TRANS stays first and one RECAP stays last. The second filing's block from HDR to
        ' SUM goes before the recap, so the recap shows 2 filings and 7 + 7 = 14 records.
        Assert.Equal("TRANS,HDR,FIL,FIL,FIL,SCH,SCH,SUM,HDR,FIL,FIL,FIL,SCH,SCH,SUM,RECAP", Kinds(dol))
        Assert.Equal("0064****RECAPTEST 654321123456789" & "000002" & "000000" & "0000" & "000000000014  #", dol(15))
    End Sub

    <Theory>
    <InlineData("EFIN", 20002)>
    <InlineData("EIN", 20003)>
    <InlineData("TransmissionType", 20004)>
    <InlineData("RecordTypeIndicator", 20005)>
    Public Sub AppendingRefusesAnotherFiler(ByVal differs As String, ByVal message As Integer)
        Dim first As Filing = Filing.Sample()
        first.Job.CreateDOL = True
        first.Job.CreateELF(1, False)
        Dim second As Filing = Filing.Sample()
        second.Job.ELFCreateLocation = first.Folder
        ' Each case changes one value from Filing's defaults, so it differs from the existing DOL.
        ' Appending must then refuse with that case's message number.
        Select Case differs
            Case "EFIN" : second.Job.EFIN = "111111"
            Case "EIN" : second.Job.EIN = "987654321"
            Case "TransmissionType" : second.Job.TransmissionType = TransType.CDROM
            Case "RecordTypeIndicator" : second.Job.RecordTypeIndicator = RecordType.Live
        End Select
        Assert.Equal(message, second.Job.CreateELF(2, True))
        Assert.Contains(message, second.Messages)
        Assert.Contains(EFASTPrint2006.ePrintJobOutcome.UnableToCreateOrAppendELF, second.Outcomes)
    End Sub
End Class
