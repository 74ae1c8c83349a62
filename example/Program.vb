Imports RALNETEC.DataAccess

''' <summary>
''' Routes one message step from one officer to another and prints what the library reads back.
''' </summary>
Module Program

    ''' <summary>
    ''' Main seeds two people with their designations, routes one step from the first to the second,
    ''' and then prints that step and its recipient as read back from the database; both seeding
    ''' inserts end in ON CONFLICT DO NOTHING, so a second run does not fail on rows already there.
    ''' </summary>
    Sub Main()
        ' The two officers, as the application's Person and Designation tables hold them.
        clsDataAccessFunctions.UpdateData("INSERT INTO Designation VALUES (900, 'Town Planner'), (901, 'Deputy Director') ON CONFLICT DO NOTHING")
        clsDataAccessFunctions.UpdateData("INSERT INTO Person (PersonID, Name, DesignID, PostId) VALUES (9001, 'Meera Joshi', 900, 71), (9002, 'Arun Patil', 901, 72) ON CONFLICT DO NOTHING")
        ' The new message id is one above the highest MsgId in Message_Flow, with 5000 as the
        ' fallback maximum, so an empty table gives 5001.
        Dim liMsgId As Integer = CInt(clsDataAccessFunctions.GetValue("SELECT isnull(MAX(MsgId), 5000) + 1 FROM Message_Flow"))

        ' The recipient is the second seeded person at post 72, marked as an active SENDTO target.
        Dim lyTarget As New VMsgFlowTarget
        lyTarget.TargetClsId = 5
        lyTarget.TargetSubClsId = 2
        lyTarget.TargetId = 9002
        lyTarget.TargetPostId = 72
        lyTarget.TargetType = VMsgFlowTarget.TragetType.SENDTO
        lyTarget.ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
        lyTarget.SentDate = Now

        ' The source fields name the first seeded person at post 71, and TargetDesignationID 901
        ' is the recipient's designation.
        Dim lyFlow As New VMsgFlow
        lyFlow.MsgId = liMsgId
        lyFlow.MsgFlowSrcClsId = 5
        lyFlow.MsgFlowSrcId = 9001
        lyFlow.MsgFlowSrcPostId = 71
        lyFlow.InwardNo = "IN/" & liMsgId
        lyFlow.InwardDate = Now
        lyFlow.FlowOrder = 1
        lyFlow.FlowSequenceNo = 1
        lyFlow.TargetDesignationID = 901
        lyFlow.Remarks = "Layout plan for scrutiny"
        ' Targets must be set before Create, and FlowId is read only after Create has run.
        lyFlow.Targets = New ArrayList From {lyTarget}
        lyFlow.Create()
        Console.WriteLine("Routed message {0} as flow {1}", liMsgId, lyFlow.FlowId)

        For Each lyStep As VMsgFlow In VMsgFlow.GetFlowOfMessage(liMsgId)
            Console.WriteLine("Step {0}: from {1} ({2}), inward {3}, remarks ""{4}""", lyStep.FlowId, lyStep.SourceName, lyStep.DesignationName, lyStep.InwardNo, lyStep.Remarks)
        Next
        ' GetFlowOfMessageTarget is called on the flow instance and returns a table; its column
        ' names are used here as written.
        For Each lyRow As DataRow In lyFlow.GetFlowOfMessageTarget(liMsgId).Rows
            Console.WriteLine("Target of flow {0}: {1} ({2}), post {3}, sent {4:yyyy-MM-dd HH:mm}", lyRow("FlowId"), lyRow("TargetName"), lyRow("TargetDesignationName"), lyRow("TargetPostId"), lyRow("SentDate"))
        Next
    End Sub

End Module
