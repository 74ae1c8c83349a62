' Maps Record_Flow rows onto VRecordFlow objects, along with their Record_Flow_Target rows and
' flow attachments, and builds SQL text to read, insert, update and delete them through GetData,
' AddData, UpdateData and DeleteData against the "DataSource" connection. A flow is loaded by
' FlowId in the constructor or in bulk by the shared readers. Targets and Attachments load lazily
' on first read and are cached in private fields. Create must run before a new flow's targets and
' unsaved attachments can be stored, because both take the FlowId that the insert returns. The
' remaining functions are read-only reports that join flows to targets, persons, firms and
' applications; several of them log and return Nothing on failure, and every comma-separated text
' filter passes through GetInList before it enters the SQL.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Text
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
''' <summary>
''' Record Flow Class 
''' </summary>
Public Class VRecordFlow
    Inherits VFlow

    Implements IDisposable
#Region "Manual Code"

    ''' <summary>
    ''' Only suppresses finalization; no data is released, so the cached target and attachment lists
    ''' and all property values stay in place after disposing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region "Gaurded Region"

    'BEGIN_GSCODE_INCLUDE(Methods)
#Region "Methods"

#Region "Class Methods"

    ''' <summary>
    ''' Gets the child flows of the specified flow
    ''' </summary>
    Public Shared Function GetChildFlows(ByVal piParentFlow As Integer) As ArrayList
        ' Returns the direct children of one flow, meaning those whose PrevFlowId equals
        ' piParentFlow, as new VRecordFlow objects in the order the query yields them. An unknown
        ' parent gives an empty list, not Nothing.
        Dim arFlow As New ArrayList
        Dim sSQL As String
        Dim objDataTable As DataTable
        Dim objFlow As VRecordFlow

        ' Only these columns are read, so MsgFlowSrcId, FlowStatus, LanguageType, FlowSequenceNo
        ' and FlowGroup are not set from the row. Use the FlowId constructor for a full load.
        ' Example: piParentFlow 40 produces "... FROM Record_Flow WHERE PrevFlowId = 40".
        sSQL = "SELECT FlowId,RecId,InwardNo,OutwardNo,InwardDate,OutwardDate,FlowOrder,OriginatorState,ResponderState,Remarks,ActionType,PrevFlowId, FlowType FROM Record_Flow WHERE PrevFlowId = " & piParentFlow
        objDataTable = GetData(sSQL, "", Nothing, "DataSource", Nothing).Tables(0)
        If Not objDataTable Is Nothing AndAlso objDataTable.Rows.Count <> 0 Then
            For intCnt As Integer = 0 To objDataTable.Rows.Count - 1
                objFlow = New VRecordFlow
                With objFlow
                    .FlowId = objDataTable.Rows(intCnt)("FlowId")
                    .RecId = objDataTable.Rows(intCnt)("RecId")
                    .FlowOrder = objDataTable.Rows(intCnt)("FlowOrder")
                    .InwardDate = objDataTable.Rows(intCnt)("InwardDate")
                    .InwardNo = objDataTable.Rows(intCnt)("InwardNo")
                    ' The stored integer is cast to OrignatorResponderState with no check that it
                    ' is a defined member of that enum; ResponderState below is handled the same
                    ' way.
                    .OriginatorState = CType(objDataTable.Rows(intCnt)("OriginatorState"), OrignatorResponderState)
                    .OutwardDate = objDataTable.Rows(intCnt)("OutwardDate")
                    .OutwardNo = objDataTable.Rows(intCnt)("OutwardNo")
                    .PrevFlowId = objDataTable.Rows(intCnt)("PrevFlowId")
                    .ResponderState = CType(objDataTable.Rows(intCnt)("ResponderState"), OrignatorResponderState)
                    .Remarks = objDataTable.Rows(intCnt)("Remarks")
                    .ActionType = objDataTable.Rows(intCnt)("ActionType")
                    .FlowType = objDataTable.Rows(intCnt)("FlowType")
                End With
                arFlow.Add(objFlow)
            Next
        End If
        Return arFlow

    End Function
#End Region
#Region "Instance Methods"

    ''' <summary>
    '''Creates a new object of VRecordFlow
    ''' </summary>
    Public Sub Create()
        ' Logs the failure under the "Create Record Flow" label, then rethrows it, so callers
        ' still see the exception.
        Try
            CreateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today(), "RecordFlow", "VRecordFlow", "Create Record Flow", ex.Message)
            Throw ex

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Builds the INSERT from the object's current values. Text and date values pass through
    ''' GetQuote; all other values are appended unquoted. RecId and PrevFlowId must therefore hold
    ''' usable numbers before the call.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        ' Creating the SQL Query
        Dim sSQL As StringBuilder
        sSQL = New StringBuilder(200)
        sSQL.Append("INSERT INTO Record_Flow(") _
            .Append("RecId, PrevFlowId, InwardNo, OutwardNo, ") _
            .Append("InwardDate,OutwardDate, FlowOrder, OriginatorState, ResponderState,Remarks,ActionType,MsgFlowSrcId,FlowStatus,LanguageType,FlowSequenceNo,FlowGroup, FlowType ") _
            .Append(" ) VALUES(") _
            .Append(RecId).Append(", ") _
            .Append(PrevFlowId).Append(", ") _
            .Append(GetQuote(InwardNo, False)).Append(", ") _
            .Append(GetQuote(OutwardNo, False)).Append(", ") _
            .Append(GetQuote(InwardDate, False)).Append(", ") _
            .Append(GetQuote(OutwardDate, False)).Append(", ") _
            .Append(FlowOrder).Append(", ") _
            .Append(OriginatorState).Append(", ") _
            .Append(ResponderState).Append(", ") _
            .Append(GetQuote(Remarks, False)).Append(", ") _
            .Append(ActionType).Append(",") _
            .Append(MsgFlowSrcId).Append(", ") _
            .Append(FlowStatus).Append(", ") _
            .Append(LanguageType).Append(", ") _
            .Append(FlowSequenceNo).Append(", ") _
            .Append(FlowGroup).Append(", ") _
            .Append(FlowType).Append(" ") _
            .Append(")")
        ' FlowId is not in the insert list. The value AddData returns becomes FlowId, and targets
        ' and the attachments not yet stored (ID 0) key on it, so they are created after this.
        FlowId = AddData(sSQL.ToString, "Record_Flow", "DataSource", Nothing)
        ' If Targets was never assigned, its getter runs here with the new FlowId and the RecId,
        ' and queries Record_Flow_Target for them. Each target is then stamped with this flow's
        ' keys and saved.
        CreateFlowTargets()
        ' Only a list that AddRecordAttachment started can hold unsaved attachments, so a flow
        ' with none does not read the new FlowId's attachments back.
        If myArrListAttachments Is Nothing Then Return
        For Each objAttachment As VRecordFlowAttachments In myArrListAttachments
            ' ID 0 marks an attachment that is not stored yet. Attachments that are already saved
            ' keep their FlowID and RecordID and are skipped.
            If objAttachment.ID = 0 Then
                objAttachment.FlowID = FlowId
                objAttachment.RecordID = RecId
                objAttachment.Create()
            End If
        Next
    End Sub

    Private Function GetNextFlowID() As Integer
        Dim intNewID As Integer
        Dim strSQL As String

        strSQL = "SELECT ISNULL(MAX(FlowId),0) + 1 AS NewFlowID FROM Record_Flow "
        intNewID = GetValue(strSQL, "DataSource", Nothing)
        Return intNewID
    End Function
    Private Sub CreateFlowTargets()
        Dim objFlowTarget As VRecordFlowTarget

        ' Overwrites each target's RecId and FlowId with this flow's keys before its Create, so
        ' targets built without keys are saved against this flow.
        For Each objFlowTarget In Targets
            objFlowTarget.RecId = RecId
            objFlowTarget.FlowId = FlowId

            objFlowTarget.Create()
        Next
    End Sub

    Private Sub UpdateFlowTargets()
        DeleteTargets()
        CreateTargets()
    End Sub

    Private Sub DeleteTargets()
        Dim strSQL As String


        strSQL = "DELETE FROM Record_Flow_Target WHERE FlowId = " & FlowId

        'Call the ExecuteNonQuery to execute SQL Query for DELETE operation
        Call DeleteData(strSQL, "DataSource", Nothing)
    End Sub

    Private Sub CreateTargets()


        Dim objFlowTarget As VRecordFlowTarget

        For Each objFlowTarget In Targets
            objFlowTarget.RecId = RecId
            objFlowTarget.FlowId = FlowId

            objFlowTarget.Create()
        Next
    End Sub

    ''' <summary>
    ''' Updates the specified VRecordFlow object
    ''' </summary>
    Public Sub Update()
        ' Logs under the "Update" label and rethrows. Only the Record_Flow row is written; neither
        ' targets nor attachments are touched by this path.
        Try
            UpdateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today(), "RecordFlow", "VRecordFlow", "Update", ex.Message)
            Throw ex

        Finally

        End Try
    End Sub
    Protected Sub UpdateWithNoTransaction()
        ' Creating the SQL Query
        Dim sSQL As StringBuilder
        sSQL = New StringBuilder(100)
        ' Only these columns are written. RecId, PrevFlowId, InwardNo, OutwardNo and FlowType keep
        ' their stored values whatever the object now holds.
        sSQL.Append("UPDATE Record_Flow SET ") _
            .Append("InwardDate = ").Append(GetQuote(InwardDate, False)).Append(", ") _
            .Append("OutwardDate = ").Append(GetQuote(OutwardDate, False)).Append(", ") _
            .Append("FlowOrder = ").Append(CStr(FlowOrder)).Append(", ") _
            .Append("OriginatorState=").Append(CStr(OriginatorState)).Append(", ") _
            .Append("ResponderState =").Append(ResponderState).Append(", ") _
            .Append("Remarks =").Append(GetQuote(Remarks, False)).Append(", ") _
             .Append("MsgFlowSrcId =").Append(MsgFlowSrcId).Append(", ") _
             .Append("FlowStatus =").Append(FlowStatus).Append(", ") _
              .Append("LanguageType =").Append(LanguageType).Append(", ") _
               .Append("FlowSequenceNo =").Append(FlowSequenceNo).Append(", ") _
              .Append("FlowGroup =").Append(FlowGroup).Append(", ") _
            .Append("ActionType =").Append(ActionType)
        ' The row is matched on FlowId alone, so FlowId must already be set by a load or by
        ' Create.
        sSQL.Append(" Where FlowId=").Append(CStr(FlowId))
        ' Call the ExecuteNonQuery to execute SQL Query for UPDATE operation

        UpdateData(sSQL.ToString, "DataSource", Nothing)

    End Sub
    Public Sub DeleteFlow()

        ' Each target is deleted through its own Delete first, then the Record_Flow row. If
        ' Targets is not loaded yet, the getter reads the targets from the store using this flow's
        ' FlowId and RecId.
        Try
            Dim objRecFlowTarget As VRecordFlowTarget
            For Each objRecFlowTarget In Targets
                objRecFlowTarget.Delete()
            Next

            DeleteWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today(), "RecordFlow", "VRecordFlow", "Delete", ex.Message)
            Throw ex

        Finally

        End Try
    End Sub
    Protected Sub DeleteWithNoTransaction()
        Dim strSQL As String

        strSQL = "DELETE FROM Record_Flow WHERE FlowId=" & FlowId & vbNewLine
        DeleteData(strSQL, "DataSource", Nothing)
    End Sub

    ''' <summary>
    ''' Returns all flows of one record in ascending FlowId order, optionally narrowed to one
    ''' FlowType; -1, the default, means every type. Example: piRecId 12 with piFlowType 3 produces
    ''' "... WHERE RecId = 12 And FlowType=3 ORDER BY FlowId".
    ''' </summary>
    Public Shared Function GetFlowOfRecord(ByVal piRecId As Integer, Optional ByVal piFlowType As Integer = -1) As ArrayList
        Dim arFlow As New ArrayList

        Dim sSQL As String
        Dim objDataTable As DataTable
        Dim objFlow As VRecordFlow

        ' Unlike GetChildFlows, Remarks and ActionType are not selected, so they are not set on
        ' these objects. The group, sequence, status and language columns are read here.
        sSQL = "SELECT FlowId,RecId,InwardNo,OutwardNo,InwardDate,OutwardDate, " & _
                " FlowOrder,OriginatorState,ResponderState,PrevFlowId, MsgFlowSrcId," & _
                " FlowStatus, LanguageType, FlowSequenceNo, FlowGroup, FlowType " & _
                " FROM Record_Flow WHERE RecId = " & piRecId
        If piFlowType <> -1 Then
            sSQL = sSQL & " And FlowType=" & piFlowType
        End If
        sSQL = sSQL & " ORDER BY FlowId "
        objDataTable = GetData(sSQL, "", Nothing, "DataSource", Nothing).Tables(0)
        ' The table is used without a Nothing check. A record with no flows gives an empty list.
        For intCnt As Integer = 0 To objDataTable.Rows.Count - 1
            objFlow = New VRecordFlow
            With objFlow
                .FlowId = objDataTable.Rows(intCnt)("FlowId")
                .RecId = objDataTable.Rows(intCnt)("RecId")
                .FlowOrder = objDataTable.Rows(intCnt)("FlowOrder")
                .InwardDate = objDataTable.Rows(intCnt)("InwardDate")
                .InwardNo = objDataTable.Rows(intCnt)("InwardNo")
                .OriginatorState = CType(objDataTable.Rows(intCnt)("OriginatorState"), OrignatorResponderState)
                .OutwardDate = objDataTable.Rows(intCnt)("OutwardDate")
                .OutwardNo = objDataTable.Rows(intCnt)("OutwardNo")
                .PrevFlowId = objDataTable.Rows(intCnt)("PrevFlowId")
                .ResponderState = CType(objDataTable.Rows(intCnt)("ResponderState"), OrignatorResponderState)

                .MsgFlowSrcId = objDataTable.Rows(intCnt)("MsgFlowSrcId")
                .FlowStatus = CType(objDataTable.Rows(intCnt)("FlowStatus"), Flow_Status)
                .LanguageType = CType(objDataTable.Rows(intCnt)("LanguageType"), enLanguageType)
                .FlowSequenceNo = objDataTable.Rows(intCnt)("FlowSequenceNo")
                .FlowGroup = objDataTable.Rows(intCnt)("FlowGroup")
                .FlowType = objDataTable.Rows(intCnt)("FlowType")
            End With
            arFlow.Add(objFlow)
        Next
        Return arFlow

    End Function

