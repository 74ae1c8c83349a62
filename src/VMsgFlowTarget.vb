' Keeps one routing target of a message flow in step with a row of Message_Flow_Target, and
' separately totals and stores how long a message spent in one flow group. VMsgFlowTarget is
' filled either by the caller through its properties or by the FlowId constructor, which reads the
' row and copies it into the fields via IniFlow. Create, Update, UpdateTargetPostId and Delete
' then turn the current property values into SQL for the shared data-access helpers, so FlowId and
' the other keys must be set before they are called. vMsgFlowGroupDuration sums inward-to-outward
' intervals of a group into days, hours and minutes, inserts them into Message_FlowGroupDuration,
' and GetFlowDuration reads a saved row back into the same properties.
Imports System.Text
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess
''' <summary>
''' One target row of a flow; every persistence method keys on FlowId, so several calls on one
''' instance all hit the same rows.
''' </summary>
Public Class VMsgFlowTarget
    Implements IDisposable
    Private miFlowId As Integer
    Private miMsgId As Integer
    Private miTargetClsId As Integer
    Private miTargetSubClsId As Integer
    Private miTargetId As Integer
    ''' <summary>
    ''' The two enum-typed properties are stored as Byte, so their setters narrow the enum value;
    ''' the declared members (1 to 4 and 1 to 3) all fit.
    ''' </summary>
    Private mbtResponderActive As Byte
    Private mbtTargetType As Byte
    Private mdtSentDate As DateTime
    'Extra properties
    Private miTargetPostId As Integer
    Private menWorkFlowActor As enWorkFlowActor
    Private msAction As String
    Private msTargetName As String
    ''' <summary>
    ''' TargetOrgID is written by Create and UpdateTargetPostId, but IniSql does not select it, so
    ''' an instance loaded by FlowId keeps 0 here.
    ''' </summary>
    Private miTargetOrgID As Integer
    'End extra properties
    Public Enum ResponderStatus
        ACTIVE = 1
        IDEAL = 2
        DELETE = 3
        SEND = 4
    End Enum

    Public Enum TragetType
        SENDTO = 1
        CC = 2
        BCC = 3
    End Enum

    Public Enum enWorkFlowActor
        Creator = 0
        Reviewer = 1
        Approval = 2
        PostApproval = 3
    End Enum

#Region "  Constructors  "
    ''' <summary>
    ''' Used to build a new target: set the properties, then call Create.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the first row matching piFlowId; when none matches, all fields keep their defaults and
    ''' no error is raised, so callers cannot tell a missing row from an empty one.
    ''' </summary>
    Public Sub New(ByVal piFlowId As Integer)
        Dim sSQL As String
        Dim dt As New DataTable()
        sSQL = IniSql & " FROM Message_Flow_Target MsgFlowTarget " & _
               "WHERE FlowId=" & piFlowId
        dt = GetData(sSQL).Tables(0)
        With dt
            If .Rows.Count <> 0 Then
                ' Passes Me, so IniFlow fills this same instance.
                IniFlow(Me, dt.Rows(0))
            End If
        End With
    End Sub
#End Region

