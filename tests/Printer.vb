Imports System.IO
Imports Xunit
Imports ZXing

' Reads what the PDF printer (CUPS with cups-pdf, its output folder in EFAST_PDF) printed.
Public Module Printer
    ''' <summary>
    ''' Read once, when the module is first used. If EFAST_PDF is unset this is Nothing, and the
    ''' first Directory.GetFiles call in Printed throws ArgumentNullException.
    ''' </summary>
    Public ReadOnly Folder As String = Environment.GetEnvironmentVariable("EFAST_PDF")

    ' Runs the action and returns the PDF files it printed, once the printer has written them.
    Public Function Printed(ByVal count As Integer, ByVal action As Action) As List(Of String)
        ' Files already in the folder are recorded before the action runs, so only PDFs the action
        ' creates are counted and output left by earlier tests is ignored.
        Dim before As New HashSet(Of String)(Directory.GetFiles(Folder))
        action()
        Dim found As New List(Of String)
        Assert.True(WaitFor(Function()
                                ' The folder is listed again on every poll and sorted by last
                                ' write time, so the caller gets the PDFs in print order; for
                                ' example, the second job printed is found(1).
                                found = Directory.GetFiles(Folder).Where(Function(name) Not before.Contains(name)).OrderBy(Function(name) File.GetLastWriteTimeUtc(name)).ToList
                                ' A file counts only once pdfinfo exits with 0, so a PDF the
                                ' printer is still writing keeps the wait going. More than count
                                ' new files also satisfies the condition.
                                Return found.Count >= count AndAlso found.All(Function(name) Run("pdfinfo", """" & name & """") IsNot Nothing)
                            End Function, 60), "the printer wrote no PDF")
        ' This is the list from the last poll, so it can hold more than count files.
        Return found
    End Function

    ' The output of a poppler tool, or Nothing when it fails.
    Public Function Run(ByVal tool As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            ' A non-zero exit gives Nothing. Printed takes that to mean the PDF is not ready yet,
            ' and Text passes it on to its caller.
            Return If(p.ExitCode = 0, output, Nothing)
        End Using
    End Function

    Public Function Text(ByVal pdf As String, Optional ByVal page As Integer = 0) As String
        ' The default page 0 leaves out -f/-l, so every page is extracted; page 3 gives "-f 3 -l 3
        ' -layout "x.pdf" -". The final "-" sends the text to standard output, which Run returns.
        Return Run("pdftotext", If(page > 0, String.Format("-f {0} -l {0} ", page), "") & "-layout """ & pdf & """ -")
    End Function

    ' The words on a page with their boxes in points: left, top, right, bottom.
    Public Function Words(ByVal pdf As String, ByVal page As Integer) As List(Of KeyValuePair(Of String, Double()))
        Dim found As New List(Of KeyValuePair(Of String, Double()))
        ' The -bbox output is HTML with one word element per word, whose four coordinates are in
        ' points.
        Dim html As String = Run("pdftotext", String.Format("-bbox -f {0} -l {0} ""{1}"" -", page, pdf))
        ' The pattern needs the attributes in exactly this order. Entity-escaped text such as
        ' &amp; is kept as written.
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(html, "<word xMin=""([\d.]+)"" yMin=""([\d.]+)"" xMax=""([\d.]+)"" yMax=""([\d.]+)"">([^<]*)</word>")
            ' Groups 1 to 4 become the left, top, right and bottom of the box, and group 5 is the
            ' word itself.
            found.Add(New KeyValuePair(Of String, Double())(m.Groups(5).Value, {CDbl(m.Groups(1).Value), CDbl(m.Groups(2).Value), CDbl(m.Groups(3).Value), CDbl(m.Groups(4).Value)}))
        Next
        Return found
    End Function

    Public Function PageCount(ByVal pdf As String) As Integer
        ' Takes the "Pages:" line of pdfinfo. "Pages:          4" becomes "          4" after
        ' Substring(6) and 4 after Trim. A PDF that pdfinfo cannot read makes Run return Nothing,
        ' and Split then throws NullReferenceException.
        Return CInt(Run("pdfinfo", """" & pdf & """").Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Pages:")).Substring(6).Trim)
    End Function

    ' The barcodes on a page of the PDF, by format.
    Public Function Barcodes(ByVal pdf As String, ByVal page As Integer) As Dictionary(Of BarcodeFormat, String)
        Dim png As String = Path.GetTempFileName
        ' With -singlefile, pdftoppm writes exactly the prefix plus ".png" with no page-number
        ' suffix, which is why the next line appends ".png". The 300 dpi render gives the barcode
        ' reader enough detail.
        Run("pdftoppm", String.Format("-r 300 -f {0} -l {0} -png -singlefile ""{1}"" ""{2}""", page, pdf, png))
        Using image As New Drawing.Bitmap(png & ".png")
            ' Decode runs inside the Using block, so the bitmap is still open while it is read.
            Return Decode(image)
        End Using
    End Function

    Public Function Decode(ByVal image As Drawing.Bitmap) As Dictionary(Of BarcodeFormat, String)
        ' With AutoRotate off, the reader looks at the page only as it was rendered. TryHarder
        ' trades speed for a more thorough search.
        Dim reader As New BarcodeReader With {.AutoRotate = False}
        reader.Options.TryHarder = True
        reader.Options.PossibleFormats = {BarcodeFormat.PDF_417, BarcodeFormat.CODE_39}
        Dim found As New Dictionary(Of BarcodeFormat, String)
        ' DecodeMultiple returns Nothing when it finds no barcode, hence the check; such a page
        ' gives an empty dictionary.
        Dim results() As Result = reader.DecodeMultiple(image)
        If results IsNot Nothing Then
            For Each r As Result In results
                ' Results are keyed by format, so when two barcodes of the same format are on a
                ' page, the later result overwrites the earlier one.
                found(r.BarcodeFormat) = r.Text
            Next
        End If
        Return found
    End Function
End Module
