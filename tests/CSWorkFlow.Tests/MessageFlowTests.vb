''' <summary>
''' These tests exercise message-flow routing against the live database. A test seeds people through
''' AddPerson, routes steps with Route, and then checks the stored rows through Value and Rows, or
''' by reloading VMsgFlow and VMsgFlowTarget. Tests in the assembly run one at a time, and each test
''' that stores flows uses person and message ids no other test uses. Tests that change Org_Config
''' restore it in a Finally block, so later working-hour checks see the 10:00 to 18:00 window.
''' </summary>
Public Class MessageFlowTests

    ''' <summary>
    ''' Routes one step of a message from one person to another, as a page does.
    ''' </summary>
    Private Function Route(ByVal piMsgId As Integer, ByVal piSource As Integer, ByVal piTarget As Integer, Optional ByVal piTargetPost As Integer = 0, Optional ByVal pdtInward As Date = Nothing, Optional ByVal piGroup As Integer = 1, Optional ByVal piPrevFlow As Integer = 0, Optional ByVal piDesignation As Integer = 20, Optional ByVal pdtOutward As Date = Nothing) As VMsgFlow
        Dim lyTarget As New VMsgFlowTarget
        lyTarget.TargetClsId = 5
        lyTarget.TargetSubClsId = 2
        lyTarget.TargetId = piTarget
        lyTarget.TargetPostId = piTargetPost
        lyTarget.TargetType = VMsgFlowTarget.TragetType.SENDTO
        lyTarget.ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
        ' pdtInward = Nothing compares against the default Date, so an omitted inward time becomes
        ' the current time. InwardDate then copies SentDate, so the step and its target share one
        ' moment.
        lyTarget.SentDate = If(pdtInward = Nothing, Now, pdtInward)
        Dim lyFlow As New VMsgFlow
        lyFlow.MsgId = piMsgId
        lyFlow.MsgFlowSrcClsId = 5
        lyFlow.MsgFlowSrcId = piSource
        lyFlow.InwardNo = "IN-" & piMsgId
        lyFlow.InwardDate = lyTarget.SentDate
        lyFlow.OutwardDate = pdtOutward
        lyFlow.FlowOrder = 1
        lyFlow.FlowSequenceNo = 1
        lyFlow.FlowGroup = piGroup
        ' PrevFlowId links a child step to its parent for GetChildFlows, and FlowGroup is the
        ' grouping that GetFlowGroup and the duration tests filter on.
        lyFlow.PrevFlowId = piPrevFlow
        lyFlow.TargetDesignationID = piDesignation
        lyFlow.Remarks = "For approval"
        lyFlow.Targets = New ArrayList From {lyTarget}
        lyFlow.Create()
        Return lyFlow
    End Function

    <Fact>
    Public Sub M1_Create_StoresStepAndTargetWithNamesFromPerson()
        ' GetFlowOfMessage is expected to keep the $ in SourceName, while GetFlowOfMessageTarget
        ' shows it as a space.
        AddPerson(101, "Asha$Rao", 20)
        AddPerson(102, "Vikram Shah", 21)

        Dim lyFlow As VMsgFlow = Route(1001, 101, 102, 55)

        Assert.True(lyFlow.FlowId > 0)
        Dim lyStored As VMsgFlow = VMsgFlow.GetFlowOfMessage(1001).Cast(Of VMsgFlow).Single()
        Assert.Equal(lyFlow.FlowId, lyStored.FlowId)
        Assert.Equal("Asha$Rao", lyStored.SourceName)
        Assert.Equal("Designation 20", lyStored.DesignationName)
        Assert.Equal("For approval", lyStored.Remarks)
        ' The target is loaded by the flow id of its step.
        Dim lyTarget As New VMsgFlowTarget(lyFlow.FlowId)
        Assert.Equal(102, lyTarget.TargetId)
        Assert.Equal(55, lyTarget.TargetPostId)
        Assert.Equal("Vikram Shah", lyTarget.TargetName)
    End Sub

    <Fact>
    Public Sub M2_LoadStep_FillsRecommendationsRemarksAndTargets()
        AddPerson(111, "Source 111", 20)
        AddPerson(112, "Target 112", 21)
        Dim liFlowId As Integer = Route(1011, 111, 112, 56).FlowId
        ' These columns are ones Route does not fill, so both load paths can be checked against
        ' the same known values.
        Run("UPDATE Message_Flow SET LayoutRecomd = 1, LayoutRmk = 'layout ok', PaymentRecomd = 2, PaymentRmk = 'paid', DueDays = 4, IsLastFlow = 1 WHERE FlowId = " & liFlowId)

        ' The step is loaded two ways, by flow id and by message id through GetMessageFlowDetails,
        ' and both must fill the same fields. SiteRmk was never set and is expected to load as an
        ' empty string.
        Dim lyLoaded As New VMsgFlow(liFlowId)
        Dim lyDetails As New VMsgFlow
        lyDetails.GetMessageFlowDetails(1011)

        For Each lyFlow As VMsgFlow In {lyLoaded, lyDetails}
            Assert.Equal(liFlowId, lyFlow.FlowId)
            Assert.Equal(1011, lyFlow.MsgId)
            Assert.Equal(111, lyFlow.MsgFlowSrcId)
            Assert.Equal(1, lyFlow.LayoutRecomd)
            Assert.Equal("layout ok", lyFlow.LayoutRmk)
            Assert.Equal(2, lyFlow.PaymentRecomd)
            Assert.Equal("paid", lyFlow.PaymentRmk)
            Assert.Equal("", lyFlow.SiteRmk)
            Assert.Equal(4, lyFlow.DueDays)
            Assert.Equal(1S, lyFlow.IsLastFlow)
            Assert.Equal("For approval", lyFlow.Remarks)
        Next
        Dim lyTarget As VMsgFlowTarget = lyLoaded.Targets.Cast(Of VMsgFlowTarget).Single()
        Assert.Equal(112, lyTarget.TargetId)
        Assert.Equal(56, lyTarget.TargetPostId)
        Assert.Equal(VMsgFlowTarget.ResponderStatus.ACTIVE, lyTarget.ResponderActive)
        Assert.Equal(112, New VMsgFlowTarget(liFlowId).TargetId)
        ' A step whose row holds NULLs cannot be loaded, and the caller is told.
        Run("INSERT INTO Message_Flow (MsgId, InwardNo) VALUES (1012, 'IN-1012')")
        ' The 1012 row leaves most columns NULL, and loading it is expected to raise
        ' InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Sub() lyDetails.GetMessageFlowDetails(1012))
    End Sub

    <Fact>
    Public Sub M3_UpdateOfLoadedStep_KeepsColumnsAndStoresWorkingHours()
        AddPerson(121, "Source 121", 20)
        AddPerson(122, "Target 122", 21)
        ' The step runs from 11:00 to 15:00 two days later, which is 52 elapsed hours. Update is
        ' expected to store 20 working hours (52 / 2.6) and 52 non-working hours, the same pair
        ' GetWorkingDays gives for that span.
        Dim liFlowId As Integer = Route(1021, 121, 122, pdtInward:=#3/2/2026 11:00:00 AM#).FlowId
        Run("UPDATE Message_Flow SET SiteRecomd = 3, SiteRmk = 'site seen', NextPostId = 9 WHERE FlowId = " & liFlowId)

        Dim lyFlow As New VMsgFlow(liFlowId)
        lyFlow.OutwardDate = #3/4/2026 3:00:00 PM#
        lyFlow.FlowStatus = VFlow.Flow_Status.Approved
        ' Update must keep the site columns, NextPostId, source and remarks, while writing the
        ' Approved status, which the row holds as 3.
        lyFlow.Update()

        Dim lyRow As DataRow = Rows("SELECT * FROM Message_Flow WHERE FlowId = " & liFlowId)(0)
        Assert.Equal(20.0, lyRow("WorkingHrs"))
        Assert.Equal(52.0, lyRow("NonWorkingHrs"))
        Assert.Equal(3, lyRow("FlowStatus"))
        Assert.Equal(3, lyRow("SiteRecomd"))
        Assert.Equal("site seen", CStr(lyRow("SiteRmk")))
        Assert.Equal(9, lyRow("NextPostId"))
        Assert.Equal(121, lyRow("MsgFlowSrcId"))
        Assert.Equal("For approval", CStr(lyRow("Remarks")))
    End Sub

    <Fact>
    Public Sub M3_UpdateOrginatorStateinFlow_ChangesEveryFlowOfThatSourceOnTheMessage()
        AddPerson(131, "Source 131", 20)
        AddPerson(132, "Source 132", 21)
        Route(1031, 131, 132)
        Route(1031, 131, 132)
        Route(1031, 132, 131)
        Route(1032, 131, 132)

        ' Only the two steps of message 1031 whose source is 131 are expected to change; the
        ' reverse step and message 1032 keep their state.
        Call New VMsgFlow().UpdateOrginatorStateinFlow(1031, 131, 4)

        Assert.Equal(2L, Value("SELECT COUNT(*) FROM Message_Flow WHERE OriginatorState = 4 AND MsgId = 1031 AND MsgFlowSrcId = 131"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Message_Flow WHERE OriginatorState = 4 AND NOT (MsgId = 1031 AND MsgFlowSrcId = 131)"))
    End Sub

    <Fact>
    Public Sub M3_TargetUpdates_ChangeStatusPostAndResponder()
        AddPerson(141, "Source 141", 20)
        AddPerson(142, "Target 142", 21)
        AddPerson(143, "Target 143", 21)
        Dim liFlowId As Integer = Route(1041, 141, 142, 60).FlowId
        Dim liOtherFlowId As Integer = Route(1041, 141, 143, 61).FlowId

        Dim lyTarget As New VMsgFlowTarget(liFlowId)
        lyTarget.ResponderActive = VMsgFlowTarget.ResponderStatus.SEND
        ' ResponderStatus.SEND is stored as 4.
        lyTarget.Update()
        Assert.Equal(4, Value("SELECT ResponderActive FROM Message_Flow_Target WHERE FlowId = " & liFlowId))

        lyTarget.TargetId = 143
        lyTarget.TargetPostId = 62
        ' UpdateTargetPostId is expected to write both TargetId and TargetPostId for the loaded
        ' step.
        lyTarget.UpdateTargetPostId()
        Dim lyRow As DataRow = Rows("SELECT TargetId, TargetPostId FROM Message_Flow_Target WHERE FlowId = " & liFlowId)(0)
        Assert.Equal(143, lyRow("TargetId"))
        Assert.Equal(62, lyRow("TargetPostId"))

        ' After the change above, both targets of message 1041 are 143, so both rows get
        ' ResponderActive 2, and the other step keeps post 61.
        lyTarget.UpdateResponderActive(1041, 143)
        Assert.Equal(2L, Value("SELECT COUNT(*) FROM Message_Flow_Target WHERE MsgId = 1041 AND ResponderActive = 2"))
        Assert.Equal(61, Value("SELECT TargetPostId FROM Message_Flow_Target WHERE FlowId = " & liOtherFlowId))
    End Sub

    <Fact>
    Public Sub M4_DeleteFlow_RemovesStepAndTargets()
        AddPerson(151, "Source 151", 20)
        AddPerson(152, "Target 152", 21)
        Dim liFlowId As Integer = Route(1051, 151, 152).FlowId
        Dim liKeptId As Integer = Route(1051, 151, 152).FlowId

        ' The other step of the same message and its target must remain.
        Call New VMsgFlow(liFlowId).DeleteFlow()

        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Message_Flow WHERE FlowId = " & liFlowId))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM Message_Flow_Target WHERE FlowId = " & liFlowId))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM Message_Flow_Target WHERE FlowId = " & liKeptId))
    End Sub

    <Fact>
    Public Sub M5_GetChildFlows_ListsChildrenAndPreviousFlowsOfWholeStatuses()
        AddPerson(161, "Source 161", 20)
        AddPerson(162, "Target 162", 21)
        Dim liParent As Integer = Route(1061, 161, 162).FlowId
        ' Two children point at the parent with designation 30, and the second is then set to
        ' FlowStatus 2.
        Dim liChild1 As Integer = Route(1061, 162, 161, piPrevFlow:=liParent, piDesignation:=30).FlowId
        Dim liChild2 As Integer = Route(1061, 162, 161, piPrevFlow:=liParent, piDesignation:=30).FlowId
        Run("UPDATE Message_Flow SET FlowStatus = 2 WHERE FlowId = " & liChild2)

        ' Both ChildFlows and NextFlow are expected to list both children, whatever their status.
        For Each liPosition As VMsgFlow.enFlowPosition In {VMsgFlow.enFlowPosition.ChildFlows, VMsgFlow.enFlowPosition.NextFlow}
            Dim laChildren = VMsgFlow.GetChildFlows(liParent, liPosition).Cast(Of VMsgFlow).Select(Function(f) f.FlowId).OrderBy(Function(i) i)
            Assert.Equal({liChild1, liChild2}, laChildren)
        Next
        ' With designation 30 and the status text "2, x;1, 3.5", only the status-2 child is
        ' expected back, loading as OnHold, and the malformed entries must not raise an error.
        Dim laPrevious = VMsgFlow.GetChildFlows(liParent, VMsgFlow.enFlowPosition.PreviousFlow, 30, 1, "2, x;1, 3.5").Cast(Of VMsgFlow).ToList()
        Assert.Equal(liChild2, laPrevious.Single().FlowId)
        Assert.Equal(VFlow.Flow_Status.OnHold, laPrevious.Single().FlowStatus)
        ' A step with no children gives an empty list when called with only its id.
        Assert.Empty(VMsgFlow.GetChildFlows(liChild1))
    End Sub

    <Fact>
    Public Sub M5_GetFlowOfMessageTarget_JoinsTargetsWithNamesAndDesignations()
        AddPerson(171, "Ravi$Kumar", 22)
        AddPerson(172, "Sita$Devi", 23)
        Route(1071, 171, 172, 63)

        ' Names come back with $ as a space, and both designations are joined in. Mobile is "98"
        ' followed by the person id, as AddPerson writes it.
        Dim lyRow As DataRow = New VMsgFlow().GetFlowOfMessageTarget(1071).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Ravi Kumar", CStr(lyRow("SourceName")))
        Assert.Equal("Designation 22", CStr(lyRow("SourceDesignationName")))
        Assert.Equal("Sita Devi", CStr(lyRow("TargetName")))
        Assert.Equal("Designation 23", CStr(lyRow("TargetDesignationName")))
        Assert.Equal("98172", CStr(lyRow("Mobile")))
        Assert.Equal(63, lyRow("TargetPostId"))
    End Sub

    <Fact>
    Public Sub M5_GetFlowGroup_WithAndWithoutSource()
        ' The applicant has person subclass 1, and the officer keeps the default 2.
        AddPerson(181, "Applicant 181", 20, piSubClsId:=1)
        AddPerson(182, "Officer 182", 21)
        Route(1081, 181, 182, piGroup:=2)
        Route(1081, 182, 181, piGroup:=2)
        Route(1081, 181, 182, piGroup:=3)

        Dim lyFlow As New VMsgFlow
        Assert.Equal(2, lyFlow.GetFlowGroup(1081, 2).Rows.Count)
        ' Both group-2 steps come back; with False, only the step whose target is officer 182
        ' remains.
        Dim lyOfficers As DataTable = lyFlow.GetFlowGroup(1081, 2, False)
        Assert.Equal(182, lyOfficers.Rows.Cast(Of DataRow).Single()("TargetID"))
    End Sub

    <Fact>
    Public Sub M5_GetFlowPostIdByGroup_NewestFlowWinsAndZeroWhenNone()
        AddPerson(191, "Source 191", 20)
        AddPerson(192, "Target 192", 21)
        ' Two group-2 steps with designation 31 sit at posts 71 and 72; the later one, 72, is
        ' expected, and group 3 with no steps gives 0.
        Route(1091, 191, 192, 71, piGroup:=2, piDesignation:=31)
        Route(1091, 191, 192, 72, piGroup:=2, piDesignation:=31)
        Route(1091, 191, 192, 73, piGroup:=2, piDesignation:=32)

        Dim lyFlow As New VMsgFlow
        Assert.Equal(72, lyFlow.GetFlowPostIdByGroup(1091, 31, 2))
        Assert.Equal(0, lyFlow.GetFlowPostIdByGroup(1091, 31, 3))
    End Sub

    <Fact>
    Public Sub M5_GetMaxFlowGroup_HighestGroupOrNull()
        AddPerson(201, "Source 201", 20)
        Route(1101, 201, 201, piGroup:=1)
        Route(1101, 201, 201, piGroup:=3)

        Dim lyFlow As New VMsgFlow
        Assert.Equal(3, lyFlow.GetMaxFlowGroup(1101).Rows(0)("column1"))
        ' With no steps, the single row holds DBNull rather than the table being empty.
        Assert.True(IsDBNull(lyFlow.GetMaxFlowGroup(1102).Rows(0)("column1")))
    End Sub

    ''' <summary>
    ''' GetWorkingDays returns two numbers joined by "#". The first is the working figure and the
    ''' second the elapsed hours after shifting into the working window.
    ''' </summary>
    Private Function WorkingDays(ByVal pdtInward As Date, ByVal pdtOutward As Date, Optional ByVal piOrgId As Integer = 0) As Double()
        Return New VMsgFlow().GetWorkingDays(pdtInward, pdtOutward, piOrgId).Split("#"c).Select(Function(s) CDbl(s)).ToArray()
    End Function

    <Fact>
    Public Sub M6_GetWorkingDays_ShiftsIntoWorkingWindowAndGivesFourCases()
        ' 10:00 to 15:00 is kept as it is.
        Assert.Equal({5.0, 5.0}, WorkingDays(#1/6/2025 10:00:00 AM#, #1/6/2025 3:00:00 PM#))
        ' 19 hours becomes 9.
        Assert.Equal({9.0, 19.0}, WorkingDays(#1/6/2025 4:00:00 PM#, #1/7/2025 11:00:00 AM#))
        ' 52 hours is divided by 2.6.
        Assert.Equal({20.0, 52.0}, WorkingDays(#1/6/2025 10:00:00 AM#, #1/8/2025 2:00:00 PM#))
        ' After closing moves to the next opening, before opening to that day's opening: 0 hours gives 2.
        Assert.Equal({2.0, 0.0}, WorkingDays(#1/6/2025 8:00:00 PM#, #1/7/2025 8:00:00 AM#))
        ' 07:00 moves to 10:00, 21:00 to 10:00 the next day: 24 hours.
        Dim laShifted As Double() = WorkingDays(#1/6/2025 7:00:00 AM#, #1/6/2025 9:00:00 PM#)
        Assert.Equal(24.0, laShifted(1))
        ' 24 / 2.6 is not exact, so the check compares to six decimal places.
        Assert.Equal(24 / 2.6, laShifted(0), 6)
        ' Working hours kept in 12-hour form: 3 PM is before a 6:00 PM closing.
        Run("UPDATE Org_Config SET WorkStart = '10:00 AM', WorkEnd = '6:00 PM'")
        Try
            ' Working hours written in 12-hour form must give the same 5 hours. Finally restores
            ' the 24-hour values even when the assert fails.
            Assert.Equal({5.0, 5.0}, WorkingDays(#1/6/2025 10:00:00 AM#, #1/6/2025 3:00:00 PM#))
        Finally
            Run("UPDATE Org_Config SET WorkStart = '10:00', WorkEnd = '18:00'")
        End Try
    End Sub

    <Fact>
    Public Sub M6_GetWorkingDays_SubtractsHolidaysOfTheOrganisation()
        Run("INSERT INTO Record$Holiday (HolidayId, HolidayDate, OrgID) VALUES (1, '2024-05-07', 77), (2, '2024-05-07', 78)")

        ' The span is 30 hours, from 10:00 to 16:00 the next day. A holiday on the second day for
        ' organisation 77 gives a working figure of 6, while organisation 79 has no holiday and
        ' gets 30 / 2.6.
        Assert.Equal({6.0, 30.0}, WorkingDays(#5/6/2024 10:00:00 AM#, #5/7/2024 4:00:00 PM#, 77))
        Assert.Equal({30 / 2.6, 30.0}, WorkingDays(#5/6/2024 10:00:00 AM#, #5/7/2024 4:00:00 PM#, 79))
    End Sub

    <Fact>
    Public Sub M6_GetWorkingDays_GivesZeroesWhenTheWorkingHoursCannotBeRead()
        ' A WorkStart with no minutes cannot be read as a time, and the result is expected to be
        ' "0#0" rather than an exception.
        Run("UPDATE Org_Config SET WorkStart = '10'")
        Try
            Assert.Equal("0#0", New VMsgFlow().GetWorkingDays(#1/6/2025 10:00:00 AM#, #1/6/2025 3:00:00 PM#, 0))
        Finally
            Run("UPDATE Org_Config SET WorkStart = '10:00'")
        End Try
    End Sub

    <Fact>
    Public Sub M6_GetTotalFlowTime_CountsOpenStepsUpToNow()
        AddPerson(211, "Source 211", 20)
        AddPerson(212, "Target 212", 21)
        Route(1111, 211, 212, pdtInward:=#2/2/2026 9:00:00 AM#, pdtOutward:=#2/2/2026 10:30:00 AM#)
        Dim ldtInward As Date = Now.AddDays(-2).AddHours(-3)
        ' The closed step counts 1 h 30 min, and the open step counts from 51 hours ago up to now,
        ' giving 52 h 30 min in total, or 2 days 4 hours 30 minutes.
        Route(1111, 211, 212, pdtInward:=ldtInward)

        Assert.Equal("2 Days,4 Hours,30 Minutes", New VMsgFlow().GetTotalFlowTime(1111))
    End Sub

    <Fact>
    Public Sub M6_SaveFlowGroupDuration_IsReadBackByGetFlowDuration()
        AddPerson(221, "Source 221", 20)
        AddPerson(222, "Target 222", 21)
        AddPerson(223, "Applicant 223", 21, piSubClsId:=1)
        ' The group-2 officer steps last 26 h and 12 h 45 min, together 38 h 45 min, or 1 day 14 h
        ' 45 min. The step to the subclass-1 applicant and the group-1 step are expected not to
        ' count.
        Route(1121, 221, 222, pdtInward:=#2/2/2026 9:00:00 AM#, pdtOutward:=#2/3/2026 11:00:00 AM#, piGroup:=2)
        Route(1121, 221, 222, pdtInward:=#2/4/2026 9:00:00 AM#, pdtOutward:=#2/4/2026 9:45:00 PM#, piGroup:=2)
        Route(1121, 221, 223, pdtInward:=#2/4/2026 9:00:00 AM#, pdtOutward:=#2/9/2026 9:00:00 AM#, piGroup:=2)
        Route(1121, 221, 222, pdtInward:=#2/4/2026 9:00:00 AM#, pdtOutward:=#2/9/2026 9:00:00 AM#, piGroup:=1)

        Dim lySaved As New vMsgFlowGroupDuration
        lySaved.Remarks = "group 2"
        ' SaveFlowGroupDuration fills the duration and GroupId on the object it saves, and
        ' GetFlowDuration reads back that row with its remarks.
        lySaved.SaveFlowGroupDuration(1121, 2)
        Dim lyRead As New vMsgFlowGroupDuration
        lyRead.GetFlowDuration(1121, 2)

        Assert.Equal({1, 14, 45}, {lySaved.Duration_Days, lySaved.Duration_Hrs, lySaved.Duration_Minute})
        Assert.Equal(lySaved.GroupId, lyRead.GroupId)
        Assert.Equal({1, 14, 45}, {lyRead.Duration_Days, lyRead.Duration_Hrs, lyRead.Duration_Minute})
        Assert.Equal("group 2", lyRead.Remarks)
    End Sub

    <Fact>
    Public Sub M7_GetRecommendation_ListsOfficersNewestFirstAndFiltersByType()
        AddPerson(231, "Source 231", 20)
        AddPerson(232, "Officer 232", 24)
        Dim liFirst As Integer = Route(1131, 231, 232).FlowId
        Dim liSecond As Integer = Route(1131, 231, 232).FlowId
        Run("UPDATE Message_Flow SET DocumentRecomd = -1 WHERE FlowId = " & liSecond)

        Dim lyFlow As New VMsgFlow
        Dim lyAll As DataTable = lyFlow.GetRecommendation(1131)
        ' Rows run newest first. Type 1 leaves out the step whose DocumentRecomd is -1, and type 2
        ' keeps both.
        Assert.Equal({liSecond, liFirst}, lyAll.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("FlowId"))))
        Assert.Equal("Officer 232", CStr(lyAll.Rows(0)("Name")))
        Assert.Equal("Designation 24", CStr(lyAll.Rows(0)("DesignationName")))
        Assert.Equal(liFirst, lyFlow.GetRecommendation(1131, 1).Rows.Cast(Of DataRow).Single()("FlowId"))
        Assert.Equal(2, lyFlow.GetRecommendation(1131, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub M8_EmployeeTransfer_MovesOpenFilesOfThePostToTheNewEmployee()
        AddPerson(241, "Source 241", 20)
        AddPerson(242, "Leaving 242", 25, 80)
        AddPerson(243, "Joining 243", 26)
        ' Message 1141 has State 1 and 1142 has State 3, and both are routed to the leaving person
        ' at post 80.
        Run("INSERT INTO Message (MsgID, State) VALUES (1141, 1), (1142, 3)")
        Dim liOpenFlow As Integer = Route(1141, 241, 242, 80, Now.AddHours(-5)).FlowId
        Dim liDraftFlow As Integer = Route(1142, 241, 242, 80).FlowId

        ' Only the State-1 file is expected to move. Its old step becomes Transferred with a SEND
        ' target, and a new NewFlow step from 243 targets 243 at post 80. The State-3 file stays
        ' as it was, and 243 takes post 80 and designation 25.
        Call New VMsgFlow().EmployeeTransfer(25, 80, 243)

        Assert.Equal(VFlow.Flow_Status.Transferred, New VMsgFlow(liOpenFlow).FlowStatus)
        Assert.Equal(VMsgFlowTarget.ResponderStatus.SEND, New VMsgFlowTarget(liOpenFlow).ResponderActive)
        Dim lyNew As VMsgFlow = VMsgFlow.GetFlowOfMessage(1141).Cast(Of VMsgFlow).Last()
        Assert.NotEqual(liOpenFlow, lyNew.FlowId)
        Assert.Equal(243, lyNew.MsgFlowSrcId)
        Assert.Equal(VFlow.Flow_Status.NewFlow, lyNew.FlowStatus)
        Dim lyNewTarget As New VMsgFlowTarget(lyNew.FlowId)
        Assert.Equal({243, 80}, {lyNewTarget.TargetId, lyNewTarget.TargetPostId})
        Assert.Equal(VMsgFlowTarget.ResponderStatus.ACTIVE, lyNewTarget.ResponderActive)
        Assert.Equal(VFlow.Flow_Status.NewFlow, New VMsgFlow(liDraftFlow).FlowStatus)
        Assert.Equal(VMsgFlowTarget.ResponderStatus.ACTIVE, New VMsgFlowTarget(liDraftFlow).ResponderActive)
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM Message_Flow WHERE MsgId = 1142"))
        Dim lyPerson As DataRow = Rows("SELECT PostId, DesignId FROM Person WHERE PersonID = 243")(0)
        Assert.Equal({80, 25}, {CInt(lyPerson("PostId")), CInt(lyPerson("DesignId"))})
        ' A file whose message has no State stops the transfer, and the caller is told.
        Run("INSERT INTO Message (MsgID) VALUES (1143)")
        Route(1143, 241, 242, 81)
        Assert.Throws(Of InvalidCastException)(Function() New VMsgFlow().EmployeeTransfer(25, 81, 243))
    End Sub

End Class