#Region "  Destructors  "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' No unmanaged resources are held; this only stops finalization.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "  CRUD Operations  "
    ''' <summary>
    ''' Any failure is logged under Today's date and rethrown, so the caller still sees it.
    ''' </summary>
    Public Sub Create()
        Try
            CreateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today, "MsgFlowTarget", "VMsgFlowTarget", "Create Message Targets", ex.Message)
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside whatever transaction the caller has open; it starts none of its own.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim strSql As New StringBuilder
        Dim sTargetName As String
        ' The stored TargetName comes from Person.Name for TargetId, not from the TargetName
        ' property, so the TargetId must be set first.
        sTargetName = GetValue("SELECT Name FROM Person WHERE PersonID=" & TargetId)
        ' Action has single quotes doubled before it is embedded; WorkFlowActor is written as its
        ' hash code, which for these Integer-based members is the member value, e.g. Approval is
        ' written as 2.
        strSql.Append("INSERT INTO Message_Flow_Target(").Append( _
                      "FlowId, MsgId, TargetClsId, TargetSubClsId, TargetId, ").Append( _
                      "ResponderActive,TargetType, SentDate,TargetPostId,WorkFlowActor, Action,TargetName,TargetOrgID").Append( _
                      " ) VALUES(").Append(FlowId).Append(", " _
                      ).Append(MsgId).Append(", " _
                      ).Append(TargetClsId).Append(", " _
                      ).Append(TargetSubClsId).Append(", " _
                      ).Append(TargetId).Append(", " _
                      ).Append(ResponderActive).Append(", " _
                      ).Append(TargetType).Append(", " _
                      ).Append(GetQuote(SentDate)).Append(", " _
                      ).Append(TargetPostId).Append(", " _
                      ).Append(WorkFlowActor.GetHashCode).Append(", " _
                      ).Append("'").Append(Replace(Action, "'", "''")).Append("'," & GetQuote(sTargetName)).Append("," _
                      ).Append(TargetOrgID).Append(")")
        AddData(strSql.ToString, "Message_Flow_Target")
    End Sub

    'For responder status update
    Public Function UpdateResponderActive(ByVal plMsgId As Long, ByVal plTragetID As Long)

        Dim lbFlag As Boolean
        Dim sSQL As New StringBuilder
        Try
            ' Marks every row for this message and target as IDEAL (2), whatever the flow. Errors
            ' are rolled back, logged and rethrown.
            sSQL.Append(" Update Message_Flow_Target set ResponderActive = " & ResponderStatus.IDEAL) _
                .Append(" where MsgId = " & plMsgId & " and TargetId = " & plTragetID)
            ' The flag returned by BeginTransaction is handed to both CommitTransaction and
            ' RollBackTransaction so each acts on the same transaction state.
            lbFlag = BeginTransaction()
            UpdateData(sSQL.ToString)
            CommitTransaction(lbFlag)
        Catch ex As Exception
            RollBackTransaction(lbFlag)
            ErrorLog(Today, "CsWorkFlow", "VMsgFlowTarget", "UpdateResponderActive", ex.Message)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rewrites six columns, including TargetId, TargetOrgID and TargetPostId, for every row with
    ''' this FlowId; it does not log or wrap errors, and returns no value.
    ''' </summary>
    Public Function UpdateTargetPostId()
        Dim strSql As New StringBuilder(100)
        strSql.Append("UPDATE Message_Flow_Target SET ").Append( _
                      "ResponderActive = ").Append(ResponderActive).Append(", " _
                      ).Append("TargetType = ").Append(TargetType).Append(", " _
                      ).Append("SentDate = ").Append(GetQuote(SentDate)).Append(", " _
                      ).Append("TargetId = ").Append(TargetId).Append(", " _
                      ).Append("TargetOrgID = ").Append(TargetOrgID).Append(", " _
                      ).Append("TargetPostId = ").Append(TargetPostId)
        strSql.Append(" Where FlowId=").Append(FlowId)
        UpdateData(strSql.ToString)
    End Function
    ''' <summary>
    ''' Writes only ResponderActive, TargetType and SentDate; TargetId, Action and the other columns
    ''' in the row are left as they are.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()
        Dim strSql As New StringBuilder(100)
        strSql.Append("UPDATE Message_Flow_Target SET ").Append( _
                      "ResponderActive = ").Append(ResponderActive).Append(", " _
                      ).Append("TargetType = ").Append(TargetType).Append(", " _
                      ).Append("SentDate = ").Append(GetQuote(SentDate))
        strSql.Append(" Where FlowId=").Append(FlowId)
        UpdateData(strSql.ToString)
    End Sub
    ''' <summary>
    ''' Wrapper that logs and rethrows, with the same narrow column set as UpdateWithNoTransaction.
    ''' </summary>
    Public Sub [Update]()
        Try
            UpdateWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today, "MsgFlowTarget", "VMsgFlowTarget", "Update", ex.Message)
            Throw ex
        Finally
        End Try
    End Sub

    Public Sub Delete()
        Try
            DeleteWithNoTransaction()
        Catch ex As Exception
            ErrorLog(Today, "MsgFlowTarget", "VMsgFlowTarget", "Delete", ex.Message)
            Throw ex
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Removes every row carrying this FlowId, not just one target.
    ''' </summary>
    Protected Sub DeleteWithNoTransaction()
        Dim sSQL As String
        sSQL = "DELETE FROM Message_Flow_Target WHERE FlowId=" & FlowId & vbCrLf
        DeleteData(sSQL)
    End Sub

#End Region

