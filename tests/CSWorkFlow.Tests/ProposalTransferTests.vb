''' <summary>
''' Exercises B_Proposal_Transfer against a test database: saving transfer proposals and reading
''' them back, listing posts open for transfer, counting pending files, and moving an outgoing
''' officer's message flows and action items to the joining officer. Propose saves a proposal, and
''' OpenItem inserts a Message row and creates a flow with one active target. SetUpOffice builds one
''' office's files from these, and AssertMoved checks them after the transfer. Each transfer test
''' therefore calls SetUpOffice, then inserts the template or project rows that tie messages to the
''' office, then transfers, then asserts. Each test works in its own id range (81xx, 82xx, ...), so
''' its rows stay apart from other tests' rows in the shared tables.
''' </summary>
Public Class ProposalTransferTests

    ''' <summary>
    ''' Every proposal belongs to employee 801 and starts at one fixed time. The area type defaults
    ''' to 1, and GetTransferList ignores it unless piAreaType is passed.
    ''' </summary>
    Private Function Propose(ByVal piDesignation As Integer, ByVal piPost As Integer, ByVal piOffice As Integer, Optional ByVal piAreaType As Short = 1) As B_Proposal_Transfer
        Dim lyProposal As New B_Proposal_Transfer
        lyProposal.DesignationId = piDesignation
        lyProposal.PostId = piPost
        lyProposal.EmployeeId = 801
        lyProposal.OfficeId = piOffice
        lyProposal.Startdate = #5/4/2026 10:00:00 AM#
        lyProposal.AreaType = piAreaType
        lyProposal.Save()
        Return lyProposal
    End Function

    ''' <summary>
    ''' A message in the given state with one flow whose single target is open for the post.
    ''' </summary>
    Private Function OpenItem(ByVal piMsgId As Integer, ByVal piState As Integer, ByVal piTarget As Integer, ByVal piPost As Integer, Optional ByVal piDesignation As Integer = 0) As Integer
        ' MsgSrcID is set to the target, so the message's source and its open target are the same
        ' person; AssertMoved reads MsgSrcID back as one of four owners.
        Run("INSERT INTO Message (MsgID, State, MsgSrcID) VALUES (" & piMsgId & ", " & piState & ", " & piTarget & ")")
        Dim lyTarget As New VMsgFlowTarget
        lyTarget.TargetId = piTarget
        lyTarget.TargetPostId = piPost
        lyTarget.ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
        Dim lyFlow As New VMsgFlow
        lyFlow.MsgId = piMsgId
        ' Every flow's source is 803, which is why AssertMoved expects 803 to remain on the other
        ' officer's untouched action.
        lyFlow.MsgFlowSrcId = 803
        lyFlow.InwardNo = "P-" & piMsgId
        lyFlow.InwardDate = Now.AddHours(-3)
        lyFlow.TargetDesignationID = piDesignation
        lyFlow.Targets = New ArrayList From {lyTarget}
        lyFlow.Create()
        Return lyFlow.FlowId
    End Function

    <Fact>
    Public Sub T1_RecordAndListProposals()
        ' Posts 180 and 181 have OrderReferance 1 and post 182 has 2; all three lie in location
        ' 80.
        Run("INSERT INTO Designation VALUES (81, 'Junior Engineer')", "INSERT INTO Record$Location VALUES (80, 'North Ward'), (82, 'South Ward')",
            "INSERT INTO Mst_Post (ID, PostName, DesignationId, OrderReferance) VALUES (180, 'JE North 1', 81, 1), (181, 'JE North 2', 81, 1), (182, 'JE North 3', 81, 2)",
            "INSERT INTO Mst_PostArea VALUES (180, 80), (181, 80), (182, 80)")
        AddPerson(811, "Kiran$More", 81, 180)
        Dim lyFirst As B_Proposal_Transfer = Propose(81, 180, 80)
        Propose(81, 181, 82, 2)
        Assert.True(lyFirst.Id > 0)

        Dim lyLoaded As New B_Proposal_Transfer
        ' GetMyDetail finds a proposal by designation, post and office; a new proposal's
        ' IsTransfer is 0.
        lyLoaded.GetMyDetail(81, 180, 80)
        Assert.Equal({lyFirst.Id, 81, 180, 801, 80, 0}, {lyLoaded.Id, lyLoaded.DesignationId, lyLoaded.PostId, lyLoaded.EmployeeId, lyLoaded.OfficeId, lyLoaded.IsTransfer})
        Assert.Equal(#5/4/2026 10:00:00 AM#, lyLoaded.Startdate)
        ' A lookup that finds nothing resets Id to 0 instead of keeping the earlier value.
        lyLoaded.GetMyDetail(81, 180, 99)
        Assert.Equal(0, lyLoaded.Id)

        Dim Posts = Function(pyTable As DataTable) pyTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PostId"))).OrderBy(Function(i) i).ToArray()
        ' Offices are passed as list text; spaces and single-quoted items are accepted.
        Assert.Equal({180, 181}, Posts(lyFirst.GetTransferList(81, "80, '82'")))
        ' With piAreaType 2 only post 181, saved with area type 2, remains.
        Assert.Equal({181}, Posts(lyFirst.GetTransferList(81, "80,82", piAreaType:=2)))
        ' Text that goes beyond a list of office ids makes the method return Nothing.
        Assert.Null(lyFirst.GetTransferList(81, "80,82) OR (1=1"))
        Assert.Contains(lyFirst.GetDistinctDesignationst().Rows.Cast(Of DataRow), Function(r) CStr(r("DesignationName")) = "Junior Engineer")
        Assert.Equal({"North Ward", "South Ward"}, lyFirst.GetOfficesByDesignation(81).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LocationName"))).OrderBy(Function(s) s))

        ' Update marks the proposal for post 180 as transferred: it drops out of the default list,
        ' appears with piIsTransfer 1, gets an Enddate, and North Ward leaves the office list.
        lyFirst.Update(81, 80, 180)
        Assert.Equal({181}, Posts(lyFirst.GetTransferList(81, "80,82")))
        Assert.Equal({180}, Posts(lyFirst.GetTransferList(81, "80,82", piIsTransfer:=1)))
        ' Only a year after 1900 is required, so any real date Update writes passes.
        Assert.True(CDate(Value("SELECT Enddate FROM B_Proposal_Transfer WHERE Id = " & lyFirst.Id)).Year > 1900)
        Assert.Equal({"South Ward"}, lyFirst.GetOfficesByDesignation(81).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LocationName"))))

        ' Arguments are designation 81, location 80, old post 180, old person 811 and 1; the 1
        ' returns posts 180 and 181, while 0 returns all three, post 182 included.
        Dim lyPosts As DataTable = lyFirst.GetLisForTransferEmp(81, 80, 180, 811, 1)
        Assert.Equal({"180:KiranMore", "181:"}, lyPosts.Rows.Cast(Of DataRow).Select(Function(r) r("Id") & ":" & r("Name")).OrderBy(Function(s) s))
        Assert.Equal({"JE North 1", "KiranMore"}, {CStr(lyPosts.Rows(0)("OldPostName")), CStr(lyPosts.Rows(0)("OldPerson"))})
        Assert.Equal(3, lyFirst.GetLisForTransferEmp(81, 80, 999, 999, 0).Rows.Count)
        ' An unknown old post and person give OldPerson as empty text; CStr would throw if the
        ' column held DBNull.
        Assert.Equal("", CStr(lyFirst.GetLisForTransferEmp(81, 80, 999, 999, 0).Rows(0)("OldPerson")))
    End Sub

    <Fact>
    Public Sub T1_GetPendingTransferFileCount_CountsOpenTargetsOfThePostInTheOffice()
        OpenItem(8101, 1, 812, 183)
        OpenItem(8102, 1, 812, 183)
        Dim liClosed As Integer = OpenItem(8103, 1, 812, 183)
        OpenItem(8104, 1, 812, 184)
        Run("UPDATE Message_Flow_Target SET ResponderActive = 4 WHERE FlowId = " & liClosed,
            "INSERT INTO ELLANO_TemplateProposals (DocId, AreaCode) VALUES (8101, 83), (8102, 84), (8103, 83), (8104, 83)")

        ' Only message 8101 counts: 8102 lies in area 84, 8103's target is closed with
        ' ResponderActive 4, and 8104's target is at post 184, so area 83, post 183 gives 1.
        Assert.Equal(1L, New B_Proposal_Transfer().GetPendingTransferFileCount(83, 183, 1))
    End Sub

    ''' <summary>
    ''' The files of the outgoing officer 821 (post 190) in office piOffice: an open item whose
    ''' action record 821 owns, a draft, and an item at another post whose action record 821 owns;
    ''' and an open item of another officer 823 (post 194) whose action record 823 owns.
    ''' </summary>
    Private Function SetUpOffice(ByVal piBase As Integer) As Integer()
        ' Ids follow from the base: with 8200 the outgoing officer is 821 at post 190, the joining
        ' one 822 at post 191, the other officer 823, and the office 8200 \ 100 = 82.
        AddPerson(piBase \ 10 + 1, "Leaving", 82, 190)
        AddPerson(piBase \ 10 + 2, "Joining", 83, 191)
        Dim liOut As Integer = piBase \ 10 + 1
        ' Only these three flows are returned, in the order AssertMoved indexes them: open at post
        ' 190, draft in state 3, open at post 192.
        Dim laFlows As Integer() = {OpenItem(piBase + 1, 1, liOut, 190), OpenItem(piBase + 2, 3, liOut, 190), OpenItem(piBase + 4, 1, liOut, 192)}
        Dim liOther As Integer = piBase \ 10 + 3
        ' These sit at post 193 but belong to 821 through the action items inserted below, so
        ' ownership alone has to move them.
        OpenItem(piBase + 3, 1, liOut, 193)
        OpenItem(piBase + 5, 1, liOut, 193)
        OpenItem(piBase + 6, 1, liOther, 194)
        OpenItem(piBase + 7, 1, liOther, 195)
        Run("INSERT INTO Message$ActionItem VALUES (" & (piBase + 3) & ", " & liOut & "), (" & (piBase + 5) & ", " & liOut & "), (" & (piBase + 7) & ", " & liOther & ")")
        ' A proposal of designation 83 for the vacated post 190; AssertMoved expects its
        ' IsTransfer to become 1.
        Propose(83, 190, piBase \ 100)
        Return laFlows
    End Function

    Private Sub AssertMoved(ByVal piBase As Integer, ByVal paFlows As Integer())
        Dim liOut As Integer = piBase \ 10 + 1, liIn As Integer = piBase \ 10 + 2
        ' The open flow at post 190 ends Transferred with its target at SEND. A new flow for the
        ' same message is appended from the joining officer at post 191, designation 83, targeting
        ' that officer as ACTIVE.
        Assert.Equal(VFlow.Flow_Status.Transferred, New VMsgFlow(paFlows(0)).FlowStatus)
        Assert.Equal(VMsgFlowTarget.ResponderStatus.SEND, New VMsgFlowTarget(paFlows(0)).ResponderActive)
        Dim lyNew As VMsgFlow = VMsgFlow.GetFlowOfMessage(piBase + 1).Cast(Of VMsgFlow).Last()
        Assert.Equal({CLng(liIn), 191L, 83L}, {lyNew.MsgFlowSrcId, CLng(lyNew.MsgFlowSrcPostId), lyNew.TargetDesignationID})
        Dim lyNewTarget As New VMsgFlowTarget(lyNew.FlowId)
        Assert.Equal({liIn, 191}, {lyNewTarget.TargetId, lyNewTarget.TargetPostId})
        Assert.Equal(VMsgFlowTarget.ResponderStatus.ACTIVE, lyNewTarget.ResponderActive)

        ' A draft gets no new flow: its single target is retargeted to the joining officer and
        ' left IDEAL.
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM Message_Flow WHERE MsgId = " & (piBase + 2)))
        Dim lyDraft As New VMsgFlowTarget(paFlows(1))
        Assert.Equal({liIn, 191}, {lyDraft.TargetId, lyDraft.TargetPostId})
        Assert.Equal(VMsgFlowTarget.ResponderStatus.IDEAL, lyDraft.ResponderActive)
        ' The flow at post 192 keeps 821, so only the vacated post's files move by post.
        Assert.Equal(liOut, New VMsgFlowTarget(paFlows(2)).TargetId)

        ' Collects, for one action number, the message source, flow source, target and action
        ' assignee.
        Dim Owners = Function(liAction As Integer) New Object() {Value("SELECT MsgSrcID FROM Message WHERE MsgID = " & liAction), Value("SELECT MsgFlowSrcId FROM Message_Flow WHERE MsgId = " & liAction),
                                                                 Value("SELECT TargetId FROM Message_Flow_Target WHERE MsgId = " & liAction), Value("SELECT AssignTo FROM Message$ActionItem WHERE ActionID = " & liAction)}
        ' Actions 3 and 5, assigned to 821, move in all four places to the joining officer.
        Assert.Equal({liIn, liIn, liIn, liIn}, Owners(piBase + 3))
        Assert.Equal({liIn, liIn, liIn, liIn}, Owners(piBase + 5))
        ' Action 7 of officer 823 stays with 823, and its flow source stays OpenItem's 803.
        Assert.Equal({liIn + 1, 803, liIn + 1, liIn + 1}, Owners(piBase + 7))
        Assert.Equal(1, Value("SELECT IsTransfer FROM B_Proposal_Transfer WHERE PostId = 190 AND OfficeId = " & piBase \ 100))
    End Sub

    <Fact>
    Public Sub T2_FileTransfer_ForAnOfficeInTemplateProposals()
        Dim laFlows As Integer() = SetUpOffice(8200)
        ' Template rows tie messages to area 82 and to actions; the link from 8206 to 8207 reaches
        ' the other officer's action, which must stay put.
        Run("INSERT INTO ELLANO_TemplateProposals (DocId, AreaCode, ActionId) VALUES (8201, 82, 8205), (8202, 82, 0), (8204, 82, 8203), (8206, 82, 8207)")

        Assert.True(New B_Proposal_Transfer().FileTransfer(82, 190, 822, 191, 83, 1))

        AssertMoved(8200, laFlows)
        ' A post with no open files names no outgoing officer, so even a sourceless action stays.
        Run("UPDATE Message SET MsgSrcID = NULL WHERE MsgID = 8207")
        Assert.True(New B_Proposal_Transfer().FileTransfer(82, 199, 822, 191, 83, 1))
        Assert.Equal(823, Value("SELECT AssignTo FROM Message$ActionItem WHERE ActionID = 8207"))
    End Sub

    <Fact>
    Public Sub T2_FileTransfer_ForAnOfficeInProjectDetails()
        ' Template rows left by other tests are cleared, so office 83's files can be found only
        ' through B_ProjectDetails.
        Run("DELETE FROM ELLANO_TemplateProposals")
        Dim laFlows As Integer() = SetUpOffice(8300)
        Run("INSERT INTO B_ProjectDetails (DocId, CreatedOfficeId, ActionId) VALUES (8301, 83, 8305), (8302, 83, 0), (8304, 83, 8303), (8306, 83, 8307)")

        Assert.True(New B_Proposal_Transfer().FileTransfer(83, 190, 832, 191, 83, 1))

        AssertMoved(8300, laFlows)
    End Sub

    <Fact>
    Public Sub T3_FileUpdate_MovesTemplateProposalsBetweenOffices()
        Run("INSERT INTO ELLANO_TemplateProposals (DocId, AreaCode) VALUES (8401, 84), (8402, 84), (8403, 85)")
        Dim lyTransfer As New B_Proposal_Transfer

        ' Rows of area 84 move to 86 through the named column, so both 8401 and 8402 now read 86.
        Assert.True(lyTransfer.FileUpdate(84, 86, "AreaCode", "AreaCode"))
        Assert.Equal(2L, Value("SELECT COUNT(*) FROM ELLANO_TemplateProposals WHERE AreaCode = 86"))
        ' A column argument that is more than a bare name, or is qualified, makes it return False
        ' and leaves 8403 in area 85.
        Assert.False(lyTransfer.FileUpdate(85, 86, "AreaCode", "AreaCode=85 OR AreaCode"))
        Assert.False(lyTransfer.FileUpdate(85, 86, "dbo.AreaCode", "AreaCode"))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM ELLANO_TemplateProposals WHERE AreaCode = 85"))
    End Sub

    <Fact>
    Public Sub T3_ProposalTransfer_RunsTheProcedureForNumericAndTextStatus()
        Dim laFlows As Integer() = {OpenItem(8501, 1, 851, 195, 85), OpenItem(8502, 1, 851, 195, 85), OpenItem(8503, 1, 851, 195, 85), OpenItem(8504, 1, 851, 195, 86)}
        Run("INSERT INTO B_ProjectDetails (DocId, CreatedOfficeId, DeptId, ProposalStatus) VALUES (8501, 85, 3, '12'), (8502, 85, 3, 'Open'), (8503, 85, 4, '12'), (8504, 85, 3, '12')")
        Dim lyTransfer As New B_Proposal_Transfer
        Dim Targets = Function() laFlows.Select(Function(f) New VMsgFlowTarget(f).TargetId & "/" & New VMsgFlowTarget(f).TargetPostId).ToArray()

        ' Only 8501 matches office 85, department 3, status '12' and designation 85, so only its
        ' target moves to 852 at post 196.
        Assert.True(lyTransfer.ProposalTransfer(85, 85, 196, 852, "12", 3))
        Assert.Equal({"852/196", "851/195", "851/195", "851/195"}, Targets())
        ' A text status selects 8502 the same way; 8503 (department 4) and 8504 (designation 86)
        ' never move.
        Assert.True(lyTransfer.ProposalTransfer(85, 85, 197, 853, "Open", 3))
        Assert.Equal({"852/196", "853/197", "851/195", "851/195"}, Targets())
    End Sub

End Class
