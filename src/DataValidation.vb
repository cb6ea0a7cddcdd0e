''' <summary>
''' Builds the validation actions that apply to one form and page. GetValidationActions gets the
''' matching rows of the shared validation table from GetValidationRows, checks each row's form and
''' page again through GetTheFormID and GetThePageNumber, and parses its ValidationAction column
''' into ValidationAction objects. Both lookups return Nothing when nothing matches and return
''' partial results on error instead of throwing.
''' </summary>
Friend Class DataValidation

    Private myFieldNumber As Integer
    Private myValidationActions() As ValidationAction

    ''' <summary>
    ''' Falls back to SystemForms when the row is missing or its FormId cannot be converted, so such
    ''' a row matches only a SystemForms request.
    ''' </summary>
    Private Shared Function GetTheFormID(ByVal aRow As System.Data.DataRow) As Pages.FormTypes
        If aRow Is Nothing Then
            Return Pages.FormTypes.SystemForms
        End If
        Try
            Return CType(aRow("FormId"), Pages.FormTypes)
        Catch ex As System.Exception
            Return Pages.FormTypes.SystemForms
        End Try
    End Function


    ''' <summary>
    ''' A missing row or an unconvertible Page gives -1, so such a row matches only a request for
    ''' page -1.
    ''' </summary>
    Private Shared Function GetThePageNumber(ByVal aRow As System.Data.DataRow) As Short
        If aRow Is Nothing Then
            Return -1
        End If
        Try
            Return CType(aRow("Page"), Short)
        Catch ex As System.Exception
            Return -1
        End Try
    End Function


    Public Shared Function GetValidationActions(ByVal formID As Pages.FormTypes, ByVal pageNumber As Short) As ValidationAction()
        Dim i As Integer
        Dim aValidationRow As System.Data.DataRow
        Dim aFormID As Pages.FormTypes
        Dim aPage As Short
        Dim aValidationString As String
        Dim aValidationStrings() As String
        Dim someTokens() As String
        Dim someValidationActions() As ValidationAction
        Dim aValidationRows() As System.Data.DataRow

        aValidationRows = DataValidation.GetValidationRows(formID, pageNumber)
        If aValidationRows Is Nothing Then
            Return Nothing
        End If
        Try
            For Each aValidationRow In aValidationRows
                If Not aValidationRow Is Nothing Then
                    aFormID = DataValidation.GetTheFormID(aValidationRow)
                    aPage = DataValidation.GetThePageNumber(aValidationRow)
                    If aFormID = formID And aPage = pageNumber Then
                        aValidationString = CStr(aValidationRow("ValidationAction"))
                        ' The column holds '|'-separated entries written as
                        ' name:description:level, so "DisplayFormat:0##:Error|PYB_PYE:X:Warning"
                        ' gives two actions; empty entries and entries without exactly three parts
                        ' are skipped.
                        aValidationStrings = aValidationString.Split("|"c)
                        For Each aValidationString In aValidationStrings
                            If Not aValidationString Is Nothing AndAlso aValidationString.Length <> 0 Then
                                someTokens = aValidationString.Split(":"c)
                                If someTokens.GetLength(0) = 3 Then
                                    ' The array grows by one per kept entry and stays Nothing if
                                    ' none qualifies, so callers get Nothing, not an empty array.
                                    ReDim Preserve someValidationActions(i)
                                    someValidationActions(i) = New ValidationAction(someTokens(0), someTokens(1), someTokens(2), aValidationRow)
                                    i = i + 1
                                End If
                            End If
                        Next
                    End If
                End If

            Next
            Return someValidationActions
        Catch ex As System.Exception
            ' A failure, such as a null ValidationAction column, returns the actions built so far.
            Return someValidationActions
        End Try
    End Function


    Private Shared Function GetValidationRows(ByVal formID As Pages.FormTypes, ByVal pageNumber As Short) As System.Data.DataRow()
        ' Static local: the first table of TheValidationDS is fetched on the first call and reused
        ' by every later call.
        Static TheValidationTable As System.Data.DataTable = EFASTPrint2006.TheValidationDS.Tables(0)
        Dim i As Integer
        Dim aValidationRow As System.Data.DataRow
        Dim aValidationRows() As System.Data.DataRow

        Try
            For Each aValidationRow In TheValidationTable.Rows
                ' A FormId or Page value that cannot convert throws, ending the scan with only the
                ' rows matched before it.
                If CInt(aValidationRow("FormId")) = formID And CShort(aValidationRow("Page")) = pageNumber Then
                    ReDim Preserve aValidationRows(i)
                    aValidationRows(i) = aValidationRow
                    i = i + 1
                End If
            Next
            Return aValidationRows
        Catch ex As System.Exception
            Return aValidationRows
        End Try
    End Function
End Class
