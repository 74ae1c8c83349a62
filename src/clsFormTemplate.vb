' Represents one row of the FormTemplates table and moves it to and from the database with SQL
' text built in StringBuilders. An instance is filled by the ID constructor or by GetAllTemplates,
' both of which query the same eight columns and hand each row to IniFormTemplate. Create, Update
' and Delete write the instance back, and each passes any exception message to ErrorLog instead of
' raising it. Status records whether the row was loaded, is new, was edited or is deleted, and
' clsProcesses.Update reads it to choose which write method to call.
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System.Data.SqlClient
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Text


Public Class clsFormTemplate
    Implements IDisposable


    ''' <summary>
    ''' Numbered from 1, so an instance made with New() keeps Status 0. That value matches no
    ''' member, and clsProcesses.Update skips such an item until Status is set.
    ''' </summary>
    Public Enum DataStatus
        NewEntry = 1
        LoadedFormDatabase = 2
        Edited = 3
        Deleted = 4
    End Enum


    ''' <summary>
    ''' The implicit values are HTML 0, ASPX 1, WORD 2 and EXCEL 3. IniFormTemplate reads the stored
    ''' TemplateFileType back as this number, so reordering the members changes what existing rows
    ''' mean.
    ''' </summary>
    Public Enum FileTypes
        HTML
        ASPX
        WORD
        EXCEL
    End Enum


    ''' <summary>
    ''' Stays 0 until IniFormTemplate or Create sets it. Delete treats 0 or less as a row that was
    ''' never stored.
    ''' </summary>
    Private mlID As Long
    Private mlProcessID As Long
    Private msTemplateName As String
    Private msTemplatePath As String
    Private miTemplateFileType As FileTypes
    Private miDataStatus As DataStatus

    Private mlOrgId As Long

    ' -1, as stored for a template that applies to any project type or proposal nature.
    Private mlProjectTypeId As Long = -1
    Private mlProposalNature As Long = -1


    Public Property ID() As Long
        Get
            Return mlID
        End Get
        Set(ByVal value As Long)
            mlID = value
        End Set
    End Property

    Public Property ProcessID() As Long
        Get
            Return mlProcessID
        End Get
        Set(ByVal value As Long)
            mlProcessID = value
        End Set
    End Property

    Public Property ProjectTypeId() As Long
        Get
            Return mlProjectTypeId
        End Get
        Set(ByVal value As Long)
            mlProjectTypeId = value
        End Set
    End Property

    Public Property ProposalNature() As Long
        Get
            Return mlProposalNature
        End Get
        Set(ByVal value As Long)
            mlProposalNature = value
        End Set
    End Property

    Public Property TemplateName() As String
        Get
            Return msTemplateName
        End Get
        Set(ByVal value As String)
            msTemplateName = value
        End Set
    End Property

    Public Property TemplatePath() As String
        Get
            Return msTemplatePath
        End Get
        Set(ByVal value As String)
            msTemplatePath = value
        End Set
    End Property

    Public Property TemplateFileType() As FileTypes
        Get
            Return miTemplateFileType
        End Get
        Set(ByVal value As FileTypes)
            miTemplateFileType = value
        End Set
    End Property

    Public Property Status() As DataStatus
        Get
            Return miDataStatus
        End Get
        Set(ByVal value As DataStatus)
            miDataStatus = value
        End Set
    End Property

    Public Property OrgID() As Long
        Get
            ' Any stored value of 0 or less reads back as 1, so Create and Update write OrgID 1
            ' for a template whose OrgID was never set. Example: after OrgID = 0, OrgID returns 1.
            If mlOrgId > 0 Then
                Return mlOrgId
            End If
            Return 1
        End Get
        Set(ByVal value As Long)
            mlOrgId = value
        End Set
    End Property


#Region "Methods"

#Region "Constructors"

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Loads the row with this ID. If no row exists, the instance stays as New() leaves it, with ID
    ''' 0 and Status 0, so a caller can test ID to see whether the load found a row. Nothing here
    ''' catches an exception from GetData or IniFormTemplate.
    ''' </summary>
    Public Sub New(ByVal plID As Long)
        Dim sqlStr As New StringBuilder
        Dim dt As New DataTable

        sqlStr.Append(" SELECT ID, ProcessID , TemplateName , TemplatePath , TemplateFileType, OrgID,ProposalNature,ProjectTypeId " & _
                      "FROM FormTemplates").Append(" WHERE ID = ").Append(plID)

        dt = GetData(sqlStr.ToString()).Tables(0)
        With dt
            If .Rows.Count = 0 Then
                'Indicates record has not retrieved from database
                Return
            End If
        End With
        IniFormTemplate(dt.Rows(0))

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Creates a new row in database for the template
    ''' </summary>
    Public Sub Create()
        Dim sqlStr As New StringBuilder
        Dim llID As Object

        Try
            ' @@IDENTITY returns the last identity made on the connection in any scope, so
            ' an insert trigger on another identity table would change the value that comes back.
            sqlStr.Append("INSERT INTO FormTemplates " & _
    "(ProcessId,TemplateName,TemplatePath, TemplateFileType, OrgID, ProposalNature, ProjectTypeId)VALUES(").Append(ProcessID).Append(",").Append(GetQuote(TemplateName, False)).Append(",").Append(GetQuote(TemplatePath, False)).Append(", ").Append(TemplateFileType).Append(",").Append(OrgID).Append(",").Append(ProposalNature).Append(",").Append(ProjectTypeId).Append(")").Append(";SELECT @@IDENTITY AS 'Identity'")

            ' A failure is logged and swallowed, leaving ID and Status unchanged. Once stored, the
            ' item is updated, not inserted again, by a later clsProcesses.Update.
            llID = GetValue(sqlStr.ToString())
            ' CLng of the scalar from SELECT @@IDENTITY. The new identity becomes this instance's
            ' ID, which Update and Delete then use in their WHERE clause.
            ID = CLng(llID)
            Status = DataStatus.LoadedFormDatabase
        Catch Ex As Exception
            ErrorLog(Today, "CSWorkFlow", "FormTemplate", "Create Form Template", Ex.Message)
        Finally
            sqlStr = Nothing
            llID = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the form template of the current instance from the database
    ''' the record is being identified by ID
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub Delete()
        Dim lsSql As New StringBuilder
        ' An ID of 0 or less means nothing is sent. After a delete, ID and Status keep their
        ' values.
        If ID > 0 Then
            lsSql.Append("DELETE FROM FormTemplates WHERE ID=").Append(ID)
            Try
                DeleteData(lsSql.ToString())
            Catch Ex As Exception
                ErrorLog(Today, "CSWorkFlow", "FormTemplate", "Delete FormTemplate", Ex.Message)
            Finally
                lsSql = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Changes the values of the corresponding record of the database
    ''' with the current values of the instance
    ''' </summary>
    Public Sub Update()
        Dim sqlStr As New StringBuilder
        Try
            ' Writes every column, not only the changed ones, to the row matched by ID. With ID
            ' still 0, the statement targets ID = 0.
            sqlStr.Append("UPDATE FormTemplates SET ProcessId =").Append(ProcessID).Append(", TemplateName = ").Append(GetQuote(TemplateName, False)).Append(",TemplatePath =").Append(GetQuote(TemplatePath, False)).Append(",TemplateFileType = ").Append(TemplateFileType).Append(", OrgID = ").Append(OrgID).Append(", ProposalNature = ").Append(ProposalNature).Append(", ProjectTypeId = ").Append(ProjectTypeId).Append(" WHERE ID = ").Append(ID)

            UpdateData(sqlStr.ToString())
        Catch Ex As Exception
            ErrorLog(Today, "CSWorkFlow", "FormTemplate", "UpdateFormTemplate", Ex.Message)
        Finally
            sqlStr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Expects all eight columns to be present and non-null, since CLng and CStr on DBNull throw
    ''' InvalidCastException and nothing here catches it. OrgID goes through its setter, so a stored
    ''' 0 later reads back as 1.
    ''' </summary>
    Friend Sub IniFormTemplate(ByVal pyDRow As DataRow)
        ProcessID = CLng(pyDRow("ProcessId"))
        TemplateName = CStr(pyDRow("TemplateName"))
        TemplatePath = CStr(pyDRow("TemplatePath"))
        TemplateFileType = CInt(pyDRow("TemplateFileType"))
        OrgID = CLng(pyDRow("OrgID"))
        Status = DataStatus.LoadedFormDatabase
        ID = CLng(pyDRow("ID"))
        ProposalNature = CLng(pyDRow("ProposalNature"))
        ProjectTypeId = CLng(pyDRow("ProjectTypeId"))
    End Sub

    ''' <summary>
    ''' removes the object from the memory
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only suppresses finalization. No field is cleared, and the instance holds nothing but
        ' plain values.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Returns the templates of every process and organisation, ordered by ID, each as a loaded
    ''' clsFormTemplate. An empty table gives an empty ArrayList.
    ''' </summary>
    Public Shared Function GetAllTemplates() As ArrayList
        Dim lArlTemplates As New ArrayList
        Dim lStrSql As String
        Dim lDtblAllTemp As DataTable
        Dim lObjTemplate As clsFormTemplate

        lStrSql = "SELECT ID, ProcessID , TemplateName, TemplatePath, TemplateFileType, OrgID,ProposalNature,ProjectTypeId FROM FormTemplates ORDER BY ID "
        lDtblAllTemp = GetData(lStrSql).Tables(0)

        For i As Integer = 0 To lDtblAllTemp.Rows.Count - 1
            lObjTemplate = New clsFormTemplate
            lObjTemplate.IniFormTemplate(lDtblAllTemp.Rows(i))
            lArlTemplates.Add(lObjTemplate)
        Next
        Return lArlTemplates
    End Function


#End Region

#End Region

End Class
