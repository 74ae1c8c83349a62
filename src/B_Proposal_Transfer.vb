' Stores and queries B_Proposal_Transfer rows, each linking a designation, post and office to an
' employee with an IsTransfer flag, a date range and an area type. It also moves in-progress
' message files from one post holder to another. Save and Update write rows, GetMyDetail and
' Ini_Details load one row into the private fields, and the list functions return DataTables built
' from joined queries. FileTransfer repoints open message flows and action records to a new person
' and post, then calls Update to close the matching proposal row. FileUpdate and ProposalTransfer
' rewrite office columns or run a stored procedure. Every public function logs exceptions through
' ErrorLog and does not rethrow them, so callers get Nothing, False or unchanged fields instead.
Imports System
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

Public Class B_Proposal_Transfer

    ' Private Data Variables
    Private miId As Integer
    ''' <summary>
    ''' The fields mirror the B_Proposal_Transfer columns one for one. Save writes all of them
    ''' except miId, and Ini_Details fills all of them from a row.
    ''' </summary>
    Private miDesignationId As Integer
    Private miPostId As Integer
    Private miEmployeeId As Integer
    Private miOfficeId As Integer
    ''' <summary>
    ''' Update writes 1 to this column. GetDistinctDesignationst and GetOfficesByDesignation return
    ''' only rows where it is still 0.
    ''' </summary>
    Private miIsTransfer As Short
    Private mdtStartdate As Date
    Private mdtEnddate As Date
    ''' <summary>
    ''' GetTransferList filters on AreaType only when its argument is above 0, so there 0 matches
    ''' any area.
    ''' </summary>
    Private miAreaType As Short
    ''' <summary>
    ''' Connection key passed to the data-access helpers for this table. FileTransfer and
    ''' ProposalTransfer also use the literal key "DataSource", and they join tables from both
    ''' databases by name through GetDatabaseName.
    ''' </summary>
    Public Const TCDataSource As String = "TCDataSource"

    Property Id() As Integer
        Get
            Return miId
        End Get
        Set(ByVal value As Integer)
            miId = value
        End Set
    End Property
    Property DesignationId() As Integer
        Get
            Return miDesignationId
        End Get
        Set(ByVal value As Integer)
            miDesignationId = value
        End Set
    End Property
    Property PostId() As Integer
        Get
            Return miPostId
        End Get
        Set(ByVal value As Integer)
            miPostId = value
        End Set
    End Property
    Property EmployeeId() As Integer
        Get
            Return miEmployeeId
        End Get
        Set(ByVal value As Integer)
            miEmployeeId = value
        End Set
    End Property
    Property OfficeId() As Integer
        Get
            Return miOfficeId
        End Get
        Set(ByVal value As Integer)
            miOfficeId = value
        End Set
    End Property
    Property IsTransfer() As Integer
        Get
            Return miIsTransfer
        End Get
        Set(ByVal value As Integer)
            ' CType narrows the Integer to Short. A value of 1 is stored as 1, but 40000 throws
            ' OverflowException and the field keeps its old value.
            miIsTransfer = CType(value, Short)
        End Set
    End Property
    Property Startdate() As Date
        Get
            Return mdtStartdate
        End Get
        Set(ByVal value As Date)
            mdtStartdate = value
        End Set
    End Property
    Property Enddate() As Date
        Get
            Return mdtEnddate
        End Get
        Set(ByVal value As Date)
            mdtEnddate = value
        End Set
    End Property
    Property AreaType() As Short
        Get
            Return miAreaType
        End Get
        Set(ByVal value As Short)
            miAreaType = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts the current field values as a new row and sets miId to whatever AddData returns,
    ''' because Id is not in the column list. The dates go through GetQuote and the numbers are
    ''' concatenated as they are. If the insert throws, the error is logged and miId keeps its
    ''' previous value.
    ''' </summary>
    Public Function Save()
        Try
            Dim lsSql As String

            lsSql = "Insert Into B_Proposal_Transfer (" & _
                    "DesignationId, " & _
                    "PostId, " & _
                    "EmployeeId, " & _
                    "OfficeId, " & _
                    "IsTransfer, " & _
                    "Startdate, " & _
                    "Enddate, " & _
                    "AreaType" & _
                    ")  Values (" & _
                    miDesignationId & "," & _
                    miPostId & "," & _
                    miEmployeeId & "," & _
                    miOfficeId & "," & _
                    miIsTransfer & "," & _
                    GetQuote(mdtStartdate, False) & "," & _
                    GetQuote(mdtEnddate, False) & "," & _
                    miAreaType & ")"
            miId = AddData(lsSql, "B_Proposal_Transfer", TCDataSource, Nothing)
        Catch ex As Exception
            ErrorLog(Today, "RALNETEC.BPAMS.FormTemplates", "B_Proposal_Transfer", "Save", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets IsTransfer to 1 and Enddate to the current date and time on every row that matches all
    ''' three keys; the loaded fields are not used. The argument order is designation, office, post,
    ''' which differs from GetMyDetail's designation, post, office. FileTransfer calls this last,
    ''' passing the new designation and the old target post.
    ''' </summary>
    Public Function Update(ByVal piDesignId As Integer, ByVal piOfficeId As Integer, ByVal piPostId As Integer)

        Try
            Dim lsSql As String

            lsSql = "Update B_Proposal_Transfer Set " & _
                    "IsTransfer=1," & _
                    "Enddate=" & GetQuote(Now, False) & _
                    " Where DesignationId=" & piDesignId & " And OfficeId=" & piOfficeId & " And PostId=" & piPostId
            UpdateData(lsSql, TCDataSource, Nothing)

        Catch ex As Exception
            ErrorLog(Today, "RALNETEC.BPAMS.FormTemplates", "B_Proposal_Transfer", "Update", ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads the first matching row into this instance through Ini_Details. The query has no
    ''' ordering, so with several matches the others are ignored. When nothing matches, only miId is
    ''' reset to 0 and the other fields keep their earlier values, so Id = 0 is the only sign of a
    ''' miss.
    ''' </summary>
    Public Function GetMyDetail(ByVal piDesignationId As Integer, ByVal piPostId As Integer, ByVal piOfficeId As Integer)
        Dim lsSQL As String
        Dim lodt As DataSet
        Try
            Try


                lsSQL = "Select Id, DesignationId, PostId, EmployeeId, OfficeId, IsTransfer, Startdate, Enddate, AreaType From B_Proposal_Transfer Where DesignationId =" & piDesignationId & " And Postid=" & piPostId & " And OfficeId =" & piOfficeId
                lodt = GetData(lsSQL, "", Nothing, TCDataSource, Nothing)
                If lodt.Tables(0).Rows.Count <> 0 Then
                    Ini_Details(lodt.Tables(0).Rows(0))
                Else
                    miId = 0
                End If

            Catch ex As Exception
                ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetMyDetail", ex.Message)
            End Try
        Finally
            lodt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns through the properties, so IsTransfer passes through its narrowing setter. A DBNull
    ''' in any column makes CType throw InvalidCastException, which GetMyDetail logs. Properties
    ''' assigned before the failing column keep their new values.
    ''' </summary>
    Friend Sub Ini_Details(ByVal pyDataRow As DataRow)
        With Me
            .Id = CType(pyDataRow("Id"), Integer)
            .DesignationId = CType(pyDataRow("DesignationId"), Integer)
            .PostId = CType(pyDataRow("PostId"), Integer)
            .EmployeeId = CType(pyDataRow("EmployeeId"), Integer)
            .OfficeId = CType(pyDataRow("OfficeId"), Integer)
            .IsTransfer = CType(pyDataRow("IsTransfer"), Integer)
            .Startdate = CType(pyDataRow("Startdate"), Date)
            .Enddate = CType(pyDataRow("Enddate"), Date)
            .AreaType = CType(pyDataRow("AreaType"), Short)

        End With
    End Sub
    ''' <summary>
    ''' psOfficeId is a comma-separated list of office ids that ToIdList normalises for the IN
    ''' clause. IsTransfer is always filtered, while PostId and AreaType are filtered only above 0.
    ''' Example: (5, " 3,'8'", 0, 0, 2) selects DesignationId =5 And OfficeId IN (3,8) And
    ''' IsTransfer=0 And AreaType=2.
    ''' </summary>
    Public Function GetTransferList(ByVal piDesignationId As Integer, ByVal psOfficeId As String, Optional ByVal piPostId As Integer = 0, Optional ByVal piIsTransfer As Short = 0, Optional ByVal piAreaType As Short = 0) As DataTable
        Dim lsSQL As String
        Dim ldtbList As DataTable

        Try
            Try


                lsSQL = "Select Id, DesignationId, PostId, EmployeeId, OfficeId, IsTransfer, Startdate, Enddate, AreaType From B_Proposal_Transfer Where DesignationId =" & piDesignationId & " And OfficeId IN (" & ToIdList(psOfficeId) & ")"

                lsSQL += " And IsTransfer=" & piIsTransfer
                If piPostId > 0 Then
                    lsSQL += " And Postid=" & piPostId
                End If
                If piAreaType > 0 Then
                    lsSQL += " And AreaType=" & piAreaType
                End If


                ' If ToIdList or the query throws, the handler logs the error and the function
                ' ends without a Return, so the caller receives Nothing.
                ldtbList = GetData(lsSQL, "", Nothing, TCDataSource, Nothing).Tables(0)
                Return ldtbList
            Catch ex As Exception
                ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetList", ex.Message)
            End Try
        Finally
            ' The return value is already taken before Finally clears the local, so the caller
            ' still gets the table.
            ldtbList = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists each designation that has at least one proposal row with IsTransfer 0, with its name
    ''' from Designation. Distinct collapses repeats across offices and posts.
    ''' </summary>
    Public Function GetDistinctDesignationst() As DataTable
        Dim lsSQL As String
        Dim ldtbList As DataTable
        Try
            lsSQL = " Select Distinct Dsg.DesignationId, Dsg.DesignationName from B_Proposal_Transfer PT Inner Join Designation Dsg On Dsg.DesignationId=PT.DesignationId Where IsTransfer=0 "
            ldtbList = GetData(lsSQL, "", Nothing, TCDataSource, Nothing).Tables(0)
            Return ldtbList
        Catch ex As Exception
            ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetDistinctDesignationst", ex.Message)
        Finally
            ldtbList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the offices that have an IsTransfer 0 proposal for the designation, each once, with
    ''' the name from Record$Location where LocationId equals OfficeId. The inner join drops offices
    ''' that have no Record$Location row.
    ''' </summary>
    Public Function GetOfficesByDesignation(ByVal piDesignationId As Integer) As DataTable
        Dim lsSQL As String
        Dim ldtbList As DataTable
        Try
            lsSQL = " Select Distinct PT.OfficeId, RL.LocationName from B_Proposal_Transfer PT Inner Join Record$Location RL On RL.LocationId=PT.OfficeId Where IsTransfer=0 And PT.DesignationId=" & piDesignationId
            ldtbList = GetData(lsSQL, "", Nothing, TCDataSource, Nothing).Tables(0)
            Return ldtbList
        Catch ex As Exception
            ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetOfficesByDesignation", ex.Message)
        Finally
            ldtbList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the designation's posts linked to the location through Mst_PostArea, with whoever
    ''' holds each post. The left join gives one row per person on a post, or one row with an empty
    ''' Name and a null PersonId when nobody holds it. OldPostName and OldPerson are scalar
    ''' subqueries repeated on every row; they are empty when there is no match, and '$' is removed
    ''' from names.
    ''' </summary>
    Public Function GetLisForTransferEmp(ByVal piDesignationId As Integer, ByVal OfficeId As Integer, ByVal OldPostId As Integer, ByVal OldEmpId As Integer, ByVal piAreaType As Short) As DataTable
        Dim lsSQL As String
        Dim ldtbList As DataTable
        Try
            lsSQL = " Select MP.Id, PostName, Replace(Isnull(P.Name,''),'$','') as Name, P.PersonId ,  " & _
                    "Isnull((Select PostName From Mst_Post Where ID=" & OldPostId & "),'') as OldPostName,  " & _
                    "ISnull((Select Replace(Isnull(Name,''),'$','') From Person Where PersonId=" & OldEmpId & "),'') as OldPerson  " & _
                    "From Mst_Post MP  " & _
                    "Inner Join Mst_PostArea MA On MA.PostId=MP.ID  " & _
                    "Left Outer Join Person P On p.PostId=MP.Id  " & _
                    "Where DesignationId=" & piDesignationId & " And MA.LocationId=" & OfficeId
            ' Area type 0 or below returns posts of every OrderReferance; a value above 0 must
            ' equal MP.OrderReferance.
            If piAreaType > 0 Then
                lsSQL += " And MP.OrderReferance=" & piAreaType
            End If
            ldtbList = GetData(lsSQL, "", Nothing, TCDataSource, Nothing).Tables(0)
            Return ldtbList
        Catch ex As Exception
            ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetOfficesByDesignation", ex.Message)
        Finally
            ldtbList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Counts open targets (ResponderActive 1, 2 or 3) for the post in the office. This is the same
    ''' filter the first query in FileTransfer uses when ELLANO_TemplateProposals has rows.
    ''' </summary>
    Public Function GetPendingTransferFileCount(ByVal piOfficeId As Integer, ByVal piTargetPostId As Integer, ByVal piAreaType As Integer)
        Dim lsSQL As String
        Try
            Try


                ' Proposals link to messages by BP.DocId = Msg.MsgId and to targets by MsgId. A
                ' message with several open target rows on this post is therefore counted once per
                ' row.
                lsSQL = " Select Count(*) from ELLANO_TemplateProposals BP Inner Join Message Msg On Msg.MsgId=BP.DocId Inner Join Message_Flow_Target MF On MF.MsgId=Msg.MsgId Where BP.AreaCode=" & piOfficeId & " And MF.TargetPostId=" & piTargetPostId & " And MF.ResponderActive IN ('1','2','3')"

                ' GetValue's result is returned as it is. If the query throws, the handler logs
                ' the error and the function ends without a Return, which yields Nothing.
                Return GetValue(lsSQL, TCDataSource, Nothing)

            Catch ex As Exception
                ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "GetPendingTransferFileCount", ex.Message)
            End Try
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Moves every open flow target on piTargetPostID in the office to the new person and post. It
    ''' then moves the action records whose source is the outgoing target, and finally closes the
    ''' proposal through Update. It returns True when every step completes. If any step throws, it
    ''' logs the error, calls RollBackTrans and returns False.
    ''' </summary>
    Public Function FileTransfer(ByVal piOfficeId As Integer, ByVal piTargetPostID As Integer, ByVal piNewTargetID As Integer, ByVal piNewPostID As Integer, ByVal piNewDesgID As Integer, ByVal piAreaType As Integer) As Boolean
        Dim lvFlow As VMsgFlow
        Dim lvFlowTGT As VMsgFlowTarget

        Dim lsSql As String
        Dim ldtbList As DataSet

        Dim lbResult As Boolean
        Dim liFlowId As Integer

        Dim liTargetID As Integer

        Dim liCount As Integer
        Dim liRow As Integer

        Dim liActionId As Integer
        Dim liMsgSrcID As Integer
        Try
            ' This counts the whole table with no office filter. Any row at all selects the
            ' ELLANO_TemplateProposals query matched on AreaCode. Otherwise the B_ProjectDetails
            ' query matched on CreatedOfficeId is used.
            lsSql = "Select Count(*) from ELLANO_TemplateProposals "
            liCount = GetValue(lsSql, "DataSource", Nothing)
            ' The two queries differ only in the proposal table and its office column, AreaCode or
            ' CreatedOfficeId. Only the ELLANO_TemplateProposals query also selects BP.ActionId,
            ' which the first pass does not read.
            If liCount > 0 Then
                lsSql = "Select MFT.FlowID, Msg.MsgID, MFT.TargetID, MFT.TargetPostID, MFT.ResponderActive,MF.InwardNO, MF.FlowOrder, MF.PREVFLOWID , BP.ActionId,  MF.MSGFLOWSRCID, MF.FLOWSTATUS, MF.FLOWSEQUENCENO, Msg.State" & _
                        " FROM " & GetDatabaseName("DataSource") & "." & DBUser & "Message Msg " & _
                        " Inner Join " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow MF On MF.MsgID=Msg.MsgID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "Message_Flow_Target MFT On MFT.FlowID=MF.FlowID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "ELLANO_TemplateProposals BP On BP.DocId=Msg.MsgId " & _
                        " Where MFT.ResponderActive IN ('1', '2', '3') " & _
                        " And MFT.TargetPostID=" & piTargetPostID & _
                        " And BP.AreaCode=" & piOfficeId

            Else
                lsSql = "Select MFT.FlowID, Msg.MsgID, MFT.TargetID, MFT.TargetPostID, MFT.ResponderActive,MF.InwardNO, MF.FlowOrder, MF.PREVFLOWID , MF.MSGFLOWSRCID, MF.FLOWSTATUS, MF.FLOWSEQUENCENO, Msg.State" & _
                        " FROM " & GetDatabaseName("DataSource") & "." & DBUser & "Message Msg " & _
                        " Inner Join " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow MF On MF.MsgID=Msg.MsgID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "Message_Flow_Target MFT On MFT.FlowID=MF.FlowID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "B_ProjectDetails BP On BP.DocId=Msg.MsgId " & _
                        " Where MFT.ResponderActive IN ('1', '2', '3') " & _
                        " And MFT.TargetPostID=" & piTargetPostID & _
                        " And BP.CreatedOfficeId=" & piOfficeId

            End If

            ' Both branches return FlowID, MsgID, TargetID, State and the copied flow columns, so
            ' rows from either source follow the same loop.
            ldtbList = GetData(lsSql, "", Nothing, TCDataSource, Nothing)

            ' File transfer logic with Flow Transfer 
            ' starts here
            If ldtbList.Tables(0).Rows.Count > 0 Then
                ' The outgoing target, whose action records the second pass moves.
                liTargetID = ldtbList.Tables(0).Rows(0).Item("TargetID")
                ' Every flow change for the listed rows runs between BeginTrans and CommitTrans on
                ' the "DataSource" key. The catch block rolls back on that same key.
                lbResult = BeginTrans("DataSource")
                For liRow = 0 To ldtbList.Tables(0).Rows.Count - 1
                    ' Rows with State 3 take the in-place branch below. Every other state closes
                    ' the old flow and builds a replacement.
                    If ldtbList.Tables(0).Rows(liRow).Item("State") <> 3 Then
                        ' Flow Transfer to Target from same Office
                        ' DeActivate Previous Flow and its sent targets
                        ' Create New Message Flow 
                        ' Create a Flow for Target 
                        lvFlow = New VMsgFlow(ldtbList.Tables(0).Rows(liRow).Item("FlowID"))
                        ' Loading by FlowID and calling Update marks the old flow Transferred,
                        ' with the current time as its outward date, before any replacement
                        ' exists.
                        With lvFlow
                            .OutwardDate = Now
                            .FlowStatus = VFlow.Flow_Status.Transferred
                            .Remarks = "File Transfer"
                            .Update()
                        End With
                        lvFlow = Nothing
                        ' The target loaded by the same FlowID is set to SEND on the old flow.
                        lvFlowTGT = New VMsgFlowTarget(ldtbList.Tables(0).Rows(liRow).Item("FlowID"))
                        With lvFlowTGT
                            .ResponderActive = VMsgFlowTarget.ResponderStatus.SEND
                            .Update()
                        End With
                        lvFlowTGT = Nothing
                        ' Intransaction Flow 
                        lvFlow = New VMsgFlow

                        lvFlowTGT = New VMsgFlowTarget
                        ' The new flow copies MsgId, FlowOrder, InwardNo, PrevFlowId and
                        ' FlowSequenceNo from the old row, so it keeps the old flow's position.
                        ' Its source becomes the new person and post.
                        With lvFlow
                            .MsgId = ldtbList.Tables(0).Rows(liRow).Item("MsgID")
                            .FlowOrder = ldtbList.Tables(0).Rows(liRow).Item("FlowOrder")
                            .InwardNo = ldtbList.Tables(0).Rows(liRow).Item("InwardNO")
                            .InwardDate = Now
                            .MsgFlowSrcClsId = CnstClsIDPerson
                            .MsgFlowSrcId = piNewTargetID 'Mst_Post fow Flow source 
                            .MsgFlowSrcPostId = piNewPostID
                            .PrevFlowId = ldtbList.Tables(0).Rows(liRow).Item("PREVFLOWID")
                            .FlowStatus = VFlow.Flow_Status.Transferred
                            .FlowSequenceNo = ldtbList.Tables(0).Rows(liRow).Item("FLOWSEQUENCENO")

                            .TargetDesignationID = piNewDesgID
                            .Create()
                            ' The new FlowId is read only after Create and must be captured here,
                            ' because the target created below links to it.
                            liFlowId = .FlowId
                        End With

                        lvFlow = Nothing

                        ' The target joins the new flow through liFlowId and names the new person
                        ' and post as an active SENDTO recipient from now.
                        With lvFlowTGT
                            .MsgId = ldtbList.Tables(0).Rows(liRow).Item("MsgID")
                            .FlowId = liFlowId
                            .TargetClsId = CnstClsIDPerson
                            .TargetSubClsId = 2
                            .TargetPostId = piNewPostID
                            .TargetId = piNewTargetID
                            .TargetType = VMsgFlowTarget.TragetType.SENDTO
                            .SentDate = Now
                            .ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
                            .Create()
                        End With

                        lvFlowTGT = Nothing
                    Else ' For file in Draft 

                        ' A State 3 message keeps its existing flow. Its target row is repointed
                        ' to the new person and post and set to IDEAL through UpdateTargetPostId,
                        ' and no new flow is created.
                        lvFlowTGT = New VMsgFlowTarget(ldtbList.Tables(0).Rows(liRow).Item("FlowID"))
                        With lvFlowTGT
                            .ResponderActive = VMsgFlowTarget.ResponderStatus.IDEAL
                            .TargetId = piNewTargetID
                            .TargetPostId = piNewPostID
                            .TargetType = VMsgFlowTarget.TragetType.SENDTO
                            .UpdateTargetPostId()
                        End With

                        lvFlowTGT = Nothing
                    End If
                Next
                CommitTrans(True, "DataSource")
            End If

            'End Of Flow Transfer
            ' Update NewTargetID And NewPostId into 
            ' Message_Flow_Target
            ' Update NewTargetID  Into  Message
            'Get Latest Activity ActionID and MsgId

            If liCount > 0 Then
                ' The second query drops the TargetPostID filter, so it returns open targets on
                ' every post in the office. Only the liTargetID check below limits which action
                ' records move.
                lsSql = "Select MFT.FlowID, Msg.MsgID, MFT.TargetID, MFT.TargetPostID, MFT.ResponderActive,MF.InwardNO, MF.FlowOrder, MF.PREVFLOWID , BP.ActionId,  MF.MSGFLOWSRCID, MF.FLOWSTATUS, MF.FLOWSEQUENCENO" & _
                        " FROM " & GetDatabaseName("DataSource") & "." & DBUser & "Message Msg " & _
                        " Inner Join " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow MF On MF.MsgID=Msg.MsgID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "Message_Flow_Target MFT On MFT.FlowID=MF.FlowID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "ELLANO_TemplateProposals BP On BP.DocId=Msg.MsgId " & _
                        " Where MFT.ResponderActive IN ('1', '2', '3') " & _
                        " And BP.AreaCode=" & piOfficeId
            Else
                lsSql = "Select MFT.FlowID, Msg.MsgID, MFT.TargetID, MFT.TargetPostID, MFT.ResponderActive,MF.InwardNO, MF.FlowOrder, MF.PREVFLOWID , BP.ActionId, MF.MSGFLOWSRCID, MF.FLOWSTATUS, MF.FLOWSEQUENCENO" & _
                        " FROM " & GetDatabaseName("DataSource") & "." & DBUser & "Message Msg " & _
                        " Inner Join " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow MF On MF.MsgID=Msg.MsgID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "Message_Flow_Target MFT On MFT.FlowID=MF.FlowID " & _
                        " Inner Join " & GetDatabaseName("TCDataSource") & "." & DBUser & "B_ProjectDetails BP On BP.DocId=Msg.MsgId " & _
                        " Where MFT.ResponderActive IN ('1', '2', '3') " & _
                        " And BP.CreatedOfficeId=" & piOfficeId
            End If

            ' This read uses the "DataSource" key, and the updates below run after CommitTrans has
            ' been called.
            ldtbList = GetData(lsSql, "", Nothing, "DataSource", Nothing)

            If ldtbList.Tables(0).Rows.Count > 0 Then
                For liRow = 0 To ldtbList.Tables(0).Rows.Count - 1
                    ' ActionId comes from BP.ActionId. A DBNull there makes the Integer assignment
                    ' throw, so the method goes to the catch block and returns False.
                    liActionId = ldtbList.Tables(0).Rows(liRow).Item("ActionId")

                    If liActionId > 0 Then
                        ' Check master File source satisfied or not
                        lsSql = "Select Isnull(MsgSrcID,0) as MsgSrcID" & _
                                    " from " & GetDatabaseName("DataSource") & "." & DBUser & _
                                    "Message " & _
                                    " Where MsgId=" & liActionId

                        ' If there is no Message row for liActionId, Rows(0) throws and the method
                        ' returns False. Isnull turns a null MsgSrcID into 0, which never equals a
                        ' positive liTargetID.
                        liMsgSrcID = GetData(lsSql, "", Nothing, "DataSource", Nothing).Tables(0).Rows(0).Item("MsgSrcID")

                        ' The action's message, flow, flow target and action item are moved
                        ' together. Their AssignTo, MsgSrcID, MsgFlowSrcId and TargetId stay
                        ' consistent only if all four updates run. They are moved only when the
                        ' action's current source is the outgoing target, and action records owned
                        ' by anyone else are left unchanged. With no outgoing target (0) none move.
                        If liTargetID > 0 And liMsgSrcID = liTargetID Then
                            ' Example: the first-pass TargetID is 57 and the new target is 90. An
                            ' action with MsgSrcID 57 gets 90 in all four places, and one with
                            ' MsgSrcID 60 is skipped. When the same action appears on a later row,
                            ' its MsgSrcID is already 90, so it no longer matches 57 and is not
                            ' updated again.
                            lsSql = "Update " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow_Target " & _
                                    " Set Targetid = " & piNewTargetID & _
                                    " Where MsgId=" & liActionId

                            UpdateData(lsSql, "DataSource", Nothing)

                            '-----------------------------------------------------
                            ' Update NewTargetId into Message_Flow :
                            '-----------------------------------------------------
                            lsSql = "Update " & GetDatabaseName("DataSource") & "." & DBUser & "Message_Flow " & _
                                    " Set MsgFlowSrcId = " & piNewTargetID & _
                                    " Where MsgId=" & liActionId

                            UpdateData(lsSql, "DataSource", Nothing)

                            '-----------------------------------------------------
                            ' Update NewTargetId into Message$ActionItem :
                            '-----------------------------------------------------
                            lsSql = "Update " & GetDatabaseName("DataSource") & "." & DBUser & "Message$ActionItem " & _
                                    " Set AssignTo = " & piNewTargetID & _
                                    " Where ActionID=" & liActionId

                            UpdateData(lsSql, "DataSource", Nothing)

                            '-----------------------------------------------------
                            ' Update NewTargetId into Message :
                            '-----------------------------------------------------
                            lsSql = "Update " & GetDatabaseName("DataSource") & "." & DBUser & "Message " & _
                                    " Set MsgSrcID = " & piNewTargetID & _
                                    " Where MsgId=" & liActionId

                            UpdateData(lsSql, "DataSource", Nothing)
                        End If
                    End If
                Next
            End If
            '--------------------------------------------------------------
            ' Mark the transfer proposal as completed
            '--------------------------------------------------------------
            Update(piNewDesgID, piOfficeId, piTargetPostID)
            ' Update logs and absorbs its own errors, so execution reaches this line even when the
            ' proposal row was not closed.
            lbResult = True


        Catch ex As Exception
            lbResult = False
            ' Runs on any exception in the method, whichever pass raised it.
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "FileTransfer", ex.Message)
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Sets the psColumnType column to piNewOfficeId on every ELLANO_TemplateProposals row whose
    ''' psWhereColumnType column equals piOfficeId. Both names must pass ToColumnName. "AreaCode" is
    ''' used as is, but "Area Code" throws ArgumentException, which is logged and returns False
    ''' before any update runs.
    ''' </summary>
    Public Function FileUpdate(ByVal piOfficeId As Integer, ByVal piNewOfficeId As Integer, ByVal psColumnType As String, ByVal psWhereColumnType As String) As Boolean

        Dim lsSql As String
        Dim lbResult As Boolean

        Try
            lsSql = "Update " & GetDatabaseName(TCDataSource) & "." & DBUser & "ELLANO_TemplateProposals " & _
                        " Set " & ToColumnName(psColumnType) & "=" & piNewOfficeId & _
                        " Where " & ToColumnName(psWhereColumnType) & "=" & piOfficeId
            UpdateData(lsSql, TCDataSource, Nothing)
            lbResult = True
        Catch ex As Exception

            ErrorLog(Today, "RALNETEC.BPAMS", "B_Proposal_Transfer", "FileUpdate", ex.Message)
            lbResult = False
        End Try

        Return lbResult
    End Function
    ''' <summary>
    ''' Runs the ProposalTransfer stored procedure with the arguments in this order, the ids as
    ''' numbers and the status formatted by ToSqlLiteral. True comes only from the Return in the Try
    ''' block. After an exception the function ends without a Return and gives Boolean's default,
    ''' False.
    ''' </summary>
    Public Function ProposalTransfer(ByVal piOfficeId As Integer, ByVal piDesgID As Integer, ByVal piNewPostID As Integer, ByVal piNewTargetID As Integer, ByVal psProposalStatus As String, ByVal piDeptID As Integer) As Boolean
        Dim lbResult As Boolean = False
        Dim lsSQL As String
        Try
            lsSQL = " EXEC DBO.ProposalTransfer " & piOfficeId & "," & piDesgID & "," & piNewPostID & "," & piNewTargetID & "," & ToSqlLiteral(psProposalStatus) & "," & piDeptID
            UpdateData(lsSQL, "DataSource", Nothing)
            lbResult = True
            Return lbResult
        Catch ex As Exception
            ErrorLog(Today, "CSWorkFlow.Reports", "B_Proposal_Transfer", "ProposalTransfer", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Trims spaces and single quotes from each comma-separated entry, parses it as an Integer and
    ''' rejoins the entries using the invariant culture. Example: " 3,'8'" becomes "3,8". An empty
    ''' entry as in "3,,8", a non-number, or a Nothing input throws, and GetTransferList then logs
    ''' the error and returns Nothing.
    ''' </summary>
    Private Shared Function ToIdList(ByVal psIds As String) As String
        Dim lsParts() As String = psIds.Split(","c)
        For liIdx As Integer = 0 To lsParts.Length - 1
            lsParts(liIdx) = Integer.Parse(lsParts(liIdx).Trim().Trim("'"c).Trim(), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", lsParts)
    End Function

    ''' <summary>
    ''' Accepts only a letter or underscore followed by letters, digits or underscores. "AreaCode"
    ''' and "Created_Office1" pass; "Area Code", "1Area" and Nothing throw ArgumentException.
    ''' </summary>
    Private Shared Function ToColumnName(ByVal psName As String) As String
        If psName Is Nothing OrElse Not Regex.IsMatch(psName, "^[A-Za-z_][A-Za-z0-9_]*$") Then
            Throw New ArgumentException("Invalid column name.", "psName")
        End If
        Return psName
    End Function

    ''' <summary>
    ''' Returns NULL for Nothing and passes whole numbers such as "-12" unquoted. A value already
    ''' written as a quoted literal with its inner quotes doubled, such as 'Open' or N'Open', passes
    ''' unchanged. Any other text is wrapped in quotes after each quote is doubled, so it's becomes
    ''' 'it''s'.
    ''' </summary>
    Private Shared Function ToSqlLiteral(ByVal psValue As String) As String
        If psValue Is Nothing Then Return "NULL"
        If Regex.IsMatch(psValue, "^-?[0-9]+$") Then Return psValue
        If Regex.IsMatch(psValue, "^[Nn]?'(?:[^']|'')*'$") Then Return psValue
        Return "'" & psValue.Replace("'", "''") & "'"
    End Function
End Class
