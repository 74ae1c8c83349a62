' Maps rows of Record_Flow_Target to an object. The Id constructor and GetDetailsByFlowId put the
' IniSql column list in front of their own FROM/WHERE text and hand the first returned row to
' IniFlow, which fills the properties. Create, Update and Delete are wrappers that call their
' Protected WithNoTransaction counterparts, log any exception through ErrorLog and rethrow it, so
' callers still see the failure. Three lookups return data instead of filling the object:
' GetMaxID, GetAllEventsDetails, and GetLastTargetPostID, which reads Message_Flow_Target.
Option Strict Off
Option Explicit On 

Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System.Data.SqlClient
Imports System.Text

Public Class VRecordFlowTarget
    Implements IDisposable

    Private miId As Integer
    Private miFlowId As Integer
    Private miRecId As Integer
    Private miTargetClsId As Integer
    Private miTargetSubClsId As Integer
    Private miTargetId As Integer
    Private mbtResponderActive As Byte
    Private mbtTargetType As Byte
    ''' <summary>
    ''' Date fields hold Date.MinValue until they are set or loaded, and Create and Update write
    ''' both dates whatever their state.
    ''' </summary>
    Private mdtSentDate As Date
    Private mdtReceivedDate As Date
    Private miTargetPostId As Integer
    Private msRemarks As String
    Private msMachineDetailsID As String
    Private msMachineDetails As String
    Private miScrutinyStatus As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Unlike the other loads here, this one has no Try, so a query failure reaches the caller.
    ''' When no row has Id piId, the properties stay at their defaults.
    ''' </summary>
    Public Sub New(ByVal piId As Integer)

        Dim sSql As String
        Dim dt As New DataTable
        sSql = IniSql & " FROM Record_Flow_Target RecordFlowTarget WHERE Id=" & piId
        dt = GetData(sSql, "", Nothing, "DataSource", Nothing).Tables(0)
        With dt
            If .Rows.Count <> 0 Then
                IniFlow(Me, dt.Rows(0))
            End If
        End With

    End Sub

    ''' <summary>
    ''' Several targets can share a FlowId, and the query has no ORDER BY, so the row that fills the
    ''' object is whichever one the database returns first.
    ''' </summary>
    Public Sub GetDetailsByFlowId(ByVal piFlowId As Integer)
        Dim sSql As String
        Dim dt As New DataTable
        sSql = IniSql & " FROM Record_Flow_Target RecordFlowTarget WHERE FlowId=" & piFlowId
        dt = GetData(sSql, "", Nothing, "DataSource", Nothing).Tables(0)
        With dt
            If .Rows.Count <> 0 Then
                IniFlow(Me, dt.Rows(0))
            End If
        End With

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Create()

        Try
            Call CreateWithNoTransaction()
        Catch Ex As Exception
            Call ErrorLog(Today(), "RecordFlowTarget", "VRecordFlowTarget", "Create Record Targets", Ex.Message)
            Throw (Ex)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Id is not part of the insert; the value AddData returns is stored in miId so that Update can
    ''' later match the row by Id.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim strBuilder As New StringBuilder(200)


        strBuilder.Append("INSERT INTO Record_Flow_Target(").Append("FlowId, RecId, TargetClsId, TargetSubClsId, TargetId, ").Append("ResponderActive,TargetType, SentDate, ReceivedDate, TargetPostId, Remarks, MachineDetailsID, MachineDetails, ScrutinyStatus ").Append(" ) VALUES(").Append(FlowId).Append(", ").Append(RecId).Append(", ").Append(TargetClsId).Append(", ").Append(TargetSubClsId).Append(", ").Append(TargetId).Append(", ").Append(ResponderActive).Append(", ").Append(TargetType).Append(", ").Append(GetQuote(SentDate, False)).Append(", ").Append(GetQuote(ReceivedDate, False)).Append(", ").Append(TargetPostId).Append(", ").Append(GetQuote(Remarks, False)).Append(", ").Append(GetQuote(MachineDetailsID, False)).Append(", ").Append(GetQuote(MachineDetails, False)).Append(", ").Append(GetQuote(ScrutinyStatus, False)).Append(" ").Append(")")
        miId = AddData(strBuilder.ToString(), "Record_Flow_Target", "DataSource", Nothing)
    End Sub

    Public Sub Update()

        Try

            Call UpdateWithNoTransaction()

        Catch Ex As Exception

            Call ErrorLog(Today(), "RecordFlowTarget", "VRecordFlowTarget", "Update", Ex.Message)
            Throw (Ex)

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' FlowId, RecId and the three Target*Id columns are left untouched. Every other column is
    ''' overwritten from the current properties, including SentDate.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()

        Dim strBuilder As New StringBuilder(100)

        strBuilder.Append("UPDATE Record_Flow_Target SET ").Append("ResponderActive = ").Append(ResponderActive).Append(", ").Append("TargetType = ").Append(TargetType).Append(", ").Append("ReceivedDate = ").Append(GetQuote(ReceivedDate, False)).Append(", ").Append("TargetPostId = ").Append(TargetPostId).Append(", ").Append("Remarks = ").Append(GetQuote(Remarks, False)).Append(", ").Append("MachineDetailsID = ").Append(GetQuote(MachineDetailsID, False)).Append(", ").Append("MachineDetails = ").Append(GetQuote(MachineDetails, False)).Append(", ").Append("ScrutinyStatus = ").Append(GetQuote(ScrutinyStatus, False)).Append(", ").Append("SentDate = ").Append(GetQuote(SentDate, False)).Append(" ")

        ' Both keys must match a stored row, so Id and FlowId have to come from a load, or from
        ' Create plus a FlowId set beforehand.
        strBuilder.Append(" Where FlowId=").Append(FlowId).Append(" And Id=").Append(Id)

        UpdateData(strBuilder.ToString(), "DataSource", Nothing)
    End Sub

    Public Sub Delete()
        Try
            Call DeleteWithNoTransaction()
        Catch Ex As Exception
            Call ErrorLog(Today(), "RecordFlowTarget", "VRecordFlowTarget", "Delete", Ex.Message)
            Throw (Ex)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Filters on FlowId alone, so every target row of this flow is removed, not just the one this
    ''' object was loaded from.
    ''' </summary>
    Protected Sub DeleteWithNoTransaction()

        Dim sSql As String

        sSql = "DELETE FROM Record_Flow_Target WHERE FlowId=" & FlowId & vbNewLine
        DeleteData(sSql, "DataSource", Nothing)
    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' Column list shared by both loaders. It ends in a space so the caller's FROM clause can
    ''' follow directly.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return ("SELECT Id, FlowId, RecId, TargetClsId, TargetSubClsId, TargetId," & _
                   "ResponderActive, TargetType, SentDate, ReceivedDate, TargetPostId, Remarks, MachineDetailsID, MachineDetails, ScrutinyStatus ")
        End Get
    End Property

    Public Property Id() As Integer
        Get
            Return miId
        End Get
        Set(ByVal Value As Integer)
            miId = Value
        End Set
    End Property

    Public Property FlowId() As Integer
        Get
            Return miFlowId
        End Get
        Set(ByVal Value As Integer)
            miFlowId = Value
        End Set
    End Property

    Public Property RecId() As Integer
        Get
            Return miRecId
        End Get
        Set(ByVal Value As Integer)
            miRecId = Value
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
   
    Public Property ResponderActive() As Byte
        Get
            Return mbtResponderActive
        End Get
        Set(ByVal Value As Byte)
            mbtResponderActive = Value
        End Set
    End Property

    Public Property TargetType() As Byte
        Get
            Return mbtTargetType
        End Get
        Set(ByVal Value As Byte)
            mbtTargetType = Value
        End Set
    End Property

    Public Property ReceivedDate() As Date
        Get
            Return mdtReceivedDate
        End Get
        Set(ByVal Value As Date)
            mdtReceivedDate = Value
        End Set
    End Property

    Public Property SentDate() As Date
        Get
            Return mdtSentDate
        End Get

        Set(ByVal Value As Date)
            mdtSentDate = Value
        End Set
    End Property
    Public Property TargetPostId() As Integer
        Get
            Return miTargetPostId
        End Get
        Set(ByVal Value As Integer)
            miTargetPostId = Value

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

    Public Property MachineDetailsID() As String
        Get
            Return msMachineDetailsID
        End Get

        Set(ByVal Value As String)
            msMachineDetailsID = Value
        End Set
    End Property

    Public Property MachineDetails() As String
        Get
            Return msMachineDetails
        End Get

        Set(ByVal Value As String)
            msMachineDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String over an Integer field, so with Option Strict Off each get and set
    ''' converts; for example, setting "2" stores 2 and reading returns "2". Insert and update pass
    ''' it through GetQuote like the text columns.
    ''' </summary>
    Public Property ScrutinyStatus() As String
        Get
            Return miScrutinyStatus
        End Get

        Set(ByVal Value As String)
            miScrutinyStatus = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' On Error Resume Next makes each assignment independent. A column that will not convert, such
    ''' as DBNull into a number, is skipped, that property keeps its previous value, and the
    ''' remaining columns are still copied.
    ''' </summary>
    Private Sub IniFlow(ByVal pyTarget As VRecordFlowTarget, ByVal pyDRow As DataRow)

        On Error Resume Next
        With pyTarget
            .Id = pyDRow("Id")
            .FlowId = pyDRow("FlowId")
            .RecId = pyDRow("RecId")
            .TargetClsId = pyDRow("TargetClsId")
            .TargetSubClsId = pyDRow("TargetSubClsId")
            .TargetId = pyDRow("TargetId")
            .ResponderActive = pyDRow("ResponderActive")


            .TargetType = pyDRow("TargetType")

            .SentDate = pyDRow("SentDate")
            .ReceivedDate = pyDRow("ReceivedDate")
            .TargetPostId = pyDRow("TargetPostId")
            .Remarks = pyDRow("Remarks")
            .MachineDetailsID = pyDRow("MachineDetailsID")
            .MachineDetails = pyDRow("MachineDetails")


            .ScrutinyStatus = pyDRow("ScrutinyStatus")

            
        End With
    End Sub

    ''' <summary>
    ''' ISNULL turns the MAX of an empty set into 0, so a flow with no targets yields 0. A
    ''' piActionType of -1 means no ActionType filter; for example, (12, 3) adds " And ActionType=3"
    ''' after "FlowId = 12".
    ''' </summary>
    Public Shared Function GetMaxID(ByVal piFlowID As Long, Optional ByVal piActionType As Integer = -1) As Integer
        Dim sSql As String
        sSql = "SELECT isnull(MAX(ID),0) as ID FROM Record_Flow_Target WHERE FlowId = " & piFlowID
        If piActionType <> -1 Then
            sSql = sSql & " And ActionType=" & piActionType
        End If

        Dim ds As DataSet = GetData(sSql, "", Nothing, "DataSource", Nothing)

        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0)("Id")
        Else
            Return Nothing
        End If
    End Function
    Public Function GetAllEventsDetails(ByVal piFlowID As Long) As DataSet
        Dim dsTempData As DataSet

        Dim sSql As String
        Try

            ' The Type=4 condition sits in WHERE on the outer-joined BP_Misc, so targets without a
            ' matching BP_Misc row are filtered out along with those of other types. DISTINCT
            ' collapses repeated rows from the joins.
            sSql = "SELECT Distinct RFT.Id, FlowId, RecId, SentDate, ReceivedDate, Remarks, TargetId, DM.Name, PC.MachineName, ScrutinyStatus, RFT.MachineDetailsID, DM.LocationId  ,Isnull(BPM.Description,'') as LocationName FROM Record_Flow_Target RFT Left Outer Join B_Draftman Dm On DM.Id=RFT.TargetId Left Outer join Person_Security PC On PC.ID=RFT.MachineDetailsID Left Outer Join BP_Misc  BPM On BPM.Id =DM.LocationId Where BPM.Type=4 And RFT.FlowId=" & piFlowID
            dsTempData = GetData(sSql, "", Nothing, "DataSource", Nothing)

            Return dsTempData
        Catch ex As Exception

            ' On failure the error is logged and execution falls through to Return Nothing.
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetAllEventsDetails", ex.Message)
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Among rows for piMsgID with a positive TargetPostId, the one with the highest FlowId wins,
    ''' and no such row gives 0. On an exception the error is logged and the function ends without a
    ''' value, returning Nothing.
    ''' </summary>
    Public Function GetLastTargetPostID(ByVal piMsgID As Long)
        Try

            Dim sSql As String
            sSql = "SELECT isnull(TargetPostId,0) as TargetPostId FROM Message_Flow_Target WHERE MsgID = " & piMsgID & " And TargetPostId>0 Order By FlowId DESC "

            Dim ds As DataSet = GetData(sSql, "", Nothing, "DataSource", Nothing)

            If ds.Tables(0).Rows.Count > 0 Then
                Return CInt(ds.Tables(0).Rows(0)("TargetPostId"))
            Else
                Return 0
            End If

        Catch ex As Exception
            ErrorLog(Today(), "CSWorkFlow", "VRecordFlow", "GetLastTargetPostID", ex.Message)
        End Try
    End Function

End Class
