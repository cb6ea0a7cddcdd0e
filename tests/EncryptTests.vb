Imports System.IO
Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

''' <summary>
''' Turns modem sample filings into DOL files and checks encryption through EncryptDOL directly and
''' through the TheDOLEncrypt and CreateDOL settings. Modem supplies a modem filing with a key.
''' AssertEncrypted checks the shared end state: the DOL replaced by a CRYPT-headed file, a ready
''' file holding JF, and no temporary copy left behind.
''' </summary>
Public Class EncryptTests
    Private Shared Function Modem(Optional ByVal key As String = "SECRET") As Filing
        Dim f As Filing = Filing.Sample()
        f.Job.TransmissionType = TransType.Modem
        f.Job.EncryptionKey = key
        Return f
    End Function

    Private Shared Sub AssertEncrypted(ByVal f As Filing)
        Dim cipher As String = File.ReadAllText(f.Folder & "ACME.DOL")
        Assert.StartsWith("0040****CRYPT", cipher)
        Assert.DoesNotContain("****TRANS", cipher)
        Assert.Equal("JF", File.ReadAllText(f.Folder & "ACME.RDY").Trim)
        ' Encryption may work on a copy in a Temp subfolder, but that copy must be gone
        ' afterwards.
        Assert.False(File.Exists(f.Folder & "Temp/ACME.DOL"))
    End Sub

    <Fact>
    Public Sub EncryptsAModemDol()
        Dim f As Filing = Modem()
        Assert.Equal(0, f.Job.CreateELF(1, True))
        Dim plain As String = File.ReadAllText(f.Folder & "ACME.DOL")
        Assert.StartsWith("0064****TRANSTEST 654321123456789 M", plain)
        Dim completed As String = Nothing
        AddHandler f.Job.EncryptionComplete, Sub(path, name) completed = path
        Assert.True(f.Job.EncryptDOL(1))
        AssertEncrypted(f)
        ' The encrypted file is exactly 40 bytes longer than the plain text read before, the size
        ' of its CRYPT record.
        Assert.Equal(40 + plain.Length, File.ReadAllBytes(f.Folder & "ACME.DOL").Length)
        Assert.Equal(f.Folder & "ACME.DOL", completed)
    End Sub

    <Fact>
    Public Sub TheDolEncryptFollowsCreateElf()
        Dim f As Filing = Modem()
        f.Job.TheDOLEncrypt = True
        ' Here CreateELF leads straight into encryption, without a separate EncryptDOL call.
        Assert.Equal(0, f.Job.CreateELF(1, True))
        Assert.StartsWith("0040****CRYPT", File.ReadAllText(f.Folder & "ACME.DOL"))
        Assert.Contains(Outcome.EncryptionComplete, f.Outcomes)
    End Sub

    <Fact>
    Public Sub CreatingAModemDolEncryptsIt()
        Dim f As Filing = Modem()
        f.Job.CreateDOL = True
        Assert.Equal(0, f.Job.CreateELF(1, False))
        AssertEncrypted(f)
    End Sub

    <Fact>
    Public Sub AnEncryptedDolIsNotEncryptedAgainNorAppendedTo()
        Dim f As Filing = Modem()
        Dim completions As Integer = 0
        AddHandler f.Job.EncryptionComplete, Sub() completions += 1
        f.Job.CreateELF(1, True)
        f.Job.EncryptDOL(1)
        Dim cipher() As Byte = File.ReadAllBytes(f.Folder & "ACME.DOL")
        ' Calling it on a file that is already encrypted still returns True and raises
        ' EncryptionComplete, but leaves the bytes as they were. That is why completions reaches
        ' 2.
        Assert.True(f.Job.EncryptDOL(2))
        Assert.Equal(cipher, File.ReadAllBytes(f.Folder & "ACME.DOL"))
        Assert.Equal(2, completions)
        Assert.Contains(Outcome.EncryptionComplete, f.Outcomes)
        ' A DOL that has been encrypted can no longer be appended to; CreateELF returns 20001.
        Assert.Equal(20001, f.Job.CreateELF(3, True))
        Assert.Contains(20001, f.Messages)
    End Sub

    <Theory>
    <InlineData(TransType.CDROM, "SECRET", True, 20012)>
    <InlineData(TransType.Modem, "SECRET", False, 20011)>
    <InlineData(TransType.Modem, "", True, 20009)>
    Public Sub EncryptionRefusesWhatItCannotEncrypt(ByVal type As TransType, ByVal key As String, ByVal withDol As Boolean, ByVal message As Integer)
        ' Each row breaks one condition: a CD-ROM transmission, no DOL written yet, or an empty
        ' key. Each gives its own message number.
        Dim f As Filing = Modem(key)
        f.Job.TransmissionType = type
        If withDol Then f.Job.CreateELF(1, True)
        Assert.False(f.Job.EncryptDOL(1))
        Assert.Contains(message, f.Messages)
        Assert.Contains(Outcome.UnableToEncryptFiling, f.Outcomes)
    End Sub
End Class