#End Region
#End Region
    'END_GSCODE_INCLUDE

#End Region
#Region "Application Code"

    ''' <summary>
    ''' Goes through Attachments, so on a saved flow the first call loads the stored attachments
    ''' before adding. An added attachment with ID 0 is stored by the next Create.
    ''' </summary>
    Public Sub AddRecordAttachment(ByVal pyRecordAttachment As VRecordFlowAttachments)
        Attachments.Add(pyRecordAttachment)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    '''Creates a new object of VRecordFlow with specified FlowId
    ''' </summary>
    Public Sub New(ByVal piFlowId As Integer)
        ' Loads one flow by FlowId. When no row matches, nothing is set from the store and no
        ' error is raised. Example: piFlowId 40 produces "... FROM Record_Flow RecordFlow WHERE
        ' FlowId=40".
        Dim sSQL As String
        Dim objDataTable As New DataTable
        sSQL = IniSql & " FROM Record_Flow RecordFlow WHERE FlowId=" & piFlowId

        objDataTable = GetData(sSQL, "", Nothing, "DataSource", Nothing).Tables(0)
        With objDataTable
            If .Rows.Count <> 0 Then
                IniRecFlow(Me, objDataTable.Rows(0))


            End If
        End With

    End Sub

    ''' <summary>
    ''' Column list shared by the FlowId constructor. It has no FROM clause, so the caller must
    ''' append one.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Dim sSQL As String
            sSQL = "SELECT FlowId, RecId, PrevFlowId, InwardNo, OutwardNo,InwardDate, OutwardDate, FlowOrder, OriginatorState, ResponderState,Remarks,ActionType, MsgFlowSrcId, FlowStatus, LanguageType, FlowSequenceNo, FlowGroup, FlowType  "
            Return sSQL
        End Get
    End Property
    Private miRecId As Integer
    ''' <summary>
    ''' Record's ID 
    ''' </summary>
    Public Property RecId() As Integer

        Get
            Return miRecId
        End Get

        Set(ByVal Value As Integer)
            miRecId = Value


        End Set

    End Property


    ''' <summary>
    ''' Cache behind Targets. Nothing means not loaded, so setting Targets to Nothing makes the next
    ''' read query the store again.
    ''' </summary>
    Private marTargets As ArrayList
    ''' <summary>
    ''' List of All Targets.
    ''' </summary>
    Public Property Targets() As ArrayList

        Get
            If marTargets Is Nothing Then
                marTargets = New ArrayList
                ' The query is skipped only when RecId and FlowId are both 0. If just one of them
                ' is set, the query still runs with the other as 0.
                If Not (RecId = 0 And FlowId = 0) Then

                    Dim sSQL As String
                    Dim objData As DataTable


                    sSQL = "SELECT TargetClsId,TargetSubClsId,TargetId,ResponderActive, " & _
                    " TargetType,SentDate FROM Record_Flow_Target " & _
                    " WHERE FlowId = " & FlowId & _
                    " AND RecId = " & RecId

                    objData = GetData(sSQL, "", Nothing, "DataSource", Nothing).Tables(0)

                    'Load data into the Array List
                    For iCount As Integer = 0 To objData.Rows.Count - 1
                        Dim objFlowTarget As New VRecordFlowTarget

                        With objFlowTarget
                            ' The keys are copied from this flow rather than from the row, since
                            ' the query already filters on both.
                            .FlowId = FlowId
                            .RecId = RecId

                            .ResponderActive = objData.Rows(iCount)("ResponderActive")

                            .SentDate = objData.Rows(iCount)("SentDate")

                            .TargetClsId = objData.Rows(iCount)("TargetClsId")

                            .TargetSubClsId = objData.Rows(iCount)("TargetSubClsId")

                            .TargetId = objData.Rows(iCount)("TargetId")

                            .TargetType = objData.Rows(iCount)("TargetType")
                        End With
                        marTargets.Add(objFlowTarget)
                    Next

                End If

            End If
            Return marTargets

        End Get

        Set(ByVal Value As ArrayList)
            marTargets = Value
        End Set

    End Property
    Private Sub IniRecFlow(ByVal pyFlow As VRecordFlow, ByVal pyDRow As DataRow)
        ' Any failing statement, such as assigning DBNull to a typed property or reading an absent
        ' column, is skipped silently. Execution continues with the next statement, and that
        ' property keeps its earlier value.
        On Error Resume Next
        IniFlow(pyFlow, pyDRow)

        ' RecId is taken from the same row after IniFlow, and is set on pyFlow, which need not be
        ' Me.
        pyFlow.RecId = pyDRow.Item("RecId")

    End Sub

    ''' <summary>
    ''' All attachments for Particular Flow are returned as Arraylist.
    ''' </summary>


    Private myArrListAttachments As ArrayList
    Public ReadOnly Property Attachments() As ArrayList
        Get
            ' Loads once. With FlowId above 0 the list comes from
            ' VRecordFlowAttachments.GetAttachments; otherwise it stays an empty list. Later reads
            ' return the same cached list, which keeps items added through AddRecordAttachment on
            ' the object.
            If myArrListAttachments Is Nothing Then
                myArrListAttachments = New ArrayList
                If FlowId > 0 Then
                    myArrListAttachments = VRecordFlowAttachments.GetAttachments(FlowId)
                End If

            End If


            Return myArrListAttachments
        End Get
    End Property
	#Region "get Maximum Flow ID"

    ''' <summary>
    ''' Returns the highest FlowId of a record, optionally within one FlowGroup and one FlowType; -1
    ''' skips either filter. ISNULL turns "no matching rows" into 0, so a record without flows gives
    ''' 0. Example: piRecId 12 with piFlowGroup 2 produces "... WHERE RecId = 12 And FlowGroup=2".
    ''' </summary>
    Public Shared Function GetMaxRecordFlowID(ByVal piRecId As Long, Optional ByVal piFlowGroup As Integer = -1, Optional ByVal piFlowType As Integer = -1) As Integer
        Dim iFlowID As Integer
        Dim objDataSet As DataSet
        Dim StrSQL As String
        StrSQL = "SELECT isnull(MAX(FlowId),0) as FLOWID FROM Record_Flow WHERE RecId = " & piRecId
        If piFlowGroup <> -1 Then
            StrSQL = StrSQL & " And FlowGroup=" & piFlowGroup
        End If

        If piFlowType <> -1 Then
            StrSQL = StrSQL & " And FlowType=" & piFlowType
        End If

        objDataSet = clsDataAccessFunctions.GetData(StrSQL, "", Nothing, "DataSource", Nothing)
        If objDataSet.Tables(0).Rows.Count > 0 Then
            iFlowID = objDataSet.Tables(0).Rows(0)("FLOWID")
        Else
            iFlowID = 0
        End If
        Return iFlowID
    End Function

#End Region
    ''' <summary>
    ''' Returns the distinct flows of a record together with the BP_MISC Description whose Code,
    ''' cast to INT, equals the flow's ActionType. The left join keeps flows with no matching code
    ''' and leaves their Description Null. On any exception the function logs it and ends without a
    ''' Return, so the caller gets Nothing.
    ''' </summary>
    Public Function GetEventByRecId(ByVal piRecID As Long, Optional ByVal psActionType As String = "5", Optional ByVal piFlowType As Integer = -1) As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            sSQL = "SELECT Distinct FlowId, RecId, InwardDate, OutwardDate, " & _
                        " ActionType, " & _
                        "BM.Description" & _
                        " FROM Record_Flow RF" & _
                        " Left Outer Join BP_MISC BM ON CAST(BM.Code as INT)=RF.ActionType" & _
                        " WHERE RecId = " & piRecID

            ' The default "5" adds "And Type IN (5)", and "-1" drops the filter. An empty string
            ' is not "-1", so it reaches GetInList, fails to parse and ends in the Catch.
            If psActionType <> "-1" Then
                sSQL = sSQL & " And Type IN (" & GetInList(psActionType) & ")"
            End If
            If piFlowType <> -1 Then
                sSQL = sSQL & " And FlowType=" & piFlowType
            End If

            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetEventByRecId", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per flow target of a record, joined with the action description, the
    ''' B_Draftman row whose Id is the TargetId, the Person_Security row for MachineDetailsID, and
    ''' the location name from BP_Misc. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetAllEvents(ByVal piRecID As Long, Optional ByVal piFlowID As Long = 0, Optional ByVal psActionType As String = "5", Optional ByVal piFlowType As Integer = -1, Optional ByVal piMainType As Integer = 4, Optional ByVal piEventType As Integer = 5) As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            sSQL = "SELECT Distinct RFT.Id, RF.FlowId, RF.RecId, InwardDate, OutwardDate, " & _
                        " ActionType, " & _
                        "BM.Description," & _
                        "SentDate, ReceivedDate,RFT.Remarks, TargetId, DM.Name, PC.MachineName, ScrutinyStatus, RFT.MachineDetailsID, DM.LocationId  ,Isnull(BPM.Description,'') as LocationName" & _
                        " FROM Record_Flow RF" & _
                        " Inner Join Record_Flow_Target RFT On RFT.FlowId=RF.FlowId" & _
                        " Left Outer Join BP_MISC BM ON CAST(BM.Code as INT)=RF.ActionType" & _
                        " Left Outer Join B_Draftman Dm On DM.Id=RFT.TargetId" & _
                        " Left Outer join Person_Security PC On PC.ID=RFT.MachineDetailsID" & _
                        " Left Outer Join BP_Misc  BPM On BPM.Id =DM.LocationId" & _
                        " Where RF.RecId=" & piRecID
            ' BPM.Type and BM.Type come from left-joined tables, so testing them in WHERE drops
            ' rows whose join found no match. With the defaults 4 and 5, only rows that have both
            ' a type 4 location entry and a type 5 action entry remain. Pass 0 or less to skip
            ' either test.
            If piMainType > 0 Then
                sSQL = sSQL & " And BPM.Type=" & piMainType
            End If
            If piEventType > 0 Then
                sSQL = sSQL & " And BM.Type=" & piEventType
            End If
            ' piFlowID 0, the default, means all flows of the record.
            If piFlowID > 0 Then
                sSQL = sSQL & " And RF.FlowId=" & piFlowID
            End If
            ' Example: with all defaults and record 12, the filters read "Where RF.RecId=12 And
            ' BPM.Type=4 And BM.Type=5 And RF.ActionType IN (5)".
            If psActionType <> "-1" Then
                sSQL = sSQL & " And RF.ActionType IN (" & GetInList(psActionType) & ")"
            End If
            If piFlowType <> -1 Then
                sSQL = sSQL & " And RF.FlowType=" & piFlowType
            End If

            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetAllEvents", ex.Message)
        End Try
    End Function
#Region "GetMaxRecFlowGroup"

    ''' <summary>
    ''' Returns the table itself: one row with one unnamed column holding the highest FlowGroup of
    ''' the record. That value is DBNull when the record has no flows, or none of the given
    ''' FlowType, so callers must test Rows(0)(0) before converting it.
    ''' </summary>
    Public Function GetMaxRecFlowGroup(ByVal piRecId As Integer, Optional ByVal piFlowType As Integer = -1) As DataTable
        Dim objDataTable As DataTable
        Dim objDataSet As DataSet
        Dim sSQL As StringBuilder
        sSQL = New StringBuilder

        sSQL.Append(" Select Max(FlowGroup) from Record_Flow Where  ") _
                       .Append("RecId = ").Append(piRecId)
        If piFlowType <> -1 Then
            sSQL.Append(" And FlowType=").Append(piFlowType)
        End If
        objDataSet = clsDataAccessFunctions.GetData(sSQL.ToString(), "", Nothing, "DataSource", Nothing)
        objDataTable = objDataSet.Tables(0)

        Return objDataTable

    End Function