#Region "  Properties  "
    ''' <summary>
    ''' Shared column list for loading; a null TargetPostID is read as 0, while TargetOrgID is
    ''' absent from the list.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return "SELECT FlowId, MsgId, TargetClsId, TargetSubClsId, TargetId," & _
                   "ResponderActive, TargetType, SentDate,isnull(TargetPostID,0) as TargetPostID, WorkFlowActor, Action,TargetName "
        End Get
    End Property

    Public Property FlowId() As Integer
        Get
            Return miFlowId
        End Get
        Set(ByVal Value As Integer)
            miFlowId = Value
        End Set
    End Property
    Public Property MsgId() As Integer
        Get
            Return miMsgId
        End Get
        Set(ByVal Value As Integer)
            miMsgId = Value
        End Set
    End Property

    Public Property TargetClsId() As Integer
        Get
            Return miTargetClsId
        End Get
        Set(ByVal Value As Integer)
            miTargetClsId = Value
        End Set
    End Property

    Public Property TargetSubClsId() As Integer
        Get
            Return miTargetSubClsId
        End Get
        Set(ByVal Value As Integer)
            miTargetSubClsId = Value
        End Set
    End Property

    Public Property TargetId() As Integer
        Get
            Return miTargetId
        End Get
        Set(ByVal Value As Integer)
            miTargetId = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only: it holds a value only after a load by FlowId, never after a property-based build.
    ''' </summary>
    Public ReadOnly Property TargetName() As String
        Get
            Return msTargetName
        End Get
    End Property

    Public Property ResponderActive() As ResponderStatus
        Get
            ' Converts the stored byte back to the enum; a stored value outside the declared
            ' members is returned as that raw number.
            Return CType(mbtResponderActive, ResponderStatus)
        End Get
        Set(ByVal Value As ResponderStatus)
            mbtResponderActive = Value
        End Set
    End Property

    Public Property TargetType() As TragetType
        Get
            Return CType(mbtTargetType, TragetType)
        End Get
        Set(ByVal Value As TragetType)
            mbtTargetType = Value
        End Set
    End Property

    Public Property SentDate() As DateTime
        Get
            Return mdtSentDate
        End Get
        Set(ByVal Value As DateTime)
            mdtSentDate = Value
        End Set
    End Property
    'Extended properties
    Public Property TargetPostId() As Integer
        Get
            Return miTargetPostId
        End Get
        Set(ByVal value As Integer)
            miTargetPostId = value
        End Set
    End Property

    Public Property WorkFlowActor() As enWorkFlowActor
        Get
            Return menWorkFlowActor
        End Get
        Set(ByVal value As enWorkFlowActor)
            menWorkFlowActor = value
        End Set
    End Property
    Public Property Action() As String
        Get
            Return msAction
        End Get
        Set(ByVal value As String)
            msAction = value
        End Set
    End Property
    Public Property TargetOrgID() As Integer
        Get
            Return miTargetOrgID
        End Get
        Set(ByVal value As Integer)
            miTargetOrgID = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' On Error Resume Next makes each assignment independent: a column that fails to convert is
    ''' skipped and the remaining fields are still filled.
    ''' </summary>
    Private Sub IniFlow(ByVal pyTarget As VMsgFlowTarget, ByVal pyDRow As DataRow)
        On Error Resume Next
        With pyDRow
            pyTarget.FlowId = .Item("FlowId")
            pyTarget.MsgId = .Item("MsgId")
            pyTarget.TargetClsId = .Item("TargetClsId")
            pyTarget.TargetSubClsId = .Item("TargetSubClsId")
            pyTarget.TargetId = .Item("TargetId")
            ' Written to this instance's field rather than pyTarget; the only call passes Me, so
            ' both are the same object.
            msTargetName = .Item("TargetName")

            pyTarget.ResponderActive = .Item("ResponderActive")

            pyTarget.TargetType = .Item("TargetType")

            pyTarget.SentDate = .Item("SentDate")
            pyTarget.TargetPostId = .Item("TargetPostId")
            pyTarget.WorkFlowActor = .Item("WorkFlowActor")
            pyTarget.Action = .Item("Action")

        End With
    End Sub

End Class

''' <summary>
''' Holds one duration record per message and group (IterationNo); SaveFlowGroupDuration computes
''' and inserts it, GetFlowDuration loads it.
''' </summary>
Public Class vMsgFlowGroupDuration

