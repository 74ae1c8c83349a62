' Holds the program-wide error codes, agent class and type ids, a record-state enum and three
' helpers in one module, so any file of the project can use them without qualification.
' GetErrorMessage turns an error number into the text shown for it by matching the number against
' the error-code constants and a few bare numbers. BeginTransaction, CommitTransaction and
' RollBackTransaction pass straight through to RALNETEC.DataAccess.clsDataAccessFunctions. The
' module keeps no state of its own: every member is a constant, an enum or a function that reads
' nothing but its argument.
Option Strict On
Option Explicit On 

Imports RALNETEC.DataAccess

''' <summary>
''' Members of a Module are shared and visible without the module prefix throughout its namespace,
''' so ERROR_UNKNOWN or GetErrorMessage can be named bare anywhere in the project.
''' </summary>
Module ModVariables

#Region "Global Constants [ Error Codes ]"

    ''' <summary>
    ''' Codes 1 to 47 are the data-level errors. Every error value in this module is distinct, so
    ''' GetErrorMessage can match on value alone. A new code must take a number used neither by a
    ''' constant here nor by the bare numbers matched in GetErrorMessage.
    ''' </summary>
    Public Const ERROR_UNKNOWN As Integer = 1
    Public Const ERROR_NO_SUCH_LOCATION_EXIST As Integer = 2
    Public Const ERROR_NO_SUCH_ORGANISATION As Integer = 3
    Public Const ERROR_NO_SUCH_CONSTITUENCYTYPE As Integer = 4
    ''' <summary>
    ''' The two duplicate codes are separate so that the returned text says whether the name or the
    ''' shortname clashed.
    ''' </summary>
    Public Const ERROR_DUPLICATE_NAME As Integer = 5
    Public Const ERROR_DUPLICATE_SHORTNAME As Integer = 6
    Public Const ERROR_NO_SUCH_BUDGET As Integer = 7
    Public Const ERROR_NO_SUCH_CATEGORY_EXIST As Integer = 8
    Public Const ERROR_NO_SUCH_DEPARTMENT_EXIST As Integer = 9
    Public Const ERROR_NO_SUCH_DESIGNATION_EXIST As Integer = 10
    Public Const ERROR_NO_SUCH_PERSON_EXIST As Integer = 11
    Public Const ERROR_NO_SUCH_USER As Integer = 12
    Public Const ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT As Integer = 13
    Public Const ERROR_REFERENCE_WITH_EXISTING_PERSON As Integer = 14
    Public Const ERROR_NO_SUCH_PARENT_DEPARTMENT_EXIST As Integer = 15
    Public Const ERROR_WRONG_USERNAME As Integer = 16
    Public Const ERROR_WRONG_PASSWORD As Integer = 17
    Public Const ERROR_DUPLICATE_RELIGIONNAME As Integer = 18
    Public Const ERROR_NO_SUCH_ROLE As Integer = 19
    Public Const ERROR_NO_SUCH_OFFICE As Integer = 20
    Public Const ERROR_NO_SUCH_CLASS As Integer = 21
    Public Const ERROR_NO_SUCH_PAYCOMMISSION As Integer = 22

    ''' <summary>
    ''' Most codes from 23 on report a delete blocked by another record that still refers to the one
    ''' being removed. Codes 36 to 38 are lookups that found nothing instead.
    ''' </summary>
    Public Const ERROR_REFERENCE_WITH_DEPARTMENTEXAM As Integer = 23
    Public Const ERROR_REFERENCE_WITH_DESIGNATION As Integer = 24
    Public Const ERROR_REFERENCE_WITH_PARENTRECORD As Integer = 25
    Public Const ERROR_REFERENCE_WITH_DEPUTATION As Integer = 26
    Public Const ERROR_REFERENCE_WITH_PARENTCATEGORY As Integer = 27
    Public Const ERROR_REFERENCE_WITH_GIS As Integer = 28
    Public Const ERROR_REFERENCE_WITH_GPFSeries As Integer = 29
    Public Const ERROR_REFERENCE_WITH_HOLIDAY As Integer = 30
    Public Const ERROR_REFERENCE_WITH_PAYCOMMISSION As Integer = 31
    Public Const ERROR_REFERENCE_WITH_QUALIFICATION As Integer = 32
    Public Const ERROR_REFERENCE_WITH_RELIGION As Integer = 33
    Public Const ERROR_REFERENCE_WITH_SCALE As Integer = 34
    Public Const ERROR_REFERENCE_WITH_EXISTING_STREAM As Integer = 35
    Public Const ERROR_NO_SUCH_AUTHORITY_EXIST_FOR_VERIFICATION As Integer = 36
    Public Const ERROR_NO_SUCH_RECRUITMENTMEDIUM_PRESENT As Integer = 37
    Public Const ERROR_NO_SUCH_SCALE_PRESENT As Integer = 38
    Public Const ERROR_REFERENCE_WITH_ANNUALRETURNS As Integer = 39
    Public Const ERROR_REFERENCE_WITH_VERIFICATION_DETAILS As Integer = 40
    Public Const ERROR_REFERENCE_WITH_EXAMDETAILS As Integer = 41

    Public Const ERROR_REFERENCE_WITH_SERVICEDETAILS As Integer = 42
    Public Const ERROR_REFERENCE_WITH_PAYSCALEDETAILS As Integer = 43
    Public Const ERROR_REFERENCE_WITH_FAMILYDETAILS As Integer = 44
    Public Const ERROR_REFERENCE_WITH_LOCATIONINCHARGE As Integer = 45
    Public Const ERROR_NO_SUCH_RELIGION_EXIST As Integer = 46
    Public Const ERROR_DUPLICATE_POST As Integer = 47

    '************  Error in general App Level Constants ***************
    Public Const COULD_NOT_ADD_APPLICATION As Integer = 6001
    ''' <summary>
    ''' The 6000 range holds application-level errors. The numbers 6029 to 6034, 6087 and 6088 are
    ''' matched in GetErrorMessage only as bare literals, so any new constant here must avoid them
    ''' as well.
    ''' </summary>
    Public Const KEYWORD_CAN_NOT_BE_BLANK As Integer = 6002
    Public Const KEYWORD_ALREADY_EXISTS As Integer = 6003
    Public Const COULD_NOT_REMOVE_KEYWORD As Integer = 6004
    Public Const COULD_NOT_ADD_MSG_TARGET As Integer = 6005
    Public Const COULD_NOT_ADD_PRODUCT As Integer = 6006
    Public Const COULD_NOT_ADD_SERVICE As Integer = 6007
    Public Const COULD_NOT_SORT_MSGS As Integer = 6008
    Public Const COULD_NOT_RETRIEVE_TARGET_AGENT_INFO As Integer = 6009
    Public Const COULD_NOT_RETRIEVE_MSG_INFO As Integer = 6010
    Public Const COULD_NOT_RETRIEVE_RELOBJ_INFO As Integer = 6011
    Public Const COULD_NOT_SPECIFY_MSG_OWNER As Integer = 6012
    Public Const COULD_NOT_SPECIFY_MSG_THRD_ORIGINATOR As Integer = 6013
    Public Const COULD_NOT_SET_INBOX_STATE As Integer = 6014

    ''' <summary>
    ''' The numbering jumps from 6014 to 6129 and skips 6131. The gaps carry no meaning in this
    ''' code; only distinctness matters to GetErrorMessage.
    ''' </summary>
    Public Const COULD_NOT_ADD_ATTACHMENT As Integer = 6129
    Public Const ATTACHMENT_ALREADY_EXISTS As Integer = 6130

    Public Const COULD_NOT_REMOVE_APPLICATION As Integer = 6132
    Public Const COULD_NOT_REMOVE_PRODUCT As Integer = 6133
    Public Const COULD_NOT_REMOVE_SERVICE As Integer = 6134

    Public Const EXTERNAL_TARGET_ALREADY_EXISTS As Integer = 6187
    Public Const DUPLICATE_TARGET_ADDED As Integer = 6188

    '*********** Error in Atribute Level Constants
    Public Const FACT_DATA_REQUIRED As Integer = 6144
    ''' <summary>
    ''' The attribute codes 6144 to 6151 lie numerically between 6134 and 6187 although they are
    ''' declared last. All eight have a Case in GetErrorMessage, where declaration order plays no
    ''' part.
    ''' </summary>
    Public Const FACT_ALREADY_EXISTS As Integer = 6145
    Public Const FACT_DATA_REQURIED_TO_REMOVE As Integer = 6146
    Public Const COULD_NOT_ADD_OBSERVED_BY As Integer = 6147
    Public Const COULD_NOT_REMOVE_OBSERVED_BY As Integer = 6148
    Public Const SYMPTOM_DATA_REQURIED As Integer = 6149
    Public Const SYMPTOM_ALREADY_EXISTS As Integer = 6150
    Public Const SYMPTOM_DATA_REQUIRED_TO_REMOVE As Integer = 6151

#End Region

    '************** Agent Class and SubClass Ids ****************
    Public Const CnstClsIdOrganisation As Integer = 4
    ''' <summary>
    ''' Ids repeat across groups: 5 is CnstClsIDPerson, CnstSubClassIDAdvocate and
    ''' CnstSubTypeIDMsgBug alike. A bare number therefore means something only together with the
    ''' kind of id it was stored as.
    ''' </summary>
    Public Const CnstClsIdVidya As Integer = 6
    '*********//// Msg Agent Class and SubClass Ids
    Public Const CnstSubClassIDMsg As Long = 1
    Public Const CnstTypeIDMsgBug As Long = 7
    Public Const CnstSubTypeIDMsgBug As Long = 5
    Public Const CnstClsIDPerson As Integer = 5
    Public Const CnstSubClsIdExpert As Long = 2
    Public Const CnstSubClsIdConsumer As Long = 3
    Public Const CnstSubClassIDAdvocate As Long = 5
    Public Const CnstSubClassIDContractor As Long = 4

    Public Const CnstClsIdApplication As Integer = 3


    ''' <summary>
    ''' CnstClsIdProduct, CnstClsIdServices and CnstClsIdApplication take 1, 2 and 3.
    ''' CnstSubClassIDMsg, CnstSubClsIDThread and CnstSubClsIdProject take the same numbers, so a
    ''' class id and a subclass id cannot share one field without losing which is which.
    ''' </summary>
    Public Const CnstClsIdProduct As Integer = 1
    Public Const CnstSubClsIDThread As Integer = 2
    Public Const CnstSubClsIdProject As Integer = 3

    Public Const CnstClsIdServices As Integer = 2

    '************* Msg type ids  and SubType ids ***************
    Public Const CnstTypeIdAppointmentMesg As Integer = 16
    ''' <summary>
    ''' The message type ids 9, 10 and 16 form their own series, apart from CnstTypeIDMsgBug (7)
    ''' declared above.
    ''' </summary>
    Public Const CnstTypeIdMinuteMesg As Integer = 9
    Public Const CnstTypeIdFeatureReqMesg As Integer = 10

    '*********************** Global Enums

    Public Enum DataStatus
        ''' <summary>
        ''' These values 0 to 3 differ from clsFormTemplate.DataStatus, which starts at NewEntry = 1
        ''' and has Edited = 3. Converting one enum to the other by number maps EDITED (2) to
        ''' LoadedFormDatabase and REMOVED (3) to Edited. Inside clsFormTemplate the nested enum
        ''' hides this one.
        ''' </summary>
        Normal = 0
        NEWENTRY = 1
        EDITED = 2
        REMOVED = 3
    End Enum

    ''' <summary>
    ''' Looks the number up with one Select Case and returns a fixed English text. The Integer
    ''' constants widen to Long for the comparison. Example: 17 returns "Invalid Password", 6151
    ''' returns the symptom-removal text, and 48 or 0 fall to Case Else and return "UnKnown Error",
    ''' the same text as code 1.
    ''' </summary>
    Public Function GetErrorMessage(ByVal ErrNo As Long) As String
        Try
            ' Select Case tests the cases in order and stops at the first match. Since no two
            ' cases share a value, reordering them does not change any result.
            Select Case ErrNo
                Case ERROR_UNKNOWN
                    GetErrorMessage = "UnKnown Error"
                Case ERROR_NO_SUCH_LOCATION_EXIST
                    GetErrorMessage = "No Such Location exist"
                Case ERROR_NO_SUCH_ORGANISATION
                    GetErrorMessage = "No Such Organisation Present"
                Case ERROR_NO_SUCH_CONSTITUENCYTYPE
                    GetErrorMessage = "No such Constituency type present"
                Case ERROR_DUPLICATE_NAME
                    GetErrorMessage = "Name already exist"
                Case ERROR_DUPLICATE_SHORTNAME
                    GetErrorMessage = "Shortname already exist"
                Case ERROR_NO_SUCH_BUDGET
                    GetErrorMessage = "No such budget type present"
                Case ERROR_NO_SUCH_CATEGORY_EXIST
                    GetErrorMessage = "No such category exist"
                Case ERROR_NO_SUCH_DEPARTMENT_EXIST
                    GetErrorMessage = "No such department exist"
                Case ERROR_NO_SUCH_DESIGNATION_EXIST
                    GetErrorMessage = "No such designation exist"
                Case ERROR_NO_SUCH_PERSON_EXIST
                    GetErrorMessage = "No such person exist"
                Case ERROR_NO_SUCH_USER
                    GetErrorMessage = "No such user exist"
                Case ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT
                    GetErrorMessage = "Reference with department"
                Case ERROR_REFERENCE_WITH_EXISTING_PERSON
                    GetErrorMessage = "Reference with Person"
                Case ERROR_NO_SUCH_PARENT_DEPARTMENT_EXIST
                    GetErrorMessage = "No Such Parent Department"
                Case ERROR_WRONG_USERNAME
                    GetErrorMessage = "Invalid user"
                Case ERROR_WRONG_PASSWORD
                    GetErrorMessage = "Invalid Password"
                Case ERROR_DUPLICATE_RELIGIONNAME
                    GetErrorMessage = "Duplicate Religion Name"
                Case ERROR_NO_SUCH_ROLE
                    GetErrorMessage = "No such Role Present"
                Case ERROR_NO_SUCH_OFFICE
                    GetErrorMessage = "No such Office Present"
                Case ERROR_NO_SUCH_CLASS
                    GetErrorMessage = "No such Class Present"

                Case ERROR_NO_SUCH_PAYCOMMISSION
                    GetErrorMessage = "No such Pay Commission Present"

                ' The "Cannot delete" texts name the kind of record whose reference blocked the
                ' delete, so each code here must keep its own wording.
                Case ERROR_REFERENCE_WITH_DEPARTMENTEXAM
                    GetErrorMessage = "Cannot delete desiganation as there is a Reference with the DepartmentExam"
                Case ERROR_REFERENCE_WITH_DESIGNATION
                    GetErrorMessage = "Cannot delete desiganation as there is aReference with the existing designation"
                Case ERROR_REFERENCE_WITH_PARENTRECORD
                    GetErrorMessage = "Cannot delete department as there is a reference with parent department"
                Case ERROR_REFERENCE_WITH_DEPUTATION
                    GetErrorMessage = "Cannot delete department as there is a reference with deputation"
                Case ERROR_REFERENCE_WITH_PARENTCATEGORY
                    GetErrorMessage = "Cannot delete category as there is a reference with parent category"
                Case ERROR_REFERENCE_WITH_GIS
                    GetErrorMessage = "Cannot delete record as there is a reference with GIS"
                Case ERROR_REFERENCE_WITH_GPFSeries
                    GetErrorMessage = "Cannot delete record as there is a reference with GPFSeries"
                Case ERROR_REFERENCE_WITH_HOLIDAY
                    GetErrorMessage = "Cannot delete record as there is a reference with Holiday"
                Case ERROR_REFERENCE_WITH_PAYCOMMISSION
                    GetErrorMessage = "Cannot delete record as there is a reference with PayCommission"
                Case ERROR_REFERENCE_WITH_QUALIFICATION
                    GetErrorMessage = "Cannot delete record as there is a reference with Qualification"
                Case ERROR_REFERENCE_WITH_RELIGION
                    GetErrorMessage = "Cannot delete record as there is a reference with Religion"
                Case ERROR_REFERENCE_WITH_SCALE
                    GetErrorMessage = "Cannot delete record as there is a reference with Scale"
                Case ERROR_REFERENCE_WITH_EXISTING_STREAM
                    GetErrorMessage = "Cannot delete record as there is a reference with Stream"
                Case ERROR_NO_SUCH_AUTHORITY_EXIST_FOR_VERIFICATION
                    GetErrorMessage = "No such authority exist for verification"
                Case ERROR_NO_SUCH_RECRUITMENTMEDIUM_PRESENT
                    GetErrorMessage = "No such Recruitment Medium Present"
                Case ERROR_NO_SUCH_SCALE_PRESENT
                    GetErrorMessage = "No such Scale Present"
                Case ERROR_REFERENCE_WITH_ANNUALRETURNS
                    GetErrorMessage = "Cannot delete record as there is a reference with AnnualReturns"

                Case COULD_NOT_ADD_APPLICATION
                    GetErrorMessage = "Cannot add Application. Invalid Applilcation Data."
                Case KEYWORD_CAN_NOT_BE_BLANK
                    ' Several texts end with vbTab, so a caller that compares or concatenates them
                    ' sees a trailing tab character that the other texts lack.
                    GetErrorMessage = "KeyWord cannot be left blank" & vbTab
                Case KEYWORD_ALREADY_EXISTS
                    GetErrorMessage = "KeyWord already exists"
                Case COULD_NOT_REMOVE_KEYWORD
                    GetErrorMessage = "Cannot remove KeyWord"
                Case COULD_NOT_ADD_MSG_TARGET
                    GetErrorMessage = "Cannot add Message Target. Invalid Data." & vbTab
                Case COULD_NOT_ADD_PRODUCT
                    GetErrorMessage = "Cannot add Product. Invalid Product Data."
                Case COULD_NOT_ADD_SERVICE
                    GetErrorMessage = "Cannot add Service. Invalid Service Data."
                Case COULD_NOT_SORT_MSGS
                    GetErrorMessage = "Cannot Sort Messages. Invalid Data."
                Case COULD_NOT_RETRIEVE_TARGET_AGENT_INFO
                    GetErrorMessage = "Cannot retrieve Target Agent Information" & vbTab
                Case COULD_NOT_RETRIEVE_MSG_INFO
                    GetErrorMessage = "Cannot retrieve Message Information. ID is required." & vbTab
                Case COULD_NOT_RETRIEVE_RELOBJ_INFO
                    GetErrorMessage = "Cannot retrieve Related Objects Information." & vbTab
                Case COULD_NOT_SPECIFY_MSG_OWNER
                    GetErrorMessage = "Cannot specify Message Owener. Invalid Agent Data" & vbTab
                Case COULD_NOT_SPECIFY_MSG_THRD_ORIGINATOR
                    GetErrorMessage = "Cannot specify Message Thread Originator. Invalid Data."
                Case COULD_NOT_SET_INBOX_STATE
                    GetErrorMessage = "Cannot set Inbox State."
                ' 6029 to 6034 and 6087 to 6088 have no named constant. A caller must raise
                ' exactly these numbers to get these texts.
                Case 6029
                    GetErrorMessage = "Message Type is Required to Create a Message of Specific Type" & vbTab
                Case 6030
                    GetErrorMessage = "Cannot Create Products Object. Invalid Data." & vbTab
                Case 6031
                    GetErrorMessage = "Cannot Create Project. Project Name is required." & vbTab
                Case 6032
                    GetErrorMessage = "Cannot Create Project." & vbTab
                Case 6033
                    GetErrorMessage = "Cannot Create Services Object. Invalid Data." & vbTab
                Case 6034
                    GetErrorMessage = "Task ID is required to search a task." & vbTab
                Case 6087
                    GetErrorMessage = "Could not Delete Output Link." & vbTab
                Case 6088
                    GetErrorMessage = "Could not Update Output Link." & vbTab
                ' These cases match through the FACT and SYMPTOM constants, so changing a
                ' constant's value moves its text with it.
                Case FACT_DATA_REQUIRED
                    GetErrorMessage = "Please pass the Fact Data to add." & vbTab
                Case FACT_ALREADY_EXISTS
                    GetErrorMessage = "Please note that this fact already exists." & vbTab
                Case FACT_DATA_REQURIED_TO_REMOVE
                    GetErrorMessage = "Please specify the Fact Data to remove." & vbTab
                Case COULD_NOT_ADD_OBSERVED_BY
                    GetErrorMessage = "Could not add ObservedBy. Invalid Data." & vbTab
                Case COULD_NOT_REMOVE_OBSERVED_BY
                    GetErrorMessage = "Could not remove ObservedBy. Invalid Data." & vbTab
                Case SYMPTOM_DATA_REQURIED
                    GetErrorMessage = "Please pass the Symptom Data to add." & vbTab
                Case SYMPTOM_ALREADY_EXISTS
                    GetErrorMessage = "Please note that this Symptom already exists." & vbTab
                Case SYMPTOM_DATA_REQUIRED_TO_REMOVE
                    GetErrorMessage = "Please specify the symptom data to remove." & vbTab
                ' Reached by every number not listed above. That includes declared codes 40 to 47,
                ' 6129, 6130, 6132 to 6134, 6187 and 6188, so a caller cannot tell any of them
                ' from an unknown number by the text alone.
                Case Else
                    GetErrorMessage = "UnKnown Error"
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever clsDataAccessFunctions.BeginTrans reports. This Boolean is the type that
    ''' CommitTransaction and RollBackTransaction take as pbIsBegin.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        BeginTransaction = clsDataAccessFunctions.BeginTrans
    End Function

    ''' <summary>
    ''' pbIsBegin is passed on ByRef, so any change clsDataAccessFunctions.CommitTrans makes to it
    ''' reaches the caller's own variable.
    ''' </summary>
    Public Function CommitTransaction(ByRef pbIsBegin As Boolean) As Object
        clsDataAccessFunctions.CommitTrans(pbIsBegin)
    End Function

    ''' <summary>
    ''' Same ByRef pass-through as CommitTransaction, here to clsDataAccessFunctions.RollBackTrans.
    ''' </summary>
    Public Function RollBackTransaction(ByRef pbIsBegin As Boolean) As Object
        clsDataAccessFunctions.RollBackTrans(pbIsBegin)
    End Function


End Module