#End Region

#Region "get Record File Group"
    ''' <summary>
    ''' Gets the flows of a Record for a flow group, with their targets
    ''' </summary>
    ''' <param name="piRecId"></param>
    ''' <param name="piGroupNo"></param>
    ''' <returns>DataTable of flows</returns>    
    Public Function GetRecFlowGroup(ByVal piRecId As Integer, Optional ByVal piGroupNo As Short = 1, Optional ByVal pbSourceInclude As Boolean = True, Optional ByVal piActionType As Short = -1, Optional ByVal piFlowType As Integer = -1) As DataTable
        ' Returns one row per flow target of a record within one FlowGroup. Each row carries the
        ' flow's fields, the target's fields, and name and designation lookups for the source
        ' person (MsgFlowSrcId) and the target person, with each '$' in a stored name shown as a
        ' space. The comma joins are inner joins, so targets whose TargetID has no Person row are
        ' left out.
        Dim objFlowData As DataTable
        Dim objDataSet As DataSet
        Dim sSQL As String

        sSQL = " SELECT" & vbTab & "MF.FlowId, MF.RECId, InwardNo, OutwardNo, InwardDate, OutwardDate,MF.Remarks,  " & _
               " FlowOrder, OriginatorState, ResponderState, PrevFlowId, MF.FlowGroup, MF.LanguageType,  " & _
               " MsgFlowSrcId, FlowStatus, MF.ActionType, " & _
               " MFT.TargetClsId, MFT.TargetSubClsId, MFT.ScrutinyStatus, " & _
               " MFT.TargetID, isNull(MFT.TargetPostId,0) as TargetPostId, MFT.ResponderActive, TargetType,MFT.SentDate,   " & _
               " (Select replace(Name,'$',' ') as Name from Person where Personid = MsgFlowSrcId) as SourceName,   " & _
               " (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = MsgFlowSrcId)) as SourceDesignationName,   " & _
               " (Select replace(Name,'$',' ') as Name from Person where Personid = TargetID ) as TargetName,   " & _
               " (select DesignationName from Designation where DesignationID = (Select DesignID from Person where Personid = TargetID)) as TargetDesignationName   " & _
               " FROM   " & _
               " Record_Flow MF,   " & _
               " Record_Flow_Target MFT ,  " & _
               " Person P   " & _
               " WHERE    " & _
               " MF.RecId = MFT.RecId AND    " & _
               " MF.FlowID = MFT.FlowID AND   " & _
               " MFT.TargetID = P.PersonID AND   " & _
               " MF.RecId = " & piRecId & " AND MF.FlowGroup = " & piGroupNo

        If pbSourceInclude = False Then
            sSQL = sSQL + " And P.PersonSubClsID=2 "
        End If

        ' -1 skips the action-type and flow-type tests. Rows come ordered by FlowId.
        If piActionType <> -1 Then
            sSQL = sSQL & " And MF.ActionType= " & piActionType
        End If
        If piFlowType <> -1 Then
            sSQL = sSQL & " And MF.FlowType= " & piFlowType
        End If
        ' Added sSQL Condition for Checking whether source is requird in the grid or not. Business Logic is source is not a locator then it will return false .Default
        ' value is true

        sSQL = sSQL & " ORDER BY MF.FlowId, MF.FlowGroup "

        objDataSet = GetData(sSQL, "", Nothing, "DataSource", Nothing)
        objFlowData = objDataSet.Tables(0)

        Return objFlowData
    End Function


    ''' <summary>
    ''' Sums the time from InwardDate to OutwardDate over the matching flow-target rows of a record
    ''' and returns it as text. Because the query joins targets, a flow with two targets adds its
    ''' interval twice. pbAllGroup True, the default, ignores piGroupNo.
    ''' </summary>
    Public Function GetTotalRecFlowTime(ByVal piRecId As Integer, Optional ByVal piGroupNo As Short = 1, Optional ByVal pbSourceInclude As Boolean = True, Optional ByVal pbAllGroup As Boolean = True, Optional ByVal piActionType As Short = -1, Optional ByVal piFlowType As Integer = -1) As String
        Dim objDataSet As DataSet
        Dim sSQL As String
        Dim sRTNTime As String
        Dim dtTotalTime As TimeSpan
        Dim dtTime As TimeSpan
        Dim dtFromTime As Date
        Dim dtToTime As Date

        sSQL = " SELECT InwardDate, OutwardDate, MF.FlowGroup " & _
               " FROM  Record_Flow MF Inner Join  Record_Flow_Target MFT On MF.FlowID=MFT.FlowID " & _
               " Inner Join Person P On P.PersonId=MFT.TargetId  " & _
               " WHERE  MF.Recid = " & piRecId
        If pbAllGroup = False Then
            sSQL = sSQL & " AND MF.FlowGroup = " & piGroupNo
        End If
        If pbSourceInclude = False Then
            sSQL = sSQL + " And P.PersonSubClsID=2 "
        End If
        If piActionType <> -1 Then
            sSQL = sSQL & " And MF.ActionType= " & piActionType
        End If
        If piFlowType <> -1 Then
            sSQL = sSQL & " And MF.FlowType= " & piFlowType
        End If
        sSQL = sSQL & " ORDER BY MF.FlowId, MF.FlowGroup "

        objDataSet = GetData(sSQL, "", Nothing, "DataSource", Nothing)

        For irec As Integer = 0 To objDataSet.Tables(0).Rows.Count - 1
            dtFromTime = objDataSet.Tables(0).Rows(irec).Item("InwardDate")
            ' An OutwardDate in the year 1900 is treated as not yet sent out, so that interval
            ' runs up to the current time.
            If objDataSet.Tables(0).Rows(irec).Item("OutwardDate").year <> 1900 Then
                dtToTime = objDataSet.Tables(0).Rows(irec).Item("OutwardDate")
            Else
                dtToTime = Now()
            End If

            dtTime = dtToTime.Subtract(dtFromTime)
            dtTotalTime = dtTotalTime.Add(dtTime)
        Next
        ' Example: a single row running from 10:00 to 12:30 two days later gives "2 Days,2
        ' Hours,30 Minutes". Seconds are dropped, and no rows gives "0 Days,0 Hours,0 Minutes".
        sRTNTime = dtTotalTime.Days & " Days," & dtTotalTime.Hours & " Hours," & dtTotalTime.Minutes & " Minutes"
        Return sRTNTime

    End Function

#End Region

#Region "GetRegistrationList"

    ''' <summary>
    ''' Lists the flow targets addressed to one target, joined to the Person whose PersonId equals
    ''' the target's RecId and to that person's designation. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetRegistrationList(ByVal piTargetId As Integer, ByVal piTargetPostId As Integer, Optional ByVal psResponderActive As String = "", Optional ByVal psPersonStatus As String = "", Optional ByVal piFlowType As Integer = -1) As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            sSQL = "SELECT Distinct RFT.Id, RF.FlowId, RF.RecId, InwardDate, OutwardDate, " & _
                        " ActionType, RFT.Remarks, TargetId, RFT.MachineDetailsID, RFT.TargetPostId, P.PersonClsID, P.PersonType," & _
                        " P.PersonSubClsID, P.Email, P.Mobile, P.ValidUpTo, P.RegistrationNo, RFT.ResponderActive, D.DesignationName, Replace(P.Name, '$',' ') as Name" & _
                        " FROM Record_Flow RF" & _
                        " Inner Join Record_Flow_Target RFT On RFT.FlowId=RF.FlowId" & _
                        " Inner Join Person P ON P.PersonId=RFT.RecId" & _
                        " Inner Join Designation D On D.DesignationId=P.DesignId" & _
                        " Where RFT.TargetId=" & piTargetId
            ' Here a value of 0 or less skips the TargetPostId and FlowType tests, so -1 and 0
            ' both mean any. Example: target 7, post 0, flow type 2 and psResponderActive "1"
            ' produce "Where RFT.TargetId=7 And RF.FlowType=2 And RFT.ResponderActive IN (1)".
            If piTargetPostId > 0 Then
                sSQL = sSQL & " And RFT.TargetPostId=" & piTargetPostId
            End If
            If piFlowType > 0 Then
                sSQL = sSQL & " And RF.FlowType=" & piFlowType
            End If
            If Trim(psResponderActive) <> "" Then
                sSQL = sSQL & " And RFT.ResponderActive IN (" & GetInList(psResponderActive) & ")"
            End If
            If Trim(psPersonStatus) <> "" Then
                sSQL = sSQL & " And P.Status IN (" & GetInList(psPersonStatus) & ")"
            End If
            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetRegistrationList", ex.Message)
        End Try
    End Function