#Region "Property defination"
    Dim miGroupId As Integer
    Dim miMessageId As Integer
    Dim miIterationNo As Integer
    Dim miDuration_Days As Integer
    Dim miDuration_Hrs As Integer
    Dim miDuration_Minute As Integer
    Dim msRemarks As String
#End Region

#Region "Declaring properties to assign and get values from aspx page"
    Public Property GroupId() As Integer
        Get
            Return miGroupId
        End Get
        Set(ByVal Value As Integer)
            miGroupId = Value
        End Set
    End Property
    Public Property MessageId() As Integer
        Get
            Return miMessageId
        End Get
        Set(ByVal Value As Integer)
            miMessageId = Value
        End Set
    End Property
    Public Property IterationNo() As Integer
        Get
            Return miIterationNo
        End Get
        Set(ByVal Value As Integer)
            miIterationNo = Value
        End Set
    End Property
    Public Property Duration_Days() As Integer
        Get
            Return miDuration_Days
        End Get
        Set(ByVal Value As Integer)
            miDuration_Days = Value
        End Set
    End Property
    Public Property Duration_Hrs() As Integer
        Get
            Return miDuration_Hrs
        End Get
        Set(ByVal Value As Integer)
            miDuration_Hrs = Value
        End Set
    End Property
    Public Property Duration_Minute() As Integer
        Get
            Return miDuration_Minute
        End Get
        Set(ByVal Value As Integer)
            miDuration_Minute = Value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return msRemarks
        End Get
        Set(ByVal Value As String)
            msRemarks = Value
        End Set
    End Property
#End Region

#Region "SaveFlowGroupDuration:To Insert the Flowgroup Target Records into the Message_FlowGroupDuration table by messageid and Groupno-- Date:13/04/2017"
    ''' <summary>
    ''' Returns no value; the effect is the inserted row, the Duration_* properties and the GroupId
    ''' set from AddData.
    ''' </summary>
    Public Function SaveFlowGroupDuration(ByVal piMsgId As Integer, ByVal piGroupNo As Int16, _
       Optional ByVal pbSourceInclude As Boolean = False)

        Dim lbFlag As Boolean
        Dim lsSQL As String

        Dim lsFlowGroupSql As String = " SELECT InwardDate, OutwardDate, MF.FlowGroup " & _
              " FROM    Message_Flow MF " & _
              " Inner Join  Message_Flow_Target MFT On MF.FlowID=MFT.FlowID " & _
              " Inner Join Person P On P.PersonId=MFT.TargetId   " & _
              " WHERE  MF.MsgId = " & piMsgId

        lsFlowGroupSql = lsFlowGroupSql & " AND MF.FlowGroup = " & piGroupNo

        ' With the default False, only targets whose Person has PersonSubClsID 2 are counted; True
        ' counts every joined target.
        If pbSourceInclude = False Then
            lsFlowGroupSql = lsFlowGroupSql & " And P.PersonSubClsID=2 "
        End If

        ' Ordering does not change the total, since the intervals are simply added together.
        lsFlowGroupSql = lsFlowGroupSql & " ORDER BY MF.FlowId, MF.FlowGroup "


        ' An empty result leaves the total at zero, and a row with all-zero durations is still
        ' inserted.
        Dim dstFlowTargets As DataSet = GetData(lsFlowGroupSql, , , , )

        Dim Counter As Integer
        ' Nothing for a TimeSpan is TimeSpan.Zero, the starting value of the sum.
        Dim ltsTotalFlowTime As TimeSpan = Nothing
        'FOR ALL THE MESSAGES 
        For Counter = 0 To dstFlowTargets.Tables(0).Rows.Count - 1
            Dim dtInward As DateTime
            Dim dtOutward As DateTime
            ''FOR GROUP1
            If piGroupNo = 1 Then
                If Counter = 0 Then
                    dtInward = dstFlowTargets.Tables(0).Rows(Counter).Item("InwardDate")
                Else
                    dtInward = dstFlowTargets.Tables(0).Rows(Counter).Item("InwardDate")
                End If
            Else
                'OTHER GROUPS
                dtInward = dstFlowTargets.Tables(0).Rows(Counter).Item("InwardDate")
            End If

            ''GET THE DIFFERENCE
            Dim ltsDiff As TimeSpan
            Dim objOutwarddate As Date = dstFlowTargets.Tables(0).Rows(Counter).Item("OutwardDate")
            ' An outward date in year 1900 means the step is still open, so the interval runs up
            ' to the current time instead.
            If objOutwarddate.Year <> 1900 Then
                dtOutward = dstFlowTargets.Tables(0).Rows(Counter).Item("OutwardDate")
            Else
                'IT WILL COMES WHEN THE CASE OF THIS MESSAGE WAS IN OPEN. SO THEN WE ARE COMPARING WITH THE CURRENT DATE
                dtOutward = Now
            End If

            ' Each interval is taken per row and added, so overlapping steps in a group are each
            ' counted in full.
            ltsDiff = dtOutward.Subtract(dtInward)

            ltsTotalFlowTime = ltsTotalFlowTime.Add(ltsDiff)
        Next

        ' Only the components are kept, not totals: intervals of 2:30 and 1.00:45 sum to 1.03:15,
        ' giving Days 1, Hrs 3, Minute 15, and seconds are dropped.
        Duration_Days = ltsTotalFlowTime.Days
        Duration_Hrs = ltsTotalFlowTime.Hours
        Duration_Minute = ltsTotalFlowTime.Minutes

        Try
            lbFlag = BeginTrans()

            lsSQL = "INSERT INTO Message_FlowGroupDuration" & _
            "( MessageId, IterationNo, Duration_Days, Duration_Hrs, " & _
             "Duration_Minute, Remarks )"
            lsSQL = lsSQL & "VALUES(" & piMsgId & "," & piGroupNo & "," & Duration_Days & "," & _
                Duration_Hrs & "," & Duration_Minute & "," & GetQuote(msRemarks) & ")"

            ' The group number is stored as IterationNo, and Remarks comes from the property set
            ' before the call.
            GroupId = AddData(lsSQL, "Message_FlowGroupDuration")
            CommitTrans(True)
        Catch ex As Exception
            RollBackTrans(True)
            ErrorLog(Today, "RALNETEC.BPAMS", "Message_FlowGroupDuration", "SaveFlowGroupDuration", ex.Message)
            Throw
        End Try

    End Function
