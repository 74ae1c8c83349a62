' Reads and writes Message_Flow rows, each a message step linked to its predecessor by PrevFlowId,
' plus the Message_Flow_Target rows naming who receives each step. All SQL is built as text and
' run through GetData, GetValue, AddData, UpdateData and DeleteData under the connection name
' "DataSource", while EmployeeTransfer and GetRecommendation read through TCDataSource. Instances
' are filled by the FlowId constructor or GetMessageFlowDetails, or built in bulk by the shared
' finders. Create inserts the row and then its targets under the new FlowId, Update rewrites the
' row with hours from GetWorkingDays, and EmployeeTransfer chains these to move open steps at a
' post to another person.
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Text

''' <summary>
''' Fields such as FlowId, InwardDate, FlowStatus and the recommendation pairs are used here but not
''' declared in this file, so they come through VFlow; only MsgId and Targets are declared in this
''' class.
''' </summary>
Public Class VMsgFlow
    Inherits VFlow
    Implements IDisposable

    ''' <summary>
    ''' Connection name passed to GetData in EmployeeTransfer and GetRecommendation; every write
    ''' this class sends itself still names "DataSource".
    ''' </summary>
    Public Const TCDataSource As String = "TCDataSource" ' Data Service

    ''' <summary>
    ''' Backing store for MsgId; when it and FlowId are both 0, the Targets getter skips its query.
    ''' </summary>
    Private miMsgId As Integer
    ''' <summary>
    ''' Cached target list; Nothing until Targets is first read or assigned, after which the getter
    ''' does not query again unless it is set back to Nothing.
    ''' </summary>
    Private marTargets As ArrayList

    ''' <summary>
    ''' Starts the six recommendation remark strings as empty text so that Update can pass them to
    ''' GetQuote even when nothing was loaded into them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        LayoutRmk = ""
        ApprovedLayoutRmk = ""
        SiteRmk = ""
        PlanRmk = ""
        DocumentRmk = ""
        PaymentRmk = ""
    End Sub

    '================================ Initializer Methods Start =======================================
    Public Sub New(ByVal piFlowId As Integer)
        Dim lsSql As String
        Dim lyDTable As New DataTable

        ' IniSql supplies the full column list, including the recommendation and due fields, so
        ' IniMsgFlow finds every column it assigns.
        lsSql = IniSql & " FROM Message_Flow MsgFlow" _
        & " WHERE FlowId=" & piFlowId

        lyDTable = GetData(lsSql, "", Nothing, "DataSource", Nothing).Tables(0)
        With lyDTable
            ' With no matching row nothing is assigned and no error is raised, so the caller gets
            ' an unfilled object.
            If .Rows.Count <> 0 Then
                IniMsgFlow(Me, lyDTable.Rows(0))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns VMsgFlow objects related to piParentFlow. With ChildFlows or NextFlow these are the
    ''' rows whose PrevFlowId equals it; with PreviousFlow they are the rows of the same message
    ''' that match plTargetDesignationID, plFlowSequenceNo and the statuses in plFlowStatus. The -1
    ''' defaults of designation and sequence go into the SQL unchanged, so PreviousFlow left at
    ''' those defaults matches only rows holding -1. No rows give an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetChildFlows(ByVal piParentFlow As Integer, Optional ByVal piNextPrevious As enFlowPosition = enFlowPosition.ChildFlows, Optional ByVal plTargetDesignationID As Long = -1, Optional ByVal plFlowSequenceNo As Long = -1, Optional ByVal plFlowStatus As String = "0,1,2,3") As ArrayList

        Dim lsSql As String

        Dim larrMsgFlow As New ArrayList
        Dim lyMsgFlow As VMsgFlow

        Select Case piNextPrevious
            ' ChildFlows and NextFlow build the same query, differing only in whitespace, so both
            ' return the direct successors of the parent flow.
            Case enFlowPosition.ChildFlows
                lsSql = "SELECT FlowId,MsgId,InwardNo,OutwardNo,InwardDate,OutwardDate," _
                        & "FlowOrder,OriginatorState,ResponderState,Remarks,ActionType,PrevFlowId,  " _
                        & "MsgFlowSrcClsId, MsgFlowSrcId , FlowStatus, FlowSequenceNo, TargetDesignationID," _
                        & "isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId,DueDays,DueDate,IsLastFlow  " _
                        & " FROM Message_Flow  Where PrevFlowId = " & piParentFlow

            Case enFlowPosition.NextFlow
                lsSql = "SELECT FlowId,MsgId,InwardNo,OutwardNo,InwardDate,OutwardDate," _
                        & "FlowOrder,OriginatorState,ResponderState,Remarks,ActionType,PrevFlowId,  " _
                        & "MsgFlowSrcClsId, MsgFlowSrcId , FlowStatus , FlowSequenceNo, TargetDesignationID, " _
                        & "isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId,DueDays,DueDate,IsLastFlow " _
                        & " FROM Message_Flow  Where PrevFlowId = " & piParentFlow


            Case enFlowPosition.PreviousFlow

                ' ---- Only whole numbers are allowed in the status list
                Dim lsStatusList As New List(Of String)
                Dim lsStatus As String
                Dim liStatus As Integer
                ' For example "0, 1,x,3" keeps 0, 1 and 3 and drops x, so the IN list becomes
                ' (0,1,3); each kept entry is rewritten from the parsed integer, so only digits
                ' and a minus sign reach the SQL text.
                For Each lsStatus In Split(plFlowStatus, ",")
                    If Integer.TryParse(Trim(lsStatus), liStatus) Then
                        lsStatusList.Add(liStatus.ToString())
                    End If
                Next

                ' The inner SELECT finds the parent's MsgId, so the filter runs over every step of
                ' that message, not just the parent's neighbours.
                lsSql = "SELECT FlowId,MsgId,InwardNo,OutwardNo,InwardDate,OutwardDate,FlowOrder,OriginatorState,ResponderState,Remarks," _
                        & "ActionType,PrevFlowId,  " _
                        & "MsgFlowSrcClsId, MsgFlowSrcId , FlowStatus,FlowSequenceNo, TargetDesignationID," _
                        & "isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId,DueDays,DueDate,IsLastFlow " _
                        & " FROM Message_Flow  Where MsgId = " _
                        & "(Select MsgId from Message_Flow Where FlowID =  " & _
                            piParentFlow & ") AND TargetDesignationID = " & plTargetDesignationID & " AND FlowSequenceNo = " & plFlowSequenceNo & _
                            " AND FlowStatus in (" & String.Join(",", lsStatusList) & ")"


        End Select

        Dim ldtblData As DataTable
        ldtblData = GetData(lsSql, "", Nothing, "DataSource", Nothing).Tables(0)

        Dim i As Integer
        ' The objects built below carry only the selected columns; FlowGroup, LanguageType,
        ' NextPostId and the recommendation fields keep their defaults, and Update writes every
        ' one of those columns.
        If Not ldtblData Is Nothing Then
            With ldtblData
                If .Rows.Count <> 0 Then
                    For i = 0 To .Rows.Count - 1
                        lyMsgFlow = New VMsgFlow
                        With lyMsgFlow
                            .FlowId = ldtblData.Rows(i)("FlowId")
                            .MsgId = ldtblData.Rows(i)("MsgId")
                            .FlowOrder = ldtblData.Rows(i)("FlowOrder")
                            .InwardDate = ldtblData.Rows(i)("InwardDate")
                            .InwardNo = ldtblData.Rows(i)("InwardNo")
                            .OriginatorState = ldtblData.Rows(i)("OriginatorState")
                            .OutwardDate = ldtblData.Rows(i)("OutwardDate")
                            .OutwardNo = ldtblData.Rows(i)("OutwardNo")
                            .PrevFlowId = ldtblData.Rows(i)("PrevFlowId")
                            .ResponderState = ldtblData.Rows(i)("ResponderState")
                            .Remarks = ldtblData.Rows(i)("Remarks")
                            .ActionType = ldtblData.Rows(i)("ActionType")
                            .FlowStatus = ldtblData.Rows(i)("FlowStatus")

                            .MsgFlowSrcClsId = ldtblData.Rows(i)("MsgFlowSrcClsId")
                            .MsgFlowSrcId = ldtblData.Rows(i)("MsgFlowSrcId")
                            .FlowSequenceNo = ldtblData.Rows(i)("FlowSequenceNo")
                            .TargetDesignationID = ldtblData.Rows(i)("TargetDesignationID")
                            .MsgFlowSrcPostId = ldtblData.Rows(i)("MsgFlowSrcPostId")
                            .DueDays = ldtblData.Rows(i)("DueDays")
                            .DueDate = ldtblData.Rows(i)("DueDate")
                            .IsLastFlow = ldtblData.Rows(i)("IsLastFlow")
                        End With
                        larrMsgFlow.Add(lyMsgFlow)
                    Next
                End If

            End With
        End If
        Return larrMsgFlow
    End Function


    ''' <summary>
    ''' Releases nothing itself; it only tells the garbage collector to skip finalization for this
    ''' instance and leaves the Targets cache as it is.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    '================================ Initializer Methods End ========================================

    '================================ Create Method Start ============================================

    Public Sub Create()
        ' Errors from the insert or from any target's Create are logged through ErrorLog and
        ' thrown again to the caller; no transaction is opened here, and EmployeeTransfer opens
        ' one around its calls.
        Try
            '-- Create Message Flow 
            CreateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today, "MsgFlow", "VMsgFlow", "Create Message Flow", ex.Message)

            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Inserts this object's fields as a new Message_Flow row, takes the new FlowId from AddData,
    ''' then writes each target under that FlowId. The recommendation columns are not part of this
    ''' insert; within this class only Update writes them.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim lsSQL As New StringBuilder
        Dim lsName As String

        ' The name stored in the SourceName column is looked up from Person by MsgFlowSrcId at
        ' insert time; the SourceName property of this object is not set from it, and Update never
        ' rewrites that column.
        lsName = _
        CType(GetValue("SELECT Name FROM Person WHERE PersonID=" & MsgFlowSrcId, "DataSource", Nothing), String)

        ' Column order in this list must match the order of the values below. The N written before
        ' the GetQuote(Remarks) text forms an N'...' Unicode literal as long as GetQuote returns
        ' the text quoted. WorkingHrs and NonWorkingHrs are inserted from the properties as they
        ' stand, whereas Update recomputes them.
        lsSQL.Append(" INSERT INTO Message_Flow(") _
        .Append(" MsgId, PrevFlowId, InwardNo, OutwardNo, ") _
        .Append(" InwardDate,OutwardDate, FlowOrder, OriginatorState, ResponderState,Remarks,ActionType, ") _
        .Append(" MsgFlowSrcClsId, MsgFlowSrcId, FlowStatus,FlowSequenceNo,TargetDesignationID,MsgFlowSrcPostId, FlowGroup, ") _
        .Append(" LanguageType, NextPostId ,SourceName, WorkingHrs, NonWorkingHrs,DueDays,DueDate,IsLastFlow") _
        .Append(" ) VALUES(").Append(MsgId).Append(", ") _
        .Append(PrevFlowId).Append(", ") _
        .Append(GetQuote(InwardNo, False)).Append(", ") _
        .Append(GetQuote(OutwardNo, False)).Append(", ") _
        .Append(GetQuote(InwardDate, False)).Append(", ") _
        .Append(GetQuote(OutwardDate, False)).Append(", ") _
        .Append(FlowOrder).Append(", ") _
        .Append(OriginatorState).Append(", ") _
        .Append(ResponderState).Append(", N") _
        .Append(GetQuote(Remarks, False)).Append(", ") _
        .Append(ActionType).Append(", ") _
        .Append(MsgFlowSrcClsId).Append(", ") _
        .Append(MsgFlowSrcId).Append(", ") _
        .Append(FlowStatus).Append(", ") _
        .Append(FlowSequenceNo).Append(", ") _
        .Append(TargetDesignationID).Append(", ") _
        .Append(MsgFlowSrcPostId).Append(", ") _
        .Append(FlowGroup).Append(",") _
        .Append(LanguageType).Append(",") _
        .Append(NextPostId).Append("," & GetQuote(lsName, False)) _
        .Append(",").Append(WorkingHrs) _
        .Append("," & NonWorkingHrs) _
        .Append("," & DueDays) _
        .Append("," & GetQuote(DueDate, False)) _
        .Append("," & CInt(IsLastFlow)) _
        .Append(")")


        ' AddData's return value becomes FlowId, and CreateFlowTargets has to run after this line
        ' because each target is stamped with that FlowId.
        FlowId = AddData(lsSQL.ToString, "Message_Flow", "DataSource", Nothing)

        ' --- Create Targets
        CreateFlowTargets()

    End Sub

    ''' <summary>
    ''' Stamps every target with this flow's MsgId and FlowId and creates it. If Targets was never
    ''' assigned, the getter loads it from Message_Flow_Target using the new FlowId, so targets
    ''' meant for a new flow must be set before Create is called.
    ''' </summary>
    Private Sub CreateFlowTargets()
        Dim lyFlowTarget As VMsgFlowTarget

        For Each lyFlowTarget In Targets
            With lyFlowTarget
                .MsgId = MsgId
                .FlowId = FlowId
                .Create()
            End With
        Next
    End Sub

    ''' <summary>
    ''' Replaces the stored targets with the in-memory list. The delete runs first, and Targets must
    ''' already be loaded or assigned before it, since a first read after the delete would find the
    ''' rows gone and re-create nothing.
    ''' </summary>
    Private Sub UpdateFlowTargets()
        ' ---- Delete Existing Targets
        DeleteTargets()

        ' --- Create Targets

        CreateTargets()
    End Sub

    ''' <summary>
    ''' Removes every Message_Flow_Target row of this FlowId whatever its MsgId; the cached Targets
    ''' list is not cleared.
    ''' </summary>
    Private Sub DeleteTargets()
        Dim lsSQL As String

        lsSQL = _
        "DELETE FROM Message_Flow_Target" _
        & " WHERE FlowId = " & FlowId

        DeleteData(lsSQL, "DataSource", Nothing)
    End Sub

    ''' <summary>
    ''' Same steps as CreateFlowTargets: each target takes this object's MsgId and FlowId before its
    ''' own Create.
    ''' </summary>
    Private Sub CreateTargets()
        Dim lyFlowTarget As VMsgFlowTarget

        For Each lyFlowTarget In Targets
            With lyFlowTarget
                .MsgId = MsgId
                .FlowId = FlowId
                .Create()
            End With
        Next
    End Sub
    '================================ Create Method End ==============================================

    '================================ Update Methods Start ===========================================
    Public Sub Update()

        ' Logs the message together with its stack trace and rethrows; as with Create, no
        ' transaction is opened here.
        Try
            '-- Update Flow
            UpdateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today, "MsgFlow", "VMsgFlow", "Update", ex.Message & " : " & ex.StackTrace)
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the Message_Flow row with key FlowId from the current property values. MsgId,
    ''' PrevFlowId, InwardNo, OutwardNo and SourceName are left untouched, and every other mapped
    ''' column is overwritten, so the object should be fully loaded first, as the FlowId constructor
    ''' or GetMessageFlowDetails does.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()
        Dim lsSQL As New System.Text.StringBuilder(100)

        Dim strWorkingDay As String
        Dim arrWorkingDay() As String
        Dim nonWorkingHrs, workingHrs As Double

        Try

            ' GetWorkingDays returns "adjusted#raw" hours; the first part goes to WorkingHrs and
            ' the second, the hour span before holidays are taken off, to NonWorkingHrs. For
            ' instance "18.46#48" stores 18.46 and 48.
            strWorkingDay = GetWorkingDays(Me.InwardDate, OutwardDate, Me.OrgID)
            arrWorkingDay = strWorkingDay.Split("#"c)
            workingHrs = CType(arrWorkingDay(0), Double)
            nonWorkingHrs = CType(arrWorkingDay(1), Double)

        Catch ex As Exception
            ' A failure here is only logged; workingHrs and nonWorkingHrs stay 0 and the update
            ' still runs. GetWorkingDays itself already returns "0#0" on its own errors.
            ErrorLog(Today, "MsgFlow", "WorkingHrs", "Update", ex.Message & " : " & ex.StackTrace)
        End Try

        ' Numeric fields are appended bare and text and dates through GetQuote; IsLastFlow is
        ' written here as the quoted text of its integer value, while Create writes it unquoted.
        lsSQL.Append("UPDATE Message_Flow SET ") _
        .Append("InwardDate = ").Append(GetQuote(InwardDate, False)).Append(", ") _
        .Append("OutwardDate = ").Append(GetQuote(OutwardDate, False)).Append(", ") _
        .Append("FlowOrder = ").Append(CStr(FlowOrder)).Append(", ") _
        .Append("OriginatorState=").Append(CStr(OriginatorState)).Append(", ") _
        .Append("ResponderState =").Append(ResponderState).Append(", ") _
        .Append("Remarks = N").Append(GetQuote(Remarks, False)).Append(", ") _
        .Append("ActionType =").Append(ActionType).Append(", ") _
        .Append("MsgFlowSrcClsId =").Append(MsgFlowSrcClsId).Append(", ") _
        .Append("MsgFlowSrcId =").Append(MsgFlowSrcId).Append(", ") _
        .Append("FlowStatus =").Append(FlowStatus).Append(", ") _
        .Append("FlowSequenceNo =").Append(FlowSequenceNo).Append(", ") _
        .Append("TargetDesignationID =").Append(TargetDesignationID).Append(", ") _
        .Append("MsgFlowSrcPostId = ").Append(MsgFlowSrcPostId).Append(", ") _
        .Append("FlowGroup = ").Append(FlowGroup).Append(",") _
        .Append("LanguageType = ").Append(LanguageType).Append(",") _
        .Append("LayoutRecomd = ").Append(LayoutRecomd).Append(",") _
        .Append("LayoutRmk = ").Append(GetQuote(LayoutRmk, False)).Append(",") _
        .Append("ApprovedLayoutRecomd = ").Append(ApprovedLayoutRecomd).Append(",") _
        .Append("ApprovedLayoutRmk = ").Append(GetQuote(ApprovedLayoutRmk, False)).Append(",") _
        .Append("SiteRecomd = ").Append(SiteRecomd).Append(",") _
        .Append("SiteRmk = ").Append(GetQuote(SiteRmk, False)).Append(",") _
        .Append("PlanRecomd = ").Append(PlanRecomd).Append(",") _
        .Append("PlanRmk = ").Append(GetQuote(PlanRmk, False)).Append(",") _
        .Append("DocumentRecomd = ").Append(DocumentRecomd).Append(",") _
        .Append("DocumentRmk = ").Append(GetQuote(DocumentRmk, False)).Append(",") _
        .Append("PaymentRecomd = ").Append(PaymentRecomd).Append(",") _
        .Append("PaymentRmk = ").Append(GetQuote(PaymentRmk, False)).Append(",") _
        .Append("WorkingHrs = ").Append(workingHrs).Append(",") _
        .Append("NonWorkingHrs = ").Append(nonWorkingHrs).Append(",") _
        .Append("DueDays = ").Append(DueDays).Append(",") _
        .Append("DueDate = ").Append(GetQuote(DueDate, False)).Append(",") _
        .Append("IsLastFlow = ").Append(GetQuote(CStr(CInt(IsLastFlow)), False)).Append(",") _
        .Append("NextPostId = ").Append(NextPostId)

        ' Without this WHERE the statement would update every Message_Flow row.
        lsSQL.Append(" Where FlowId=").Append(CStr(FlowId))

        UpdateData(lsSQL.ToString(), "DataSource", Nothing)

    End Sub

    ''' <summary>
    ''' Deletes the targets one by one through VMsgFlowTarget.Delete before the flow row itself.
    ''' Reading Targets here loads them from the database if they were not loaded yet, so the stored
    ''' targets of this FlowId are included.
    ''' </summary>
    Public Sub DeleteFlow()
        Dim lyFlowTarget As VMsgFlowTarget

        Try
            For Each lyFlowTarget In Targets
                lyFlowTarget.Delete()
            Next

            DeleteWithNoTransaction()

        Catch ex As Exception
            ErrorLog(Today, "MsgFlow", "VMsgFlow", "Delete", ex.Message)

            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only the Message_Flow row; DeleteFlow calls this after deleting the targets.
    ''' </summary>
    Protected Sub DeleteWithNoTransaction()
        Dim lsSQL As String

        lsSQL = "DELETE FROM Message_Flow" & " WHERE FlowId=" & FlowId & vbCrLf

        DeleteData(lsSQL, "DataSource", Nothing)
    End Sub

    ''' <summary>
    ''' Column list without a FROM clause; callers append their own FROM and WHERE. MsgFlowSrcPostId
    ''' comes back as 0 when NULL, and SourceName is not selected.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Dim lsSQL As String

            lsSQL = "SELECT FlowId, MsgId, PrevFlowId, InwardNo, OutwardNo," _
                & "InwardDate, OutwardDate, FlowOrder, OriginatorState, ResponderState," _
                & "Remarks,ActionType,MsgFlowSrcClsId,MsgFlowSrcId, FlowStatus,FlowSequenceNo," _
                & "TargetDesignationID,isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId, FlowGroup, LanguageType, NextPostId," _
                & "LayoutRecomd,ApprovedLayoutRecomd,SiteRecomd,PlanRecomd,DocumentRecomd,PaymentRecomd," _
                & "LayoutRmk,ApprovedLayoutRmk,SiteRmk,PlanRmk,DocumentRmk,PaymentRmk,DueDays,DueDate,IsLastFlow "

            Return lsSQL
        End Get
    End Property

    ' ================================ Update Methods End ============================================
    Public Property MsgId() As Integer
        Get
            Return miMsgId
        End Get
        Set(ByVal value As Integer)
            miMsgId = value
        End Set
    End Property

    ''' <summary>
    ''' Loads this flow's targets on first read and caches them in marTargets. The query filters on
    ''' both FlowId and MsgId, so a target row stored under a different MsgId is not returned.
    ''' </summary>
    Public Property Targets() As ArrayList
        Get

            ' ---- This property can be modified on the basis of requirement
            ' ---- and should not be very large resultset as this property
            ' ---- can affect the performace badly

            If marTargets Is Nothing Then
                marTargets = New ArrayList

                ' Skipped only when MsgId and FlowId are both 0, as for a fresh object; if either
                ' is set, the query runs, so MsgId 0 with FlowId 12 still queries and matches
                ' targets whose MsgId is 0.
                If Not (MsgId = 0 And FlowId = 0) Then
                    Dim lsSQL As String
                    Dim lyDTable As DataTable
                    Dim lyFlowTarget As VMsgFlowTarget
                    Dim liCounter As Integer


                    lsSQL = "SELECT TargetClsId,TargetSubClsId,TargetId,ResponderActive, " _
                    & " TargetType,SentDate,TargetPostId,WorkFlowActor, Action,TargetName,TargetOrgID" _
                    & " FROM Message_Flow_Target " _
                    & " WHERE FlowId = " & FlowId & " AND MsgId = " & MsgId

                    lyDTable = GetData(lsSQL, "", Nothing, "DataSource", Nothing).Tables(0)

                    With lyDTable
                        For liCounter = 0 To .Rows.Count - 1
                            lyFlowTarget = New VMsgFlowTarget

                            With lyFlowTarget
                                .FlowId = FlowId
                                .MsgId = MsgId
                                .TargetClsId = lyDTable.Rows(liCounter)("TargetClsId")
                                .TargetSubClsId = lyDTable.Rows(liCounter)("TargetSubClsId")
                                .TargetId = lyDTable.Rows(liCounter)("TargetId")
                                .ResponderActive = lyDTable.Rows(liCounter)("ResponderActive")
                                .TargetType = lyDTable.Rows(liCounter)("TargetType")
                                .SentDate = lyDTable.Rows(liCounter)("SentDate")
                                .TargetPostId = lyDTable.Rows(liCounter)("TargetPostId")
                                .WorkFlowActor = lyDTable.Rows(liCounter)("WorkFlowActor")
                                .Action = lyDTable.Rows(liCounter)("Action")
                                .TargetOrgID = lyDTable.Rows(liCounter)("TargetOrgID")
                            End With

                            marTargets.Add(lyFlowTarget)
                        Next
                    End With
                End If
            End If

            Return marTargets
        End Get

        Set(ByVal Value As ArrayList)
            ' Assigning replaces the cache outright; assigning Nothing makes the next read query
            ' the database again.
            marTargets = Value
        End Set
    End Property

    '===============================================================================================
    Private Sub IniMsgFlow(ByVal pyFlow As VMsgFlow, ByVal pyDRow As DataRow)
        ' With On Error Resume Next, a failing assignment, such as a missing column or a value
        ' that cannot convert, is skipped and the rest still run, so a partly filled object can
        ' result without any error reaching the caller.
        On Error Resume Next
        ' IniFlow is called first with the same row; the lines after it assign MsgId, the six
        ' recommendation and remark pairs, and the due fields.
        IniFlow(pyFlow, pyDRow)

        With pyFlow
            .MsgId = pyDRow("MsgId")
            .LayoutRecomd = pyDRow("LayoutRecomd")
            .LayoutRmk = pyDRow("LayoutRmk")
            .ApprovedLayoutRecomd = pyDRow("ApprovedLayoutRecomd")
            .ApprovedLayoutRmk = pyDRow("ApprovedLayoutRmk")
            .SiteRecomd = pyDRow("SiteRecomd")
            .SiteRmk = pyDRow("SiteRmk")
            .PlanRecomd = pyDRow("PlanRecomd")
            .PlanRmk = pyDRow("PlanRmk")
            .DocumentRecomd = pyDRow("DocumentRecomd")
            .DocumentRmk = pyDRow("DocumentRmk")
            .PaymentRecomd = pyDRow("PaymentRecomd")
            .PaymentRmk = pyDRow("PaymentRmk")
            .DueDays = pyDRow("DueDays")
            .DueDate = pyDRow("DueDate")
            .IsLastFlow = pyDRow("IsLastFlow")

        End With
    End Sub

    ''' <summary>
    ''' Returns every step of piMsgId in FlowId order, each with its source's DesignationName. The
    ''' inner joins to Person and Designation drop any step whose source has no Person row or whose
    ''' Person has no matching Designation. ActionType is not selected, so it keeps its default in
    ''' these objects.
    ''' </summary>
    Public Shared Function GetFlowOfMessage(ByVal piMsgId As Integer) As ArrayList

        Dim larrMsgFlow As New ArrayList

        Dim lsSql As String = _
        "SELECT FlowId,MsgId,InwardNo,OutwardNo,InwardDate,OutwardDate, " _
        & " FlowOrder,OriginatorState,ResponderState,Remarks,PrevFlowId, " _
        & " MsgFlowSrcClsId, Isnull(MsgFlowSrcId,0) as MsgFlowSrcId , FlowStatus, FlowSequenceNo, TargetDesignationID, " _
        & " isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId, FlowGroup, LanguageType, NextPostId,SourceName,D.DesignationName,DueDays,DueDate,IsLastFlow  " _
        & " FROM Message_Flow MF  " _
        & " INNER JOIN Person P ON P.PersonID=MF.MsgFlowSrcId  " _
        & " INNER JOIN Designation D ON D.DesignationID=P.DesignID     " _
        & " WHERE MsgId = " & piMsgId _
        & "  ORDER BY FlowId "


        Dim ldtblData As DataTable
        ldtblData = GetData(lsSql, "", Nothing, "DataSource", Nothing).Tables(0)

        Dim lyMsgFlow As VMsgFlow
        Dim i As Integer
        With ldtblData
            For i = 0 To .Rows.Count - 1
                lyMsgFlow = New VMsgFlow
                With lyMsgFlow
                    .FlowId = ldtblData.Rows(i)("FlowId")
                    .MsgId = ldtblData.Rows(i)("MsgId")
                    .FlowOrder = ldtblData.Rows(i)("FlowOrder")
                    .InwardDate = ldtblData.Rows(i)("InwardDate")
                    .InwardNo = ldtblData.Rows(i)("InwardNo")
                    .OriginatorState = ldtblData.Rows(i)("OriginatorState")
                    .OutwardDate = ldtblData.Rows(i)("OutwardDate")
                    .OutwardNo = ldtblData.Rows(i)("OutwardNo")
                    .PrevFlowId = ldtblData.Rows(i)("PrevFlowId")
                    .ResponderState = ldtblData.Rows(i)("ResponderState")
                    .MsgFlowSrcClsId = ldtblData.Rows(i)("MsgFlowSrcClsId")
                    .MsgFlowSrcId = ldtblData.Rows(i)("MsgFlowSrcId")
                    .FlowStatus = ldtblData.Rows(i)("FlowStatus")
                    .Remarks = ldtblData.Rows(i)("Remarks")
                    .FlowSequenceNo = ldtblData.Rows(i)("FlowSequenceNo")
                    .TargetDesignationID = ldtblData.Rows(i)("TargetDesignationID")
                    .MsgFlowSrcPostId = ldtblData.Rows(i)("MsgFlowSrcPostId")
                    .FlowGroup = ldtblData.Rows(i)("FlowGroup")
                    .LanguageType = ldtblData.Rows(i)("LanguageType")
                    .NextPostId = ldtblData.Rows(i)("NextPostId")
                    .SourceName = ldtblData.Rows(i)("SourceName")
                    .DesignationName = ldtblData.Rows(i)("DesignationName")
                    .DueDays = ldtblData.Rows(i)("DueDays")
                    .DueDate = ldtblData.Rows(i)("DueDate")
                    .IsLastFlow = ldtblData.Rows(i)("IsLastFlow")

                End With
                larrMsgFlow.Add(lyMsgFlow)
            Next
        End With

        Return larrMsgFlow
    End Function

    ''' <summary>
    ''' Returns one row per flow and target pair of piMsgId in FlowId order; steps without target
    ''' rows do not appear. '$' in names is replaced by a space, designation names come from
    ''' subqueries and are NULL when no person or designation matches, and Mobile is the target
    ''' person's mobile number. No instance state is read.
    ''' </summary>
    Public Function GetFlowOfMessageTarget(ByVal piMsgId As Integer) As DataTable

        Dim lsSql As New System.Text.StringBuilder()

        lsSql _
            .Append(" SELECT" & vbTab & "MF.FlowId, MF.MsgId, InwardNo, OutwardNo, InwardDate, OutwardDate,Remarks,  ") _
            .Append(" FlowOrder, OriginatorState, ResponderState, PrevFlowId, MF.FlowGroup, MF.LanguageType, MF.NextPostId, ") _
            .Append(" MsgFlowSrcClsId, MsgFlowSrcId, isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId, FlowStatus,MF.DueDays,MF.DueDate,MF.IsLastFlow,   ") _
            .Append(" MFT.TargetClsId, MFT.TargetSubClsId,  MFT.Action,MFT.TargetOrgID, ") _
            .Append(" MFT.TargetID, isNull(MFT.TargetPostId,0) as TargetPostId, MFT.ResponderActive, TargetType,MFT.SentDate,   ") _
            .Append(" replace(SourceName,'$',' ') as SourceName,   ") _
            .Append(" (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = MsgFlowSrcId)) as SourceDesignationName,   ") _
            .Append(" replace(TargetName,'$',' ')  as TargetName,   ") _
            .Append(" (Select Mobile as Mobile from Person where Personid = TargetID ) as Mobile,   ") _
            .Append(" (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = TargetID)) as TargetDesignationName   ") _
            .Append(" FROM   ") _
            .Append(" Message_Flow MF,   ") _
            .Append(" Message_Flow_Target MFT   ") _
            .Append(" WHERE    ") _
            .Append(" MF.MsgID = MFT.MsgID AND    ") _
            .Append(" MF.FlowID = MFT.FlowID AND   ") _
            .Append(" MF.MsgId = ").Append(piMsgId) _
            .Append(" ORDER BY MF.FlowId ")


        Dim ldtblData As DataTable
        ldtblData = GetData(lsSql.ToString(), "", Nothing, "DataSource", Nothing).Tables(0)


        Return ldtblData
    End Function

    ''' <summary>
    ''' Fills this instance from the first Message_Flow row of plMsgID, narrowed by FlowOrder and
    ''' FlowId when those are not -1. With no match the instance keeps its current values; errors
    ''' are logged and rethrown.
    ''' </summary>
    Public Sub GetMessageFlowDetails(ByVal plMsgID As Long, Optional ByVal piFlowOrder As Int16 = -1, Optional ByVal plFlowID As Long = -1)

        Dim lsSQL As New System.Text.StringBuilder(100)
        Dim ldtblData As DataTable

        Try

            lsSQL.Append(" SELECT *  from Message_Flow ")
            lsSQL.Append(" Where MsgID = ").Append(CStr(plMsgID))
            ' -1 means no filter; for example plMsgID 40 with piFlowOrder 2 gives "Where MsgID =
            ' 40 And FlowOrder = 2", and when several rows match, whichever comes first is used
            ' because no ORDER BY is set.
            If piFlowOrder <> -1 Then
                lsSQL.Append(" And FlowOrder = ").Append(CStr(piFlowOrder))
            End If
            If plFlowID <> -1 Then
                lsSQL.Append(" And FlowId = ").Append(CStr(plFlowID))
            End If

            ldtblData = GetData(lsSQL.ToString(), "", Nothing, "DataSource", Nothing).Tables(0)

            If ldtblData.Rows.Count > 0 Then
                Initialize_MessageFlow(ldtblData.Rows(0))
            End If

        Catch ex As Exception
            ErrorLog(Today, "MsgFlow", "VMsgFlow", "GetMessageFlowDetails", ex.Message)
            Throw
        Finally
            ldtblData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Copies Message_Flow columns from a row into this instance; unlike IniMsgFlow there is no On
    ''' Error Resume Next, so a missing column raises an error. The row must include SourceName,
    ''' which IniSql does not select but SELECT * in GetMessageFlowDetails does.
    ''' </summary>
    Friend Sub Initialize_MessageFlow(ByVal pyDataRow As DataRow)
        FlowId = pyDataRow("FlowID")
        MsgId = pyDataRow("MsgID")
        InwardNo = pyDataRow("InwardNo")
        OutwardNo = pyDataRow("OutwardNo")
        InwardDate = pyDataRow("InwardDate")
        OutwardDate = pyDataRow("OutwardDate")
        FlowOrder = pyDataRow("FlowOrder")
        OriginatorState = pyDataRow("OriginatorState")
        ResponderState = pyDataRow("ResponderState")
        PrevFlowId = pyDataRow("PrevFlowId")
        Remarks = pyDataRow("Remarks")
        ActionType = pyDataRow("ActionType")
        FlowStatus = pyDataRow("FlowStatus")
        MsgFlowSrcClsId = pyDataRow("MsgFlowSrcClsId")
        MsgFlowSrcId = pyDataRow("MsgFlowSrcId")
        FlowSequenceNo = pyDataRow("FlowSequenceNo")
        TargetDesignationID = pyDataRow("TargetDesignationID")
        MsgFlowSrcPostId = pyDataRow("MsgFlowSrcPostId")
        FlowGroup = pyDataRow("FlowGroup")
        LanguageType = pyDataRow("LanguageType")
        NextPostId = pyDataRow("NextPostId")
        LayoutRecomd = pyDataRow("LayoutRecomd")
        LayoutRmk = pyDataRow("LayoutRmk")
        ApprovedLayoutRecomd = pyDataRow("ApprovedLayoutRecomd")
        ApprovedLayoutRmk = pyDataRow("ApprovedLayoutRmk")
        SiteRecomd = pyDataRow("SiteRecomd")
        SiteRmk = pyDataRow("SiteRmk")
        PlanRecomd = pyDataRow("PlanRecomd")
        PlanRmk = pyDataRow("PlanRmk")
        DocumentRecomd = pyDataRow("DocumentRecomd")
        DocumentRmk = pyDataRow("DocumentRmk")
        PaymentRecomd = pyDataRow("PaymentRecomd")
        PaymentRmk = pyDataRow("PaymentRmk")
        SourceName = pyDataRow("SourceName")
        DueDays = pyDataRow("DueDays")
        DueDate = pyDataRow("DueDate")
        IsLastFlow = pyDataRow("IsLastFlow")
    End Sub


    '----------------------------------------------------------------------
    Public Function UpdateOrginatorStateinFlow(ByVal piMessageId As Integer, ByVal piFlowSrcId As Integer, _
                                               Optional ByVal piOrginatorState As Int16 = 1)
        Dim lsSQL As String
        Try

            ' Sets OriginatorState on every step of the message whose source is piFlowSrcId, not
            ' only the latest one; the function has no Return, so callers get Nothing back.
            lsSQL = "UPDATE Message_Flow SET OriginatorState = " & piOrginatorState & _
                    " Where MsgID = " & piMessageId & " AND MsgFlowSrcId = " & piFlowSrcId
            UpdateData(lsSQL, "DataSource", Nothing)
        Catch ex As Exception
            ErrorLog(Today, "csWorkFlow", "VMsgFlow", "UpdateOrginatorStateinFlow", ex.Message)
            Throw ex
        Finally

        End Try

    End Function

    '----------------- Get Flow Details of a Flow Group for Message Id
    Public Function GetFlowGroup(ByVal piMsgId As Integer, _
                                            Optional ByVal piGroupNo As Int16 = 1, _
                                            Optional ByVal pbSourceInclude As Boolean = True, _
                                            Optional ByVal piActionType As Int16 = -1 _
                                            ) As DataTable

        ' Returns flow and target rows of one FlowGroup of piMsgId; the join to Person on TargetID
        ' drops targets without a Person row, and '$' in names is replaced by a space.
        Dim lsSql As String = _
        " SELECT" & vbTab & "MF.FlowId, MF.MsgId, InwardNo, OutwardNo, InwardDate, OutwardDate,Remarks,  " _
        & " FlowOrder, OriginatorState, ResponderState, PrevFlowId, MF.FlowGroup, MF.LanguageType, MF.NextPostId, " _
        & " MsgFlowSrcClsId, MsgFlowSrcId, isNull(MsgFlowSrcPostId,0) as MsgFlowSrcPostId, FlowStatus, MF.DueDays,MF.DueDate,MF.IsLastFlow, " _
        & " MFT.TargetClsId, MFT.TargetSubClsId,   " _
        & " MFT.TargetID, isNull(MFT.TargetPostId,0) as TargetPostId, MFT.ResponderActive, TargetType,MFT.SentDate, MFT.TargetOrgID, " _
        & "  replace(SourceName,'$',' ') as SourceName,   " _
        & " (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = MsgFlowSrcId)) as SourceDesignationName,   " _
        & " replace(TargetName,'$',' ') as TargetName,   " _
        & " (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = TargetID)) as TargetDesignationName   " _
        & " FROM   " _
        & " Message_Flow MF,   " _
        & " Message_Flow_Target MFT ,   Person P   " _
        & " WHERE    " _
        & " MF.MsgID = MFT.MsgID AND    " _
        & " MF.FlowID = MFT.FlowID AND   " _
        & " MFT.TargetID = P.PersonID AND   " _
        & " MF.MsgId = " & piMsgId & " AND MF.FlowGroup = " & piGroupNo


        ' pbSourceInclude False keeps only targets whose Person has PersonSubClsID 2; True applies
        ' no filter on that column.
        If pbSourceInclude = False Then
            lsSql = lsSql & " And P.PersonSubClsID=2 "
        End If

        ' -1 means no ActionType filter; any other value must equal MF.ActionType exactly.
        If piActionType <> -1 Then
            lsSql = lsSql & " And MF.ActionType= " & piActionType
        End If
        lsSql = lsSql & " ORDER BY MF.FlowId, MF.FlowGroup "

        Dim ldtblData As DataTable
        ldtblData = GetData(lsSql, "", Nothing, "DataSource", Nothing).Tables(0)
        Return ldtblData

    End Function

    '----------------- Get Target Post Id of the latest Flow in a Flow Group for Message Id
    Public Function GetFlowPostIdByGroup(ByVal piMsgId As Integer, ByVal piDesignId As Integer, ByVal piFlowGroup As Int16) As Integer

        Dim liPostId As Integer
        Dim lsSQL As String
        Try
            ' Picks the TargetPostId from the highest FlowId in the group for that designation. If
            ' that flow has several targets, which one TOP 1 returns is not fixed, since the ORDER
            ' BY sorts only by FlowId.
            lsSQL = "Select Top 1 MFT.TargetPostId From Message_Flow MF Inner Join Message_Flow_Target MFT On MF.FlowId=MFT.FlowId " & _
                    " Where  MF.MsgId=" & piMsgId & " And MF.TargetDesignationID=" & piDesignId & "  And MF.FlowGroup=" & piFlowGroup & _
                    " Order By MF.FlowId DESC "
            Dim ldsData As DataSet = GetData(lsSQL, "", Nothing, "DataSource", Nothing)
            If ldsData.Tables(0).Rows.Count > 0 Then
                liPostId = ldsData.Tables(0).Rows(0)("TargetPostId")
            Else
                liPostId = 0
            End If

        Catch ex As Exception
            ' No match returns 0, and an error is logged but not rethrown, which also returns 0
            ' because liPostId was never assigned.
            ErrorLog(Today, "CsWorkFlow", "VMsgFlow", "GetFlowPostIdByGroup", ex.Message)
        End Try
        Return liPostId

    End Function

    '----------------- Get Max FlowGroup for Message Id
    Public Function GetMaxFlowGroup(ByVal piMsgId As Integer) As DataTable
        Dim lsSQL As New System.Text.StringBuilder
        ' Returns a one-row table whose single column is named column1; for a message with no
        ' steps MAX yields NULL in that row rather than an empty table.
        lsSQL.Append(" Select Max(FlowGroup) as column1 from Message_Flow Where  ").Append("MsgId = ").Append(piMsgId)

        Dim ldtblData As DataTable = GetData(lsSQL.ToString(), "", Nothing, "DataSource", Nothing).Tables(0)
        Return ldtblData
    End Function


    '----------------- Get Total Time Of Flow for Message Id
    Public Function GetTotalFlowTime(ByVal piMsgId As Integer, _
                                           Optional ByVal piGroupNo As Int16 = 1, _
                                           Optional ByVal pbSourceInclude As Boolean = True, _
                                           Optional ByVal pbAllGroup As Boolean = True, _
                                           Optional ByVal piActionType As Int16 = -1 _
                                           ) As String

        ' Sums the time between InwardDate and OutwardDate over the selected rows and returns it
        ' as "d Days,h Hours,m Minutes". The join to Message_Flow_Target gives one row per target,
        ' so a step with three targets adds its duration three times. piGroupNo is applied only
        ' when pbAllGroup is False.
        Dim lsSql As String = _
        " SELECT InwardDate, OutwardDate, MF.FlowGroup " _
        & " FROM   " _
        & " Message_Flow MF Inner Join " _
        & " Message_Flow_Target MFT On MF.FlowID=MFT.FlowID  Inner Join Person P On P.PersonId=MFT.TargetId   " _
        & " WHERE " _
        & " MF.MsgId = " & piMsgId

        If pbAllGroup = False Then
            lsSql = lsSql & " AND MF.FlowGroup = " & piGroupNo
        End If

        If pbSourceInclude = False Then
            lsSql = lsSql & " And P.PersonSubClsID=2 "
        End If

        If piActionType <> -1 Then
            lsSql = lsSql & " And MF.ActionType= " & piActionType
        End If

        lsSql = lsSql & " ORDER BY MF.FlowId, MF.FlowGroup "

        Dim dsTotalFlowTime As DataSet
        dsTotalFlowTime = GetData(lsSql, "", Nothing, "DataSource", Nothing)


        Dim lsTotalFlowTime As String
        Dim i As Integer
        Dim ldtInward, ldtOutward As DateTime
        Dim ltsTotalFlowTime, ltsDiff As TimeSpan
        With dsTotalFlowTime
            For i = 0 To .Tables(0).Rows.Count - 1
                ldtInward = .Tables(0).Rows(i)("InwardDate")
                ldtOutward = .Tables(0).Rows(i)("OutwardDate")

                ' An OutwardDate in year 1900 or earlier counts as still open, and Now is used as
                ' its end.
                If ldtOutward.Year > 1900 Then
                    ldtOutward = .Tables(0).Rows(i)("OutwardDate")
                Else
                    ldtOutward = Now
                End If
                ltsDiff = ldtOutward.Subtract(ldtInward)
                ltsTotalFlowTime = ltsTotalFlowTime.Add(ltsDiff)
            Next
        End With
        ' Example: a step from 09:00 to 11:30 plus one opened two hours ago and still open sum to
        ' 4:30, giving "0 Days,4 Hours,30 Minutes"; whole days go to Days, so Hours stays below
        ' 24.
        lsTotalFlowTime = ltsTotalFlowTime.Days & " Days," & ltsTotalFlowTime.Hours & " Hours," & ltsTotalFlowTime.Minutes & " Minutes"

        Return lsTotalFlowTime
    End Function

    '----------------- Employee Transfer for Flow
    Public Function EmployeeTransfer(ByVal piDesignationId As Integer, ByVal piPostId As Integer, ByVal piNewEmpId As Integer)
        Dim llFlowID As Integer
        Try
            Dim lyMsgFlow As VMsgFlow
            Dim lyMsgFlowTarget As VMsgFlowTarget
            ' Finds every target row at piPostId whose ResponderActive is 1, 2 or 3, with its
            ' message State and step data. Table names are qualified with the database name of
            ' "DataSource" and DBUser, while the query itself runs through TCDataSource.
            Dim lsSQL As String = "Select MFT.FlowID, Msg.MsgID, Msg.State, MFT.TargetID, MFT.TargetPostID, MFT.ResponderActive,MF.InwardNO, MF.FlowOrder," & _
                           " MF.PREVFLOWID , MF.MSGFLOWSRCID, MF.FLOWSTATUS, MF.FLOWSEQUENCENO" & _
                           " FROM " & RALNETEC.DataAccess.clsFunctions.GetDatabaseName("DataSource") & "." & RALNETEC.DataAccess.clsDataAccessFunctions.DBUser & "Message Msg " & _
                           " Inner Join " & RALNETEC.DataAccess.clsFunctions.GetDatabaseName("DataSource") & "." & RALNETEC.DataAccess.clsDataAccessFunctions.DBUser & "Message_Flow MF On MF.MsgID=Msg.MsgID " & _
                           " Inner Join " & RALNETEC.DataAccess.clsFunctions.GetDatabaseName("DataSource") & "." & RALNETEC.DataAccess.clsDataAccessFunctions.DBUser & "Message_Flow_Target MFT On MFT.FlowID=MF.FlowID " & _
                            " Where 1=1 " & _
                            " And MFT.ResponderActive IN ('1', '2', '3') " & _
                            " And MFT.TargetPostID=" & piPostId

            Dim dsEmployeeData As DataSet = GetData(lsSQL, "", Nothing, TCDataSource, Nothing)
            If dsEmployeeData.Tables(0).Rows.Count > 0 Then
                ' A transaction on "DataSource" is opened only when matching rows exist and is
                ' committed once after the whole loop.
                Dim blStatus As Boolean = BeginTrans("DataSource")
                Dim liCount As Integer
                For liCount = 0 To dsEmployeeData.Tables(0).Rows.Count - 1
                    ' Rows whose message State is 3 are left untouched.
                    If dsEmployeeData.Tables(0).Rows(liCount)("State") <> 3 Then
                        ' The current step is reloaded by FlowID and closed: OutwardDate becomes
                        ' now, status becomes Transferred, and Update rewrites the full row,
                        ' recomputing working hours for the span it was open.
                        lyMsgFlow = New VMsgFlow(dsEmployeeData.Tables(0).Rows(liCount)("FlowID"))
                        With lyMsgFlow
                            .OutwardDate = Now()
                            .FlowStatus = VFlow.Flow_Status.Transferred
                            .Remarks = "File Transfer"
                            .Update()
                        End With
                        lyMsgFlow = Nothing

                        ' The target is built through the VMsgFlowTarget constructor from the
                        ' FlowID alone, then marked SEND.
                        lyMsgFlowTarget = New VMsgFlowTarget(dsEmployeeData.Tables(0).Rows(liCount)("FlowID"))
                        With lyMsgFlowTarget
                            .ResponderActive = VMsgFlowTarget.ResponderStatus.SEND

                            .Update()

                        End With
                        lyMsgFlowTarget = Nothing

                        'Insert New Record
                        lyMsgFlow = New VMsgFlow
                        lyMsgFlowTarget = New VMsgFlowTarget

                        ' The new step copies MsgId, FlowOrder, InwardNo, PrevFlowId and
                        ' FlowSequenceNo from the closed one, with the new employee as source at
                        ' the same post; because PrevFlowId is copied, the new step hangs from the
                        ' same predecessor as the closed step rather than from it.
                        With lyMsgFlow
                            .MsgId = dsEmployeeData.Tables(0).Rows(liCount)("MsgID")
                            .FlowOrder = dsEmployeeData.Tables(0).Rows(liCount)("FlowOrder")
                            .InwardNo = dsEmployeeData.Tables(0).Rows(liCount)("InwardNO")
                            .InwardDate = Now()
                            .MsgFlowSrcClsId = CnstClsIDPerson
                            .MsgFlowSrcId = piNewEmpId
                            .MsgFlowSrcPostId = piPostId
                            .PrevFlowId = dsEmployeeData.Tables(0).Rows(liCount)("PREVFLOWID")
                            .FlowStatus = VFlow.Flow_Status.NewFlow
                            .FlowSequenceNo = dsEmployeeData.Tables(0).Rows(liCount)("FLOWSEQUENCENO")
                            .TargetDesignationID = piDesignationId
                            .Create()
                            llFlowID = .FlowId
                        End With
                        ' The single target points at the new employee and post, is marked ACTIVE,
                        ' and is created under the FlowId that Create just set.
                        With lyMsgFlowTarget
                            .MsgId = dsEmployeeData.Tables(0).Rows(liCount)("MsgID")
                            .FlowId = llFlowID
                            .TargetClsId = CnstClsIDPerson
                            .TargetSubClsId = 2
                            .TargetPostId = piPostId
                            .TargetId = piNewEmpId
                            .TargetType = VMsgFlowTarget.TragetType.SENDTO
                            .SentDate = Now()
                            .ResponderActive = VMsgFlowTarget.ResponderStatus.ACTIVE
                            .Create()
                        End With
                    End If
                Next
                CommitTrans(True, "DataSource")
            End If
            'update person table for new employee
            lsSQL = "Update Person Set PostId=" & piPostId & " , DesignId=" & piDesignationId & " Where PersonId=" & piNewEmpId
            ' The Person update runs after the commit, outside the transaction, and runs even when
            ' no rows matched.
            UpdateData(lsSQL, "DataSource", Nothing)
        Catch ex As Exception
            ' Failures are rolled back, logged and rethrown to the caller.
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "RALNETEC.BPAMS", "VMsgFlow", "EmployeeTransfer", ex.Message)
            Throw
        End Try

    End Function

    '============================Get Recommendation for Message
    Public Function GetRecommendation(ByVal piMsgId As Integer, Optional ByVal piType As Integer = -1) As DataTable
        Dim lyDTable As DataTable

        Try
            Dim lsSQL As String
            ' Selects Message_Flow rows joined to their targets and to the target's Person and
            ' Designation, limited to targets with IsApplicant = 0 in piMsgId, newest FlowId
            ' first.
            lsSQL = "SELECT P.Name,D.DesignationName,MF.*" & _
                        "FROM Message_Flow MF" & _
                       vbTab & "INNER JOIN Message_Flow_Target MFT ON MFT.FlowId=MF.FlowId "
            ' piType 1 to 5 adds a >= 0 test on DocumentRecomd, PlanRecomd, SiteRecomd,
            ' LayoutRecomd or ApprovedLayoutRecomd in that order; the text lands right after the
            ' first join's ON condition, so it becomes part of that condition. Other values add
            ' nothing.
            If piType > 0 Then
                If piType = 1 Then
                    lsSQL &= " AND DocumentRecomd>=0 "
                End If
                If piType = 2 Then
                    lsSQL &= " AND PlanRecomd>=0 "
                End If
                If piType = 3 Then
                    lsSQL &= " AND SiteRecomd>=0 "
                End If
                If piType = 4 Then
                    lsSQL &= " AND LayoutRecomd>=0 "
                End If
                If piType = 5 Then
                    lsSQL &= " AND ApprovedLayoutRecomd>=0 "
                End If

            End If

            lsSQL &= vbTab & "INNER JOIN Person P ON P.PersonId=MFT.TargetId AND IsApplicant = 0 AND MFT.MsgId=" & piMsgId & _
                        vbTab & "INNER JOIN Designation D ON P.DesignID=D.DesignationID  Order By MF.FlowID Desc"

            lyDTable = GetData(lsSQL, "", Nothing, TCDataSource, Nothing).Tables(0)

        Catch ex As Exception
            Throw ex
        End Try
        Return lyDTable
    End Function
    ''' <summary>
    ''' Estimates hours between two dates and returns "adjusted#raw". Both dates are first pulled
    ''' into the working day read from Org_Config, the hour span is measured, holidays in the range
    ''' are taken off at 24 hours each, and the remainder is banded into the adjusted figure. Any
    ''' error returns "0#0".
    ''' </summary>
    Public Function GetWorkingDays(ByVal dInwardDate As DateTime, ByVal dOutWardDate As DateTime, ByVal piOrgID As Integer) As String
        Dim rval As Double
        Dim workingHr As String
        Dim holidaySQL As String
        Dim strInwardSplit(), strOutwardSplit() As String
        Dim inwardHr, outwardHr As Int32
        Dim totalHoliday, totalHolidayHrs As Int32
        Dim startWM As Int32
        Dim endWM As Int32
        Dim strStart, strEnd As String
        Dim timeStart, timeEnd As TimeSpan
        Dim totalHrs As Double

        Try
            Dim strDataSourceType As String
            strDataSourceType = UCase(GetDataSourceType())
            ' The Oracle branch wraps the bounds in to_date, and only the other branch adds the
            ' OrgID filter.
            If strDataSourceType = "ORACLE" Then
                holidaySQL = "Select Count(HolidayId) as Total From Record$Holiday Where " & _
                            "HolidayDate >= to_date('" & dInwardDate & "', 'mm/dd/yyyy HH:MI:SS PM') " & _
                            "And HolidayDate <= to_date('" & dOutWardDate & "', 'mm/dd/yyyy HH:MI:SS PM');"
            ElseIf strDataSourceType = "DB2" Then
            Else
                ' A piOrgID of 0 or less counts holidays with no OrgID filter.
                holidaySQL = "Select Count(HolidayId) as Total From Record$Holiday Where " & _
                            "HolidayDate >= " & GetQuote(dInwardDate) & " And HolidayDate <= " & GetQuote(dOutWardDate)
                If piOrgID > 0 Then
                    holidaySQL &= " AND OrgID=" & piOrgID
                End If
            End If


            ' Each holiday in range removes 24 hours; for example 2 holidays give 48.
            totalHoliday = CType(GetValue(holidaySQL, "DataSource", Nothing), Int32)
            totalHolidayHrs = totalHoliday * 24

            timeStart = dInwardDate.TimeOfDay
            strStart = timeStart.ToString
            timeEnd = dOutWardDate.TimeOfDay
            strEnd = timeEnd.ToString

            ' TimeOfDay.ToString starts with "hh", so the first part after splitting on ':' is the
            ' hour, 0 to 23.
            strInwardSplit = strStart.Split(":"c)
            strOutwardSplit = strEnd.Split(":"c)

            inwardHr = strInwardSplit(0)
            outwardHr = strOutwardSplit(0)

            'Finding Starting Day and end day from Org_Config.
            Dim strWorkingStart, strWorkingEnd As String
            Dim strStartArray(), strEndArray() As String
            Dim startOrgHr, endOrgHr As Int32
            Dim drOrgConfig As DataRow

            Dim strWDays As String = "Select WorkStart, WorkEnd From Org_Config "
            ' No OrgID filter is applied to Org_Config, so piOrgID affects only the holiday count.
            drOrgConfig = GetData(strWDays, "", Nothing, "DataSource", Nothing).Tables(0).Rows(0)

            strWorkingStart = drOrgConfig("WorkStart")
            strWorkingEnd = drOrgConfig("WorkEnd")

            strStartArray = strWorkingStart.Split(":"c)
            strEndArray = strWorkingEnd.Split(":"c)

            ' WorkStart and WorkEnd are read as "hh:mm" with AM or PM stripped from the minute
            ' part. A PM closing hour is moved to the 24-hour clock of the inward and outward
            ' hours, and only the first Org_Config row is read.
            startOrgHr = strStartArray(0)
            startWM = Replace(strStartArray(1), "AM", "")

            endOrgHr = strEndArray(0)
            If InStr(strEndArray(1), "PM") > 0 And endOrgHr < 12 Then endOrgHr += 12
            endWM = Replace(strEndArray(1), "PM", "")

            ' Only hours are compared. An inward hour after the closing hour moves the start to
            ' the next day's opening time; one before the opening hour moves it to that day's
            ' opening. With 09:00AM to 06:00PM, 20:15 becomes 09:00 next day, 07:40 becomes 09:00
            ' the same day, and 18:30 stays as it is because 18 is not above 18.
            If inwardHr > endOrgHr Then
                timeStart = New TimeSpan(0, startOrgHr, startWM, 0)
                dInwardDate = dInwardDate.AddDays(1).Date
                dInwardDate = dInwardDate.Add(timeStart)
            ElseIf inwardHr < startOrgHr Then
                timeStart = New TimeSpan(0, startOrgHr, startWM, 0)
                dInwardDate = dInwardDate.Date
                dInwardDate = dInwardDate.Add(timeStart)
            End If

            ' The outward date gets the same treatment and is also moved to the opening time,
            ' never to the closing time.
            If outwardHr > endOrgHr Then
                timeEnd = New TimeSpan(0, startOrgHr, startWM, 0)
                dOutWardDate = dOutWardDate.AddDays(1).Date
                dOutWardDate = dOutWardDate.Add(timeEnd)
            ElseIf outwardHr < startOrgHr Then
                timeEnd = New TimeSpan(0, startOrgHr, startWM, 0)
                dOutWardDate = dOutWardDate.Date
                dOutWardDate = dOutWardDate.Add(timeEnd)
            End If


            'Diff Hr Count
            totalHrs = DateDiff(DateInterval.Hour, dInwardDate, dOutWardDate)

            ' The span is a whole-hour DateDiff between the adjusted dates; holiday hours are
            ' subtracted only when there are any.
            If totalHolidayHrs > 0 Then
                rval = totalHrs - totalHolidayHrs
            Else
                rval = totalHrs
            End If

            ' Banding: 24 or more is divided by 2.6, 9 up to 24 becomes 9, 0 or less becomes 2,
            ' and anything between 0 and 9 is kept. With 09:00AM to 06:00PM and no holidays,
            ' Monday 10:00 to Wednesday 10:00 is 48 hours and returns about 18.46#48, while 10:00
            ' to 15:00 on one day returns 5#5.
            If rval >= 24 Then
                rval = rval / 2.6
            ElseIf rval >= 9 And rval < 24 Then
                rval = 9
            ElseIf rval <= 0 Then
                rval = 2
            End If
            ' The figure after # is the span before holiday hours were taken off.
            workingHr = rval & "#" & totalHrs
        Catch ex As Exception
            ' Any failure, such as a non-numeric Org_Config time, no Org_Config row or a failed
            ' holiday query, yields "0#0".
            workingHr = "0#0"
        End Try

        Return workingHr
    End Function


    ''' <summary>
    ''' Chooses the query in GetChildFlows; ChildFlows and NextFlow give the same rows, and
    ''' PreviousFlow searches the parent's whole message.
    ''' </summary>
    Public Enum enFlowPosition
        ChildFlows = 0
        NextFlow = 1
        PreviousFlow = 2
    End Enum

End Class
