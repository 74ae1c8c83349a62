''' <summary>
''' Exercises VRecordFlow, VRecordFlowTarget and VRecordFlowAttachments. The tests cover creating a
''' record's flow with its targets and attachments, and walking a record's flows by parent, group,
''' type and sequence. They also cover summing time spent, filtering work lists by status text, and
''' joining event rows to lookup tables, plus the target and attachment rows' own create, load,
''' update and delete. NewTarget and Route build rows the way a page would, with fixed ids, times
''' and remarks that later asserts depend on. Status and id lists are passed as comma-separated
''' text, and the methods tested with malformed lists are expected to return Nothing rather than
''' rows.
''' </summary>
Public Class RecordFlowTests

    ''' <summary>
    ''' Targets get class 5, sub class 2, ResponderActive 1 and remarks 'seen', with post 0 and no
    ''' machine id unless given; the machine id is later joined to Person_Security.
    ''' </summary>
    Private Function NewTarget(ByVal piTargetId As Integer, Optional ByVal piPostId As Integer = 0, Optional ByVal psMachine As String = Nothing) As VRecordFlowTarget
        Dim lyTarget As New VRecordFlowTarget
        lyTarget.TargetClsId = 5
        lyTarget.TargetSubClsId = 2
        lyTarget.TargetId = piTargetId
        lyTarget.TargetPostId = piPostId
        lyTarget.ResponderActive = 1
        lyTarget.TargetType = 1
        lyTarget.SentDate = #3/2/2026 10:00:00 AM#
        lyTarget.MachineDetailsID = psMachine
        lyTarget.Remarks = "seen"
        Return lyTarget
    End Function

    ''' <summary>
    ''' Routes one step of a record to the given targets, as a page does.
    ''' </summary>
    Private Function Route(ByVal piRecId As Integer, ByVal paTargets As VRecordFlowTarget(), Optional ByVal piGroup As Integer = 1, Optional ByVal piFlowType As Integer = 1, Optional ByVal piPrevFlow As Integer = 0, Optional ByVal piActionType As Byte = 5, Optional ByVal pdtInward As Date = #3/2/2026 10:00:00 AM#, Optional ByVal pdtOutward As Date = #3/2/2026 2:15:00 PM#, Optional ByVal piSequence As Integer = 1) As VRecordFlow
        Dim lyFlow As New VRecordFlow
        lyFlow.RecId = piRecId
        lyFlow.PrevFlowId = piPrevFlow
        lyFlow.InwardNo = "R-" & piRecId
        ' The default times lie 4 h 15 min apart, the unit of every duration asserted on record
        ' 3011. The default action type 5 matches BP_MISC code '5' in the event test.
        lyFlow.InwardDate = pdtInward
        lyFlow.OutwardDate = pdtOutward
        lyFlow.FlowOrder = 1
        lyFlow.Remarks = "record step"
        lyFlow.ActionType = piActionType
        lyFlow.MsgFlowSrcId = 301
        lyFlow.FlowSequenceNo = piSequence
        lyFlow.FlowGroup = piGroup
        lyFlow.FlowType = piFlowType
        lyFlow.Targets = New ArrayList(paTargets)
        lyFlow.Create()
        Return lyFlow
    End Function

    <Fact>
    Public Sub R1_Create_StoresTargetsAndAddedAttachments_ThenUpdateAndDelete()
        Dim lyFlow As New VRecordFlow
        lyFlow.RecId = 3001
        lyFlow.InwardDate = #3/2/2026 10:00:00 AM#
        lyFlow.Remarks = "submitted"
        lyFlow.FlowType = 2
        lyFlow.Targets = New ArrayList From {NewTarget(302, 40), NewTarget(303, 41)}
        Dim lyAttachment As New VRecordFlowAttachments
        lyAttachment.Attachment = "site-plan.pdf"
        lyAttachment.FormID = 7
        lyAttachment.FormType = clsFormTemplate.FileTypes.WORD
        ' The attachment is added before Create, which stores it under the flow's FlowID and
        ' RecordID.
        lyFlow.AddRecordAttachment(lyAttachment)
        lyFlow.Create()

        Dim lyLoaded As New VRecordFlow(lyFlow.FlowId)
        Assert.Equal(3001, lyLoaded.RecId)
        Assert.Equal({302, 303}, lyLoaded.Targets.Cast(Of VRecordFlowTarget).Select(Function(t) t.TargetId).OrderBy(Function(i) i))
        Dim lyStored As VRecordFlowAttachments = lyLoaded.Attachments.Cast(Of VRecordFlowAttachments).Single()
        ' Create writes the new ID back onto the attachment object that was passed in.
        Assert.Equal(lyAttachment.ID, lyStored.ID)
        Assert.Equal({CLng(lyFlow.FlowId), 3001L, 7L}, {lyStored.FlowID, lyStored.RecordID, lyStored.FormID})
        Assert.Equal("site-plan.pdf", lyStored.Attachment)
        Assert.Equal(clsFormTemplate.FileTypes.WORD, lyStored.FormType)

        lyLoaded.Remarks = "approved"
        lyLoaded.FlowStatus = VFlow.Flow_Status.Approved
        lyLoaded.Update()
        ' Approved is stored as 3, while the FlowType set at creation stays 2 through Update.
        Dim lyRow As DataRow = Rows("SELECT Remarks, FlowStatus, FlowType FROM Record_Flow WHERE FlowId = " & lyFlow.FlowId)(0)
        Assert.Equal("approved", CStr(lyRow("Remarks")))
        Assert.Equal({3, 2}, {CInt(lyRow("FlowStatus")), CInt(lyRow("FlowType"))})

        ' DeleteFlow removes the flow row together with its target rows.
        lyLoaded.DeleteFlow()
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Record_Flow WHERE FlowId = " & lyFlow.FlowId))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Record_Flow_Target WHERE FlowId = " & lyFlow.FlowId))
    End Sub

    <Fact>
    Public Sub R1_Create_LeavesAttachmentsAlreadyStored()
        Dim lyKept As New VRecordFlowAttachments
        lyKept.Attachment = "earlier.pdf"
        lyKept.FlowID = 99
        lyKept.Create()
        Dim lyFlow As New VRecordFlow
        lyFlow.RecId = 3002
        lyFlow.AddRecordAttachment(lyKept)
        ' An attachment that already has an ID is neither saved again nor moved: FlowID stays 99
        ' and the new flow has no attachment rows.
        lyFlow.Create()

        Assert.Equal(99L, New VRecordFlowAttachments(lyKept.ID).FlowID)
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Record_Flow_Attachments WHERE FlowID = " & lyFlow.FlowId))
    End Sub

    <Fact>
    Public Sub R2_WalkRecordFlows()
        AddPerson(311, "Officer$311", 20)
        AddPerson(312, "Applicant 312", 21, piSubClsId:=1)
        ' Flow one is the root, and flows two and three point back to it. The open third flow has
        ' type 3 and sequence 3, below flow two's 5.
        Dim liFirst As Integer = Route(3011, {NewTarget(311)}, piGroup:=1, piFlowType:=1, piSequence:=2).FlowId
        Dim liSecond As Integer = Route(3011, {NewTarget(311), NewTarget(312)}, piGroup:=2, piFlowType:=1, piPrevFlow:=liFirst, piSequence:=5).FlowId
        Dim liThird As Integer = Route(3011, {NewTarget(311)}, piGroup:=2, piFlowType:=3, piPrevFlow:=liFirst, pdtOutward:=Nothing, piSequence:=3).FlowId

        Assert.Equal({liSecond, liThird}, VRecordFlow.GetChildFlows(liFirst).Cast(Of VRecordFlow).Select(Function(f) f.FlowId).OrderBy(Function(i) i))
        Assert.Equal("record step", VRecordFlow.GetChildFlows(liFirst).Cast(Of VRecordFlow).First().Remarks)
        ' A record's flows come back in creation order, unsorted here; the second argument filters
        ' by flow type.
        Assert.Equal({liFirst, liSecond, liThird}, VRecordFlow.GetFlowOfRecord(3011).Cast(Of VRecordFlow).Select(Function(f) f.FlowId))
        Assert.Equal(liThird, VRecordFlow.GetFlowOfRecord(3011, 3).Cast(Of VRecordFlow).Single().FlowId)
        ' The record's highest flow id; with group 2 and type 1 it is flow two, and it is 0 for a
        ' record without flows.
        Assert.Equal(liThird, VRecordFlow.GetMaxRecordFlowID(3011))
        Assert.Equal(liSecond, VRecordFlow.GetMaxRecordFlowID(3011, 2, 1))
        Assert.Equal(0, VRecordFlow.GetMaxRecordFlowID(3012))

        Dim lyFlow As New VRecordFlow
        ' The maximum FlowSequenceNo, so 5 from flow two although flow three is newer; 0 when
        ' there are no flows.
        Assert.Equal(5, lyFlow.GetMaxFlowRequence(3011))
        Assert.Equal(0, lyFlow.GetMaxFlowRequence(3012))
        Assert.Equal(2, lyFlow.GetMaxRecFlowGroup(3011).Rows(0)(0))
        ' A second argument matching no flow gives one row holding DBNull, as SQL MAX does over no
        ' rows.
        Assert.True(IsDBNull(lyFlow.GetMaxRecFlowGroup(3011, 5).Rows(0)(0)))

        ' Group 2 holds three target rows: 311 and 312 in flow two and 311 in flow three;
        ' TargetName comes from the person's name.
        Dim lyGroup As DataTable = lyFlow.GetRecFlowGroup(3011, 2)
        Assert.Equal(3, lyGroup.Rows.Count)
        Assert.Equal("Officer 311", CStr(lyGroup.Rows(0)("TargetName")))
        Assert.Equal(2, lyFlow.GetRecFlowGroup(3011, 2, False).Rows.Count)
        ' The flow type argument narrows the group to flow three.
        Assert.Equal(liThird, lyFlow.GetRecFlowGroup(3011, 2, piFlowType:=3).Rows.Cast(Of DataRow).Single()("FlowId"))

        ' Three target rows of 4 h 15 min each in the flows of type 1, one of them an officer's in group 2.
        Assert.Equal("0 Days,12 Hours,45 Minutes", lyFlow.GetTotalRecFlowTime(3011, piFlowType:=1))
        ' 12 h 45 min is 3 × 4 h 15 min; flow three has type 3, so it stays out of both totals.
        Assert.Equal("0 Days,4 Hours,15 Minutes", lyFlow.GetTotalRecFlowTime(3011, 2, False, False, piFlowType:=1))
    End Sub

    <Fact>
    Public Sub R2_GetTotalRecFlowTime_CountsAnOpenStepUpToNow()
        AddPerson(321, "Officer 321", 20)
        ' With no outward date the step runs up to now: 26 hours reads as 1 day 2 hours 0 minutes,
        ' provided the test finishes within that minute.
        Route(3021, {NewTarget(321)}, pdtInward:=Now.AddHours(-26), pdtOutward:=Nothing)

        Assert.Equal("1 Days,2 Hours,0 Minutes", New VRecordFlow().GetTotalRecFlowTime(3021))
    End Sub

    <Fact>
    Public Sub R3_WorkLists_SelectTheRowsTheirFiltersName()
        AddPerson(331, "Officer 331", 20)
        AddPerson(332, "Reg$Applicant", 27)
        AddPerson(333, "Other 333", 27)
        ' Person 332 has status 1 and 333 status 2. Firm 3301 has status 1 and no sanction number,
        ' and 3302 status 2. Application 3311 refers to person 332, while 3312 and 3313 refer to
        ' the two firms.
        Run("UPDATE Person SET Status = 1 WHERE PersonID = 332", "UPDATE Person SET Status = 2 WHERE PersonID = 333",
            "INSERT INTO RS_FirmDetail (ID, Name, Status, OrgID, SanctionNo) VALUES (3301, 'Build$Co', 1, 8, NULL), (3302, 'Other Co', 2, 8, 'S-2')",
            "INSERT INTO RS_Applications (Id, RefId, Purpose, PayStatus, Status, ClsId, Type, SubType) VALUES (3311, 332, 'renewal', 1, 1, 0, 2, 3), (3312, 3301, 'consultant', 2, 1, 0, 2, 3), (3313, 3302, 'consultant', 1, 1, 0, 4, 3)")
        Route(3320, {NewTarget(331, 45)}) ' a flow of a record in no list
        For Each liRecId As Integer In {332, 333, 3301, 3302, 3311, 3312, 3313}
            ' Every listed record gets a type 2 flow to officer 331 at post 45.
            Route(liRecId, {NewTarget(331, 45)}, piFlowType:=2)
        Next
        Dim lyFlow As New VRecordFlow
        Dim Ids = Function(pyData As DataSet) pyData.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("RecId"))).OrderBy(Function(i) i).ToArray()

        Assert.Equal({332, 333}, Ids(lyFlow.GetRegistrationList(331, 45, "1, 2", "1,2", 2)))
        ' Post 0 still finds 332 when only the person status '1' is given.
        Assert.Equal({332}, Ids(lyFlow.GetRegistrationList(331, 0, psPersonStatus:="1")))
        Assert.Equal("Reg Applicant", CStr(lyFlow.GetRegistrationList(331, 45, psPersonStatus:="1").Tables(0).Rows(0)("Name")))
        ' Status '1' keeps firm 3301; with no status text both firms are listed.
        Assert.Equal({3301}, Ids(lyFlow.GetRegistrationListForFirm(331, 45, "1", "1", 2)))
        Assert.Equal({3301, 3302}, Ids(lyFlow.GetRegistrationListForFirm(331, 45)))
        Assert.Equal({3311}, Ids(lyFlow.GetRegApplicantList(331, 45, "1", "1", 2, 1, "1")))
        ' 3312 and 3313 share sub type 3. Type 2 with pay status '2' leaves only 3312, whose firm
        ' 3301 has a NULL SanctionNo that comes back as empty text.
        Assert.Equal({3312, 3313}, Ids(lyFlow.GetConsultantFirmList(331, 45, "1", "", "1", 0, -1, 3)))
        Assert.Equal({3312}, Ids(lyFlow.GetConsultantFirmList(331, 45, psFirmStatus:="1", piType:=2, psPayStatus:="2")))
        Assert.Equal("", CStr(lyFlow.GetConsultantFirmList(331, 45, psFirmStatus:="1").Tables(0).Rows(0)("SanctionNo")))
        ' Firms with OrgID 8 and status 1 are listed, here only 3301.
        Assert.Equal(3301, lyFlow.GetDeveloperList(8, 1).Tables(0).Rows.Cast(Of DataRow).Single()("ID"))
    End Sub

    <Fact>
    Public Sub R3_WorkLists_RefuseAStatusListWithABadItem()
        Dim lyFlow As New VRecordFlow
        ' Each status list holds something besides numbers and commas (text after a semicolon, a
        ' letter, a trailing empty item, an OR clause), and every method returns Nothing.
        Assert.Null(lyFlow.GetRegistrationList(331, 45, "1; DROP TABLE Person"))
        Assert.Null(lyFlow.GetRegistrationListForFirm(331, 45, psStatus:="1,x"))
        Assert.Null(lyFlow.GetRegApplicantList(331, 45, psPayStatus:="1,"))
        Assert.Null(lyFlow.GetConsultantFirmList(331, 45, psAppStatus:="1 OR 1=1"))
    End Sub

    <Fact>
    Public Sub R4_Events_JoinEventNamesDraftsmenAndMachines()
        ' BP_MISC supplies event descriptions by Code and a location name for the draftsman's
        ' LocationId 3403; Person_Security names machine M-9.
        Run("INSERT INTO BP_MISC (Id, Code, Description, Type) VALUES (3401, '5', 'Inspection', 5), (3402, '6', 'Payment', 7), (3403, '0', 'Ward 3', 4)",
            "INSERT INTO B_Draftman (Id, Name, LocationId) VALUES (341, 'Draftsman 341', 3403)",
            "INSERT INTO Person_Security (ID, MachineName) VALUES ('M-9', 'Counter PC')")
        Dim liInspection As Integer = Route(3041, {NewTarget(341, psMachine:="M-9")}, piActionType:=5).FlowId
        Route(3041, {NewTarget(341)}, piActionType:=6)

        Dim lyFlow As New VRecordFlow
        ' By default only the flow with action type 5 is returned, described as Inspection.
        Dim lyEvent As DataRow = lyFlow.GetEventByRecId(3041).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Inspection", CStr(lyEvent("Description")))
        ' Passing BP_MISC types 5 and 7 returns both flows, Payment being code '6' of type 7.
        Assert.Equal(2, lyFlow.GetEventByRecId(3041, "5, 7").Tables(0).Rows.Count)
        Assert.Equal(0, lyFlow.GetEventByRecId(3041, "5", 2).Tables(0).Rows.Count)

        Dim lyAll As DataRow = lyFlow.GetAllEvents(3041).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Inspection", "Draftsman 341", "Counter PC", "Ward 3"}, {CStr(lyAll("Description")), CStr(lyAll("Name")), CStr(lyAll("MachineName")), CStr(lyAll("LocationName"))})
        ' Action type '-1' with event type 0 returns both flows, while '5;' is not a list and
        ' yields Nothing.
        Assert.Equal(2, lyFlow.GetAllEvents(3041, psActionType:="-1", piEventType:=0).Tables(0).Rows.Count)
        Assert.Null(lyFlow.GetAllEvents(3041, psActionType:="5;"))

        ' The target's event details join the same draftsman, machine and location names for a
        ' single flow.
        Dim lyDetails As DataRow = New VRecordFlowTarget().GetAllEventsDetails(liInspection).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Draftsman 341", "Counter PC", "Ward 3"}, {CStr(lyDetails("Name")), CStr(lyDetails("MachineName")), CStr(lyDetails("LocationName"))})
    End Sub

    <Fact>
    Public Sub R5_RecordFlowTarget_CreateLoadUpdateDelete()
        Dim lyTarget As VRecordFlowTarget = NewTarget(351, 46, "M-1")
        lyTarget.FlowId = 3501
        lyTarget.RecId = 3051
        lyTarget.ScrutinyStatus = "2"
        ' ScrutinyStatus is text; '2' is read back and converted to a number.
        lyTarget.Create()
        Dim lySecond As VRecordFlowTarget = NewTarget(352)
        lySecond.FlowId = 3501
        lySecond.Create()
        Assert.True(lySecond.Id > lyTarget.Id And lyTarget.Id > 0)

        Dim lyLoaded As New VRecordFlowTarget(lyTarget.Id)
        Assert.Equal({3501, 3051, 351, 46, 2}, {lyLoaded.FlowId, lyLoaded.RecId, lyLoaded.TargetId, lyLoaded.TargetPostId, CInt(lyLoaded.ScrutinyStatus)})
        Assert.Equal("M-1", lyLoaded.MachineDetailsID)
        Dim lyByFlow As New VRecordFlowTarget
        lyByFlow.GetDetailsByFlowId(3501)
        Assert.Equal(3501, lyByFlow.FlowId)
        ' The highest target id of the flow, 0 when it has none.
        Assert.Equal(lySecond.Id, VRecordFlowTarget.GetMaxID(3501))
        Assert.Equal(0, VRecordFlowTarget.GetMaxID(3502))

        lyLoaded.Remarks = "checked"
        lyLoaded.ResponderActive = 4
        lyLoaded.ReceivedDate = #3/3/2026 9:00:00 AM#
        lyLoaded.Update()
        ' An Id that matches no row updates nothing, so the second target keeps 'seen'.
        lyLoaded.Id = lySecond.Id + 1
        lyLoaded.Remarks = "wrong id"
        lyLoaded.Update()
        Dim lyRow As DataRow = Rows("SELECT Remarks, ResponderActive, ReceivedDate FROM Record_Flow_Target WHERE Id = " & lyTarget.Id)(0)
        Assert.Equal("checked", CStr(lyRow("Remarks")))
        Assert.Equal(4, lyRow("ResponderActive"))
        Assert.Equal(#3/3/2026 9:00:00 AM#, lyRow("ReceivedDate"))
        Assert.Equal("seen", CStr(Value("SELECT Remarks FROM Record_Flow_Target WHERE Id = " & lySecond.Id)))

        ' Delete clears every target of FlowId 3501 even though Id now matches no row.
        lyLoaded.Delete()
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Record_Flow_Target WHERE FlowId = 3501"))
    End Sub

    <Fact>
    Public Sub R5_GetLastTargetPostID_TakesTheNewestFlowWithAPost()
        ' Reads Message_Flow_Target. For message 3052 the newest flow with a post above 0 gives
        ' 48, skipping 3513's 0; a message whose only post is NULL gives 0.
        Run("INSERT INTO Message_Flow_Target (FlowId, MsgId, TargetPostId) VALUES (3511, 3052, 47), (3512, 3052, 48), (3513, 3052, 0), (3514, 3053, NULL)")

        Dim lyTarget As New VRecordFlowTarget
        Assert.Equal(48, lyTarget.GetLastTargetPostID(3052))
        Assert.Equal(0, lyTarget.GetLastTargetPostID(3053))
    End Sub

    <Fact>
    Public Sub R6_RecordFlowAttachments_CreateLoadUpdateDeleteAndList()
        Dim lyFirst As New VRecordFlowAttachments
        lyFirst.RecordID = 3061
        lyFirst.FlowID = 3601
        ' An apostrophe in the file name must be stored and read back intact.
        lyFirst.Attachment = "o'clock.pdf"
        lyFirst.FormType = clsFormTemplate.FileTypes.EXCEL
        lyFirst.Create()
        Dim lySecond As New VRecordFlowAttachments
        lySecond.FlowID = 3602
        lySecond.Attachment = "b.pdf"
        lySecond.Create()
        Assert.True(lyFirst.ID > 0 And lySecond.ID > lyFirst.ID)

        Dim lyLoaded As New VRecordFlowAttachments(lyFirst.ID)
        Assert.Equal("o'clock.pdf", lyLoaded.Attachment)
        Assert.Equal(clsFormTemplate.FileTypes.EXCEL, lyLoaded.FormType)
        lyLoaded.Attachment = "renamed.pdf"
        lyLoaded.FormID = 12
        lyLoaded.Update()
        Assert.Equal(12L, New VRecordFlowAttachments(lyFirst.ID).FormID)
        ' Loading an ID that does not exist leaves ID at 0.
        Assert.Equal(0L, New VRecordFlowAttachments(lySecond.ID + 100).ID)

        ' Flow ids come as list text and may carry spaces; with no argument every attachment is
        ' listed.
        Assert.Equal({lyFirst.ID, lySecond.ID}, VRecordFlowAttachments.GetAttachments(" 3601, 3602").Cast(Of VRecordFlowAttachments).Select(Function(a) a.ID).OrderBy(Function(i) i))
        Assert.Contains(VRecordFlowAttachments.GetAttachments().Cast(Of VRecordFlowAttachments), Function(a) a.ID = lySecond.ID AndAlso a.Attachment = "b.pdf")
        ' An empty item or an extra clause makes the list invalid and returns Nothing.
        Assert.Null(VRecordFlowAttachments.GetAttachments("3601,,3602"))
        Assert.Null(VRecordFlowAttachments.GetAttachments("3601) OR (1=1"))
        Run("INSERT INTO Record_Flow_Attachments (RecordID, FlowID, Attachment, FormID, FormType) VALUES (3061, 3603, 'c.pdf', 0, 0), (3061, 3603, NULL, 0, 0)")
        ' A NULL Attachment among a flow's rows also yields Nothing.
        Assert.Null(VRecordFlowAttachments.GetAttachments("3603"))

        lyLoaded.Delete()
        ' After Delete only the second attachment remains for the two flows.
        Assert.Equal("b.pdf", VRecordFlowAttachments.GetAttachments("3601,3602").Cast(Of VRecordFlowAttachments).Single().Attachment)
    End Sub

End Class