#End Region

#Region "GetFlowDuration:Function to populate the record by MessageId,IterationNo-- Date:13/04/2017"
    ''' <summary>
    ''' Returns no value; on success the properties hold the matched row, otherwise they keep their
    ''' earlier values.
    ''' </summary>
    Public Function GetFlowDuration(ByVal piMsgID As Integer, ByVal piGroupId As Integer)

        Dim sSQL As String
        Dim dsVFlowDuration As DataSet
        Try
            sSQL = "SELECT GroupId, MessageId, IterationNo, Duration_Days, Duration_Hrs , Duration_Minute, Remarks " & vbCrLf
            sSQL &= "FROM Message_FlowGroupDuration where MessageId=" & piMsgID & " And IterationNo = " & piGroupId
            ' With several rows for one message and group, the lowest GroupId is the one loaded.
            sSQL = sSQL & " order by GroupId ASC"

            dsVFlowDuration = GetData(sSQL)

            If dsVFlowDuration.Tables(0).Rows.Count > 0 Then
                Ini_Duration(dsVFlowDuration.Tables(0).Rows(0))
            End If
        Catch Ex As Exception
            ' Errors are logged but not rethrown, so a failure part-way through Ini_Duration can
            ' leave some properties updated and others not.
            ErrorLog(Today, "CsWorkFlow", "vMsgFlowGroupDuration", "GetFlowDuration", Ex.Message)
        Finally
            dsVFlowDuration = Nothing
        End Try

    End Function
#End Region

#Region "Ini_Duration Procedure:Declaring the value to assign from the dataset to the object -- Date:13/04/2017"
    ''' <summary>
    ''' Copies every column of a Message_FlowGroupDuration row into the properties, with no error
    ''' trapping of its own.
    ''' </summary>
    Friend Sub Ini_Duration(ByVal pyDataRow As DataRow)
        With pyDataRow

            GroupId = .Item("GroupId")
            MessageId = .Item("MessageId")
            IterationNo = .Item("IterationNo")
            Duration_Days = .Item("Duration_Days")
            Duration_Hrs = .Item("Duration_Hrs")
            Duration_Minute = .Item("Duration_Minute")
            Remarks = .Item("Remarks")

        End With
    End Sub
#End Region

End Class
