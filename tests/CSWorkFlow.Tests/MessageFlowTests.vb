Public Class MessageFlowTests

    ''' <summary>
    ''' Routes step 1 of a message from one person to another, as a page does.
    ''' </summary>
    Private Function Route(ByVal piMsgId As Integer, ByVal piSource As Integer, ByVal piTarget As Integer, Optional ByVal piTargetPost As Integer = 0, Optional ByVal pdtInward As Date = Nothing) As VMsgFlow
        Dim lyTarget As New VMsgFlowTarget
        lyTarget.TargetClsId = 5
        lyTarget.TargetSubClsId = 2
        lyTarget.TargetId = piTarget
        lyTarget.TargetPostId = piTargetPost
        lyTarget.TargetType = VMsgFlowTarget.TragetType.SENDTO
        lyTarget.ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
        lyTarget.SentDate = If(pdtInward = Nothing, Now, pdtInward)
        Dim lyFlow As New VMsgFlow
        lyFlow.MsgId = piMsgId
        lyFlow.MsgFlowSrcClsId = 5
        lyFlow.MsgFlowSrcId = piSource
        lyFlow.InwardNo = "IN-" & piMsgId
        lyFlow.InwardDate = lyTarget.SentDate
        lyFlow.FlowOrder = 1
        lyFlow.FlowSequenceNo = 1
        lyFlow.TargetDesignationID = 20
        lyFlow.Remarks = "For approval"
        lyFlow.Targets = New ArrayList From {lyTarget}
        lyFlow.Create()
        Return lyFlow
    End Function

    <Fact>
    Public Sub M1_Create_StoresStepAndTargetWithNamesFromPerson()
        AddPerson(101, "Asha$Rao", 20)
        AddPerson(102, "Vikram Shah", 21)

        Dim lyFlow As VMsgFlow = Route(1001, 101, 102, 55)

        Assert.True(lyFlow.FlowId > 0)
        Dim lyStored As VMsgFlow = VMsgFlow.GetFlowOfMessage(1001).Cast(Of VMsgFlow).Single()
        Assert.Equal(lyFlow.FlowId, lyStored.FlowId)
        Assert.Equal("Asha$Rao", lyStored.SourceName)
        Assert.Equal("Designation 20", lyStored.DesignationName)
        Assert.Equal("For approval", lyStored.Remarks)
        Dim lyTarget As New VMsgFlowTarget(lyFlow.FlowId)
        Assert.Equal(102, lyTarget.TargetId)
        Assert.Equal(55, lyTarget.TargetPostId)
        Assert.Equal("Vikram Shah", lyTarget.TargetName)
    End Sub

End Class
