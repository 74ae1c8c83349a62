' Defines the abstract base for one step of a routed flow record, exposing every value as a plain
' get/set property over a private field with no validation. Derived classes call the protected
' IniFlow with a DataRow to copy named columns into an instance, skipping any column that fails to
' read or convert. The recommendation codes, area remarks, hours, due date, last-flow flag and
' OrgID are never read by IniFlow, so they keep their defaults until something else assigns them.
Option Explicit On
Imports System.Data
Imports System.Diagnostics.Debug
Imports SeDataAccess.DataConnection
''' <summary>
''' MustInherit, so only a derived class can be created, and only a derived class can reach the
''' protected IniFlow loader.
''' </summary>
Public MustInherit Class VFlow
    Private miFlowId As Integer
    Private miPrevFlowId As Integer
    Private msInwardNo As String
    Private msOutwardNo As String
    Private mdtInwardDate As Date
    Private mdtOutwardDate As Date
    Private miFlowOrder As Integer
    ''' <summary>
    ''' The values count up from 1, so ACTIVE=1, IDEAL=2, DELETE=3 and SEND=4; a new instance's
    ''' state fields hold 0, which is none of these, until they are set.
    ''' </summary>
    Public Enum OrignatorResponderState
        ACTIVE = 1
        IDEAL
        DELETE
        SEND
    End Enum
    ''' <summary>
    ''' Originator and responder states are kept as Byte, and the enum properties convert to and
    ''' from Byte implicitly, so only values 0 to 255 fit.
    ''' </summary>
    Private mbtOriginatorState As Byte
    Private mbtResponderState As Byte
    Private msRemarks As String
    Private mbtActionType As Byte
    Private miMsgFlowSrcClsId As Integer
    Private mlMsgFlowSrcId As Long
    ''' <summary>
    ''' The values count up from 0, so NewFlow=0 up to Transferred=5; the Integer backing field
    ''' starts at 0, so a fresh instance reads as NewFlow.
    ''' </summary>
    Public Enum Flow_Status
        NewFlow = 0
        UnderReview
        OnHold
        Approved
        Rejected
        Transferred

    End Enum
    ''' <summary>
    ''' Stores the raw Integer, so FlowStatus can return a number outside the Flow_Status members if
    ''' one was assigned.
    ''' </summary>
    Private miFlowStaus As Integer
    Private mlFlowSequenceNo As Long
    Private mlTargetDesignationID As Long
    Private miMsgFlowSrcPostId As Integer
    ''' <summary>
    ''' The only field in the class with a non-zero starting value; a flow not loaded through
    ''' IniFlow belongs to group 1.
    ''' </summary>
    Private miFlowGroup As Integer = 1
    ''' <summary>
    ''' English is 0, so an instance that was never loaded or set reports English.
    ''' </summary>
    Public Enum enLanguageType
        English = 0
        Marathi
        Hindi
    End Enum
    Private menLanguageType As enLanguageType
    Private miFlowType As Integer
    Private miNextPostId As Integer

#Region "Property"
    Property FlowSequenceNo() As Long
        Get
            FlowSequenceNo = mlFlowSequenceNo
        End Get
        Set(ByVal Value As Long)
            mlFlowSequenceNo = Value
        End Set
    End Property
    Property TargetDesignationID() As Long
        Get
            TargetDesignationID = mlTargetDesignationID
        End Get
        Set(ByVal Value As Long)
            mlTargetDesignationID = Value
        End Set
    End Property
    ''' <summary>
    ''' Reading converts the stored Integer to Flow_Status; writing stores the enum's underlying
    ''' Integer unchanged.
    ''' </summary>
    Property FlowStatus() As Flow_Status
        Get
            FlowStatus = miFlowStaus
        End Get
        Set(ByVal Value As Flow_Status)
            miFlowStaus = Value
        End Set
    End Property
    Property MsgFlowSrcId() As Long
        Get
            MsgFlowSrcId = mlMsgFlowSrcId
        End Get
        Set(ByVal Value As Long)
            mlMsgFlowSrcId = Value
        End Set
    End Property
    Property MsgFlowSrcClsId() As Integer
        Get
            MsgFlowSrcClsId = miMsgFlowSrcClsId
        End Get
        Set(ByVal Value As Integer)
            miMsgFlowSrcClsId = Value
        End Set
    End Property
    Property FlowId() As Integer
        Get
            FlowId = miFlowId
        End Get
        Set(ByVal Value As Integer)
            miFlowId = Value
        End Set
    End Property
    Property PrevFlowId() As Integer
        Get
            PrevFlowId = miPrevFlowId
        End Get
        Set(ByVal Value As Integer)
            miPrevFlowId = Value
        End Set
    End Property
    Property InwardNo() As String
        Get
            InwardNo = msInwardNo
        End Get
        Set(ByVal Value As String)
            msInwardNo = Value
        End Set
    End Property
    Property OutwardNo() As String
        Get
            OutwardNo = msOutwardNo
        End Get
        Set(ByVal Value As String)
            msOutwardNo = Value
        End Set
    End Property
    Property InwardDate() As Date
        Get
            InwardDate = mdtInwardDate
        End Get
        Set(ByVal Value As Date)
            mdtInwardDate = Value
        End Set
    End Property
    Property OutwardDate() As Date
        Get
            OutwardDate = mdtOutwardDate
        End Get
        Set(ByVal Value As Date)
            mdtOutwardDate = Value
        End Set
    End Property
    Property FlowOrder() As Integer
        Get
            FlowOrder = miFlowOrder
        End Get
        Set(ByVal Value As Integer)
            miFlowOrder = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting a value outside 0 to 255 fails when narrowing to the Byte field, and the field keeps
    ''' its previous value.
    ''' </summary>
    Property OriginatorState() As OrignatorResponderState
        Get
            OriginatorState = mbtOriginatorState
        End Get
        Set(ByVal Value As OrignatorResponderState)
            mbtOriginatorState = Value
        End Set
    End Property
    Property ResponderState() As OrignatorResponderState
        Get
            ResponderState = mbtResponderState
        End Get
        Set(ByVal Value As OrignatorResponderState)
            mbtResponderState = Value
        End Set
    End Property
    Property Remarks() As String
        Get
            Remarks = msRemarks
        End Get
        Set(ByVal Value As String)
            msRemarks = Value
        End Set
    End Property
    ''' <summary>
    ''' Byte, so action types are limited to 0 to 255; a larger column value fails in IniFlow and
    ''' leaves the old value.
    ''' </summary>
    Property ActionType() As Byte
        Get
            ActionType = mbtActionType
        End Get
        Set(ByVal Value As Byte)
            mbtActionType = Value
        End Set
    End Property

    Property MsgFlowSrcPostId() As Integer
        Get
            MsgFlowSrcPostId = miMsgFlowSrcPostId
        End Get
        Set(ByVal Value As Integer)
            miMsgFlowSrcPostId = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses Return rather than assigning to the property name; the two forms behave the same.
    ''' </summary>
    Property FlowGroup() As Integer
        Get
            Return miFlowGroup
        End Get
        Set(ByVal Value As Integer)
            miFlowGroup = Value
        End Set
    End Property
    Property LanguageType() As enLanguageType
        Get
            LanguageType = menLanguageType
        End Get
        Set(ByVal Value As enLanguageType)
            menLanguageType = Value
        End Set
    End Property
    Property FlowType() As Integer
        Get
            FlowType = miFlowType
        End Get
        Set(ByVal Value As Integer)
            miFlowType = Value
        End Set
    End Property
    Property NextPostId() As Integer
        Get
            NextPostId = miNextPostId
        End Get
        Set(ByVal Value As Integer)
            miNextPostId = Value
        End Set
    End Property
