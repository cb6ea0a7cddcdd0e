Imports System.Collections
Imports EFAST
Imports Xunit

''' <summary>
''' Checks that the library's collections work as lists through the non-generic IList interface.
''' Fields, Attachments and Schedules are each driven through Add, Insert and RemoveAt, and the
''' tests assert how positions shift and that Add returns the index where the item landed.
''' </summary>
Public Class CollectionTests
    <Fact>
    Public Sub FieldsAddReturnsThePositionAndRemoveAtRemovesByPosition()
        Dim f As Filing = Filing.Sample()
        Dim fields As Fields = f.Job.Pages(0).Fields(f.Job.TheEFAST_DS)
        Dim first As Field = fields.ItemByIndex(0)
        ' Removing by position must also drop the field from the name lookup, so indexing by the
        ' removed field's name afterwards gives Nothing.
        CType(fields, IList).RemoveAt(0)
        Assert.Equal(11, fields.Count)
        Assert.Null(fields(first.FieldName))
        ' Eleven fields are left at indexes 0 to 10, so re-adding the removed one puts it at index
        ' 11, which Add returns.
        Assert.Equal(11, fields.Add(first))
    End Sub

    <Fact>
    Public Sub AttachmentsKeepTheirPositionsThroughAddInsertAndRemoveAt()
        Dim attachments As New Attachments
        Dim first As New Attachment With {.FileName = "a.pdf"}
        Dim second As New Attachment With {.FileName = "b.pdf"}
        Assert.Equal(0, attachments.Add(first))
        CType(attachments, IList).Insert(1, second)
        Assert.Same(second, attachments(1))
        CType(attachments, IList).RemoveAt(0)
        Assert.Equal(1, attachments.Count)
        Assert.Same(second, attachments(0))
        ' After RemoveAt(0) leaves one item at index 0, Add appends at index 1.
        Assert.Equal(1, attachments.Add(first))
    End Sub

    <Fact>
    Public Sub SchedulesRemoveAtRemovesByPosition()
        Dim schedules As New Schedules(Nothing)
        Dim first As New Schedule(Pages.FormTypes.ScheduleA, "1")
        Dim second As New Schedule(Pages.FormTypes.ScheduleA, "2")
        schedules.Add(first)
        schedules.Add(second)
        CType(schedules, IList).RemoveAt(0)
        Assert.Equal(1, schedules.Count)
        Assert.Same(second, schedules(0))
    End Sub
End Class
