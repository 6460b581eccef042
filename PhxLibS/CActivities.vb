' Records and reads activity log entries in the database, both for remote callers and for
' in-process code. HandleCall receives a decoded request and reads its arguments from Params by
' position, starting at index 2. It calls the matching method and packs the result into a
' CPhxParam: a new id, a recordset, several recordsets or a time string. The insert, update and
' load methods build stored procedure commands and run them through the DatabaseProxy of the
' agency held in mclsAgency, so that field must be set before any of them runs. The enums supply
' the numeric codes written into activity rows, and their alias names share the same values.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

''' <summary>
''' Implements IPhxHandler so a dispatcher can route requests through HandleCall; an instance keeps
''' its agency between calls.
''' </summary>
Public Class CActivities
	Implements IPhxHandler

	Private Const OBJTYPE As Integer = 19000
	''' <summary>
	''' Prefix of the wrapped messages thrown by HandleCall, GetCommunicationHistory,
	''' InsertActivity, UpdateActivity, Load, LoadAll, Save and GetServerTime; the policy, claim and
	''' eDoc inserts throw fixed messages instead.
	''' </summary>
	Private Const CLASS_NAME As String = "CCActivities"

	''' <summary>
	''' Created in both constructors; Save and GetServerTime pass their failure text to its LogError
	''' and throw whatever string that call returns.
	''' </summary>
	Private mclsLog As MelviVan.CLog

    ''' <summary>
    ''' Supplies DatabaseProxy for every database call. Each HandleCall replaces it, so later direct
    ''' calls on the same instance use the agency of the most recent request.
    ''' </summary>
    Private mclsAgency As CAgency = Nothing
	Private moLockObject As New Object

#Region "Enum Definitions"

	''' <summary>
	''' MethodType codes a request carries; HandleCall dispatches on these seven values and reports
	''' any other code as not implemented.
	''' </summary>
	Public Enum enumMethodType
		efunc_Load = 1
		efunc_Save = 2
		efunc_InsertActivity = 3
		efunc_InsertPolicyActivity = 4
		efunc_GetServerTime = 5
		efunc_LoadAll = 6
		efunc_GetCommunicationHistory = 7
	End Enum

	Public Enum enumActivityTypes
		eActivityCreate
		eActivityAddNew
		eActivityUpdate
		eActivityDelete
		eActivityAddNewField
		eActivityUpdateField
		eActivityDeleteField
		eActivityOpen
		eActivityView
		eActivityPrint
		eActivityExport
		eActivityCopyToContact
		eActivityViewAddressOnMapquest
		eActivityConvertToClient
		eActivitySearch
		eActivityPost
		eActivityIssueCheck
		eActivityReceivePayment
		eActivityReconcile
		eActivityDistribute
		eActivityMerge
		eActivityImport
		eActivityAcquire
		eActvitiyManual
		eActivityAutomated
		eActivityDownload
		eActivityUpload
		eActivityProcessVendorNotesPayable
		eReminder
		Store
		atProducerAssignment
		' Names the policy engine and handlers use
		atImport = eActivityImport
		atContractImported = eActivityImport
	End Enum

	Public Enum enumActivityStatus
		eActivityStatusStarted
		eActivityStatusSuccess
		eActivityStatusFail
		eActivityStatusWarning
		' Names the policy engine and handlers use
		asInProgress = eActivityStatusStarted
		asSucceeded = eActivityStatusSuccess
		acASCompleted = eActivityStatusSuccess
		eComplete = eActivityStatusSuccess
		Ready = eActivityStatusSuccess
		asFailed = eActivityStatusFail
		acASError = eActivityStatusFail
		Failed = eActivityStatusFail
	End Enum

	Public Enum enumModuleTypes
		eModuleTypeDownloadCommunication = 1
		eModuleTypeBackupDatabase
		eModuleTypeSoftwareUpdates
		eModuleTypeTFileWorkdayEnd
		eModuleTypeTFileWorkdayStart
		eModuleTypeAccountingVendorNotesPayable
		eModuleTypeTransferManager
		eModuleTypeReports
		eModuleTypeValidationLicence
		eModuleTypeAL3Import
		eModuleTypeAL3Export
		eClientNotes
		LetterEditor
		' Names the policy engine and handlers use
		mtPolicy = eModuleTypeAL3Import
		mtPolicyImportWB = eModuleTypeAL3Import
	End Enum

	Public Enum enumApplicationTypes
		eApplicationPartnerXE = 1
		eApplicationPartnerAdmin
		eApplicationPartnerProfile
		eApplicationPartnerXForm
		eApplicationPartnerLetterEditor
		eApplicationPartnerServer
		atIndividual
		' Names the policy engine and handlers use
		appPhx = eApplicationPartnerServer
		BatchApplication = eApplicationPartnerServer
		ecstrNotesApp = eApplicationPartnerXE
		atPhxWorkstation = eApplicationPartnerXE
	End Enum

#End Region

#Region "Handle Call"
    ''' <summary>
    ''' Stores the agency, reads typed arguments from clsCommandInfo.Params by position, calls one
    ''' method and returns its result wrapped in a new CPhxParam. Argument positions start at 2 in
    ''' every branch and must match the order in which the caller serialized them.
    ''' </summary>
    Public Function HandleCall(ByVal bytPhxReq As Byte(), ByVal clsCommandInfo As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
        Dim objPhxParam As New CPhxParam
        ' This must happen before the Select, because every branch except GetServerTime reaches
        ' mclsAgency.DatabaseProxy.
        mclsAgency = clsAgency
        Dim iModuleTypeId As enumModuleTypes
        Dim iParentActivityId As Integer, dtStartTime As Date
        Dim dtEndTime As Date
        Dim iActivityId As Integer
        Dim iUserId As Integer
        Dim eActivityType As enumActivityTypes
        Dim eActivityStatus As enumActivityStatus
        Dim sDescription As String
        Dim eModuleTypeId As enumModuleTypes
        Dim eApplicationTypeId As enumApplicationTypes
        Dim iObjectId As Integer
        Dim eObjectType As enumObjectTypes
        Dim iSaveErrorsOnly As Integer
        Dim rsActivities As Recordset
        Dim rsResults As Recordset
        Dim sStartDate As String
        Dim sEndDate As String
        Dim iModuleId As Integer
        Dim iApplicationId As Integer
        Dim sCurrDate As String
        Dim rsAllActivities As Recordset
        Dim iMatchStatus As Integer
        Dim iPremiumChangeAmount As Integer
        Dim ePolActStatusId As enumPolicyActivityType
        Dim strPolicyNumber As String, strPolicyStatus As String
        Dim strTransaction As String, strInsuredName As String
        Dim strCompanyNAICID As String, iPolicyTrackingId As Integer, dtTransactionEffectiveDate As Date
        Dim ewarnings As String
        Dim dtStartDate As Date, dtEndDate As Date, iCompanyId As Integer
        Dim eEntityId As Integer, iNumberOfMonths As Integer
        Dim pCLogs As Collection

        Try
            With clsCommandInfo
                ' MethodType alone selects the branch; ObjType is read only to build the error
                ' message in Case Else.
                Select Case .MethodType

                    ' Params 2 to 12 map one to one onto InsertActivity's arguments. Under Option
                    ' Strict Off the Integer values are converted to the enum types implicitly, so
                    ' any number passes through unchanged, even one with no named member.
                    Case enumMethodType.efunc_InsertActivity
                        iParentActivityId = CType(.Params(2).DeSerializeParamData(), Integer)
                        eActivityType = CType(.Params(3).DeSerializeParamData(), Integer)
                        dtStartTime = CType(.Params(4).DeSerializeParamData(), Date)
                        dtEndTime = CType(.Params(5).DeSerializeParamData(), Date)
                        iUserId = CType(.Params(6).DeSerializeParamData(), Integer)
                        eActivityStatus = CType(.Params(7).DeSerializeParamData(), Integer)
                        sDescription = CType(.Params(8).DeSerializeParamData(), String)
                        eModuleTypeId = CType(.Params(9).DeSerializeParamData(), Integer)
                        eApplicationTypeId = CType(.Params(10).DeSerializeParamData(), Integer)
                        iObjectId = CType(.Params(11).DeSerializeParamData(), Integer)
                        eObjectType = CType(.Params(12).DeSerializeParamData(), Integer)

                        ' moduleName keeps its default, so @ModuleName is sent as an empty string.
                        iActivityId = InsertActivity(iParentActivityId, eActivityType, dtStartTime, dtEndTime, iUserId, eActivityStatus,
                                                     sDescription, eModuleTypeId, eApplicationTypeId, iObjectId, eObjectType)

                        objPhxParam.SerializeIntegerParam(iActivityId)

                    ' Params 2 to 14 feed InsertPolicyActivity out of its parameter order, so each
                    ' value is placed by position in the call below. Param 7 becomes the effective
                    ' date argument. The NAIC id arrives as a string and is converted to Integer
                    ' at the call, and the Integer premium change widens to Decimal.
                    Case enumMethodType.efunc_InsertPolicyActivity
                        iParentActivityId = CType(.Params(2).DeSerializeParamData(), Integer)                     'ActivityID
                        strPolicyStatus = CType(.Params(3).DeSerializeParamData(), String)                   'PolicyStatus 
                        strPolicyNumber = CType(.Params(4).DeSerializeParamData(), String)                   'PolicyNumber 
                        iMatchStatus = CType(.Params(5).DeSerializeParamData(), Integer)                    'MatchStatus
                        strInsuredName = CType(.Params(6).DeSerializeParamData(), String)                     'InsuredName 
                        dtStartTime = CType(.Params(7).DeSerializeParamData(), Date)
                        strTransaction = CType(.Params(8).DeSerializeParamData(), String)
                        dtTransactionEffectiveDate = CType(.Params(9).DeSerializeParamData(), Date)
                        strCompanyNAICID = CType(.Params(10).DeSerializeParamData(), String)
                        iPolicyTrackingId = CType(.Params(11).DeSerializeParamData(), Integer)
                        iPremiumChangeAmount = CType(.Params(12).DeSerializeParamData(), Integer)
                        ewarnings = CType(.Params(13).DeSerializeParamData(), String)
                        ePolActStatusId = CType(.Params(14).DeSerializeParamData(), Integer)

                        ' The final 0 is the company group profile id, which InsertPolicyActivity
                        ' sends as NULL. File name, message and transaction numbers, expiration
                        ' date, contract number and sub code keep their defaults. A NAIC id string
                        ' that isn't numeric fails conversion here and surfaces through the Catch
                        ' below.
                        iActivityId = InsertPolicyActivity(iParentActivityId, strPolicyStatus, strPolicyNumber, strTransaction, strInsuredName, dtStartTime, iMatchStatus, dtTransactionEffectiveDate, strCompanyNAICID, iPolicyTrackingId, iPremiumChangeAmount, ewarnings, ePolActStatusId, 0)

                        objPhxParam.SerializeIntegerParam(iActivityId)

                    Case enumMethodType.efunc_Load

                        ' Dates arrive as strings and are parsed with CDate, so the text must be
                        ' readable in the server's current culture; text CDate can't parse raises
                        ' an exception that the Catch rewraps.
                        sStartDate = CType(.Params(2).DeSerializeParamData(), String)
                        sEndDate = CType(.Params(3).DeSerializeParamData(), String)
                        iUserId = CType(.Params(4).DeSerializeParamData(), Integer)
                        iApplicationId = CType(.Params(5).DeSerializeParamData(), Integer)
                        iModuleTypeId = CType(.Params(6).DeSerializeParamData(), Integer)
                        iParentActivityId = CType(.Params(7).DeSerializeParamData(), Integer)

                        rsResults = Load(iParentActivityId, iModuleTypeId, iUserId, CDate(sStartDate), CDate(sEndDate))

                        objPhxParam.SerializeRecordsetParam(rsResults)

                    ' Param 2 is a flag where 1 limits inserting to failed rows. Param 3 is the
                    ' activity recordset, which comes back from Save with its ActivityID column
                    ' filled in.
                    Case enumMethodType.efunc_Save

                        iSaveErrorsOnly = CType(.Params(2).DeSerializeParamData(), Integer)
                        ' The deserialized object is cast to an ADODB Recordset, so a payload of
                        ' any other type fails at this line.
                        rsActivities = CType(.Params(3).DeSerializeParamData(), Recordset)

                        rsResults = Save(iSaveErrorsOnly, rsActivities)

                        objPhxParam.SerializeRecordsetParam(rsResults)

                    ' Takes no arguments; the reply is the server's local clock rendered as text.
                    Case enumMethodType.efunc_GetServerTime

                        sCurrDate = GetServerTime()

                        objPhxParam.SerializeStringParam(sCurrDate)

                    ' Same argument layout as efunc_Load, but the values are converted with CStr
                    ' and CInt instead of CType.
                    Case enumMethodType.efunc_LoadAll
                        sStartDate = CStr(.Params(2).DeSerializeParamData())
                        sEndDate = CStr(.Params(3).DeSerializeParamData())
                        iUserId = CInt(.Params(4).DeSerializeParamData())
                        iApplicationId = CInt(.Params(5).DeSerializeParamData())
                        iModuleId = CInt(.Params(6).DeSerializeParamData())
                        iParentActivityId = CInt(.Params(7).DeSerializeParamData())

                        rsAllActivities = LoadAll(iParentActivityId, iModuleId, iUserId, CDate(sStartDate), CDate(sEndDate))

                        objPhxParam.SerializeRecordsetParam(rsAllActivities)

                    ' Param 3 is read as a month count and passed as GetCommunicationHistory's
                    ' second argument, which that method sends to every procedure as @iModuleID.
                    ' The eight recordsets come back in one keyed Collection serialized as a
                    ' single reply.
                    Case enumMethodType.efunc_GetCommunicationHistory
                        eEntityId = CType(.Params(2).DeSerializeParamData(), Integer)
                        iNumberOfMonths = CType(.Params(3).DeSerializeParamData(), Integer)
                        dtStartDate = CType(.Params(4).DeSerializeParamData(), Date)
                        dtEndDate = CType(.Params(5).DeSerializeParamData(), Date)
                        iCompanyId = CType(.Params(6).DeSerializeParamData(), Integer)
                        pCLogs = GetCommunicationHistory(eEntityId, iNumberOfMonths, dtStartDate, dtEndDate, iCompanyId)

                        objPhxParam.SerializeMultipleRecordsetParam(pCLogs)

                    ' Unknown codes produce a combined reference of ObjType times 1000 plus
                    ' MethodType; for example, ObjType 19 with MethodType 8 reads 19008.
                    Case Else
                        Throw New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
                End Select
            End With

            ' Return captures this reference before the Finally block clears the variable, so the
            ' caller still receives the filled object.
            Return objPhxParam

        Catch exc As Exception
            ' Every failure is rethrown with the class name prefixed and only the message kept,
            ' with no inner exception. Most methods below already fold the full detail into their
            ' message. InsertPolicyActivity's detail sits only in its inner exception, so just its
            ' generic message survives here.
            Throw New Exception(CLASS_NAME & ": " & exc.Message)
        Finally
            objPhxParam = Nothing
        End Try
    End Function
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Runs eight stored procedures with the same five inputs and collects their recordsets in one
    ''' Collection, keyed by section name in counter order 0 to 7. If any procedure fails, the whole
    ''' call aborts, so callers get all eight sections or an exception. iCompanyId is 0 when
    ''' omitted.
    ''' </summary>
    Public Function GetCommunicationHistory(ByVal iEntityId As Integer, ByVal iModuleId As Integer, ByVal dtStartDate As Date, ByVal dtEndDate As Date, Optional ByVal iCompanyId As Integer = 0) As Collection
        Dim oResults As New Collection
        Dim cmEmployeeNames As Command
        Dim iCounter As Integer
        Dim rsPlaceHolder As Recordset

        Try
            iCounter = 0
            ' The counter picks both the procedure name and the Collection key, so the two Select
            ' blocks must stay in step; for example, counter 2 runs sCMH_GetCompanies and stores
            ' its result under Companies.
            Do While iCounter <= 7
                ' A fresh Command on each pass keeps parameters from piling up; reusing one would
                ' append a second set of five with the same names.
                cmEmployeeNames = New Command
                rsPlaceHolder = New Recordset

                With cmEmployeeNames
                    .CommandType = CommandTypeEnum.adCmdStoredProc
                    Select Case iCounter
                        Case 0
                            .CommandText = "sCMH_GetSession"
                        Case 1
                            .CommandText = "sCMH_GetExceptionList"
                        Case 2
                            .CommandText = "sCMH_GetCompanies"
                        Case 3
                            .CommandText = "sCMH_GetPolicyFileList"
                        Case 4
                            .CommandText = "sCMH_GetCommissionList"
                        Case 5
                            .CommandText = "sCMH_GetCompanyMessages"
                        Case 6
                            .CommandText = "sCMH_GetDPAList"
                        Case 7
                            .CommandText = "sCMH_GetClaimFileList"
                    End Select
                    ' All eight procedures receive the same parameters with the same types. ADO
                    ' binds stored procedure parameters by position unless NamedParameters is set,
                    ' which this code never does, so each procedure must accept these five in this
                    ' order.
                    .Parameters.Append(.CreateParameter("@EntityId", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iEntityId))
                    .Parameters.Append(.CreateParameter("@dtStartDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtStartDate))
                    .Parameters.Append(.CreateParameter("@dtEndDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtEndDate))
                    .Parameters.Append(.CreateParameter("@iModuleID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iModuleId))
                    .Parameters.Append(.CreateParameter("@iCompanyID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iCompanyId))

                End With
                ' Collection.Add raises an error on a duplicate key; that can't happen here,
                ' because each counter value maps to its own key.
                rsPlaceHolder = mclsAgency.DatabaseProxy.OpenADOCommand(cmEmployeeNames, False)
                Select Case iCounter
                    Case 0
                        oResults.Add(rsPlaceHolder, "Sessions")
                    Case 1
                        oResults.Add(rsPlaceHolder, "ExceptionList")
                    Case 2
                        oResults.Add(rsPlaceHolder, "Companies")
                    Case 3
                        oResults.Add(rsPlaceHolder, "PolicyFileList")
                    Case 4
                        oResults.Add(rsPlaceHolder, "CommissionList")
                    Case 5
                        oResults.Add(rsPlaceHolder, "CompanyMessages")
                    Case 6
                        oResults.Add(rsPlaceHolder, "DPAList")
                    Case 7
                        oResults.Add(rsPlaceHolder, "ClaimFileList")
                    Case 8
                        oResults.Add(rsPlaceHolder, "ClaimExceptionList")
                End Select

                ' Clearing these locals only drops the references; the recordset already added
                ' stays in the Collection.
                cmEmployeeNames = Nothing
                rsPlaceHolder = Nothing
                iCounter = iCounter + 1
            Loop
            Return oResults

        Catch exc As Exception
            Throw New Exception(CLASS_NAME & ".GetCommunicationHistory: Error Getting the Communication History " &
                                      "Recordsets:" & vbNewLine & exc.ToString)

        Finally
            ' This runs after Return has captured the Collection, so clearing the local does not
            ' empty the result.
            oResults = Nothing
        End Try
    End Function

	''' <summary>Marks an Activity in Carrier Central Database</summary>
	''' Returns the ActivityId that was Inserted
    Public Function InsertActivity(ByVal iParentActivityId As Integer, ByVal eActivityType As enumActivityTypes, ByVal dtStartTime As Date,
                                   ByVal dtEndTime As Date, ByVal iUserId As Integer, ByVal eResultType As enumActivityStatus, ByVal sDescription As String, ByVal eModuleId As enumModuleTypes, ByVal eApplicationId As enumApplicationTypes, ByVal iObjectId As Integer, ByVal eObjectType As enumObjectTypes, Optional moduleName As String = "") As Integer
		' Builds an sLOG_NewActivity call with eleven typed inputs plus @ModuleName and runs it
		' through the agency's DatabaseProxy. It returns the procedure's integer return status as
		' the new activity id. HandleCall and Save both reach it, Save once for each row it keeps.
		Dim cmdProc As New SqlClient.SqlCommand

		Try
			With cmdProc
				.CommandType = CommandType.StoredProcedure
				.CommandText = "sLOG_NewActivity"
				' Enum arguments are sent as SmallInt, which holds every value the enums here
				' declare; ids and the user are sent as Int.
				.Parameters.Add("@ParentActivityID", SqlDbType.Int)
				.Parameters("@ParentActivityID").Value = iParentActivityId
				.Parameters("@ParentActivityID").Direction = ParameterDirection.Input
				.Parameters.Add("@ActivityType", SqlDbType.SmallInt)
				.Parameters("@ActivityType").Value = eActivityType
				.Parameters("@ActivityType").Direction = ParameterDirection.Input
				.Parameters.Add("@StartTime", SqlDbType.DateTime)
				.Parameters("@StartTime").Value = dtStartTime
				.Parameters("@StartTime").Direction = ParameterDirection.Input
				.Parameters.Add("@EndTime", SqlDbType.DateTime)
				.Parameters("@EndTime").Value = dtEndTime
				.Parameters("@EndTime").Direction = ParameterDirection.Input
				.Parameters.Add("@UserId", SqlDbType.Int)
				.Parameters("@UserId").Value = iUserId
				.Parameters("@UserId").Direction = ParameterDirection.Input
				.Parameters.Add("@ResultType", SqlDbType.SmallInt)
				.Parameters("@ResultType").Value = eResultType
				.Parameters("@ResultType").Direction = ParameterDirection.Input
				.Parameters.Add("@Description", SqlDbType.VarChar)
				.Parameters("@Description").Value = sDescription
				.Parameters("@Description").Direction = ParameterDirection.Input
				.Parameters.Add("@ModuleID", SqlDbType.SmallInt)
				.Parameters("@ModuleID").Value = eModuleId
				.Parameters("@ModuleID").Direction = ParameterDirection.Input
				.Parameters.Add("@ApplicationID", SqlDbType.SmallInt)
				.Parameters("@ApplicationID").Value = eApplicationId
				.Parameters("@ApplicationID").Direction = ParameterDirection.Input
				.Parameters.Add("@ObjectID", SqlDbType.Int)
				.Parameters("@ObjectID").Value = iObjectId
				.Parameters("@ObjectID").Direction = ParameterDirection.Input
				.Parameters.Add("@ObjectType", SqlDbType.SmallInt)
				.Parameters("@ObjectType").Value = eObjectType
				.Parameters("@ObjectType").Direction = ParameterDirection.Input
				.Parameters.Add("@ModuleName", SqlDbType.VarChar)
				.Parameters("@ModuleName").Value = moduleName
				.Parameters("@ModuleName").Direction = ParameterDirection.Input
				' The ReturnValue parameter captures the procedure's RETURN status; its name only
				' has to match the lookup after execution.
				.Parameters.Add("Return", SqlDbType.Int)
				.Parameters("Return").Direction = ParameterDirection.ReturnValue
			End With

			' No connection is set on the command here; the proxy runs it, and the return value
			' can be read only after this call completes.
			mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdProc)

			Return CInt(cmdProc.Parameters("Return").Value)

		Catch exc As Exception
            ' The full text of the original exception, including its stack trace, goes into the
            ' new message rather than being kept as an inner exception.
            Throw New Exception(CLASS_NAME & ".InsertActivity: Error Inserting an Activity:" & vbNewLine & exc.ToString)
        Finally
            cmdProc = Nothing
        End Try
    End Function

	''' <summary>
	''' Closes an activity row by id through sLOG_UpdateActivity, setting its end time, result and
	''' optional description, and returns that procedure's return status. HandleCall has no method
	''' code for it, so only in-process callers reach it.
	''' </summary>
	Public Function UpdateActivity(ByVal iActivityId As Integer, ByVal dtEndTime As Date, ByVal eResultType As enumActivityStatus, Optional ByVal sDescription As String = "") As Integer
		Dim cmdProc As New SqlClient.SqlCommand

		Try
			With cmdProc
				.CommandType = CommandType.StoredProcedure
				.CommandText = "sLOG_UpdateActivity"
                .Parameters.Add("@ActivityID", SqlDbType.Int)
                .Parameters("@ActivityID").Value = iActivityId
                .Parameters("@ActivityID").Direction = ParameterDirection.Input
				.Parameters.Add("@EndTime", SqlDbType.DateTime)
				.Parameters("@EndTime").Value = dtEndTime
				.Parameters("@EndTime").Direction = ParameterDirection.Input
				.Parameters.Add("@ResultType", SqlDbType.SmallInt)
				.Parameters("@ResultType").Value = eResultType
				.Parameters("@ResultType").Direction = ParameterDirection.Input
				' An omitted description is sent as an empty string, not NULL.
				.Parameters.Add("@Description", SqlDbType.VarChar)
				.Parameters("@Description").Value = sDescription
				.Parameters("@Description").Direction = ParameterDirection.Input
				.Parameters.Add("Return", SqlDbType.Int)
				.Parameters("Return").Direction = ParameterDirection.ReturnValue
			End With

			mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdProc)

			Return CInt(cmdProc.Parameters("Return").Value)

		Catch exc As Exception
			Throw New Exception(CLASS_NAME & ".UpdateActivity: Error Updating an Activity:" & vbNewLine & exc.ToString)
		Finally
			cmdProc = Nothing
		End Try
	End Function

	''' <summary>Marks a Policy Activity in Carrier Central Database</summary>
	''' Returns the ActivityId that was Inserted
    Public Function InsertPolicyActivity(ByVal iActivityID As Integer, ByVal sPolicyStatus As String, ByVal sPolicyNumber As String, ByVal sTransactionType As String _
        , ByVal sInsuredName As String, ByVal dtEffectiveDate As Date, ByVal iMatchStatus As Integer, ByVal dtTransactionEffectiveDate As Date _
        , ByVal iCompanyNAICID As Integer, ByVal iPolicyTrackingId As Integer, ByVal decNetChangePremium As Decimal, ByVal sErrorDescription As String _
        , ByVal ePolicyActivityType As enumPolicyActivityType, ByVal iCompanyGroupProfileID As Integer, Optional ByVal sFileName As String = "" _
        , Optional ByVal iMessageNumber As Integer = 0, Optional ByVal iTransactionNumber As Integer = 0, Optional ByVal dtExpirationDate As Date = Nothing _
        , Optional sContractNo As String = "", Optional sProdSubCode As String = "") As Integer
        ' The procedure name is passed to the constructor, so CommandText is already set before
        ' the With block.
        Dim cmdProc As New SqlClient.SqlCommand("sLOG_NewPolicyActivity")

		Try
			With cmdProc
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add(New SqlParameter("@ActivityID", iActivityID))
				.Parameters.Add(New SqlParameter("@PolicyStatus", sPolicyStatus))
				.Parameters.Add(New SqlParameter("@PolicyNumber", sPolicyNumber))
				.Parameters.Add(New SqlParameter("@TransactionType", sTransactionType))
				.Parameters.Add(New SqlParameter("@InsuredName", sInsuredName))
                ' A Date compared with Nothing tests for Date.MinValue, 1 January 0001. An unset
                ' date is therefore sent as NULL rather than as year 1. The same test guards the
                ' expiration and transaction effective dates below.
                If dtEffectiveDate = Nothing Then
                    .Parameters.Add(New SqlParameter("@EffectiveDate", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@EffectiveDate", dtEffectiveDate))
                End If
                ' dtExpirationDate defaults to Nothing, so callers that omit it, HandleCall
                ' included, always send NULL here.
                If dtExpirationDate = Nothing Then
                    .Parameters.Add(New SqlParameter("@ExpirationDate", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@ExpirationDate", dtExpirationDate))
                End If

                .Parameters.Add(New SqlParameter("@MatchStatus", iMatchStatus))
                If dtTransactionEffectiveDate = Nothing Then
                    .Parameters.Add(New SqlParameter("@TransactionEffectiveDate", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@TransactionEffectiveDate", dtTransactionEffectiveDate))
                End If
                ' NAIC ids of zero or below count as absent and go out as NULL; HandleCall's
                ' branch arrives here with whatever its string converted to.
                If iCompanyNAICID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", iCompanyNAICID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", DBNull.Value))
                End If
                .Parameters.Add(New SqlParameter("@PolicyTrackingID", iPolicyTrackingId))
				' The parameter type is inferred from the Decimal value; the Integer premium
				' HandleCall passes arrives with no fractional part.
				.Parameters.Add(New SqlParameter("@NetChangePremium", decNetChangePremium))
				' Omitted optional strings go out as empty strings, unlike ContractNo and
				' ProdSubCode below, which become NULL when empty or Nothing.
				.Parameters.Add(New SqlParameter("@FileName", sFileName))
				.Parameters.Add(New SqlParameter("@ErrorDescription", sErrorDescription))
				.Parameters.Add(New SqlParameter("@MessageNumber", iMessageNumber))
                .Parameters.Add(New SqlParameter("@TransactionNumber", iTransactionNumber))
                .Parameters.Add(New SqlParameter("@PolicyActivityType", ePolicyActivityType))
                ' A profile id of 0, which HandleCall always passes, is sent as NULL.
                If iCompanyGroupProfileID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", iCompanyGroupProfileID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", DBNull.Value))
                End If
                If String.IsNullOrEmpty(sContractNo) Then
                    .Parameters.Add(New SqlParameter("@ContractNo", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@ContractNo", sContractNo))
                End If
                If String.IsNullOrEmpty(sProdSubCode) Then
                    .Parameters.Add(New SqlParameter("@ProdSubCode", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@ProdSubCode", sProdSubCode))
                End If
                ' The stored procedure's RETURN status lands here and is returned as the new
                ' policy activity id.
                .Parameters.Add("Return", SqlDbType.Int)
                .Parameters("Return").Direction = ParameterDirection.ReturnValue
            End With

			mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdProc)

			Return CInt(cmdProc.Parameters("Return").Value)

		Catch exc As Exception
			' The original exception is kept as InnerException, and the message is fixed, without
			' the class name prefix.
			Throw New Exception("An unexpected error occurred while inserting the policy activity record.", exc)
		End Try
	End Function

	''' <summary>Marks a Claim Activity in Carrier Central Database</summary>
	''' Returns the ActivityId that was Inserted
    Public Function InsertClaimActivity(ByVal iActivityID As Integer, ByVal sClaimCode As String, ByVal sCoClaimCode As String, ByVal sPolicyNumber As String _
        , ByVal sInsuredName As String, ByVal dtLossDt As Date, ByVal dtReportDt As Date, ByVal iMatchStatus As Integer _
        , ByVal iCompanyNAICID As Integer, ByVal iPolicyTrackingId As Integer, ByVal iPolClaimTrackingId As Integer, ByVal sErrorDescription As String _
        , ByVal eClaimActivityType As enumClaimActivityType, ByVal iCompanyGroupProfileID As Integer, Optional ByVal sFileName As String = "" _
        , Optional ByVal sBusinessPurposeTCd As String = "") As Integer
        ' Follows the policy insert's pattern for sLOG_NewClaimActivity. Unset loss and report
        ' dates, NAIC ids of zero or below and profile ids of zero or below all become NULL; other
        ' values pass as given. The return status comes back as the new id. HandleCall does not
        ' dispatch to this method.
        Dim cmdProc As New SqlClient.SqlCommand("sLOG_NewClaimActivity")

		Try
            With cmdProc
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@ActivityID", iActivityID))
                .Parameters.Add(New SqlParameter("@ClaimCd", sClaimCode))
                .Parameters.Add(New SqlParameter("@CoClaimCd", sCoClaimCode))
                If dtLossDt = Nothing Then
                    .Parameters.Add(New SqlParameter("@LossDt", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@LossDt", dtLossDt))
                End If
                If dtReportDt = Nothing Then
                    .Parameters.Add(New SqlParameter("@ReportDt", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@ReportDt", dtReportDt))
                End If
                .Parameters.Add(New SqlParameter("@PolicyNumber", sPolicyNumber))
                .Parameters.Add(New SqlParameter("@InsuredName", sInsuredName))
                .Parameters.Add(New SqlParameter("@MatchStatus", iMatchStatus))
                If iCompanyNAICID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", iCompanyNAICID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", DBNull.Value))
                End If
                ' The claim procedure names its tracking inputs @PolTrackingID and
                ' @PolClaimTrackingID, so these names follow that procedure rather than the policy
                ' insert's @PolicyTrackingID.
                .Parameters.Add(New SqlParameter("@PolTrackingID", iPolicyTrackingId))
                .Parameters.Add(New SqlParameter("@PolClaimTrackingID", iPolClaimTrackingId))
                .Parameters.Add(New SqlParameter("@FileName", sFileName))
                .Parameters.Add(New SqlParameter("@ClaimActivityType", eClaimActivityType))
                .Parameters.Add(New SqlParameter("@ErrorDescription", sErrorDescription))
                If iCompanyGroupProfileID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", iCompanyGroupProfileID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", DBNull.Value))
                End If
                ' An omitted business purpose code is sent as an empty string, not NULL.
                .Parameters.Add(New SqlParameter("@BusinessPurposeTCd", sBusinessPurposeTCd))
                .Parameters.Add("Return", SqlDbType.Int)
                .Parameters("Return").Direction = ParameterDirection.ReturnValue
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdProc)

            Return CInt(cmdProc.Parameters("Return").Value)

        Catch exc As Exception
            Throw New Exception("An unexpected error occurred while inserting the policy activity record.", exc)
        End Try
    End Function

    ''' <summary>Marks a EDoc/Msg Activity in Middleware Database</summary>
    ''' Returns the ActivityId that was Inserted
    Public Function InsertEDocMsgActivity(ByVal iActivityID As Integer, ByVal iPolClaimID As Integer, ByVal sClaimCode As String, ByVal sCoClaimCode As String, ByVal sPolicyNumber As String _
        , ByVal sInsuredName As String, ByVal dtLossDt As Date _
        , ByVal iCompanyNAICID As Integer, ByVal iPolicyTrackingId As Integer, ByVal sErrorDescription As String _
        , ByVal eClaimActivityType As enumClaimActivityType, ByVal iCompanyGroupProfileID As Integer, Optional ByVal sFileName As String = "" _
        , Optional ByVal sRemarkText As String = "", Optional ByVal iNoteID As Integer = 0) As Integer
        ' Writes an eDoc or message activity through sLOG_NewEDocMsgActivity, tied to a claim by
        ' iPolClaimID, and returns the procedure's return status. Only the loss date, NAIC id and
        ' profile id get NULL handling. Remark text and note id default to an empty string and 0
        ' and are sent as those values.
        Dim cmdProc As New SqlClient.SqlCommand("sLOG_NewEDocMsgActivity")

        Try
            With cmdProc
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@ActivityID", iActivityID))
                .Parameters.Add(New SqlParameter("@PolClaimID", iPolClaimID))
                .Parameters.Add(New SqlParameter("@ClaimCode", sClaimCode))
                .Parameters.Add(New SqlParameter("@CoClaimCd", sCoClaimCode))
                If dtLossDt = Nothing Then
                    .Parameters.Add(New SqlParameter("@LossDt", DBNull.Value))
                Else
                    .Parameters.Add(New SqlParameter("@LossDt", dtLossDt))
                End If
                .Parameters.Add(New SqlParameter("@PolicyNumber", sPolicyNumber))
                .Parameters.Add(New SqlParameter("@InsuredName", sInsuredName))
                If iCompanyNAICID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", iCompanyNAICID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyNAICID", DBNull.Value))
                End If
                .Parameters.Add(New SqlParameter("@PolTrackingID", iPolicyTrackingId))
                .Parameters.Add(New SqlParameter("@FileName", sFileName))
                ' The eClaimActivityType argument fills @EDocMsgActivityType directly, without any
                ' mapping.
                .Parameters.Add(New SqlParameter("@EDocMsgActivityType", eClaimActivityType))
                .Parameters.Add(New SqlParameter("@ErrorDescription", sErrorDescription))
                If iCompanyGroupProfileID > 0 Then
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", iCompanyGroupProfileID))
                Else
                    .Parameters.Add(New SqlParameter("@CompanyGroupProfileID", DBNull.Value))
                End If
                .Parameters.Add(New SqlParameter("@RemarkText", sRemarkText))
                .Parameters.Add(New SqlParameter("@NoteID", iNoteID))
                .Parameters.Add("Return", SqlDbType.Int)
                .Parameters("Return").Direction = ParameterDirection.ReturnValue
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdProc)

            Return CInt(cmdProc.Parameters("Return").Value)

        Catch exc As Exception
            ' As in the policy and claim inserts, the original exception is kept as InnerException
            ' behind a fixed message.
            Throw New Exception("An unexpected error occurred while inserting the eDoc/Msg activity record.", exc)
        End Try
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the recordset sLOG_GetActivities produces for a parent id, module, user and date
    ''' range. The five parameters are appended in the procedure's order, because ADO binds them by
    ''' position here.
    ''' </summary>
    Private Function Load(ByVal iParentID As Integer, ByVal iModuleID As Integer, ByVal iUserID As Integer, ByVal dtStartDate As Date, ByVal dtEndDate As Date) As Recordset
		Dim cmdADOComm As New Command
		Dim rsResults As New Recordset

		Try
			With cmdADOComm
				.CommandType = CommandTypeEnum.adCmdStoredProc
				.CommandText = "sLOG_GetActivities"
				.Parameters.Append(.CreateParameter("@iParentID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iParentID))
				.Parameters.Append(.CreateParameter("@iModuleID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iModuleID))
				.Parameters.Append(.CreateParameter("@iUserID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iUserID))
                .Parameters.Append(.CreateParameter("@dtStartDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtStartDate))
                .Parameters.Append(.CreateParameter("@dtEndDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtEndDate))
			End With

            ' The New Recordset created above is replaced by the one OpenADOCommand returns.
            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(cmdADOComm, False)
            Return rsResults
        Catch exc As Exception
            Throw New Exception(CLASS_NAME & ".Load: Error loading the activities:" & vbNewLine & exc.ToString)
		Finally
			cmdADOComm = Nothing
			' Clearing the local after Return does not affect the recordset already handed back.
			rsResults = Nothing
		End Try
	End Function

	''' <summary>
	''' Works like Load but calls sLOG_GetAllActivities with four parameters bound by position:
	''' module, user, start date and end date.
	''' </summary>
	Private Function LoadAll(ByVal iParentID As Integer, ByVal iModuleID As Integer, ByVal iUserID As Integer, ByVal dtStartDate As Date, ByVal dtEndDate As Date, Optional ByVal iLoadAllLevel As Integer = 0) As Recordset
		Dim cmdADOComm As New Command
		Dim rsResults As New Recordset

		Try
			With cmdADOComm
				.CommandType = CommandTypeEnum.adCmdStoredProc
				.CommandText = "sLOG_GetAllActivities"
				.Parameters.Append(.CreateParameter("@iModuleID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iModuleID))
				.Parameters.Append(.CreateParameter("@iUserID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iUserID))
                .Parameters.Append(.CreateParameter("@dtStartDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtStartDate))
                .Parameters.Append(.CreateParameter("@dtEndDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, dtEndDate))
			End With

            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(cmdADOComm, False)
            Return rsResults
        Catch exc As Exception
            Throw New Exception(CLASS_NAME & ".Load: Error loading the activities:" & vbNewLine & exc.ToString)
		Finally
			cmdADOComm = Nothing
			rsResults = Nothing
		End Try
	End Function

	''' <summary>
	''' Inserts rows of a caller-supplied recordset as activities, then writes each new id back into
	''' the row's ActivityID, commits with UpdateBatch and returns the same recordset. It makes two
	''' passes: ids are first collected in arrActivityId by row position, then applied starting
	''' again from the first row.
	''' </summary>
	Private Function Save(ByVal iSaveErrorsOnly As Integer, ByVal rsActivities As Recordset) As Recordset
		Dim lngCount As Integer
        Dim bSaveErrors As Boolean
        Dim arrActivityId() As Integer = Nothing

        Try
            ' Only a value of exactly 1 turns on errors-only mode; 0, 2 or any other number
            ' inserts every row.
            If iSaveErrorsOnly = 1 Then bSaveErrors = True Else bSaveErrors = False
            With rsActivities
                lngCount = 0
                Do Until .EOF
                    ' ReDim Preserve grows the array on every row to one slot past the current
                    ' index, so after n rows it has n + 1 elements and the second pass never
                    ' indexes past the end. Slots of skipped rows stay 0.
                    ReDim Preserve arrActivityId(lngCount + 1)
                    ' In errors-only mode a row is inserted only when its Status equals
                    ' eActivityStatusFail (2). Example: rows with statuses 1, 2, 1 and the flag at
                    ' 1 insert only the middle row, and ActivityID ends as 0, new id, 0.
                    If (.Fields("Status").Value = enumActivityStatus.eActivityStatusFail And bSaveErrors) Or Not bSaveErrors Then
                        ' Fields are read late-bound under Option Strict Off and converted to
                        ' InsertActivity's parameter types. A DBNull in an Integer or Date field
                        ' fails that conversion and aborts the save before UpdateBatch.
                        arrActivityId(lngCount) = InsertActivity(.Fields("ParentActivityID").Value, .Fields("ActivityType").Value,
                                      .Fields("StartTime").Value, .Fields("EndTime").Value, .Fields("UserId").Value, _
                                      .Fields("Status").Value, .Fields("Description").Value, .Fields("ModuleID").Value, _
                                      .Fields("ApplicationID").Value, .Fields("ObjectID").Value, .Fields("ObjectType").Value)
                    End If
                    .MoveNext()
                    lngCount = lngCount + 1
                Loop
                lngCount = 0
                ' Rewinds so that row positions line up with the array indexes filled in the first
                ' pass.
                .MoveFirst()
                Do While Not .EOF
                    .Fields("ActivityID").Value = arrActivityId(lngCount)
                    .MoveNext()
                    lngCount = lngCount + 1
                Loop
                ' Sends the changed ActivityID values through ADO's batch update, which requires
                ' the recordset to be open with batch optimistic locking.
                .UpdateBatch()
            End With

            Return rsActivities
        Catch exc As Exception
            ' The message text goes through mclsLog.LogError, and the string it returns is what
            ' HandleCall receives as the message.
            Throw New Exception(mclsLog.LogError(CLASS_NAME & ".Save: Error saving the Activities:" & vbNewLine & exc.ToString))
        End Try
    End Function

    ''' <summary>For GetServerTime method call</summary>
    ''' <returns>Server Time</returns>
    Private Function GetServerTime() As String
        Try
            ' Now() is the server's local time; returning it from a String function converts it
            ' with the current culture's date format, so clients receive text rather than a Date.
            Return Now()

        Catch exc As Exception
            Throw New Exception(mclsLog.LogError(CLASS_NAME & ".GetServerTime: Error Getting the server time:" & vbNewLine & exc.ToString))
        End Try
    End Function

#End Region

#Region "Constructor/Destructor"
	''' <summary>
	''' Leaves mclsAgency unset; until HandleCall supplies an agency, the database methods on such
	''' an instance hit a Nothing reference.
	''' </summary>
	Sub New()
		MyBase.New()
		mclsLog = New MelviVan.CLog(Me.GetType, "ENTERPRISE")
	End Sub

    ''' <summary>
    ''' This overload suits in-process calls to InsertActivity, UpdateActivity or the other inserts,
    ''' which need the agency's DatabaseProxy straight away.
    ''' </summary>
    Sub New(ByVal clsAgency As CAgency)
        MyBase.New()
		mclsLog = New MelviVan.CLog(Me.GetType, "ENTERPRISE")
        mclsAgency = clsAgency
    End Sub

#End Region

End Class
