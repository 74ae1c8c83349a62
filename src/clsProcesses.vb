''' <summary>
''' Holds an ordered list of clsFormTemplate objects in an ArrayList, which a caller can fill from
''' FormTemplates, walk with For Each and write back as a whole. Every GetTemplatesByProcessID
''' overload funnels into the five-argument one, passing -1 for each filter it omits. Update reads
''' each item's Status to choose Update, Create or Delete on it, while Create and Delete act on
''' every item regardless of Status.
''' </summary>
Public Class clsProcesses
    Implements IEnumerable
    Implements IDisposable

    Private mAL As New ArrayList

    ''' <summary>
    ''' Index is zero-based into the ArrayList. An index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As clsFormTemplate
        Get
            Item = CType(mAL.Item(Index), clsFormTemplate)
        End Get
        Set(ByVal Value As clsFormTemplate)
            mAL.Item(Index) = Value
        End Set
    End Property

    Public ReadOnly Property Count() As Long
        Get
            Count = mAL.Count
        End Get
    End Property


    ''' <summary>
    ''' Retrives all form templates for the given Process Id
    ''' </summary>
    ''' <param name="plProcessID"></param>
    ''' <param name="penStatusFlag"></param>
    ''' <remarks></remarks>
    Public Sub GetTemplatesByProcessID(ByVal plProcessID As Long, ByVal penStatusFlag As RALNETEC.DataAccess.clsEnums.enStatusFlag, ByVal pllanguageID As Integer)
        ' -1 for proposal nature and project type adds no filter on them, since only values above
        ' 0 do.
        GetTemplatesByProcessID(plProcessID, -1, -1, penStatusFlag, pllanguageID)
    End Sub
    ''' <summary>
    ''' Retrives all form templates for the given Process Id
    ''' </summary>
    ''' <param name="plProcessID"></param>
    ''' <param name="penStatusFlag"></param>
    ''' <remarks></remarks>
    Public Sub GetTemplatesByProcessID(ByVal plProcessID As Long, ByVal penStatusFlag As RALNETEC.DataAccess.clsEnums.enStatusFlag)
        ' Language -1 keeps only the rows whose languageID is -1.
        GetTemplatesByProcessID(plProcessID, -1, -1, penStatusFlag, -1)
    End Sub

    ''' <summary>
    ''' Retrives all form templates for the given Process Id
    ''' </summary>
    ''' <param name="plProcessID">Process id</param>
    ''' <param name="penStatusFlag">Status of the record</param>
    ''' <remarks></remarks>
    Public Sub GetTemplatesByProcessID(ByVal plProcessID As Long, ByVal piProposalNature As Integer, ByVal piProjectTypeId As Integer, ByVal penStatusFlag As RALNETEC.DataAccess.clsEnums.enStatusFlag)
        GetTemplatesByProcessID(plProcessID, piProposalNature, piProjectTypeId, penStatusFlag, -1)
    End Sub
    ''' <summary>
    ''' Retrives all form templates for the given Process Id
    ''' </summary>
    ''' <param name="plProcessID">Process id</param>
    ''' <param name="penStatusFlag">Status of the record</param>
    ''' <remarks></remarks>
    Public Sub GetTemplatesByProcessID(ByVal plProcessID As Long, ByVal piProposalNature As Integer, ByVal piProjectTypeId As Integer, ByVal penStatusFlag As RALNETEC.DataAccess.clsEnums.enStatusFlag, ByVal pllanguageID As Integer)


        Dim lobjFormTemplate As clsFormTemplate
        Dim lstrsql As String

        lstrsql = " SELECT ID, ProcessID , TemplateName , TemplatePath , TemplateFileType,OrgID,ProposalNature,ProjectTypeId " & _
                  " FROM FormTemplates " & _
                  " WHERE  ProcessId = " & plProcessID

        ' Example: 7 adds "AND ProposalNature IN (7 ,-1)", so templates stored with -1 also match.
        ' A value of 0 or less adds no condition.
        If piProposalNature > 0 Then
            lstrsql = lstrsql & " AND ProposalNature IN (" & piProposalNature & " ,-1)"
        End If
        If piProjectTypeId > 0 Then
            lstrsql = lstrsql & " AND ProjectTypeId IN (" & piProjectTypeId & " ,-1)"
        End If

        ' Unlike the other two filters, a language of 0 or less does not drop the condition. It
        ' keeps only rows with languageID -1.
        If pllanguageID > 0 Then
            lstrsql = lstrsql & " AND languageID IN (" & pllanguageID & " ,-1)"
        Else
            lstrsql = lstrsql & " AND languageID = -1 "
        End If

        ' languageID and SortIndex are used for filtering and ordering but are not selected, so
        ' neither reaches the clsFormTemplate objects.
        lstrsql = lstrsql & " Order by SortIndex"

        ' Rows are appended to whatever the list already holds, so calling this twice adds the
        ' same templates twice.
        For Each lDRow As DataRow In RALNETEC.DataAccess.clsDataAccessFunctions.GetData(lstrsql).Tables(0).Rows
            lobjFormTemplate = New clsFormTemplate
            lobjFormTemplate.IniFormTemplate(lDRow)
            Add(lobjFormTemplate)
            lobjFormTemplate = Nothing
        Next

    End Sub

    Public Sub Add(ByVal pobjFormTemplate As clsFormTemplate)
        mAL.Add(pobjFormTemplate)
    End Sub

    Public Sub Create()


        Dim lobjFormTemplate As clsFormTemplate

        Try
            ' Inserts every item whatever its Status. Each successful insert replaces that item's
            ' ID and sets its Status to LoadedFormDatabase.
            For Each lobjFormTemplate In mAL
                lobjFormTemplate.Create()
            Next
        Catch ex As Exception
        End Try


    End Sub

    Public Sub Update()

        Dim lobjFormTemplate As clsFormTemplate

        For Each lobjFormTemplate In mAL
            ' Status 0, the value left by clsFormTemplate's parameterless constructor, matches no
            ' Case, so that item is skipped. Items sent to Delete stay in the list with Status
            ' Deleted.
            Select Case lobjFormTemplate.Status
                Case clsFormTemplate.DataStatus.LoadedFormDatabase, _
                    clsFormTemplate.DataStatus.Edited
                    lobjFormTemplate.Update()
                Case clsFormTemplate.DataStatus.NewEntry
                    lobjFormTemplate.Create()
                Case clsFormTemplate.DataStatus.Deleted
                    lobjFormTemplate.Delete()
            End Select
        Next


    End Sub


    Public Sub Delete()

        Dim lobjFormTemplate As clsFormTemplate

        ' Deletes every item's row, with clsFormTemplate.Delete skipping any item whose ID is 0 or
        ' less, but leaves all items in the list.
        For Each lobjFormTemplate In mAL
            lobjFormTemplate.Delete()
        Next


    End Sub

    ''' <summary>
    ''' Returns the ArrayList's own enumerator. Adding or replacing an item while a For Each runs
    ''' makes the next step throw InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim lenum As System.Collections.IEnumerator
        lenum = mAL.GetEnumerator()
        Return lenum
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