#End Region

#Region "Initialize"
    ''' <summary>
    ''' Fills pyFlow, which may be a different instance from the one the call is made on, so a
    ''' derived object can load another flow with it. Columns are read by name, and each line is one
    ''' assignment from the row to the target.
    ''' </summary>
    Protected Sub IniFlow(ByVal pyFlow As VFlow, ByVal pyDRow As DataRow)
        ' With Resume Next, a missing column, a null value or a failed conversion on any line is
        ' skipped silently and the next line still runs. The affected property keeps whatever it
        ' held before, so a partial row gives a partly filled object and no error.
        On Error Resume Next
        ' Example: if the row has no FlowId column, FlowId stays 0, and every later column is
        ' still copied.
        pyFlow.FlowId = CType(pyDRow("FlowId"), Integer)
        pyFlow.PrevFlowId = CType(pyDRow("PrevFlowId"), Integer)
        pyFlow.InwardNo = CType(pyDRow("InwardNo"), String)
        pyFlow.OutwardNo = CType(pyDRow("OutwardNo"), String)
        pyFlow.InwardDate = CType(pyDRow("InwardDate"), Date)
        pyFlow.OutwardDate = CType(pyDRow("OutwardDate"), Date)
        pyFlow.FlowOrder = CType(pyDRow("FlowOrder"), Integer)
        ' The column is read as an Integer, converted to the enum and narrowed to Byte in the
        ' setter, so a stored value above 255 is lost under Resume Next.
        pyFlow.OriginatorState = CType(pyDRow("OriginatorState"), Integer)
        pyFlow.ResponderState = CType(pyDRow("ResponderState"), Integer)
        pyFlow.Remarks = CType(pyDRow("Remarks"), String)
        ' Converted straight to Byte; a column value of 300 overflows, and ActionType keeps its
        ' earlier value.
        pyFlow.ActionType = CType(pyDRow("ActionType"), Byte)
        pyFlow.MsgFlowSrcClsId = CType(pyDRow("MsgFlowSrcClsId"), Integer)
        pyFlow.MsgFlowSrcId = CType(pyDRow("MsgFlowSrcId"), Long)
        ' Goes through Integer, so a status code the enum does not name is still stored and
        ' returned.
        pyFlow.FlowStatus = CType(pyDRow("FlowStatus"), Integer)
        pyFlow.FlowSequenceNo = CType(pyDRow("FlowSequenceNo"), Long)
        pyFlow.TargetDesignationID = CType(pyDRow("TargetDesignationID"), Long)
        pyFlow.MsgFlowSrcPostId = CType(pyDRow("MsgFlowSrcPostId"), Integer)
        ' If this column cannot be read, FlowGroup keeps its starting value of 1 instead of 0.
        pyFlow.FlowGroup = CType(pyDRow("FlowGroup"), Integer)
        ' An Integer outside the three language members is still stored and returned as an
        ' enLanguageType value.
        pyFlow.LanguageType = CType(pyDRow("LanguageType"), Integer)
        pyFlow.FlowType = CType(pyDRow("FlowType"), Integer)
        pyFlow.NextPostId = CType(pyDRow("NextPostId"), Integer)
    End Sub
#End Region

    ''' <summary>
    ''' From here on the fields are populated only through their property setters, since IniFlow
    ''' does not read any of them.
    ''' </summary>
    Private miLayoutRecomd As Integer
    Private miApprovedLayoutRecomd As Integer
    Private miSiteRecomd As Integer
    Private miPlanRecomd As Integer
    Private miDocumentRecomd As Integer
    Private miPaymentRecomd As Integer
    ''' <summary>
    ''' Each remark string pairs with the recommendation code above it for the same area, as their
    ''' shared name prefixes show.
    ''' </summary>
    Private msLayoutRmk As String
    Private msApprovedLayoutRmk As String
    Private msSiteRmk As String
    Private msPlanRmk As String
    Private msDocumentRmk As String
    Private msPaymentRmk As String
    Private msSourceName As String
    Private msDesignationName As String
    ''' <summary>
    ''' Hours are Double, so fractional hours are kept as they are.
    ''' </summary>
    Private mdWorkingHrs As Double
    Private mdNonWorkingHrs As Double
    Private miDueDays As Integer
    ''' <summary>
    ''' DueDate and DueDays are separate fields, and nothing here derives one from the other, so
    ''' callers must keep them consistent themselves.
    ''' </summary>
    Private mdtDueDate As Date
    ''' <summary>
    ''' An Int16 rather than a Boolean, so callers test it by numeric comparison; a new instance
    ''' holds 0.
    ''' </summary>
    Private miIsLastFlow As Int16

