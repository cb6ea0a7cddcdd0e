Imports EFAST
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks how the job builds and validates a filing before any output: the pages and fields from
''' Sample, refused pages and forms, values that stop CreateELF, values that are cut short, property
''' setters that reject input, and the barcode text of a page. Test parallelization is off for the
''' whole assembly, so filings and spoolers never run side by side.
''' </summary>
Public Class FilingTests
    <Fact>
    Public Sub BuildsPagesWithTheirFieldsAndValues()
        Dim f As Filing = Filing.Sample()
        Assert.Equal(5, f.Job.Pages.Count)
        Dim page1 As Page = f.Job.Pages(0)
        Assert.Equal(12, page1.Fields(f.Job.TheEFAST_DS).Count)
        ' The value was assigned as "Acme Plan" and reads back upper-cased.
        Assert.Equal("ACME PLAN", page1.Fields(f.Job.TheEFAST_DS)("SPONS-DFE-NAME").Value)
        ' After five AddItem calls NewIndex is 4, the index of the last page added.
        Assert.Equal(4, f.Job.Pages.NewIndex)
    End Sub

    <Theory>
    <InlineData(Pages.FormTypes.Form5500, 4, 10002, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinForm5500)>
    <InlineData(Pages.FormTypes.ScheduleB, 6, 10002, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleB)>
    <InlineData(Pages.FormTypes.ScheduleF, 1, 10003, EFASTPrint2006.ePrintJobOutcome.Invalidformidentificationnumber)>
    Public Sub AddItemRefusesPagesTheFormsDoNotHave(ByVal form As Pages.FormTypes, ByVal page As Short, ByVal message As Integer, ByVal outcome As EFASTPrint2006.ePrintJobOutcome)
        Dim f As New Filing
        ' A refused page is not added: AddItem returns Nothing, the count stays 0, and both a
        ' message and an outcome are raised.
        Assert.Null(f.Job.Pages.AddItem(form, page, f.Job.TheEFAST_DS))
        Assert.Equal(0, f.Job.Pages.Count)
        Assert.Contains(message, f.Messages)
        Assert.Contains(outcome, f.Outcomes)
    End Sub

    <Theory>
    <InlineData("SPONS-DFE-PN", "1A", EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)>
    <InlineData("SPONS-DFE-PN", "1.5", EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)>
    <InlineData("NET-ASSETS-AMT", "1,000", EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)>
    <InlineData("NET-ASSETS-AMT", "$100", EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)>
    <InlineData("SPONS-DFE-PN", "1234", EFASTPrint2006.ePrintJobOutcome.MaxFieldLengthExceeded)>
    <InlineData("PLAN-YEAR-BEGIN-DATE", "2006011", EFASTPrint2006.ePrintJobOutcome.InvalidPYB_PYELength)>
    <InlineData("PLAN-YEAR-END-DATE", "19001231", EFASTPrint2006.ePrintJobOutcome.InvalidPYB_PYEYear)>
    Public Sub InvalidFieldDataStopsTheJob(ByVal fieldName As String, ByVal value As String, ByVal outcome As EFASTPrint2006.ePrintJobOutcome)
        Dim f As Filing = Filing.Sample()
        f.Job.Pages(0).Fields(f.Job.TheEFAST_DS)(fieldName).Value = value
        ' Every invalid value makes CreateELF return 10015 before any FIL file is written; the
        ' outcome names which check failed.
        Assert.Equal(10015, f.Job.CreateELF(1, False))
        Assert.Contains(outcome, f.Outcomes)
        Assert.False(IO.File.Exists(f.Folder & "ACME.FIL"))
    End Sub

    <Fact>
    Public Sub ALongAlphanumericValueIsCutAndTheJobGoesOn()
        Dim f As Filing = Filing.Sample()
        Dim name As Field = f.Job.Pages(0).Fields(f.Job.TheEFAST_DS)("SPONS-DFE-NAME")
        name.Value = New String("N"c, 40)
        Assert.Equal(0, f.Job.CreateELF(1, False))
        Assert.Contains(EFASTPrint2006.ePrintJobOutcome.AlphanumericFieldTruncated, f.Outcomes)
        ' The 40-character value is cut to 35 in the field itself, and CreateELF still returns 0.
        Assert.Equal(35, name.Value.Length)
    End Sub

    <Fact>
    Public Sub PropertyChecksRaiseMessages()
        Dim f As New Filing
        f.Job.FilingName = New String("F"c, 31)
        f.Job.Pin1 = New String("1"c, 17)
        f.Job.EIN = "12A"
        f.Job.EFIN = "X"
        f.Job.SignerID1 = "ABC"
        Assert.Equal("ACME", f.Job.FilingName)
        Assert.Equal("1111", f.Job.Pin1)
        Assert.Equal("123456789", f.Job.EIN)
        ' The long name raises 20007 and the long pin 1010. The other three rejected setters each
        ' raise 0, and the earlier valid values stay in place.
        Assert.Equal(New Integer() {20007, 1010, 0, 0, 0}, f.Messages.ToArray)
    End Sub

    <Fact>
    Public Sub GetBarcodeStringHoldsThePageData()
        Dim f As Filing = Filing.Sample()
        ' The barcode text holds one value per line. Plan number "1" appears padded as "001", and
        ' the sponsor name appears upper-cased.
        Dim lines() As String = f.Job.GetBarcodeString(0).Split({vbNewLine}, StringSplitOptions.None)
        Assert.Contains("20060101", lines)
        Assert.Contains("001", lines)
        Assert.Contains("123456789", lines)
        Assert.Contains("ACME PLAN", lines)
    End Sub
End Class
