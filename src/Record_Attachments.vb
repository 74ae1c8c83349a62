' Maps rows of the Record_Attachments table to an object and back: the fields hold one attachment,
' Save inserts them, Update writes them back by AttachID, and GetRecordAttachmentById fills them
' from a row through Ini_AttachmentDetails. GetRecordAttachment, GetAllRecordAttachment and
' GetAttachmentCounts build filtered SELECT statements as text. Each comma-separated filter passes
' through ToIdList and any sort list through ToSortColumns, so list filters carry only parsed
' numbers and sort lists only known column names. The delete methods and UpdateRecordVitualPath
' act by key without touching the object's fields. Every method but Update logs exceptions through
' clsFunctions.ErrorLog instead of rethrowing, so a failure shows up as Nothing or 0.
Imports System.text
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsDataAccessFunctions


''' <summary>
''' Each instance holds one attachment row. All properties are plain accessors over the m-prefixed
''' fields except AttachmentSize, which converts between its String form and the stored Integer.
''' </summary>
Public Class Record_Attachments

#Region " Class Member Declarations "
	''' <summary>
	''' miAttachmentSize is held as an Integer even though the AttachmentSize property exposes
	''' it as a String.
	''' </summary>
	Private miAttachID, miFlowId, miReferenceId, miAttachmentSize As Integer
	Private msAttachment, msExtension, msAttachedBy As String
	''' <summary>
	''' If never set this holds the Date default, midnight on 1 January 0001, and Save and Update
	''' still write that value.
	''' </summary>
	Private mdtAttachedOn As Date
	Private msAttachedFileName As String
	Private miAttachOrder As Integer
	Private msRemarks As String
	Private msVirtualPath As String
	''' <summary>
	''' RecordType, RecordSubType and IsFinal are Short, so a value read from a row must fit in 16
	''' bits or the conversion throws OverflowException.
	''' </summary>
	Private miRecordType As Short
	Private miRecordSubType As Short
	Private miProposalId As Integer
	Private miVersion As Integer
	Private msLongitude As String
	Private msLatitude As String
	Private miIsFinal As Short
	Private miMessageId As Integer
	''' <summary>
	''' Filled from rows by Ini_AttachmentDetails but written by neither Save nor Update; Save
	''' stores the name it looks up itself.
	''' </summary>
	Private msAttachedByName As String
#End Region

