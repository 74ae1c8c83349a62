' Maps rows of the Record_Flow_Attachments table to objects. The ID constructor and GetAttachments
' read rows through GetData and copy each row into the properties with IniRecFlowAttachment.
' Create, Update and Delete build SQL text from the current property values. Create stores the
' value AddData returns in ID, and Update and Delete both pick their row by ID, so an object must
' be loaded or created before either is called. Every database call sits in a Try that catches and
' drops exceptions, so a failure shows up only as unchanged properties or, from GetAttachments, a
' Nothing result.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Text

Public Class VRecordFlowAttachments
    Implements IDisposable

    Private mlID As Long
    Private mlRecordID As Long
    Private mlFlowID As Long
    Private msAttachment As String
    Private mlFormID As Long
    Private miFormType As FORMTYPES

#Region "Constructors/Destructors"

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Loads the row whose ID equals plID. When no row matches, or the query or a conversion
    ''' throws, the object keeps its default values (ID 0, Attachment Nothing).
    ''' </summary>
    Public Sub New(ByVal plID As Long)
        MyBase.New()

        Dim sbSQL As New StringBuilder()
        sbSQL.Append(" SELECT ID, RecordID, FlowID, Attachment, ").Append("FormID, FormType FROM Record_Flow_Attachments WHERE").Append(" ID = ").Append(plID)
        Try
            Dim dtRecFlowAttachments As DataTable = GetData(sbSQL.ToString, "", Nothing, "DataSource", Nothing).Tables(0)

            If dtRecFlowAttachments.Rows.Count = 0 Then

            Else
                Call IniRecFlowAttachment(dtRecFlowAttachments.Rows(0))
            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Public Function"

    Public Sub Create()

        Dim sbSQL As New StringBuilder
        ' The batch ends with SELECT @@IDENTITY, and whatever AddData returns becomes this
        ' object's ID, which later Update and Delete calls key on.
        sbSQL.Append("INSERT INTO Record_Flow_Attachments (RecordID, FlowID, Attachment,").Append("FormID, FormType ) VALUES(").Append(RecordID).Append(",").Append(FlowID).Append(",").Append(GetQuote(Attachment, False)).Append(",").Append(FormID).Append(",").Append(FormType).Append("); SELECT @@IDENTITY AS 'Identity'")
        Try
            ID = AddData(sbSQL.ToString, "Record_Flow_Attachments", "DataSource", Nothing)
        Catch ex As Exception
        End Try

    End Sub

    Public Sub Delete()

        Dim sbSQL As New StringBuilder

        sbSQL.Append(" DELETE FROM Record_Flow_Attachments WHERE ID=").Append(ID)
        Try
            DeleteData(sbSQL.ToString, "DataSource", Nothing)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Update()

        Dim sbSQL As New StringBuilder

        ' Rewrites every column from the current properties, but only on the row whose ID matches,
        ' so ID must come from a load or from Create.
        sbSQL.Append(" UPDATE Record_Flow_Attachments SET RecordID=").Append(RecordID).Append(" , FlowID = ").Append(FlowID).Append(", Attachment =").Append(GetQuote(Attachment, False)).Append(", FormID = ").Append(FormID).Append(", FormType = ").Append(FormType).Append(" WHERE ID=").Append(ID)
        Try
            UpdateData(sbSQL.ToString, "DataSource", Nothing)
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Copies one DataRow into the properties. With Option Strict Off each Object column converts
    ''' implicitly, and a value that cannot convert throws to the caller, which catches it.
    ''' </summary>
    Private Sub IniRecFlowAttachment(ByVal pyDRow As DataRow)
        With Me

            .Attachment = pyDRow("Attachment")
            .FlowID = pyDRow("FlowID")
            .FormID = pyDRow("FormID")
            .FormType = pyDRow("FormType")
            .RecordID = pyDRow("RecordID")
            .ID = pyDRow("ID")
        End With
    End Sub

#End Region

#Region "Shared Function"

    ''' <summary>
    ''' Returns every row when psFlowIDs is empty, and otherwise only rows whose FlowID is in the
    ''' comma-separated list. No matching rows gives an empty ArrayList, while any exception,
    ''' including a bad ID in the list, gives Nothing.
    ''' </summary>
    Public Shared Function GetAttachments(Optional ByVal psFlowIDs As String = "") As ArrayList
        Dim sbSQL As New StringBuilder
        sbSQL.Append("SELECT ID, RecordID, FlowID, Attachment, FormID, FormType FROM Record_Flow_Attachments")

        Dim dtRecFlowAttachments As DataTable
        Dim drRecFlowAttachment As DataRow
        Dim objattachment As VRecordFlowAttachments
        Dim ayRecFlowAttachments As ArrayList


        Try
            If psFlowIDs.Length > 0 Then
                sbSQL.Append(" WHERE FlowID IN (").Append(ToIdList(psFlowIDs)).Append(")")
            End If

            dtRecFlowAttachments = GetData(sbSQL.ToString, "", Nothing, "DataSource", Nothing).Tables(0)
            ayRecFlowAttachments = New ArrayList
            If dtRecFlowAttachments.Rows.Count > 0 Then

                For Each drRecFlowAttachment In dtRecFlowAttachments.Rows
                    objattachment = New VRecordFlowAttachments
                    objattachment.IniRecFlowAttachment(drRecFlowAttachment)
                    ayRecFlowAttachments.Add(objattachment)
                Next

            End If

        Catch ex As Exception
            ayRecFlowAttachments = Nothing
        Finally
            ' Only the locals are cleared; the list itself survives to be returned.
            sbSQL = Nothing
            dtRecFlowAttachments = Nothing
            drRecFlowAttachment = Nothing
            objattachment = Nothing
        End Try

        Return ayRecFlowAttachments

    End Function

    ''' <summary>
    ''' Rebuilds the list from parsed numbers, so only signed integers and commas reach the IN
    ''' clause; for example " 3, 17 ,5" becomes "3,17,5". A trailing comma, a word or a value beyond
    ''' Long range makes Long.Parse throw.
    ''' </summary>
    Private Shared Function ToIdList(ByVal psIDs As String) As String
        Dim sbIDs As New StringBuilder
        For Each sPart As String In psIDs.Split(","c)
            If sbIDs.Length > 0 Then sbIDs.Append(",")
            sbIDs.Append(Long.Parse(sPart.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return sbIDs.ToString()
    End Function

#End Region

#Region "Public Properties"

    Public Property ID() As Long
        Get
            Return mlID
        End Get
        Set(ByVal Value As Long)
            mlID = Value
        End Set
    End Property

    Public Property RecordID() As Long
        Get
            Return mlRecordID
        End Get
        Set(ByVal Value As Long)
            mlRecordID = Value
        End Set
    End Property

    Public Property FlowID() As Long
        Get
            Return mlFlowID
        End Get
        Set(ByVal Value As Long)
            mlFlowID = Value
        End Set
    End Property

    Public Property Attachment() As String
        Get
            Return msAttachment
        End Get
        Set(ByVal Value As String)
            msAttachment = Value
        End Set
    End Property

    Public Property FormID() As Long
        Get
            Return mlFormID
        End Get
        Set(ByVal Value As Long)
            mlFormID = Value
        End Set
    End Property

    Public Property FormType() As FORMTYPES
        Get
            Return miFormType
        End Get
        Set(ByVal Value As FORMTYPES)
            miFormType = Value
        End Set
    End Property

#End Region

    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
