''' <summary>
''' Checks the client-assignment builder: it names the task class, starts as Waiting, and writes
''' four Longs, a Boolean and the Date, in that order.
''' </summary>
Public Class CRequestBuilderTests
    Public Sub New()
        CTestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub BuilderLaysOutTheTaskParameters()
        Dim clsRequest As CRequest = CRequestBuilder.CreateClientAssignmentRequest(1, 2, 3, 10, 11, 12, 13, True, #6/30/2025 8:15:00 AM#)

        Assert.Equal("SELRENORTasks.CClientAssignmentTask", clsRequest.FunctionName)
        Assert.Equal(enumRequestStatus.Waiting, clsRequest.Status)
        Dim clsBag As CRPCBag = clsRequest.Parameters
        Assert.True(clsBag.MakeReadable())
        Assert.Equal({10, 11, 12, 13}, {clsBag.GetLong(), clsBag.GetLong(), clsBag.GetLong(), clsBag.GetLong()})
        Assert.True(clsBag.GetBoolean())
        Assert.Equal(#6/30/2025 8:15:00 AM#, clsBag.GetDate())
        ' CurrentPos at DataLength shows nothing was written after the date.
        Assert.Equal(clsBag.DataLength, clsBag.CurrentPos)
    End Sub
End Class
