Imports RALNETEC.DataAccess.clsEnums

Public Class AttachmentTemplateTests

    ''' <summary>
    ''' Attach fills every field of a saved attachment, calls Save and returns the object, so
    ''' callers can read the AttachID it received. Its optional arguments run in this order: record
    ''' type, subtype, flow, proposal, version, final flag, order and message id. The positional
    ''' calls in the list test depend on that order. The stored file name contains an apostrophe,
    ''' and the load test expects it back unchanged.
    ''' </summary>
    Private Function Attach(ByVal piReferenceId As Integer, ByVal psAttachedBy As String, Optional ByVal piRecordType As Short = 1, Optional ByVal piSubType As Short = 1, Optional ByVal piFlowId As Integer = 0, Optional ByVal piProposalId As Integer = 0, Optional ByVal piVersion As Integer = 0, Optional ByVal piIsFinal As Short = 0, Optional ByVal piOrder As Integer = 1, Optional ByVal piMessageId As Integer = 0) As Record_Attachments
        Dim lyAttachment As New Record_Attachments
        lyAttachment.ReferenceId = piReferenceId
        lyAttachment.FlowId = piFlowId
        lyAttachment.Attachment = "doc-" & piOrder & ".pdf"
        lyAttachment.AttachmentSize = "2048"
        lyAttachment.Extension = ".pdf"
        lyAttachment.AttachedOn = #4/1/2026 9:30:00 AM#
        lyAttachment.AttachedFileName = "Plan's copy.pdf"
        lyAttachment.RecordType = piRecordType
        lyAttachment.RecordSubType = piSubType
        lyAttachment.AttachOrder = piOrder
        lyAttachment.AttachedBy = psAttachedBy
        lyAttachment.ProposalId = piProposalId
        lyAttachment.Version = piVersion
        lyAttachment.IsFinal = piIsFinal
        lyAttachment.MessageId = piMessageId
        lyAttachment.Save()
        Return lyAttachment
    End Function

    ''' <summary>
    ''' The ids keep the row order of the first table, so the ordering checks compare directly
    ''' against this array.
    ''' </summary>
    Private Function AttachIds(ByVal pyData As DataSet) As Integer()
        Return pyData.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("AttachID"))).ToArray()
    End Function

    <Fact>
    Public Sub A1_SaveLoadAndUpdateAnAttachment()
        ' The name is stored with a $ between its parts, and the load below expects AttachedByName
        ' to show a space there.
        AddPerson(501, "Nita$Kale", 20)

        Dim lyByPerson As Record_Attachments = Attach(5001, "501")
        Dim lyBlank As Record_Attachments = Attach(5001, "")

        ' Ids are expected to be positive and to increase in the order the attachments were saved.
        Assert.True(lyByPerson.AttachID > 0 And lyBlank.AttachID > lyByPerson.AttachID)
        Dim lyLoaded As New Record_Attachments
        lyLoaded.GetRecordAttachmentById(lyByPerson.AttachID)
        Assert.Equal("Nita Kale", lyLoaded.AttachedByName)
        ' AttachmentSize is saved as the text "2048" and compared as a number after CInt.
        Assert.Equal({5001, 2048, 1}, {lyLoaded.ReferenceId, CInt(lyLoaded.AttachmentSize), lyLoaded.AttachOrder})
        Assert.Equal("Plan's copy.pdf", lyLoaded.AttachedFileName)
        Assert.Equal(#4/1/2026 9:30:00 AM#, lyLoaded.AttachedOn)
        lyLoaded.GetRecordAttachmentById(lyBlank.AttachID)
        Assert.Equal("", lyLoaded.AttachedByName)

        ' The last load was of lyBlank's id, so this Update writes to lyBlank's row, and that is
        ' the row the query below reads back.
        lyLoaded.Remarks = "second copy"
        lyLoaded.Version = 2
        lyLoaded.Update()
        ' UpdateRecordVitualPath takes the id as an argument, so it does not depend on which
        ' record is loaded.
        lyLoaded.UpdateRecordVitualPath(lyBlank.AttachID, "/files/5001/doc-1.pdf")
        Dim lyRow As DataRow = Rows("SELECT Remarks, Version, VirtualPath FROM Record_Attachments WHERE AttachID = " & lyBlank.AttachID)(0)
        Assert.Equal({"second copy", "2", "/files/5001/doc-1.pdf"}, {CStr(lyRow("Remarks")), CStr(lyRow("Version")), CStr(lyRow("VirtualPath"))})

        ' Loading an id that has no row is expected to reset AttachID to 0 rather than keep the
        ' value from the previous load.
        lyLoaded.GetRecordAttachmentById(lyBlank.AttachID + 100)
        Assert.Equal(0, lyLoaded.AttachID)
    End Sub

    <Fact>
    Public Sub A2_ListAttachmentsByTheirFilters()
        ' Three attachments are on reference 5101 and one is on 5102, with orders 3, 1, 2 and 4.
        ' Uploader "7" is on the first and last. The third has type 2, subtype 3, flow 13,
        ' proposal 62 and message 91. The second has version 1 and is final.
        Dim laIds As Integer() = {
            Attach(5101, "7", 1, 1, 11, 61, 0, 0, 3).AttachID,
            Attach(5101, "8", 1, 2, 12, 61, 1, 1, 1).AttachID,
            Attach(5101, "", 2, 3, 13, 62, 0, 0, 2, 91).AttachID,
            Attach(5102, "7", 1, 1, 11, 61, 0, 0, 4).AttachID}
        Dim lyList As New Record_Attachments

        ' Sorting ascending on AttachOrder gives orders 1, 2, 3, which are the ids at indexes 1, 2
        ' and 0.
        Assert.Equal({laIds(1), laIds(2), laIds(0)}, AttachIds(lyList.GetRecordAttachment(5101, psSortOnColumn:="AttachOrder")))
        ' The reversed result runs 0, 2, 1, so the call itself is expected to return orders 1, 2,
        ' 3.
        Assert.Equal({laIds(0), laIds(2), laIds(1)}, AttachIds(lyList.GetRecordAttachment(5101, psSortOnColumn:="AttachOrder , AttachID", SortBy:=Record_Attachments.SortOrd.DESCENDING)).Reverse())
        ' A direction written inside the column text, "AttachOrder DESC", gives orders 3, 2, 1.
        Assert.Equal({laIds(0), laIds(2), laIds(1)}, AttachIds(lyList.GetRecordAttachment(5101, psSortOnColumn:="AttachOrder DESC")))
        ' The positional value 1 keeps record type 1 only, which is the ids at indexes 0 and 1.
        Assert.Equal({laIds(0), laIds(1)}, AttachIds(lyList.GetRecordAttachment(5101, 1, psSortOnColumn:="AttachID")))
        ' A record type of -1 does not filter, and the subtype list " 2, 3" is accepted with its
        ' spaces: index 1 has subtype 2 and index 2 has subtype 3.
        Assert.Equal({laIds(1), laIds(2)}, AttachIds(lyList.GetRecordAttachment(5101, -1, " 2, 3", psSortOnColumn:="AttachID")))
        Assert.Equal({laIds(0), laIds(2)}, AttachIds(lyList.GetRecordAttachment(5101, msFlowId:="11,13", psSortOnColumn:="AttachID")))
        Assert.Equal({laIds(2)}, AttachIds(lyList.GetRecordAttachment(5101, piProposalId:=62)))
        ' piVersion 0 is a filter value here and does not mean "any": only the two version-0
        ' attachments on 5101 come back.
        Assert.Equal({laIds(0), laIds(2)}, AttachIds(lyList.GetRecordAttachment(5101, piVersion:=0, psSortOnColumn:="AttachID")))
        Assert.Equal({laIds(1)}, AttachIds(lyList.GetRecordAttachment(5101, msIsFinal:="1")))
        ' With no reference id, the uploader filter alone finds both attachments by 7, on
        ' references 5101 and 5102.
        Assert.Equal({laIds(0), laIds(3)}, AttachIds(lyList.GetRecordAttachment(piAttachedBy:=7, psSortOnColumn:="AttachID")))
        Assert.Equal({laIds(2)}, AttachIds(lyList.GetRecordAttachment(piMessageId:=91)))
        ' Record types "1, 2" with subtypes "1,3" keep index 0 (type 1, subtype 1) and index 2
        ' (type 2, subtype 3), and drop index 1 (subtype 2).
        Assert.Equal({laIds(0), laIds(2)}, AttachIds(lyList.GetAllRecordAttachment(5101, "1, 2", "1,3", psSortOnColumn:="AttachID")))
        ' A reference of -1 matches any reference. Sorting descending on AttachID puts the
        ' later-saved 5102 attachment first, and the inline "DESC" form on the next line gives the
        ' same order.
        Assert.Equal({laIds(3), laIds(0)}, AttachIds(lyList.GetAllRecordAttachment(-1, "1", piAttachedBy:=7, psSortOnColumn:="AttachID", SortBy:=Record_Attachments.SortOrd.DESCENDING)))
        Assert.Equal({laIds(3), laIds(0)}, AttachIds(lyList.GetAllRecordAttachment(-1, "1", piAttachedBy:=7, psSortOnColumn:="AttachID DESC")))
        Assert.Equal({laIds(1)}, AttachIds(lyList.GetAllRecordAttachment(5101, piVersion:=1, msIsFinal:="0,1", piProposalId:=61)))

        ' Proposal 61 has three attachments (indexes 0, 1 and 3), and reference "5101" leaves two
        ' of them. Adding "1" and "2" leaves one, because only index 1 pairs type 1 with subtype
        ' 2.
        Assert.Equal(3, lyList.GetAttachmentCounts(61))
        Assert.Equal(2, lyList.GetAttachmentCounts(61, "5101"))
        Assert.Equal(1, lyList.GetAttachmentCounts(61, "5101, 5102", "1", "2"))
    End Sub

    <Fact>
    Public Sub A2_ListsRefuseBadSortColumnsAndIdLists()
        Dim lyList As New Record_Attachments
        ' Each of these list calls is expected to return Nothing: a sort text with a second
        ' statement, a column name the list does not accept, an unknown direction word, an id list
        ' containing a non-number, and an empty record-type list.
        Assert.Null(lyList.GetRecordAttachment(5101, psSortOnColumn:="AttachOrder; DELETE FROM Record_Attachments"))
        Assert.Null(lyList.GetRecordAttachment(5101, psSortOnColumn:="Password"))
        Assert.Null(lyList.GetRecordAttachment(5101, psSortOnColumn:="AttachOrder UP"))
        Assert.Null(lyList.GetRecordAttachment(5101, msFlowId:="11,x"))
        Assert.Null(lyList.GetAllRecordAttachment(5101, ""))
        ' A reference list that holds SQL text is expected to give a count of 0, not a count over
        ' all rows.
        Assert.Equal(0, lyList.GetAttachmentCounts(61, "5101 OR 1=1"))
    End Sub

    <Fact>
    Public Sub A3_DeleteByReferenceAttachIdUploaderAndProposal()
        Dim lyFirst As Record_Attachments = Attach(5201, "7")
        Dim lyOther As Record_Attachments = Attach(5202, "8", piProposalId:=63, piRecordType:=2)
        Dim lyKeptType As Record_Attachments = Attach(5202, "8", piProposalId:=63, piRecordType:=1)
        Attach(5201, "9")
        Dim lyCount = Function(psWhere As String) CLng(Value("SELECT COUNT(*) FROM Record_Attachments WHERE " & psWhere))

        ' lyOther was uploaded by 8, so the uploader list "7, 9" leaves it in place and "8"
        ' deletes it.
        lyFirst.DeleteByRecordAttachID(lyOther.AttachID, "7, 9")
        Assert.Equal(1L, lyCount("AttachID = " & lyOther.AttachID))
        lyFirst.DeleteByRecordAttachID(lyOther.AttachID, "8")
        Assert.Equal(0L, lyCount("AttachID = " & lyOther.AttachID))
        ' "8;" is expected to be rejected as a list, so lyKeptType stays.
        lyFirst.DeleteByRecordAttachID(lyKeptType.AttachID, "8;")
        Assert.Equal(1L, lyCount("AttachID = " & lyKeptType.AttachID))

        ' The type-2 row at 5202 is already gone, so the type-2 call leaves the type-1 row, and
        ' only the type-1 call removes it.
        lyFirst.DeleteByPoposalRefId(63, 5202, 2)
        Assert.Equal(1L, lyCount("ReferenceId = 5202"))
        lyFirst.DeleteByPoposalRefId(63, 5202, 1)
        Assert.Equal(0L, lyCount("ReferenceId = 5202"))
        ' Both remaining 5201 rows go: lyFirst and the one uploaded by 9.
        lyFirst.DeleteByReferenceId(5201)
        Assert.Equal(0L, lyCount("ReferenceId = 5201"))
    End Sub

    ''' <summary>
    ''' Template builds an unsaved template whose path comes from its name, with ASPX as the default
    ''' file type.
    ''' </summary>
    Private Function Template(ByVal piProcessId As Integer, ByVal psName As String, Optional ByVal piType As clsFormTemplate.FileTypes = clsFormTemplate.FileTypes.ASPX) As clsFormTemplate
        Dim lyTemplate As New clsFormTemplate
        lyTemplate.ProcessID = piProcessId
        lyTemplate.TemplateName = psName
        lyTemplate.TemplatePath = "~/forms/" & psName & ".aspx"
        lyTemplate.TemplateFileType = piType
        Return lyTemplate
    End Function

    <Fact>
    Public Sub F1_FormTemplate_CreateLoadUpdateDeleteAndList()
        ' The apostrophe in the name must survive into both the stored name and the path derived
        ' from it.
        Dim lyTemplate As clsFormTemplate = Template(601, "Owner's form", clsFormTemplate.FileTypes.WORD)
        lyTemplate.ProposalNature = 4
        lyTemplate.Create()
        Assert.True(lyTemplate.ID > 0)

        Dim lyLoaded As New clsFormTemplate(lyTemplate.ID)
        Assert.Equal({"Owner's form", "~/forms/Owner's form.aspx"}, {lyLoaded.TemplateName, lyLoaded.TemplatePath})
        Assert.Equal(clsFormTemplate.FileTypes.WORD, lyLoaded.TemplateFileType)
        ' OrgID and ProjectTypeId were never set, and they are expected to load as 1 and -1.
        Assert.Equal({601L, 1L, 4L, -1L}, {lyLoaded.ProcessID, lyLoaded.OrgID, lyLoaded.ProposalNature, lyLoaded.ProjectTypeId})
        Assert.Equal(clsFormTemplate.DataStatus.LoadedFormDatabase, lyLoaded.Status)

        lyLoaded.TemplateName = "Renamed"
        lyLoaded.OrgID = 4
        lyLoaded.ProjectTypeId = 7
        ' The update is checked by a fresh load, and GetAllTemplates must also list the renamed
        ' row.
        lyLoaded.Update()
        Dim lyAgain As New clsFormTemplate(lyTemplate.ID)
        Assert.Equal({"Renamed", "4", "7"}, {lyAgain.TemplateName, CStr(lyAgain.OrgID), CStr(lyAgain.ProjectTypeId)})
        Assert.Contains(clsFormTemplate.GetAllTemplates().Cast(Of clsFormTemplate), Function(t) t.ID = lyTemplate.ID AndAlso t.TemplateName = "Renamed")

        lyAgain.Delete()
        ' Loading the id of a deleted template leaves ID at 0.
        Assert.Equal(0L, New clsFormTemplate(lyTemplate.ID).ID)
    End Sub

    ''' <summary>
    ''' Names returns the templates in the order clsProcesses enumerates them, so callers sort the
    ''' result when order is not under test.
    ''' </summary>
    Private Function Names(ByVal pyProcesses As clsProcesses) As String()
        Dim laNames As New List(Of String)
        For Each lyTemplate As clsFormTemplate In pyProcesses
            laNames.Add(lyTemplate.TemplateName)
        Next
        Return laNames.ToArray()
    End Function

    ''' <summary>
    ''' Each argument count picks one overload of GetTemplatesByProcessID, and the status is always
    ''' Active. With three or four arguments, the second and third values go before the status, and
    ''' a fourth value goes after it.
    ''' </summary>
    Private Function Load(ByVal ParamArray paArgs() As Integer) As String()
        Dim lyProcesses As New clsProcesses
        Select Case paArgs.Length
            Case 1 : lyProcesses.GetTemplatesByProcessID(paArgs(0), enStatusFlag.Active)
            Case 2 : lyProcesses.GetTemplatesByProcessID(paArgs(0), enStatusFlag.Active, paArgs(1))
            Case 3 : lyProcesses.GetTemplatesByProcessID(paArgs(0), paArgs(1), paArgs(2), enStatusFlag.Active)
            Case Else : lyProcesses.GetTemplatesByProcessID(paArgs(0), paArgs(1), paArgs(2), enStatusFlag.Active, paArgs(3))
        End Select
        Return Names(lyProcesses)
    End Function

    <Fact>
    Public Sub F2_GetTemplatesByProcessID_MatchesValueOrAnyAndSortsBySortIndex()
        ' A value of -1 in ProposalNature, ProjectTypeId or languageID marks a template that
        ' applies to any value. SortIndex runs nature4 1, marathi 2, type7 3, nature5 4, any 5,
        ' and every expected list follows that order. Process 603 must never appear.
        Run("INSERT INTO FormTemplates (ProcessId, TemplateName, TemplatePath, TemplateFileType, OrgID, ProposalNature, ProjectTypeId, languageID, SortIndex) VALUES " &
            "(602, 'any', 'a', 0, 1, -1, -1, -1, 5), (602, 'nature4', 'b', 0, 1, 4, -1, -1, 1), (602, 'type7', 'c', 0, 1, -1, 7, -1, 3), " &
            "(602, 'marathi', 'd', 0, 1, -1, -1, 2, 2), (602, 'nature5', 'e', 0, 1, 5, 7, 2, 4), (603, 'other', 'f', 0, 1, -1, -1, -1, 0)")

        ' With only the process id, the two rows with languageID 2 drop out, and nature and
        ' project type are not filtered.
        Assert.Equal({"nature4", "type7", "any"}, Load(602))
        ' The value 2 brings in the languageID-2 rows alongside the -1 rows.
        Assert.Equal({"nature4", "marathi", "type7", "nature5", "any"}, Load(602, 2))
        Assert.Equal({"nature4", "type7", "any"}, Load(602, 0))
        ' Nature 4 with project type 0 keeps type7, so 0 is expected to leave project type
        ' unfiltered.
        Assert.Equal({"nature4", "type7", "any"}, Load(602, 4, 0))
        ' Nature 5 drops nature4, and nature5 drops out on its languageID of 2; with language 2
        ' added on the next line, nature5 and marathi return.
        Assert.Equal({"type7", "any"}, Load(602, 5, 7))
        Assert.Equal({"marathi", "type7", "nature5", "any"}, Load(602, 5, 7, 2))
        ' Project type 8 drops type7, while nature 0 keeps nature4.
        Assert.Equal({"nature4", "any"}, Load(602, 0, 8))
    End Sub

    <Fact>
    Public Sub F2_Processes_UpdateCreateAndDeleteTheirTemplates()
        Dim lyNew As New clsProcesses
        lyNew.Add(Template(604, "first"))
        lyNew.Add(Template(604, "second"))
        ' Create on the collection stores each template added to it.
        lyNew.Create()
        Dim lyLoaded As New clsProcesses
        lyLoaded.GetTemplatesByProcessID(604, enStatusFlag.Active)
        Assert.Equal({"first", "second"}, Names(lyLoaded).OrderBy(Function(s) s))

        lyLoaded(0).TemplatePath = "~/changed.aspx"
        Dim lyAdded As clsFormTemplate = Template(604, "third")
        lyAdded.Status = clsFormTemplate.DataStatus.NewEntry
        lyLoaded.Add(lyAdded)
        lyLoaded.Add(Template(604, "never saved"))
        ' Update is expected to store the changed loaded template, insert the one marked NewEntry,
        ' and leave out the template added without that status. The second Update must not insert
        ' "third" again, and the reload still finds three names.
        lyLoaded.Update()
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM FormTemplates WHERE TemplatePath = '~/changed.aspx' AND ID = " & lyLoaded(0).ID))
        Assert.True(lyAdded.ID > 0)
        lyLoaded.Update()
        Dim lyReloaded As New clsProcesses
        lyReloaded.GetTemplatesByProcessID(604, enStatusFlag.Active)
        Assert.Equal({"first", "second", "third"}, Names(lyReloaded).OrderBy(Function(s) s))

        ' Delete on the loaded collection removes every template of process 604.
        lyReloaded.Delete()
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM FormTemplates WHERE ProcessId = 604"))
    End Sub

End Class