#Region "Property"
    Property LayoutRecomd() As Integer
        Get
            LayoutRecomd = miLayoutRecomd
        End Get
        Set(ByVal Value As Integer)
            miLayoutRecomd = Value
        End Set
    End Property
    Property ApprovedLayoutRecomd() As Integer
        Get
            ApprovedLayoutRecomd = miApprovedLayoutRecomd
        End Get
        Set(ByVal Value As Integer)
            miApprovedLayoutRecomd = Value
        End Set
    End Property

    Property SiteRecomd() As Integer
        Get
            SiteRecomd = miSiteRecomd
        End Get
        Set(ByVal Value As Integer)
            miSiteRecomd = Value
        End Set
    End Property

    Property PlanRecomd() As Integer
        Get
            PlanRecomd = miPlanRecomd
        End Get
        Set(ByVal Value As Integer)
            miPlanRecomd = Value
        End Set
    End Property

    Property DocumentRecomd() As Integer
        Get
            DocumentRecomd = miDocumentRecomd
        End Get
        Set(ByVal Value As Integer)
            miDocumentRecomd = Value
        End Set
    End Property

    Property PaymentRecomd() As Integer
        Get
            PaymentRecomd = miPaymentRecomd
        End Get
        Set(ByVal Value As Integer)
            miPaymentRecomd = Value
        End Set
    End Property

    Property LayoutRmk() As String
        Get
            LayoutRmk = msLayoutRmk
        End Get
        Set(ByVal Value As String)
            msLayoutRmk = Value
        End Set
    End Property

    Property ApprovedLayoutRmk() As String
        Get
            ApprovedLayoutRmk = msApprovedLayoutRmk
        End Get
        Set(ByVal Value As String)
            msApprovedLayoutRmk = Value
        End Set
    End Property

    Property SiteRmk() As String
        Get
            SiteRmk = msSiteRmk
        End Get
        Set(ByVal Value As String)
            msSiteRmk = Value
        End Set
    End Property

    Property PlanRmk() As String
        Get
            PlanRmk = msPlanRmk
        End Get
        Set(ByVal Value As String)
            msPlanRmk = Value
        End Set
    End Property

    Property DocumentRmk() As String
        Get
            DocumentRmk = msDocumentRmk
        End Get
        Set(ByVal Value As String)
            msDocumentRmk = Value
        End Set
    End Property

    Property PaymentRmk() As String
        Get
            PaymentRmk = msPaymentRmk
        End Get
        Set(ByVal Value As String)
            msPaymentRmk = Value
        End Set
    End Property

    Property SourceName() As String
        Get
            SourceName = msSourceName
        End Get
        Set(ByVal Value As String)
            msSourceName = Value
        End Set
    End Property

    Property DesignationName() As String
        Get
            DesignationName = msDesignationName
        End Get
        Set(ByVal Value As String)
            msDesignationName = Value
        End Set
    End Property

    Property WorkingHrs() As Double
        Get
            WorkingHrs = mdWorkingHrs
        End Get
        Set(ByVal Value As Double)
            mdWorkingHrs = Value
        End Set
    End Property

    Property NonWorkingHrs() As Double
        Get
            NonWorkingHrs = mdNonWorkingHrs
        End Get
        Set(ByVal Value As Double)
            mdNonWorkingHrs = Value
        End Set
    End Property
    Property DueDays() As Integer
        Get
            DueDays = miDueDays
        End Get
        Set(ByVal Value As Integer)
            miDueDays = Value
        End Set
    End Property

    Property DueDate() As Date
        Get
            DueDate = mdtDueDate
        End Get
        Set(ByVal Value As Date)
            mdtDueDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes the Int16 through unchanged, and any value in the Int16 range is accepted.
    ''' </summary>
    Property IsLastFlow() As Int16
        Get
            IsLastFlow = miIsLastFlow
        End Get
        Set(ByVal Value As Int16)
            miIsLastFlow = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared beside its property; like the other fields in this part, it is not filled from the
    ''' DataRow by IniFlow.
    ''' </summary>
    Private miOrgID As Integer
    Property OrgID() As Integer
        Get
            OrgID = miOrgID
        End Get
        Set(ByVal Value As Integer)
            miOrgID = Value
        End Set
    End Property

#End Region

End Class