#End Region

#Region "GetRegistrationListForFirm"

    ''' <summary>
    ''' Works like GetRegistrationList, except that RFT.RecId points at an RS_FirmDetail row and
    ''' firm details are returned instead of person details. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetRegistrationListForFirm(ByVal piTargetId As Integer, ByVal piTargetPostId As Integer, Optional ByVal psResponderActive As String = "", Optional ByVal psStatus As String = "", Optional ByVal piFlowType As Integer = -1) As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            sSQL = "SELECT Distinct RFT.Id, RF.FlowId, RF.RecId, InwardDate, OutwardDate, " & _
                        " ActionType,  RFT.Remarks, TargetId, RFT.MachineDetailsID, RFT.TargetPostId, RF.FlowType," & _
                        " FD.ID AS FirmID,FD.Name,FD.FirmType,FD.RegistrationYear, RFT.ResponderActive," & _
                        "FD.ContactNo1,FD.ContactNo2,FD.EmailID,FD.SysRegNo " & _
                        " FROM Record_Flow RF    INNER JOIN Record_Flow_Target RFT On RFT.FlowId=RF.FlowId   " & _
                        " INNER JOIN RS_FirmDetail FD ON FD.ID=RFT.RecId "
            ' A blank or all-space status adds no filter.
            If Trim(psStatus) <> "" Then
                ' This test is appended before the WHERE, so it becomes part of the inner join's
                ' ON condition. For an inner join it removes the same rows a WHERE test would.
                sSQL = sSQL & "  AND FD.Status IN (" & GetInList(psStatus) & ") "
            End If
            sSQL = sSQL & "   Where RFT.TargetId=" & piTargetId
            If piFlowType > 0 Then
                sSQL = sSQL & " And RF.FlowType=" & piFlowType
            End If
            If piTargetPostId > 0 Then
                sSQL = sSQL & " And RFT.TargetPostId=" & piTargetPostId
            End If
            If Trim(psResponderActive) <> "" Then
                sSQL = sSQL & " And RFT.ResponderActive IN (" & GetInList(psResponderActive) & ")"
            End If
            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetRegistrationList", ex.Message)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns the highest FlowSequenceNo over all flows of the record, with no flow-type or group
    ''' filter.
    ''' </summary>
    Public Function GetMaxFlowRequence(piRecId As Integer) As Integer
        Dim iCount As Integer = 0
        Dim objDTable As DataTable
        Dim objDSet As DataSet
        Dim sSQL As StringBuilder
        sSQL = New StringBuilder
        sSQL.Append(" Select Max(FlowSequenceNo) as FlowSequenceNo from Record_Flow Where  ") _
                         .Append("RecId = ").Append(piRecId)
        objDSet = clsDataAccessFunctions.GetData(sSQL.ToString(), "", Nothing, "DataSource", Nothing)
        objDTable = objDSet.Tables(0)
        ' MAX over no rows still returns one row holding DBNull, so a record with no flows
        ' leaves 0.
        If objDTable.Rows.Count > 0 AndAlso Not IsDBNull(objDTable.Rows(0)("FlowSequenceNo")) Then
            iCount = objDTable.Rows(0)("FlowSequenceNo")
        End If
        Return iCount

    End Function

    ''' <summary>
    ''' Lists flow targets for one target where RFT.RecId is an RS_Applications Id, joined to the
    ''' applicant's Person through AP.RefId and to that person's designation. On failure it logs and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetRegApplicantList(ByVal piTargetId As Integer, ByVal piTargetPostId As Integer, Optional ByVal psResponderActive As String = "", Optional ByVal psPersonStatus As String = "", Optional ByVal piFlowType As Integer = -1, Optional ByVal piAppStatus As Integer = 0, Optional ByVal psPayStatus As String = "") As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            sSQL = "SELECT Distinct RFT.Id, RF.FlowId, RF.RecId, InwardDate, OutwardDate, " & _
                        " ActionType, AP.RefId, AP.Id as AppId, RFT.Remarks, TargetId, RFT.MachineDetailsID, RFT.TargetPostId, AP.Purpose, P.CreatedOn, P.PersonClsID, P.PersonType," & _
                        " P.PersonSubClsID, P.Email, P.Mobile, P.ValidUpTo, P.RegistrationNo, RFT.ResponderActive, D.DesignationName, Replace(P.Name, '$',' ') as Name, AP.AppprovedOn , AP.ApplicationNum, AP.PayStatus, AP.ValidUpTo as Validity" & _
                        " FROM Record_Flow RF" & _
                        " Inner Join Record_Flow_Target RFT On RFT.FlowId=RF.FlowId" & _
                        " Inner Join RS_Applications AP ON AP.Id=RFT.RecId" & _
                        " Inner Join Person P ON P.PersonId=AP.RefId" & _
                        " Inner Join Designation D On D.DesignationId=P.DesignId" & _
                        " Where RFT.TargetId=" & piTargetId
            If piTargetPostId > 0 Then
                sSQL = sSQL & " And RFT.TargetPostId=" & piTargetPostId
            End If
            If piFlowType > 0 Then
                sSQL = sSQL & " And RF.FlowType=" & piFlowType
            End If
            If Trim(psResponderActive) <> "" Then
                sSQL = sSQL & " And RFT.ResponderActive IN (" & GetInList(psResponderActive) & ")"
            End If
            If Trim(psPersonStatus) <> "" Then
                sSQL = sSQL & " And P.Status IN (" & GetInList(psPersonStatus) & ")"
            End If
            ' piAppStatus is a single number placed straight into IN (...), and 0 or less skips
            ' it. The text status filters pass through GetInList instead and may hold several
            ' values.
            If piAppStatus > 0 Then
                sSQL = sSQL & " And AP.Status IN (" & piAppStatus & ")"
            End If
            If Trim(psPayStatus) <> "" Then
                sSQL = sSQL & " And AP.PayStatus IN (" & GetInList(psPayStatus) & ")"
            End If
            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetRegApplicantList", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every RS_FirmDetail column for firms with one OrgID and one Status. There is no Try
    ''' here, so errors reach the caller instead of being logged.
    ''' </summary>
    Public Function GetDeveloperList(ByVal orgID As Integer, ByVal status As Integer) As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        sSQL = "SELECT * FROM RS_FirmDetail WHERE OrgID=" & orgID & " AND Status=" & status
        objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
        Return objDataSet
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into the body of a SQL IN (...) list. Each item is trimmed. An
    ''' item wrapped in single quotes stays quoted, with any inner quote doubled; any other item
    ''' must parse as a whole number with an optional sign and is rewritten in invariant form.
    ''' Example: " 3, -4 ,'O'Neil'" gives "3,-4,'O''Neil'".
    ''' </summary>
    Private Shared Function GetInList(ByVal psList As String) As String
        Dim sbList As New StringBuilder
        Dim sItem As String
        ' The split ignores quotes, so a quoted item holding a comma is cut in two and the halves
        ' fail to parse. An empty list, or an empty item as in "1,,2", makes Long.Parse throw
        ' FormatException. Every caller runs this inside its Try, so such input ends as a logged
        ' error and a Nothing result.
        For Each sItem In psList.Split(","c)
            sItem = sItem.Trim()
            If sbList.Length > 0 Then sbList.Append(",")
            If sItem.Length >= 2 AndAlso sItem.StartsWith("'") AndAlso sItem.EndsWith("'") Then
                sbList.Append("'").Append(sItem.Substring(1, sItem.Length - 2).Replace("'", "''")).Append("'")
            Else
                sbList.Append(Long.Parse(sItem, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return sbList.ToString()
    End Function

    ''' <summary>
    ''' Lists flow targets for one target and post, where RFT.RecId is an RS_Applications Id and its
    ''' RefId is an RS_FirmDetail firm. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetConsultantFirmList(ByVal piTargetId As Integer, ByVal piTargetPostId As Integer, Optional ByVal psResponderActive As String = "", Optional ByVal psFirmStatus As String = "", Optional ByVal psAppStatus As String = "", Optional ByVal piClsId As Integer = -1, Optional ByVal piType As Integer = -1, Optional ByVal piSubType As Integer = -1, Optional ByVal psPayStatus As String = "") As DataSet
        Dim objDataSet As DataSet
        Dim sSQL As String
        Try
            ' TargetPostId is always filtered here, even when it is 0; the other lists skip it at
            ' 0.
            sSQL = "SELECT Distinct RFT.Id, RF.FlowId, RF.RecId, InwardDate, OutwardDate, " & _
                        " ActionType, AP.RefId, AP.Id as AppId, RFT.Remarks, TargetId, " & _
                        " RFT.MachineDetailsID, RFT.TargetPostId, AP.Purpose, RFD.RegDate, RFD.EmailID, RFD.ValidUpTo, RFD.SysRegNo, RFT.ResponderActive, RFD.ContactNo1, " & _
                        " Replace(RFD.Name, '$',' ') as Name, Isnull(RFD.SanctionNo,'') as SanctionNo, " & _
                        " AP.AppprovedOn , AP.ApplicationNum, AP.PayStatus, AP.ValidUpTo as Validity  " & _
                        " FROM Record_Flow RF Inner Join Record_Flow_Target RFT On RFT.FlowId=RF.FlowId  " & _
                        " Inner Join RS_Applications AP ON AP.Id=RFT.RecId " & _
                        " Inner Join RS_FirmDetail RFD ON  RFD.ID=AP.RefId " & _
                        " Where RFT.TargetId= " & piTargetId & " AND RFT.TargetPostId=" & piTargetPostId
            ' A blank or all-space status adds no filter. Any other value is passed through GetInList.
            If Trim(psFirmStatus) <> "" Then
                sSQL = sSQL & "  AND  RFD.Status IN (" & GetInList(psFirmStatus) & ") "
            End If
            If Trim(psAppStatus) <> "" Then
                sSQL = sSQL & "  AND AP.Status IN (" & GetInList(psAppStatus) & ") "
            End If
            If Trim(psResponderActive) <> "" Then
                sSQL = sSQL & " And RFT.ResponderActive IN (" & GetInList(psResponderActive) & ")"
            End If
            ' For ClsId, Type and SubType only -1 skips the test, so 0 is a real value to match.
            If piClsId > -1 Then
                sSQL = sSQL & " AND AP.ClsId=" & piClsId
            End If
            If piType > -1 Then
                sSQL = sSQL & " AND AP.Type=" & piType
            End If
            If piSubType > -1 Then
                sSQL = sSQL & " AND AP.SubType=" & piSubType
            End If
            If Trim(psPayStatus) <> "" Then
                sSQL = sSQL & " And AP.PayStatus IN (" & GetInList(psPayStatus) & ")"
            End If
            objDataSet = clsDataAccessFunctions.GetData(sSQL, "", Nothing, "DataSource", Nothing)
            Return objDataSet
        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetConsultantFirmList", ex.Message)
        End Try
    End Function

#End Region

	End Class