#Region " Private Function Declarations "
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Builds the Selection criteria 
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private ReadOnly Property IniSql() As String
		Get
			' Returns only a SELECT column list with no FROM clause, so any caller must append the
			' table and conditions.
			Return "SELECT FlowId, " & _
						"RecId, " & _
						"TargetClsId, " & _
						"TargetSubClsId, " & _
						"TargetId," & _
						"ResponderActive, " & _
						"TargetType, " & _
						"SentDate "
		End Get
	End Property

	''' <summary>
	''' Normalises a comma-separated list into numbers joined by commas, e.g. " 3, +5,7" becomes
	''' "3,5,7". Any entry that is not a whole number fitting in a Long throws ArgumentException,
	''' including the empty entries from "3,,5", a trailing comma or an entirely empty string. The
	''' callers run inside Try blocks that log the exception, so no query is sent.
	''' </summary>
	Private Shared Function ToIdList(ByVal psList As String) As String
		Dim lItems As New List(Of String)
		For Each lsItem As String In psList.Split(","c)
			Dim llValue As Long
			If Not Long.TryParse(Trim(lsItem), llValue) Then
				Throw New ArgumentException("Invalid list value: " & lsItem)
			End If
			' The parsed value is appended rather than the raw text, which drops spaces and a
			' leading plus sign.
			lItems.Add(llValue.ToString())
		Next
		Return String.Join(",", lItems)
	End Function

	''' <summary>
	''' Checks a comma-separated ORDER BY list and accepts it only when every entry is a column from
	''' lsColumns, optionally in square brackets and optionally followed by ASC or DESC in any case.
	''' For example "[AttachedOn] desc, AttachID" passes, while "AttachID DESC NULLS" (three words)
	''' or an unknown name throws ArgumentException.
	''' </summary>
	Private Shared Function ToSortColumns(ByVal psColumns As String) As String
		Dim lsColumns() As String = {"ProposalId", "AttachID", "ReferenceId", "FlowId", "Attachment", "AttachmentSize", "Extension", "AttachedOn", "AttachedFileName", "Remarks", "VirtualPath", "RecordType", "RecordSubType", "AttachOrder", "AttachedBy", "Version", "Longitude", "Latitude", "IsFinal", "AttachedByName", "MessageId"}
		For Each lsItem As String In psColumns.Split(","c)
			Dim lsWords() As String = Trim(lsItem).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
			If lsWords.Length = 0 OrElse lsWords.Length > 2 Then
				Throw New ArgumentException("Invalid sort column: " & lsItem)
			End If
			' Only the outer brackets are trimmed, so "[AttachID]" matches, and the name test
			' ignores case.
			Dim lsName As String = lsWords(0).Trim("["c, "]"c)
			If Not Array.Exists(lsColumns, Function(c) String.Equals(c, lsName, StringComparison.OrdinalIgnoreCase)) Then
				Throw New ArgumentException("Invalid sort column: " & lsItem)
			End If
			If lsWords.Length = 2 AndAlso Not (String.Equals(lsWords(1), "ASC", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(lsWords(1), "DESC", StringComparison.OrdinalIgnoreCase)) Then
				Throw New ArgumentException("Invalid sort column: " & lsItem)
			End If
		Next
		' The caller's text is returned as written, not rebuilt, so the last-column direction test
		' in the query builders sees the original spacing.
		Return psColumns
	End Function
#End Region

#Region " Public Properties "

	Public Property FlowId() As Integer
		Get
			Return miFlowId
		End Get
		Set(ByVal value As Integer)
			miFlowId = value
		End Set
	End Property

	Public Property ProposalId() As Integer
		Get
			Return miProposalId
		End Get
		Set(ByVal value As Integer)
			miProposalId = value
		End Set
	End Property

	Public Property AttachID() As Integer
		Get
			Return miAttachID
		End Get
		Set(ByVal Value As Integer)
			miAttachID = Value
		End Set
	End Property

	Public Property ReferenceId() As Integer
		Get
			Return miReferenceId
		End Get
		Set(ByVal Value As Integer)
			miReferenceId = Value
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

	Public Property AttachmentSize() As String
		Get
			Return CStr(miAttachmentSize)
		End Get
		Set(ByVal Value As String)
			' CInt throws on non-numeric text and rounds a decimal string, e.g. "12.6" is stored
			' as 13.
			miAttachmentSize = CInt(Value)
		End Set
	End Property

	Public Property Extension() As String
		Get
			Return msExtension
		End Get
		Set(ByVal value As String)
			msExtension = value
		End Set
	End Property

	Public Property AttachedOn() As Date
		Get
			Return mdtAttachedOn
		End Get
		Set(ByVal Value As Date)
			mdtAttachedOn = Value
		End Set
	End Property

	Public Property AttachedFileName() As String
		Get
			Return msAttachedFileName
		End Get
		Set(ByVal value As String)
			msAttachedFileName = value
		End Set
	End Property

	Public Property Remarks() As String
		Get
			Return msRemarks
		End Get
		Set(ByVal value As String)
			msRemarks = value
		End Set
	End Property

	Public Property VirtualPath() As String
		Get
			Return msVirtualPath
		End Get
		Set(ByVal value As String)
			msVirtualPath = value
		End Set
	End Property

	Public Property RecordType() As Short
		Get
			Return miRecordType
		End Get
		Set(ByVal value As Short)
			miRecordType = value
		End Set
	End Property

	Public Property RecordSubType() As Short
		Get
			Return miRecordSubType
		End Get
		Set(ByVal value As Short)
			miRecordSubType = value
		End Set
	End Property

	Public Property AttachOrder() As Integer
		Get
			Return miAttachOrder
		End Get
		Set(ByVal Value As Integer)
			miAttachOrder = Value
		End Set
	End Property

	Public Property AttachedBy() As String
		Get
			Return msAttachedBy
		End Get
		Set(ByVal value As String)
			msAttachedBy = value
		End Set
	End Property

	Public Property Version() As Integer
		Get
			Return miVersion
		End Get
		Set(ByVal Value As Integer)
			miVersion = Value
		End Set

	End Property

	Public Property Longitude() As String
		Get
			Return msLongitude
		End Get
		Set(ByVal value As String)
			msLongitude = value
		End Set
	End Property

	Public Property Latitude() As String
		Get
			Return msLatitude
		End Get
		Set(ByVal value As String)
			msLatitude = value
		End Set
	End Property

	Public Property IsFinal() As Short
		Get
			Return miIsFinal
		End Get
		Set(ByVal value As Short)
			miIsFinal = value
		End Set
	End Property

	Public Property MessageId() As Integer
		Get
			Return miMessageId
		End Get
		Set(ByVal value As Integer)
			miMessageId = value
		End Set
	End Property

	Public Property AttachedByName() As String
		Get
			Return msAttachedByName
		End Get
		Set(ByVal value As String)
			msAttachedByName = value
		End Set
	End Property

#End Region

#Region " Public Function Declarations "
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Save is used insert record into Attachment Entity its take no argument
	''' </summary>
	''' <returns>The new AttachID</returns>
	''' -----------------------------------------------------------------------------
	Public Function Save()
		Dim lsqlstring As New StringBuilder
		Dim sName As String = ""
		Dim liAttachedBy As Integer
		' The person name is looked up only when AttachedBy parses to a positive integer;
		' otherwise sName stays empty and that is what gets stored.
		If Integer.TryParse(Trim(AttachedBy), liAttachedBy) AndAlso liAttachedBy > 0 Then
			' The Name column is fetched with every '$' replaced by a space, and the value
			' returned goes into the AttachedByName column in place of the AttachedByName
			' property.
			sName = RALNETEC.DataAccess.clsDataAccessFunctions.GetValue("SELECT Replace(Name,'$',' ') as Name FROM Person WHERE PersonID=" & liAttachedBy, "DataSource")
		End If
		Try
			' Numeric fields are concatenated as digits, while text and the date pass through
			' clsFunctions.GetQuote. AttachmentSize goes through GetQuote as well, although it is
			' an Integer. IsFinal and MessageId are read through their properties.
			lsqlstring.Append(" Insert Into Record_Attachments ") _
			.Append(" ( ReferenceId,FlowId,Attachment, AttachmentSize,Extension,AttachedOn,AttachedFileName,Remarks,VirtualPath,RecordType,RecordSubType,AttachOrder,AttachedBy, ProposalId, Version, Longitude, Latitude, IsFinal,MessageId, AttachedByName ) ") _
			.Append(" Values (") _
			.Append(miReferenceId & "," & miFlowId & "," & clsFunctions.GetQuote(msAttachment) & ",") _
			.Append(clsFunctions.GetQuote(miAttachmentSize) & "," & clsFunctions.GetQuote(msExtension) & "," & clsFunctions.GetQuote(mdtAttachedOn) & ",") _
			.Append(clsFunctions.GetQuote(msAttachedFileName) & "," & clsFunctions.GetQuote(msRemarks) & "," & clsFunctions.GetQuote(msVirtualPath) & ",") _
			 .Append(miRecordType & "," & miRecordSubType & "," & miAttachOrder & ",") _
			 .Append(clsFunctions.GetQuote(msAttachedBy) & "," & miProposalId & "," & miVersion & ",") _
			 .Append(clsFunctions.GetQuote(msLongitude) & "," & clsFunctions.GetQuote(msLatitude) & "," & IsFinal & "," & MessageId & "," & clsFunctions.GetQuote(sName) & ")")
			' AddData receives the table name as well, and its result becomes both the object's
			' AttachID and the return value. If anything throws, the Catch logs it, the untyped
			' function returns Nothing, and AttachID keeps its old value.
			miAttachID = AddData(lsqlstring.ToString, "Record_Attachments")
			Return miAttachID
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "Save", Ex.Message)
		Finally
			lsqlstring = Nothing
		End Try
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' GetRecordAttachmentById is used to load a particular attachment detail into this object.
	''' </summary>
	''' <param name="miAttachID">
	''' Takes AttachmentId of the attachment to load.
	''' </param>
	''' -----------------------------------------------------------------------------
	Public Function GetRecordAttachmentById(ByVal miAttachID As Integer)
		' The parameter shares its name with the field miAttachID, so inside this method the bare
		' name is the argument and the field is reached through Me or the AttachID property.
		Dim pds As DataSet
		Dim lsql As New StringBuilder
		Try
			' MessageId is not in this column list and Ini_AttachmentDetails does not assign it,
			' so after a load the object keeps whatever MessageId it had before.
			lsql.Append(" Select AttachID, ReferenceId,FlowId,Attachment, AttachmentSize,Extension,AttachedOn,AttachedFileName,Remarks,VirtualPath,RecordType,RecordSubType,AttachOrder,AttachedBy, ProposalId, Version, Longitude, Latitude, IsFinal, AttachedByName ") _
				.Append(" From Record_Attachments Where AttachID = ").Append(miAttachID)
			pds = GetData(lsql.ToString)
			' Only the first row is read. When no row matches, only AttachID is reset to 0, and
			' every other field keeps its previous value.
			If pds.Tables(0).Rows.Count <> 0 Then
				Ini_AttachmentDetails(pds.Tables(0).Rows(0))
			Else
				Me.miAttachID = 0
			End If
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "GetRecordAttachmentById", Ex.Message)
		Finally
			If pds IsNot Nothing Then pds.Dispose()
			pds = Nothing
			lsql = Nothing
		End Try
	End Function

	''' <summary>
	''' Copies a row into the object through the property setters, relying on implicit conversion.
	''' The row must carry every column named here, and the SELECT lists of GetRecordAttachmentById,
	''' GetRecordAttachment and GetAllRecordAttachment all do. A DBNull in any of these columns
	''' raises InvalidCastException partway through, leaving the earlier fields already assigned.
	''' </summary>
	Friend Sub Ini_AttachmentDetails(ByVal pyDataRow As DataRow)
		AttachID = pyDataRow("AttachID")
		ReferenceId = pyDataRow("ReferenceId")
		FlowId = pyDataRow("FlowId")
		Attachment = pyDataRow("Attachment")
		' This goes through the String setter, so the column value is converted with CInt.
		AttachmentSize = pyDataRow("AttachmentSize")
		Extension = pyDataRow("Extension")
		AttachedOn = pyDataRow("AttachedOn")
		AttachedFileName = pyDataRow("AttachedFileName")
		Remarks = pyDataRow("Remarks")
		VirtualPath = pyDataRow("VirtualPath")
		RecordType = pyDataRow("RecordType")
		RecordSubType = pyDataRow("RecordSubType")
		AttachOrder = pyDataRow("AttachOrder")
		AttachedBy = pyDataRow("AttachedBy")
		ProposalId = pyDataRow("ProposalId")
		Version = pyDataRow("Version")
		Longitude = pyDataRow("Longitude")
		Latitude = pyDataRow("Latitude")
		IsFinal = pyDataRow("IsFinal")
		AttachedByName = pyDataRow("AttachedByName")
	End Sub
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' GetRecordAttachment is used to get attachment details as a dataset
	'''  based on ReferenceId, RecordType and the other optional filters.
	''' </summary>
	''' -----------------------------------------------------------------------------
       Public Function GetRecordAttachment(Optional ByVal miReferenceId As Integer = -1, Optional ByVal miRecordType As Integer = -1, Optional ByVal miRecordSubType As String = "-1", Optional ByVal msFlowId As String = "", Optional ByVal piProposalId As Integer = 0, Optional ByVal piVersion As Integer = -1, Optional ByVal msIsFinal As String = "", Optional ByVal psSortOnColumn As String = "", Optional ByVal SortBy As SortOrd = SortOrd.ASCENDING, Optional ByVal piAttachedBy As Integer = 0, Optional ByVal piMessageId As Integer = 0) As DataSet
           ' An argument left at its default adds no filter: -1 for miReferenceId and
           ' miRecordType, any negative piVersion, "-1" or blank for miRecordSubType, blank for
           ' msFlowId and msIsFinal, 0 or less for piProposalId, and 0 for piAttachedBy and
           ' piMessageId. For example, (12, 3, "1,2") yields "Where 1 =1 AND ReferenceId = 12 AND
           ' RecordType = 3 AND RecordSubType IN (1,2)".
           Dim pds As DataSet
           Dim lstrSql As New StringBuilder
           Try
               ' The constant 1 =1 lets every optional filter start with AND, whichever of them
               ' are present.
               lstrSql.Append(" Select ProposalId, AttachID, ReferenceId,FlowId,Attachment, AttachmentSize,Extension,AttachedOn,AttachedFileName,Remarks,VirtualPath,RecordType,RecordSubType,AttachOrder,AttachedBy, Version, Longitude, Latitude, IsFinal, AttachedByName ") _
               .Append(" From Record_Attachments Where 1 =1 ")
               If miReferenceId <> -1 Then
                   lstrSql.Append(" AND ReferenceId = ").Append(miReferenceId)
               End If
               If miRecordType <> -1 Then
                   lstrSql.Append(" AND RecordType = ").Append(miRecordType)
               End If
               ' miRecordSubType is a comma-separated string matched with IN after ToIdList; a
               ' malformed list throws, is logged, and the method returns Nothing.
               If Trim(miRecordSubType) <> "" AndAlso Trim(miRecordSubType) <> "-1" Then
                   lstrSql.Append(" AND RecordSubType IN (").Append(ToIdList(miRecordSubType)).Append(")")
               End If

               If Trim(msFlowId) <> "" Then
                   lstrSql.Append(" AND FlowId In (").Append(ToIdList(msFlowId)).Append(")")
               End If

               If piProposalId > 0 Then
                   lstrSql.Append(" AND ProposalId = ").Append(piProposalId)
               End If

               If piVersion > -1 Then
                   lstrSql.Append(" AND Version = ").Append(piVersion)
               End If

               If (Trim(msIsFinal) <> "") Then
                   lstrSql.Append(" AND IsFinal IN (").Append(ToIdList(msIsFinal)).Append(")")
               End If
               If piAttachedBy <> 0 Then
                   lstrSql.Append(" AND AttachedBy = ").Append(piAttachedBy)
               End If
               If piMessageId <> 0 Then
                   lstrSql.Append(" AND MessageId = ").Append(piMessageId)
               End If

               ' A blank sort list becomes a single space, which the next test trims back to
               ' nothing, so no ORDER BY is added and SortBy is ignored.
               If (Len(Trim(psSortOnColumn)) = 0) Then
                   psSortOnColumn = " "
               End If
               If ((Len(Trim(psSortOnColumn))) > 0) Then
                   psSortOnColumn = ToSortColumns(psSortOnColumn)
                   ' The direction is appended once after the whole column list, so it applies
                   ' only to the last column. For example, "AttachOrder, AttachedOn" with
                   ' DESCENDING yields "order by AttachOrder, AttachedOn DESC", and AttachOrder
                   ' sorts in SQL's default ascending order. A last column that carries its own
                   ' direction keeps it, and SortBy is not appended.
                   If Trim(psSortOnColumn.Substring(psSortOnColumn.LastIndexOf(","c) + 1)).Contains(" ") Then
                       lstrSql.Append(" order by " & psSortOnColumn)
                   ElseIf SortBy = SortOrd.ASCENDING Then
                       lstrSql.Append(" order by " & psSortOnColumn & " ASC ")
                   Else
                       lstrSql.Append(" order by  " & psSortOnColumn & " DESC ")
                   End If
               End If
               ' On any failure, including a rejected filter or sort list, the Catch logs it and
               ' the function returns Nothing, so callers must check for that.
               pds = GetData(lstrSql.ToString)
               Return pds
           Catch Ex As Exception
               clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "GetRecordAttachment", Ex.Message)
           Finally
               If pds IsNot Nothing Then pds.Dispose()
               pds = Nothing
               lstrSql = Nothing
           End Try
       End Function
       ''' -----------------------------------------------------------------------------
	''' <summary>
	''' Update is used to update record into Attachment Entity its take no argument
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Function Update()
		' Writes every mapped column except MessageId and AttachedByName back to the row. AttachID
		' must already be set, for example by Save or GetRecordAttachmentById, because it is the
		' only condition in the WHERE clause.
		Dim lsqlstring As New StringBuilder
		Try
			' AttachmentSize is appended unquoted, since the property returns the integer's
			' digits, e.g. "2048".
			lsqlstring.Append(" Update Record_Attachments set  ") _
			.Append(" ReferenceId = " & ReferenceId & ",") _
			.Append(" FlowId =" & FlowId & ",") _
			.Append(" Attachment = " & clsFunctions.GetQuote(Attachment) & ",") _
			.Append(" AttachmentSize = " & AttachmentSize & ",") _
			.Append(" Extension =	  " & clsFunctions.GetQuote(Extension) & ",") _
			.Append(" AttachedOn =	 " & clsFunctions.GetQuote(AttachedOn) & ",") _
			.Append(" AttachedFileName =	 " & clsFunctions.GetQuote(AttachedFileName) & ",") _
			.Append(" Remarks =	 " & clsFunctions.GetQuote(Remarks) & ",") _
			.Append(" VirtualPath =	 " & clsFunctions.GetQuote(VirtualPath) & ",") _
			.Append(" RecordType =	 " & RecordType & ",") _
			.Append(" RecordSubType =	 " & RecordSubType & ",") _
			.Append(" AttachedBy =	 " & clsFunctions.GetQuote(AttachedBy) & ",") _
			.Append(" ProposalId =	 " & ProposalId & ",") _
			.Append(" Version =	 " & Version & ",") _
		.Append(" Longitude =	 " & clsFunctions.GetQuote(msLongitude) & ",") _
			.Append(" Latitude =	 " & clsFunctions.GetQuote(msLatitude) & ",") _
			.Append(" IsFinal =	 " & miIsFinal & ",") _
			.Append(" AttachOrder =" & AttachOrder)
			lsqlstring.Append(" where AttachID= ").Append(AttachID)
			UpdateData(lsqlstring.ToString)
		Catch Ex As Exception
			' The log entry names NT_DocumentAttachment, not Record_Attachments.
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "NT_DocumentAttachment", "Update", Ex.Message)
			' Unlike the other methods here, Update rethrows after logging, so a failed update
			' reaches the caller.
			Throw Ex
		Finally
			lsqlstring = Nothing
		End Try
	End Function


	''' <summary>
	''' Changes only the VirtualPath of one row by AttachID, inside a transaction opened with
	''' BeginTrans; it neither reads nor sets this object's fields.
	''' </summary>
	Public Sub UpdateRecordVitualPath(ByVal piAttachID As Integer, ByVal psVirtualPath As String)
		Dim lblnIsTransStarted As Boolean
		Dim lsql As String
		Try
			lblnIsTransStarted = BeginTrans()
			lsql = "UPDATE Record_Attachments SET "
			lsql += " VirtualPath = " & clsFunctions.GetQuote(psVirtualPath)
			lsql += " WHERE AttachID = " & piAttachID
			UpdateData(lsql)
			CommitTrans(True)
		Catch Ex As Exception
			' On failure the transaction is rolled back and the error is logged but not rethrown,
			' so the caller gets no sign that the update failed.
			RollBackTrans(True)
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "UpdateRecordVitualPath", Ex.Message)
		Finally
		End Try
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Delete is used to delete record into Attachment Entity by ReferenceId as argument.
	''' </summary>
	''' <param name="miReferenceId">
	''' Take a ReferenceId to delete Attachment record.
	''' </param>
	''' -----------------------------------------------------------------------------
	Public Function DeleteByReferenceId(ByVal miReferenceId As Integer)
		Dim lsqlstring As String
		Try
			' Removes every attachment row with this ReferenceId, whatever its RecordType or
			' ProposalId; DeleteByPoposalRefId narrows the delete by all three.
			lsqlstring = " Delete From Record_Attachments Where ReferenceId = " & miReferenceId
			DeleteData(lsqlstring)
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "DeleteByReferenceId", Ex.Message)
		Finally
			lsqlstring = Nothing
		End Try
	End Function
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Delete is used to delete one record into Attachment Entity by AttachId as argument.
	''' </summary>
	''' <param name="miAttachID">
	''' Take a AttachID to delete Attachment record.
	''' </param>
	''' -----------------------------------------------------------------------------
	Public Function DeleteByRecordAttachID(ByVal miAttachID As Integer, Optional ByVal msAttachedBy As String = "")
		Dim lsqlstring As String
		Try
			lsqlstring = " Delete From Record_Attachments where AttachID = " & miAttachID
			' When msAttachedBy is given, the row is deleted only if its AttachedBy is one of the
			' listed numbers. For example, AttachID 40 with "7,9" adds "And AttachedBy In(7,9)",
			' and a row attached by anyone else stays. A list that fails ToIdList stops the delete
			' after logging.
			If Trim(msAttachedBy) <> "" Then
				lsqlstring = lsqlstring & " And AttachedBy In(" & ToIdList(msAttachedBy) & ")"
			End If
			DeleteData(lsqlstring)
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "DeleteByRecordAttachID", Ex.Message)
		Finally
			lsqlstring = Nothing
		End Try

	End Function

	Public Function DeleteByPoposalRefId(ByVal miProposalId As Integer, ByVal miReferenceId As Integer, ByVal miRecordType As Integer)
		Dim lSql As String
		Try
			' All three values must match and none is optional, so a 0 is matched literally rather
			' than skipped.
			lSql = " DELETE FROM Record_Attachments WHERE ProposalId = " & miProposalId & " And ReferenceId = " & miReferenceId & " And RecordType = " & miRecordType
			DeleteData(lSql)
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "DeleteByPoposalRefId", Ex.Message)
		Finally
			lSql = Nothing
		End Try
	End Function
	''' <summary>
	''' ProposalId is always filtered; the other three arguments are optional comma lists matched
	''' with IN. COUNT(ReferenceId) skips rows whose ReferenceId is NULL.
	''' </summary>
	Public Function GetAttachmentCounts(ByVal piProposalId As Integer, Optional ByVal msReferenceId As String = "", Optional ByVal msRecordType As String = "", Optional ByVal msRecordSubType As String = "") As Integer
		Dim pds As DataSet
		Dim lstrSql As New StringBuilder
		Dim totalattachments As Integer
		Try
			lstrSql.Append(" Select Count (ReferenceId) as Attachment From Record_Attachments ") _
			.Append(" Where ProposalId = ").Append(piProposalId)
			If Trim(msReferenceId) <> "" Then
				lstrSql.Append(" AND ReferenceId IN ( ").Append(ToIdList(msReferenceId)).Append(")")
			End If
			If Trim(msRecordType) <> "" Then
				lstrSql.Append(" AND RecordType IN (").Append(ToIdList(msRecordType)).Append(")")
			End If
			If Trim(msRecordSubType) <> "" Then
				lstrSql.Append(" AND RecordSubType IN (").Append(ToIdList(msRecordSubType)).Append(")")
			End If

			pds = GetData(lstrSql.ToString)
			' An aggregate without GROUP BY returns exactly one row, so Rows(0) exists even when
			' nothing matches and the count is 0. After a logged exception the Integer function
			' falls through and also returns 0, so a 0 alone does not show success.
			totalattachments = pds.Tables(0).Rows(0)("Attachment")
			Return totalattachments
		Catch Ex As Exception
			clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "NT_DocumentAttachment", "GetAttachmentCounts", Ex.Message)
		Finally
			If pds IsNot Nothing Then pds.Dispose()
			pds = Nothing
			lstrSql = Nothing
		End Try
	End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' GetAllRecordAttachment is used to get attachment details as a dataset
       '''  based on ReferenceId, a list of RecordTypes and the other optional filters.
       ''' </summary>
       ''' -----------------------------------------------------------------------------
       Public Function GetAllRecordAttachment(Optional ByVal miReferenceId As Integer = -1, Optional ByVal miRecordType As String = "-1", Optional ByVal miRecordSubType As String = "-1", Optional ByVal msFlowId As String = "", Optional ByVal piProposalId As Integer = 0, Optional ByVal piVersion As Integer = -1, Optional ByVal msIsFinal As String = "", Optional ByVal psSortOnColumn As String = "", Optional ByVal SortBy As SortOrd = SortOrd.ASCENDING, Optional ByVal piAttachedBy As Integer = 0, Optional ByVal piMessageId As Integer = 0) As DataSet
           ' Works like GetRecordAttachment, except that miRecordType is a comma-separated list
           ' matched with IN. Only the exact "-1" skips that filter; a blank string reaches
           ' ToIdList, throws, and the function returns Nothing after logging.
           Dim pds As DataSet
           Dim lstrSql As New StringBuilder
           Try
               lstrSql.Append(" Select ProposalId, AttachID, ReferenceId,FlowId,Attachment, AttachmentSize,Extension,AttachedOn,AttachedFileName,Remarks,VirtualPath,RecordType,RecordSubType,AttachOrder,AttachedBy, Version, Longitude, Latitude, IsFinal, AttachedByName ") _
               .Append(" From Record_Attachments Where 1 =1 ")
               If miReferenceId <> -1 Then
                   lstrSql.Append(" AND ReferenceId = ").Append(miReferenceId)
               End If
               If Trim(miRecordType) <> "-1" Then
                   lstrSql.Append(" AND RecordType IN ( ").Append(ToIdList(miRecordType)).Append(")")
               End If

               If Trim(miRecordSubType) <> "" AndAlso Trim(miRecordSubType) <> "-1" Then
                   lstrSql.Append(" AND RecordSubType IN (").Append(ToIdList(miRecordSubType)).Append(")")
               End If

               If Trim(msFlowId) <> "" Then
                   lstrSql.Append(" AND FlowId In (").Append(ToIdList(msFlowId)).Append(")")
               End If

               If piProposalId > 0 Then
                   lstrSql.Append(" AND ProposalId = ").Append(piProposalId)
               End If

               If piVersion > -1 Then
                   lstrSql.Append(" AND Version = ").Append(piVersion)
               End If

               If (Trim(msIsFinal) <> "") Then
                   lstrSql.Append(" AND IsFinal IN (").Append(ToIdList(msIsFinal)).Append(")")
               End If
               If piAttachedBy <> 0 Then
                   lstrSql.Append(" AND AttachedBy = ").Append(piAttachedBy)
               End If
               If piMessageId <> 0 Then
                   lstrSql.Append(" AND MessageId = ").Append(piMessageId)
               End If

               If (Len(Trim(psSortOnColumn)) = 0) Then
                   psSortOnColumn = " "
               End If
               If ((Len(Trim(psSortOnColumn))) > 0) Then
                   psSortOnColumn = ToSortColumns(psSortOnColumn)
                   ' This follows the same direction rule as GetRecordAttachment: SortBy is
                   ' appended after the last column unless that column already has a word after
                   ' it.
                   If Trim(psSortOnColumn.Substring(psSortOnColumn.LastIndexOf(","c) + 1)).Contains(" ") Then
                       lstrSql.Append(" order by " & psSortOnColumn)
                   ElseIf SortBy = SortOrd.ASCENDING Then
                       lstrSql.Append(" order by " & psSortOnColumn & " ASC ")
                   Else
                       lstrSql.Append(" order by  " & psSortOnColumn & " DESC ")
                   End If
               End If
               pds = GetData(lstrSql.ToString)
               Return pds
           Catch Ex As Exception
               clsFunctions.ErrorLog(Today, "RALNETEC.BPAMS", "Record_Attachments", "GetAllRecordAttachment", Ex.Message)
           Finally
               If pds IsNot Nothing Then pds.Dispose()
               pds = Nothing
               lstrSql = Nothing
           End Try
       End Function

#End Region

	''' <summary>
	''' For SortBy, ASCENDING appends ASC and any other value appends DESC after the last sort
	''' column.
	''' </summary>
	Public Enum SortOrd As Integer
		ASCENDING = 0
		DESCENDING = 1
	End Enum

End Class
