Option Strict Off
Option Explicit On
Imports PhxPolenv
Imports System.Data.SqlClient
Imports ADODB
Imports MelviVan

''' <summary>
''' Handles one client-related remote call for each HandleCall invocation. The numeric method type
''' selects a member below, the arguments are unpacked from the request's positional parameter list,
''' and the result is serialized into a CPhxParam. Most data members wrap one SQL Server stored
''' procedure reached through the agency's DatabaseProxy and convert the reader output into ADO
''' classic recordsets for the caller.
''' </summary>
Public Class CClient
	Implements PhxLibS.IPhxHandler

	'Object Codes
	Const OBJTYPE As Integer = 8000
	Const CLASS_NAME As String = "CClient"
	Const PROFILE_FLAG As Integer = 1
	Const ADDRESS_FLAG As Integer = 2
	Const PHONE_FLAG As Integer = 4
	Const sDELIMITER As String = "|"

	''' <summary>
	''' Numeric codes matched against clsMethod.MethodType in HandleCall. Callers send these
	''' numbers, so existing values must not be renumbered. Values 9 and 11 are not defined, and any
	''' number without a matching Case ends in the Case Else exception.
	''' </summary>
	Private Enum enumMethodType
		'Profile
		mtFetchClient = 1
		mtGetIndividualList = 2
		mtFetchAddressBook = 3
		mtSaveAddressBook = 4
		mtSaveUniqueData = 5
		mtRemoveIndividual = 6
		mtGetUniqueData = 7
		mtGetPolicyList = 8
		mtFetchSharedAddressList = 10
		mtGetClaimList = 12
		'Client Components
		mtXSetSummary = 13
		mtGetClaim = 14
		mtFetchPolicy = 15
		mtSavePassword = 16
		mtValidatePassword = 17
		mtHasAttachments = 18
		mtGetAttachments = 19
		mtDelete = 20
		mtMoveClient = 21
		mtMoveDocument = 22
		mtMoveNote = 23
		mtMoveIndividual = 24
		mtClientSummary = 25
		mtClientSnapShot = 26
		mtIndividualSummary = 27
		mtGetIndividual = 28
		mtGetCertificates = 29
		mtSaveCertificate = 30
		mtGetCertificateInfo = 31
		mtHasCertificateBeenSaved = 32
		mtGetCertificateAUTOPolicyID = 33
		mtGetCertificateFormInfo = 34
		mtAddTemplate = 35
		mtDeleteTemplate = 36
		mtGetLatestPolicyIDandNo = 37
		mtGetMailingLabelAddressInfo = 38
		'7/02/07 Added GetCommentList method
		mtGetCommentList = 39
		mtGetSubContactList = 40
		mtGetDocumentList = 41
		mtGetHistory = 42
		mtGetLinks = 43
		mtGetInvolvedClaims = 44
		mtGetProfile = 45
		mtGetOwnerRefID = 46
		mtGetProfileForLE = 47
		mtGetCityState = 48
		mtGetEmailByType = 49
		mtSaveDocumentDescription = 50
		mtSaveDocumentHideInd = 51
		mtGetCertHolderList = 52
		mtGetCertClientInfo = 53
		mtGetLocationsAndVehicles = 54
	End Enum

	Private Enum enumPasswordType
		eLoginPassword = 1
		eSigPassword = 2
	End Enum


	''' <summary>
	''' Agency context that supplies License.AgencyID and DatabaseProxy. Every data method
	''' dereferences it, so it must be set by the two-argument constructor or by HandleCall before
	''' any other member runs. The parameterless constructor leaves it Nothing, and a direct call
	''' after that construction fails on the first database access.
	''' </summary>
	Private mclsAgency As PhxLibS.CAgency
	Private miEmployeeID As Integer
	''' <summary>
	''' Backing field for State, which carries the string round-tripped through the request's first
	''' parameter.
	''' </summary>
	Private msState As String

	''' <summary>
	''' Leaves the agency and employee fields unset, so it is only usable when HandleCall populates
	''' them before any other member is called.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Prepares the instance for direct calls to the public members without going through
	''' HandleCall.
	''' </summary>
	Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer)
		MyBase.New()
		mclsAgency = clsAgency
		miEmployeeID = iEmployeeId
	End Sub

	''' <summary>
	''' Holds the value read from Params(1) at the start of HandleCall and written back to Params(1)
	''' after a successful dispatch, so the caller receives whatever value it holds at that point.
	''' </summary>
	Private Property State() As String
		Get
			Return msState
		End Get
		Set(ByVal Value As String)
			msState = Value
		End Set
	End Property

	''' <summary>
	''' Entry point of the handler interface. It refreshes the agency and employee fields from its
	''' arguments, reads State from Params(1), then picks a branch by MethodType. Each branch
	''' converts positional parameters with CLng, CInt, CStr or CBool and serializes the member's
	''' result as one recordset, several recordsets, an integer, a boolean, a string or a ready-made
	''' CPhxParam. The byte array argument is not read here.
	''' </summary>
	Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam _
	Implements PhxLibS.IPhxHandler.HandleCall
		Dim clsPhxRV As New PhxLibS.CPhxParam


		' These values are stored in fields because members such as GetClient,
		' GetIndividualSummaryHTML, Delete and the document save methods read the agency and
		' employee from instance state rather than from their arguments.
		mclsAgency = clsAgency
		miEmployeeID = iEmployeeId

		Dim clsData As MelviVan.CRPCBag


		Dim lClientID As Long
		Dim lProfileID As Long
		Dim sProfileClassType As String

		Dim clsData2 As MelviVan.CRPCBag


		Dim lEntityID As Long
		Dim sActiveFilter, sProfile As String

		Try

			With clsMethod
				' Params(1) always holds the state string, so method arguments begin at Params(2).
				' Each positional index in the branches below must match the caller's packing
				' order exactly, or values land in the wrong arguments or fail conversion.
				State = CStr(.Params(1).DeSerializeParamData(False))

				Select Case .MethodType


					' Params(2) and Params(3) are the entity and profile IDs. GetClient returns
					' one recordset per result set of its procedure, which is why this branch uses
					' the multiple-recordset serializer.
					Case enumMethodType.mtFetchClient
						''''Profile''''
						clsPhxRV.SerializeMultipleRecordsetParam(GetClient(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					' Params(4) is the profile type, which reaches the procedure as a VarChar of
					' at most two characters.
					Case enumMethodType.mtGetIndividualList
						clsPhxRV.SerializeRecordsetParam(GetIndividualList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))


					Case enumMethodType.mtFetchAddressBook
						' Params(5) is passed through unchanged to CProfile.GetAddressBook. The
						' address book comes back as a Collection and is serialized as several
						' recordsets.
						clsPhxRV.SerializeMultipleRecordsetParam(GetAddressBook(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtSaveAddressBook
						' Seven arguments: entity, profile, then the profile, address, phone and
						' email strings, then the return mask. The mask arrives as Integer and
						' widens to the Long parameter.
						clsPhxRV.SerializeMultipleRecordsetParam(SaveAddressBook(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False)), CStr(.Params(6).DeSerializeParamData(False)), CStr(.Params(7).DeSerializeParamData(False)), CInt(.Params(8).DeSerializeParamData(False))))


					Case enumMethodType.mtSaveUniqueData
						' SaveUniqueData returns Nothing for an empty data string without calling
						' the database, and that Nothing is what gets serialized here.
						clsPhxRV.SerializeRecordsetParam(SaveUniqueData(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))


					Case enumMethodType.mtGetUniqueData
						clsPhxRV.SerializeRecordsetParam(GetUniqueData(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetPolicyList
						' Passes the iEmployeeId argument directly rather than the field. Both
						' hold the same value once HandleCall has copied it.
						clsPhxRV.SerializeRecordsetParam(GetPolicyList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), iEmployeeId))


					Case enumMethodType.mtFetchSharedAddressList
						clsPhxRV.SerializeRecordsetParam(GetSharedAddressList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetClaimList
						' The claim list also receives the employee from the argument and is
						' fetched through a plain SQL string rather than a command object.
						clsPhxRV.SerializeRecordsetParam(GetClaimList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), iEmployeeId))


						''''Client Comps.
					Case enumMethodType.mtGetClaim
						' Params(3) is the claim ID here, not a profile ID.
						clsPhxRV.SerializeRecordsetParam(GetClaim(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtFetchPolicy
						' Params(3) is the policy ID.
						clsPhxRV.SerializeRecordsetParam(GetPolicy(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtSavePassword
						' The result is -1 for an empty password, 1 when the procedure reports
						' affected rows and 0 otherwise. Params(5) is the password type number,
						' passed through unchanged.
						clsPhxRV.SerializeIntegerParam(SavePassword(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtValidatePassword
						' Follows the same -1, 0, 1 convention as the save branch, where 1 means
						' the procedure returned at least one row.
						clsPhxRV.SerializeIntegerParam(ValidatePassword(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtHasAttachments
						' These three branches take a single client ID at Params(2) converted with
						' CInt. An ID beyond the Integer range therefore raises an overflow here,
						' before any database call.
						clsPhxRV.SerializeIntegerParam(HasAttachments(CInt(.Params(2).DeSerializeParamData(False))))


					Case enumMethodType.mtGetAttachments
						clsPhxRV.SerializeRecordsetParam(GetAttachments(CInt(.Params(2).DeSerializeParamData(False))))


					Case enumMethodType.mtDelete
						' Delete returns 0 instead of throwing. As a result, this branch reports
						' failure as a 0 integer rather than through the outer Catch.
						clsPhxRV.SerializeIntegerParam(Delete(CInt(.Params(2).DeSerializeParamData(False))))


					Case enumMethodType.mtMoveClient
						' The Move members return nothing, and the branch answers True
						' unconditionally. Any failure reaches the caller only as an exception.
						MoveClient(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False)))
						clsPhxRV.SerializeBooleanParam(True)


					Case enumMethodType.mtMoveDocument
						' MoveDocument declares its third argument as enumObjectTypes. The CInt
						' value converts to it implicitly under Option Strict Off.
						MoveDocument(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False)), CInt(.Params(6).DeSerializeParamData(False)))
						clsPhxRV.SerializeBooleanParam(True)


					Case enumMethodType.mtMoveNote
						MoveNote(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False)), CInt(.Params(6).DeSerializeParamData(False)))
						clsPhxRV.SerializeBooleanParam(True)


					Case enumMethodType.mtMoveIndividual
						' Six arguments: individual, source type, owner, target object, target
						' type and employee, in that order.
						MoveIndividual(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CInt(.Params(5).DeSerializeParamData(False)), CInt(.Params(6).DeSerializeParamData(False)), CInt(.Params(7).DeSerializeParamData(False)))
						clsPhxRV.SerializeBooleanParam(True)


					Case enumMethodType.mtClientSummary
						' Params(2) is deserialized as a raw byte array holding a packed bag
						' rather than a single value. The bag must be read in the same order it
						' was packed.
						clsData = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))

						' The read order is Long, Long, String: client ID, profile ID, profile
						' class type. Changing this order without changing the sender misaligns
						' every field.
						lClientID = clsData.GetLong
						lProfileID = clsData.GetLong
						sProfileClassType = clsData.GetString

						' GetProfileSummary returns a fully built CPhxParam. It replaces the empty
						' one created at the top instead of being serialized into it.
						clsPhxRV = GetProfileSummary(lClientID, lProfileID, sProfileClassType)

						clsData = Nothing


					Case enumMethodType.mtClientSnapShot

						' Uses the same bag mechanism as the summary branch, but with four fields:
						' two Longs, then two Strings.
						clsData2 = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))

						lEntityID = clsData2.GetLong
						lProfileID = clsData2.GetLong
						' This third bag field is passed to GetSnapShotHTML as its date argument,
						' where it becomes the @StartDt DateTime parameter.
						sProfile = clsData2.GetString
						sActiveFilter = clsData2.GetString 'added Active and Inactive filter for snap shot

						' Passes the employee field set at the top of HandleCall, not a value
						' taken from the bag.
						clsPhxRV = GetSnapShotHTML(lEntityID, lProfileID, sProfile, sActiveFilter, miEmployeeID)

						clsData2 = Nothing


					Case enumMethodType.mtIndividualSummary
						' Four values: entity, profile, profile type and owner ID. On this path
						' the owner ID is always sent to the procedure, even when it is 0.
						clsPhxRV.SerializeStringParam(GetIndividualSummaryHTML(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtGetIndividual
						' Takes the same inputs as the individual summary, but GetIndividual
						' leaves a zero owner ID out of the procedure call.
						clsPhxRV.SerializeRecordsetParam(GetIndividual(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtGetCertificates
						' The certificate-related branches read their first argument from
						' Params(3). Params(2) is not read by them, but senders must still fill
						' that slot so the later indexes line up.
						clsPhxRV.SerializeRecordsetParam(GetCertificates(CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtSaveCertificate
						' Twenty-three arguments, from Params(3) to Params(25), map in order onto
						' the SaveCertificate signature. Inserting a parameter in the middle
						' shifts every later index on both sides.
						clsPhxRV.SerializeIntegerParam(SaveCertificate(CLng(.Params(3).DeSerializeParamData(False)), CLng(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False)), CStr(.Params(6).DeSerializeParamData(False)), CLng(.Params(7).DeSerializeParamData(False)), CStr(.Params(8).DeSerializeParamData(False)), CStr(.Params(9).DeSerializeParamData(False)), CLng(.Params(10).DeSerializeParamData(False)), CBool(.Params(11).DeSerializeParamData(False)), CStr(.Params(12).DeSerializeParamData(False)), CStr(.Params(13).DeSerializeParamData(False)), CStr(.Params(14).DeSerializeParamData(False)), CStr(.Params(15).DeSerializeParamData(False)), CLng(.Params(16).DeSerializeParamData(False)), CStr(.Params(17).DeSerializeParamData(False)), CStr(.Params(18).DeSerializeParamData(False)), CStr(.Params(19).DeSerializeParamData(False)), CBool(.Params(20).DeSerializeParamData(False)), CStr(.Params(21).DeSerializeParamData(False)), CStr(.Params(22).DeSerializeParamData(False)), CStr(.Params(23).DeSerializeParamData(False)), CStr(.Params(24).DeSerializeParamData(False)), CStr(.Params(25).DeSerializeParamData(False))))


					Case enumMethodType.mtGetCertificateInfo
						clsPhxRV.SerializeRecordsetParam(GetCertificateInfo(CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))


					Case enumMethodType.mtHasCertificateBeenSaved
						clsPhxRV.SerializeBooleanParam(HasCertificateBeenSaved(CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetCertificateAUTOPolicyID
						clsPhxRV.SerializeIntegerParam(GetCertificateAUTOPolicyID(CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetCertificateFormInfo
						' Seven arguments, from Params(3) to Params(9): certificate ID, enterprise
						' text, template flag, vehicle ID, header ID, then the location and
						' sub-location ID strings.
						clsPhxRV.SerializeRecordsetParam(GetCertificateFormInfo(CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CBool(.Params(5).DeSerializeParamData(False)), CLng(.Params(6).DeSerializeParamData(False)), CLng(.Params(7).DeSerializeParamData(False)), CStr(.Params(8).DeSerializeParamData(False)), CStr(.Params(9).DeSerializeParamData(False))))


					Case enumMethodType.mtAddTemplate
						clsPhxRV.SerializeIntegerParam(AddTemplate(CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtDeleteTemplate
						clsPhxRV.SerializeIntegerParam(DeleteTemplate(CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetLatestPolicyIDandNo
						' The policy ID list is a single string at Params(3), capped at 100
						' characters by the procedure parameter.
						clsPhxRV.SerializeRecordsetParam(GetLatestPolicyIDAndNo(CStr(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetMailingLabelAddressInfo
						' This branch starts at Params(2) again. The Integer parameters of
						' GetMailingLabelAddressInfo receive Longs, which Option Strict Off
						' narrows implicitly, so out-of-range values overflow.
						clsPhxRV.SerializeRecordsetParam(GetMailingLabelAddressInfo(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CLng(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False)), CLng(.Params(6).DeSerializeParamData(False))))


					Case enumMethodType.mtGetCommentList
						' Passes the comment list the employee from the argument, with the profile
						' type at Params(4).
						clsPhxRV.SerializeRecordsetParam(GetCommentList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), iEmployeeId))


					Case enumMethodType.mtGetSubContactList
						clsPhxRV.SerializeRecordsetParam(GetSubContactList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))


					Case enumMethodType.mtGetDocumentList
						' Seven arguments. Both date strings become NULL in the procedure call
						' when they are not valid dates, and the category ID at Params(8) is
						' always sent.
						clsPhxRV.SerializeMultipleRecordsetParam(GetDocumentList(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False)), CStr(.Params(6).DeSerializeParamData(False)), CBool(.Params(7).DeSerializeParamData(False)), CInt(.Params(8).DeSerializeParamData(False))))


					Case enumMethodType.mtGetHistory
						' History starts with the profile ID at Params(2) and takes three strings:
						' reference type, start date and end date.
						clsPhxRV.SerializeRecordsetParam(GetHistory(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False))))


					Case enumMethodType.mtGetLinks
						' The employee passed here is the field value. This branch never reads an
						' employee ID from the request parameters.
						clsPhxRV.SerializeRecordsetParam(GetLinks(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), miEmployeeID))


					Case enumMethodType.mtGetInvolvedClaims
						clsPhxRV.SerializeRecordsetParam(GetInvolvedClaims(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))


					Case enumMethodType.mtGetProfile
						' Params(4) is the class type and must fit the TinyInt range of 0 to 255.
						clsPhxRV.SerializeRecordsetParam(GetProfile(CLng(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False))))


					Case enumMethodType.mtGetOwnerRefID
						' The result is the owner ID, or 0 when the procedure leaves @OwnerID
						' NULL.
						clsPhxRV.SerializeIntegerParam(GetOwnerRefID(CInt(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))

					Case enumMethodType.mtGetProfileForLE
						clsPhxRV.SerializeRecordsetParam(GetProfileForLE(CInt(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))

					Case enumMethodType.mtGetCityState
						' The ZIP code is the only argument, read from Params(3).
						clsPhxRV.SerializeRecordsetParam(GetCityState(CStr(.Params(3).DeSerializeParamData(False))))

					Case enumMethodType.mtGetEmailByType
						' Takes the entity, the email class type name and ID, and the certificate
						' flag.
						clsPhxRV.SerializeRecordsetParam(GetEmailByType(CInt(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CBool(.Params(5).DeSerializeParamData(False))))

					Case enumMethodType.mtSaveDocumentDescription
						' The document description save also uses the employee field inside
						' SaveDocumentDescription.
						clsPhxRV.SerializeIntegerParam(SaveDocumentDescription(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False))))

					Case enumMethodType.mtSaveDocumentHideInd
						' The grid data string is sent as Text, with no length cap.
						clsPhxRV.SerializeIntegerParam(SaveDocumentHideInd(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))

					Case enumMethodType.mtGetCertHolderList
						' The fourth argument chooses whether retired certificate holders are
						' included.
						clsPhxRV.SerializeRecordsetParam(GetCertHolderList(CInt(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)), CBool(.Params(5).DeSerializeParamData(False))))
					Case enumMethodType.mtGetCertClientInfo
						clsPhxRV.SerializeRecordsetParam(GetCertClientInfo(CInt(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))
					Case enumMethodType.mtGetLocationsAndVehicles
						clsPhxRV.SerializeRecordsetParam(GetLocationsAndVehicles(CInt(.Params(2).DeSerializeParamData(False)), CLng(.Params(3).DeSerializeParamData(False))))

					Case Else
						' String concatenation binds more loosely than arithmetic, so the number
						' is computed first. With ObjType 8 and MethodType 99, the message ends in
						' 8099.
						Throw New Exception("Not implemented MethodRef: " & .ObjType * 1000 + .MethodType)

				End Select

				' This line runs only when the chosen branch completed. If any branch throws,
				' Params(1) is not rewritten and keeps the value the caller sent.
				.Params(1).SerializeStringParam(State)

				Return clsPhxRV


			End With


		Catch ex As Exception
			' Only the message of the caught exception is kept. The inner members embed their own
			' ToString output in that message, so the original stack text still reaches the caller
			' behind the "CClient: " prefix.
			Throw New Exception("CClient: " & ex.Message)


		End Try


	End Function


	''' <summary>
	''' Stores a salted MD5 hash of the password text through dbo.sCLN_SavePassword. It returns -1
	''' for empty input, 1 when the proxy reports at least one affected row and 0 otherwise.
	''' ePassType is passed through as a number.
	''' </summary>
	Public Function SavePassword(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sData As String, ByVal ePassType As Integer) As Integer


		Dim sSQL As String = ""
		Dim sHashKey As String
		Dim returnVal As Integer = -1
		Dim clsEncoder As PhxLibS.CEncoding
		Dim parms() As ADODB.Parameter


		Try
			' Exit Try skips the database call and falls through to the final Return with the
			' initial -1. A Nothing argument instead raises on .Length and surfaces as the wrapped
			' save exception.
			If sData.Length = 0 Then Exit Try


			parms = New ADODB.Parameter(3) {}
			clsEncoder = New PhxLibS.CEncoding()

			' Appending the agency ID makes the same password hash differently in each agency.
			' ValidatePassword builds an identical string, so both must change together or every
			' stored hash stops matching.
			sHashKey = "<PASSWORD_SALT>" & mclsAgency.License.AgencyID 'This is to prevent password reuse from other agencies
			' The IDs and type are appended as bare numbers, and only the hash is quoted as a SQL
			' string literal.
			sSQL = "EXEC dbo.sCLN_SavePassword " & lEntityID & "," & lProfileID & ", " & _
			"'" & clsEncoder.MD5HashString(sData & sHashKey) & "', " & CStr(ePassType)

			' Any positive affected-row count counts as success. Zero or a negative count reported
			' by the proxy yields 0.
			If mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL) > 0 Then
				returnVal = 1
			Else
				returnVal = 0
			End If


		Catch ex As Exception
			Throw New Exception("CClient.savePassword: Unable to save password:" & vbCrLf & ex.ToString)


		End Try


		Return returnVal


	End Function


	''' <summary>
	''' Hashes the candidate password with the same salt as SavePassword and asks
	''' dbo.sCLN_ValidatePassword for a match. Any returned row means the password is valid.
	''' </summary>
	Public Function ValidatePassword(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sData As String, ByVal ePassType As Integer) As Integer


		Dim dr As System.Data.SqlClient.SqlDataReader
		Dim sSQL As String = ""
		Dim sHashKey As String
		Dim returnVal As Integer = -1
		Dim clsEncoder As PhxLibS.CEncoding


		Try
			' Empty input returns -1 without touching the database, matching SavePassword.
			If sData.Length = 0 Then Exit Try


			clsEncoder = New PhxLibS.CEncoding()

			sHashKey = "<PASSWORD_SALT>" & mclsAgency.License.AgencyID 'This is to prevent password reuse from other agencies

			sSQL = "EXEC dbo.sCLN_ValidatePassword " & lEntityID & "," & lProfileID & ", " & _
			"'" & clsEncoder.MD5HashString(sData & sHashKey) & "', " & CStr(ePassType)

			' dr is assigned before the inner Try so its Finally can dispose it. The Exit Try
			' statements leave the inner block but still run that Finally before reaching the
			' outer Return.
			dr = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
			Try
				' Only the presence of a first row matters; none of its columns are read.
				If dr.Read Then
					returnVal = 1
					Exit Try
				Else
					returnVal = 0
					Exit Try
				End If
			Finally
				If Not dr Is Nothing Then
					dr.Dispose()
				End If
			End Try


		Catch ex As Exception
			Throw New Exception("CClient.ValidatePassword: Unable to validate password:" & vbCrLf & ex.ToString)


		End Try


		Return returnVal


	End Function


	''' <summary>
	''' Passes the four data strings to dbo.sCLN_SaveAddressbookFromStrings as quoted SQL literals
	''' and returns every result set as an ADO recordset in a Collection. There is no Try here, so
	''' errors reach HandleCall unwrapped and get only its "CClient: " prefix.
	''' </summary>
	Public Function SaveAddressBook(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sProfileData As String, _
	ByVal sAddressData As String, ByVal sPhoneData As String, ByVal sEmailData As String, ByVal lReturnMask As Long) _
	As Collection


		Dim sSQL As String


		' Each embedded single quote is doubled so the text stays inside its literal; for example,
		' it's becomes it''s. The IDs and the mask are appended as numbers.
		sSQL = "EXEC dbo.sCLN_SaveAddressbookFromStrings " & lEntityID & ", " & lProfileID & ", " & _
			   "'" & Replace(sProfileData, "'", "''") & "', '" & Replace(sAddressData, "'", "''") & "', '" & Replace(sPhoneData, "'", "''") & "', " & _
			   "'" & Replace(sEmailData, "'", "''") & "', " & lReturnMask


		Return mclsAgency.DatabaseProxy.OpenMultipleADORecordset(sSQL, True)


	End Function


	''' <summary>
	''' Builds a CProfile for the same agency and employee and returns the first recordset of its
	''' display-mode profile data. VB Collections are 1-based, so index 1 is the first item.
	''' </summary>
	Private Function GetClientInfo(ByVal lEntityID As Long, ByVal lProfileID As Long) As ADODB.Recordset


		Dim clsProfile As CProfile


		Try


			clsProfile = New CProfile(mclsAgency, miEmployeeID)


			Return clsProfile.GetProfileData(lEntityID, lProfileID, CProfile.enumResultsMode.rmDisplay)(1)


		Catch ex As Exception
			Throw New Exception("CClient.GetClient: Unable to getClient:" & vbCrLf & ex.ToString)

		End Try


	End Function

	''' <summary>
	''' Runs sCLN_GetClient with the entity, the profile and the employee field. Each result set is
	''' converted into an ADO classic recordset and added, in order, to a 1-based Collection that
	''' the profile summary passes to the HTML generator.
	''' </summary>
	Public Function GetClient(ByVal lEntityID As Long, ByVal lProfileID As Long) As Collection

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection
		Dim sStep As String = String.Empty

		Dim objDataReader As System.Data.IDataReader
		Dim rsClient As ADODB.Recordset

		Try

			With objSQLCommand

				sStep = "Building command object"
				.CommandText = "sCLN_GetClient"
				' Each parameter is added and then addressed as the last one by Count - 1, so
				' every Value line belongs to the Add just above it. Moving an Add line without
				' its Value line assigns values to the wrong parameters.
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lEntityID
				.Parameters.Add("@ProfileID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lProfileID
				.Parameters.Add("@EmployeeID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEmployeeID
			End With

			sStep = "Executing SQL"
			objDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objSQLCommand)

			Try

				sStep = "Converting to ADO classic recordset"
				' The Do ... Loop While form converts the current result set before calling
				' NextResult. The first result set is therefore always taken, and the loop ends
				' after the last one: a procedure returning three result sets yields a Collection
				' of three recordsets.
				Do
					rsClient = CADOConverter.DataReaderToRecordset(objDataReader)
					colADORSs.Add(rsClient)
				Loop While objDataReader.NextResult

			Finally
				' The reader is disposed in Finally even when a conversion throws partway through
				' the result sets.
				If objDataReader IsNot Nothing Then
					objDataReader.Dispose()
				End If
			End Try

		Catch Ex As Exception
			Throw New Exception("CClient.GetClient: Unable to getClient:" & vbCrLf & Ex.ToString)
		End Try

		Return colADORSs

	End Function


	''' <summary>
	''' Follows the same flow as GetClient, but against sCLN_GetContactSummary with a profile type
	''' instead of the employee. The summary builders pass only "I", "G" or "K".
	''' </summary>
	Public Function GetContact(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sProfileType As String) As Collection

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection
		Dim sStep As String = String.Empty

		Dim objDataReader As System.Data.IDataReader
		Dim rsClient As ADODB.Recordset

		Try

			With objSQLCommand

				sStep = "Building command object"
				.CommandText = "sCLN_GetContactSummary"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lEntityID
				.Parameters.Add("@ProfileID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lProfileID
				' The VarChar of length 2 covers the one- and two-letter type codes used by the
				' callers in this class.
				.Parameters.Add("@ProfileType", SqlDbType.VarChar, 2)
				.Parameters(.Parameters.Count - 1).Value = sProfileType
			End With

			sStep = "Executing SQL"
			objDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objSQLCommand)
			Try

				sStep = "Converting to ADO classic recordset"
				Do
					rsClient = CADOConverter.DataReaderToRecordset(objDataReader)
					colADORSs.Add(rsClient)
				Loop While objDataReader.NextResult

			Finally
				If objDataReader IsNot Nothing Then
					objDataReader.Dispose()
				End If
			End Try

		Catch Ex As Exception
			Throw New Exception("CClient.GetContact: Unable to getcontact:" & vbCrLf & Ex.ToString)
		End Try

		Return colADORSs

	End Function

	''' <summary>
	''' Reads the cached "SYSTEM:HTMLTemplate" entry for this entity and the employee field through
	''' CCacheDB. All three HTML builders call it before generating markup.
	''' </summary>
	Private Function GetHTMLSystemTemplates(ByVal lEntityID As Long) As ADODB.Recordset

		'FETCH SYSTEM TEMPLATES
		Dim clsCCacheDB As CCacheDB
		Dim sField As String = ""
		Dim rsSystemTemplates As ADODB.Recordset
		Dim dStatic As Byte


		clsCCacheDB = New CCacheDB(mclsAgency)


		Try
			'FETCH THE CACHED ENTRY
			rsSystemTemplates = clsCCacheDB.GetCacheDBItem(lEntityID, _
			miEmployeeID, "SYSTEM:HTMLTemplate", dStatic)


			Return rsSystemTemplates

		Catch Ex As Exception
			Throw New Exception("CClient.GetHTMLSystemTemplates: Unable to get system templates:" _
			 & vbCrLf & Ex.ToString)
		End Try


	End Function

	''' <summary>
	''' Builds the profile summary payload for HandleCall. It picks a data source by class type,
	''' loads the cached templates and renders with HTML_PROFILE_SUMMARY. It then packs the HTML and
	''' the generator's company icon names, in that order, into an RPC bag inside a new CPhxParam.
	''' </summary>
	Private Function GetProfileSummary(ByVal lEntityID As Long, ByVal lProfileID As Long, _
	ByVal sProfileClassType As String) As PhxLibS.CPhxParam

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection

		Dim rsClient As ADODB.Recordset

		Dim sStep As String = ""
		Dim sHTML As String = ""
		Dim clsFormat As PhxPolenv.CHTMLGenerator
		Dim sCompanyIconNames As String = ""

		Dim clsPhxRV As New PhxLibS.CPhxParam
		Dim clsData As New MelviVan.CRPCBag

		Try
			sStep = "Getting profile information"
			' The input is upper-cased, so matching ignores case: "contact" becomes "CONTACT",
			' takes the third Case and calls GetContact with "K". A value matching no Case, such
			' as "X", leaves colADORSs as the empty Collection from its declaration, and
			' generation proceeds with no profile recordsets.
			Select Case sProfileClassType.ToUpper
				Case "I", "INDIVIDUAL"
					colADORSs = GetContact(lEntityID, lProfileID, "I")
				Case "G", "COMPANYGROUP"
					colADORSs = GetContact(lEntityID, lProfileID, "G")
				' Twelve spellings, a short and a long form for each of six types, all share the
				' "K" query.
				Case "K", "CONTACT", "O", "COMPANYNAIC", "SK", "SUBCONTACT", "KI", "CONTACTINDIVIDUAL", "V", "VENDOR", "B", "BANK"
					colADORSs = GetContact(lEntityID, lProfileID, "K")
				Case "C", "CLIENT"
					' Client profiles use GetClient, whose procedure also receives the employee
					' field. The contact branches do not pass an employee.
					colADORSs = GetClient(lEntityID, lProfileID)
			End Select

			'EXEC TO GET ADO CONVERTION OF RECORDSETS FOR STORED PROCEDURE
			sStep = "Executing sql to get system templates"
			' The cached templates are passed through GetUpdatableRecordSet with False, and the
			' generator receives that result rather than the cache object.
			rsClient = MelviVan.CDatabase.GetUpdatableRecordSet(GetHTMLSystemTemplates(lEntityID), False)

			clsFormat = New PhxPolenv.CHTMLGenerator
			sStep = "Generating HTML"
			' The generator receives the class type as the caller sent it, not upper-cased. The
			' empty fifth argument is where the snapshot passes its active filter.
			sHTML = clsFormat.GenerateHTML(CHTMLGenerator.enumHTML.HTML_PROFILE_SUMMARY, rsClient, colADORSs, sProfileClassType, "", False)

			State = "Get company Icon List"
			sCompanyIconNames = clsFormat.CompanyIconNames

			' Readers of this bag must take the HTML string first and the icon names second.
			clsData.AddString(sHTML)
			clsData.AddString(sCompanyIconNames)

			clsPhxRV.SerializeRPCBag(clsData)

		Catch Ex As Exception

			Throw New Exception("CClient.GetClient: Unable to create profile summary:" & vbCrLf & Ex.ToString)

		End Try


		Return clsPhxRV


	End Function
	''' <summary>
	''' Follows the same rendering path as GetProfileSummary, but returns the HTML directly and
	''' hands the icon names back through the ByRef argument instead of packing them into a bag.
	''' </summary>
	Public Function GetProfileSummaryHtml(ByVal lEntityID As Long, ByVal lProfileID As Long, _
		ByVal sProfileClassType As String, ByRef sCompanyIconNames As String) As String

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection

		Dim rsClient As ADODB.Recordset

		Dim sStep As String = ""
		Dim sHTML As String = ""
		Dim clsFormat As PhxPolenv.CHTMLGenerator
		' The ByRef argument is cleared before the Try, so the caller's variable never keeps an
		' earlier value, even when an exception escapes.
		sCompanyIconNames = ""
		Try
			sStep = "Getting profile information"
			Select Case sProfileClassType.ToUpper
				Case "I", "INDIVIDUAL"
					colADORSs = GetContact(lEntityID, lProfileID, "I")
				Case "G", "COMPANYGROUP"
					colADORSs = GetContact(lEntityID, lProfileID, "G")
				Case "K", "CONTACT", "O", "COMPANYNAIC", "SK", "SUBCONTACT", "KI", "CONTACTINDIVIDUAL", "V", "VENDOR", "B", "BANK"
					colADORSs = GetContact(lEntityID, lProfileID, "K")
				Case "C", "CLIENT"
					colADORSs = GetClient(lEntityID, lProfileID)
			End Select

			'EXEC TO GET ADO CONVERTION OF RECORDSETS FOR STORED PROCEDURE
			sStep = "Executing sql to get system templates"
			rsClient = MelviVan.CDatabase.GetUpdatableRecordSet(GetHTMLSystemTemplates(lEntityID), False)

			clsFormat = New PhxPolenv.CHTMLGenerator
			sStep = "Generating HTML"
			sHTML = clsFormat.GenerateHTML(CHTMLGenerator.enumHTML.HTML_PROFILE_SUMMARY, rsClient, colADORSs, sProfileClassType, "", False)

			State = "Get company Icon List"
			sCompanyIconNames = clsFormat.CompanyIconNames

		Catch Ex As Exception

			Throw New Exception("CClient.GetClient: Unable to create profile summary:" & vbCrLf & Ex.ToString)

		End Try


		Return sHTML


	End Function

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	'Function that creates the Overview summary for a client in HTML format, it will include basic client information, all its locations and
	'any involved people needed.  NOTE: that all modifers and unlisted people will be included in snapshot html
	'ARGUMENTS : Client ProfileID, Location ProfileID, Snapshot type, ActiveFilter flag
	'RETURNS : Overview tab in HTML
	Public Function GetSnapShotHTML(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sdtDate As String, ByVal sActiveFilter As String, ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection
		Dim rsClient As ADODB.Recordset
		Dim sStep As String = ""
		Dim sHTML As String = ""
		Dim sCompanyIconNames As String = ""
		Dim clsFormat As CHTMLGenerator
		Dim dr As System.Data.IDataReader
		Dim rs As ADODB.Recordset
		Dim clsPhxRV As New PhxLibS.CPhxParam
		Dim clsData As New MelviVan.CRPCBag

		Try

			' The snapshot uses its own procedure, sCln_GetSnapshot, rather than GetClient. All of
			' that procedure's result sets are gathered below and rendered with
			' HTML_CLIENT_SNAPSHOT.
			With objSQLCommand

				sStep = "Building command object"
				.CommandText = "sCln_GetSnapshot"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lEntityID
				.Parameters.Add("@ProfileID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lProfileID
				.Parameters.Add("@StartDt", SqlDbType.DateTime)
				' The date arrives as a string but is bound to a DateTime parameter, so it must be
				' text SQL Client can convert. An unconvertible string makes the execute call fail
				' and surfaces as the wrapped snapshot error.
				.Parameters(.Parameters.Count - 1).Value = sdtDate
				.Parameters.Add("@EmployeeID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iEmployeeID
			End With

			sStep = "Executing SQL"
			dr = mclsAgency.DatabaseProxy.ExecuteReader(objSQLCommand)

			Try

				sStep = "Converting to ADO classic recordset"
				' Every result set is kept, in order, one recordset each, as in GetClient.
				Do
					rs = CADOConverter.DataReaderToRecordset(dr)
					colADORSs.Add(rs)
				Loop While dr.NextResult

			Finally
				If dr IsNot Nothing Then
					dr.Dispose()
				End If
			End Try
			'EXEC TO GET ADO CONVERTION OF RECORDSETS FOR STORED PROCEDURE
			sStep = "Executing sql to get system templates"
			rsClient = MelviVan.CDatabase.GetUpdatableRecordSet(GetHTMLSystemTemplates(lEntityID), False)

			clsFormat = New PhxPolenv.CHTMLGenerator
			sStep = "Generating HTML"
			' The profile-class argument is empty for snapshots, and the active filter goes in the
			' fifth position. The last argument is the permission flag that
			' GetIndividualSummaryHTML computes; here it is always False.
			sHTML = clsFormat.GenerateHTML(CHTMLGenerator.enumHTML.HTML_CLIENT_SNAPSHOT, rsClient, colADORSs, "", sActiveFilter, False)

			State = "Get company Icon List"
			sCompanyIconNames = clsFormat.CompanyIconNames

			' The HTML goes first and the icon names second, matching the bag layout of
			' GetProfileSummary.
			clsData.AddString(sHTML)
			clsData.AddString(sCompanyIconNames)

			clsPhxRV.SerializeRPCBag(clsData)


		Catch Ex As Exception

			Throw New Exception("CClient.GetClient: Unable to create snap shot:" & vbCrLf & Ex.ToString)

		End Try


		Return clsPhxRV


	End Function


	''' <summary>
	''' Renders an individual's summary. It runs sCLN_GetIndividual into an ordered Collection,
	''' loads the template cache and checks whether the caller holds the mskAccFIN permission. That
	''' flag goes to the generator with HTML_INDIVIDUAL, and the plain HTML string is returned for
	''' HandleCall to serialize.
	''' </summary>
	Public Function GetIndividualSummaryHTML(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sProfileType As String, ByVal lOwnerID As Long) As String

		Dim objSQLCommand As New SqlCommand()
		Dim colADORSs As New Collection
		Dim rsClient As ADODB.Recordset
		Dim sStep As String = ""
		Dim sHTML As String = ""
		Dim clsFormat As PhxPolenv.CHTMLGenerator
		Dim clsPerm As PhxLibS.CPermission
		Dim sAC As String
		Dim rsACs As ADODB.Recordset
		Dim clsEncrypt As PhxLibS.CEncryption
		Dim lACCode As Integer
		Dim bFinUnlocked As Boolean

		Try


			With objSQLCommand

				sStep = "Building command object"
				.CommandText = "sCLN_GetIndividual"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lEntityID
				.Parameters.Add("@ProfileID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lProfileID
				.Parameters.Add("@ProfileType", SqlDbType.VarChar, 2)
				.Parameters(.Parameters.Count - 1).Value = sProfileType
				'needed parameter for Update Mode
				.Parameters.Add("@OwnerID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lOwnerID
			End With


			sStep = "Executing SQL"
			Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objSQLCommand)
				Try
					sStep = "Converting to ADO classic recordset"
					Dim rs As ADODB.Recordset
					Do
						rs = MelviVan.CADOConverter.DataReaderToRecordset(dr)
						colADORSs.Add(rs)
					Loop While dr.NextResult
				Finally
					If dr IsNot Nothing Then
						dr.Dispose()
					End If
				End Try

				'6.14.06 Corrected call to GetUpdatableRecordSet
				'EXEC TO GET ADO CONVERTION OF RECORDSETS FOR STORED PROCEDURE
				sStep = "Executing sql to get system templates"
				rsClient = CDatabase.GetUpdatableRecordSet(GetHTMLSystemTemplates(lEntityID), False)

				'6.14.06 Corrected call to CHTMLGenerator
				clsFormat = New PhxPolenv.CHTMLGenerator
				clsPerm = New PhxLibS.CPermission
				clsEncrypt = New PhxLibS.CEncryption

				' The access-control list for this entity and the employee field comes back as a
				' recordset whose ACList field holds encoded text. That text is decoded to a plain
				' string before CPermission can load it.
				rsACs = clsPerm.GetACLs(lEntityID, miEmployeeID, mclsAgency)

				sAC = rsACs.Fields("ACList").Value
				sAC = clsEncrypt.Decode(PhxLibS.CEncryption.enumDecodeMethod.edmString, sAC, -1).ToString()
				lACCode = -255

				clsPerm.Load(sAC, lACCode)
				' bFinUnlocked is True only when the check returns ePerm_Granted. Any other result
				' passes False to the generator.
				bFinUnlocked = clsPerm.GetPermission(PhxLibS.CPermission.ACLEnum.mskAccFIN) = PhxLibS.CPermission.ACLReturns.ePerm_Granted


				sStep = "Generating HTML"
				sHTML = clsFormat.GenerateHTML(CHTMLGenerator.enumHTML.HTML_INDIVIDUAL, rsClient, colADORSs, "", "", bFinUnlocked)


		Catch Ex As Exception

			Throw New Exception("CClient.GetClient: Unable to create Individual Symmary:" & vbCrLf & Ex.ToString)

		End Try


		Return sHTML

	End Function


	''' <summary>
	''' Shows the single-result pattern that most members below repeat. It builds a stored-procedure
	''' command, executes it through the proxy, converts the first result set into an ADO classic
	''' recordset and disposes the reader. Any later result sets are dropped with the reader.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetIndividualList(ByVal lngEntityID As Long, ByVal lngProfileID As Long, ByVal strProfileType As String) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

		Try

			With cmd

				strCommand = "Building command object"
				.CommandText = "sCLN_GetIndividualList"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngEntityID
				.Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngProfileID
				.Parameters.Add("@ProfileType", System.Data.SqlDbType.VarChar, 2)
				.Parameters(.Parameters.Count - 1).Value = strProfileType
			End With

			strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
			Try
				strCommand = "converting to ADO classic recordset"
				' Return evaluates the conversion before Finally runs. The reader is therefore
				' disposed only after the recordset has been built from it.
				Return CADOConverter.DataReaderToRecordset(dr)
			Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            ' The message carries Ex.ToString, which holds the underlying failure text and stack,
            ' behind the method name.
            Throw New Exception("CClient.GetIndividualList: Unable to retrieve Individual List:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    <System.CLSCompliant(False)> Public Function GetInvolvedClaims(ByVal lngEntityID As Long, ByVal lngProfileID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_LoadContactInvolvedClaims"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID
                .Parameters.Add("@Contact_ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetInvolvedClaims: Unable to retrieve Involved Claims List:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    <System.CLSCompliant(False)> Public Function GetPolicyList(ByVal lngEntityID As Long, ByVal lngProfileID As Long, ByVal iEmployeeID As Integer) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetPolicyList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmployeeID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetPolicyList: Unable to retrieve Policy List:" & vbCrLf & Ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Reads profile data through sCLN_ProfProfileGet for a numeric class type.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetProfile(ByVal lngEntityID As Long, ByVal lngProfileID As Long, ByVal intClassType As Integer) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_ProfProfileGet"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                ' TinyInt holds 0 to 255, so intClassType must stay in that range. A value such as
                ' 300 cannot be sent, and the call fails with the wrapped profile error.
                .Parameters.Add("@ClassType", System.Data.SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = intClassType
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetProfile: Unable to retrieve Profile Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

	''' <summary>
	''' Delegates to CProfile.GetAddressBook in display mode, passing lReturn through unchanged. The
	''' resulting Collection goes back to HandleCall as multiple recordsets.
	''' </summary>
	Public Function GetAddressBook(ByVal lEntityID As Long, ByVal lProfileID As Long, _
	ByVal sClassType As String, ByVal lReturn As Long) As Collection

		Dim clsProfile As CProfile

		Try
			'GET CLIENT-NAME PROFILE INFORMATION
			clsProfile = New CProfile(mclsAgency, miEmployeeID)

			Return clsProfile.GetAddressBook(lEntityID, lProfileID, sClassType, lReturn, CProfile.enumResultsMode.rmDisplay)


		Catch ex As Exception

			Throw New Exception("CClient.GetAddressBook: Unable to get AddressBook:" & vbCrLf & ex.ToString)

		End Try


	End Function

	''' <summary>
	''' Delegates to CProfile.GetSharedAddress and wraps any failure with this method's name.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetSharedAddressList(ByVal lEntityID As Long, ByVal lProfileID As Long) As ADODB.Recordset

		Dim clsProfile As CProfile

		Try
			'GET CLIENT-NAME PROFILE INFORMATION
			clsProfile = New CProfile(mclsAgency, miEmployeeID)

			Return clsProfile.GetSharedAddress(lEntityID, lProfileID)


		Catch ex As Exception

			Throw New Exception("CClient.GetSharedAddressList: Unable to get SharedAddressBook:" & vbCrLf & ex.ToString)

		End Try


	End Function


    ''' <summary>
    ''' Loads one claim by its ID within an entity, returning the first result set.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetClaim(ByVal lEntityID As Long, ByVal lClaimID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetClaim"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lEntityID
                .Parameters.Add("@ClaimID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lClaimID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetClaim: Unable to retrieve Claim Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Loads one policy by its ID within an entity, returning the first result set.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetPolicy(ByVal lEntityID As Long, ByVal lPolicyID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetPolicy"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lEntityID
                .Parameters.Add("@PolicyID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lPolicyID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetPolicy: Unable to retrieve Policy Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function


	''' <summary>
	''' Loads an individual's data with the same procedure as GetIndividualSummaryHTML, but returns
	''' the raw first result set instead of rendered HTML.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetIndividual(ByVal lngEntityID As Long, ByVal lngProfileID As Long, ByVal strProfileType As String, ByVal lngOwnerID As Long) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

		Try

			With cmd

				strCommand = "Building command object"
				.CommandText = "sCLN_GetIndividual"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngEntityID
				.Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngProfileID
				.Parameters.Add("@ProfileType", System.Data.SqlDbType.VarChar, 2)
				.Parameters(.Parameters.Count - 1).Value = strProfileType
				' A zero owner ID leaves @OwnerID out of the call entirely, so the procedure
				' receives no value for it. Any nonzero ID, including a negative one, is sent.
				If lngOwnerID <> 0 Then
					.Parameters.Add("@OwnerID", System.Data.SqlDbType.Int)
					.Parameters(.Parameters.Count - 1).Value = lngOwnerID
				End If
			End With

			strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
			Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

		Catch Ex As Exception

			Throw New Exception("CClient.GetIndividual: Unable to retrieve Individual Information:" & vbCrLf & Ex.ToString)

		End Try

	End Function

	<System.CLSCompliant(False)> Public Function GetCertificates(ByVal lngProfileID As Long) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

		Try

			With cmd

				strCommand = "Building command object"
				.CommandText = "sCERT_GetCertificates"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngProfileID
			End With

			strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertificates: Unable to retrieve Certificate Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Sends every certificate field to sCERT_SaveCertificate and returns the procedure's scalar as
    ''' a Long. Several sentinel inputs are turned into NULL first. HandleCall passes these
    ''' twenty-three values in signature order from Params(3) onward.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function SaveCertificate(ByVal lngCertificateID As Long, ByVal lngClientID As Long, _
                                                                 ByVal lngCertHolderID As Long, ByVal strPolicies As String, _
                                                                 ByVal lngCertificateFormID As Long, ByVal strDescriptionOfOperation As String, _
                                                                 ByVal strIssueDate As String, ByVal lngCancellationDays As Long, _
                                                                 ByVal blnAdditionalInsured As Boolean, ByVal strSpecialFields As String, _
                                                                 ByVal strDescription As String, ByVal strDateAdded As String, _
                                                                 ByVal strAddedBy As String, ByVal lngTFDocumentID As Long, _
                                                                 ByVal strCertHolderDisplayAddress As String, ByVal strCertHolderFullAddress As String, _
                                                                 ByVal strPolicyIDs As String, ByVal blnDelete As Boolean, _
                                                                 ByVal contactName As String, ByVal signatureID As String, _
                                                                 ByVal signature_TFDocumentID As String, ByVal contact_EmployeeID As String, _
                                                                 ByVal attention As String) As Long


        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_SaveCertificate"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngClientID
                .Parameters.Add("@CertHolderID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertHolderID
                ' Each VarChar size caps what SQL Client sends for that field, and longer text is
                ' cut to the declared length. For example, a 600-character policy list keeps its
                ' first 500.
                .Parameters.Add("@Policies", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = strPolicies
                .Parameters.Add("@CertificateFormID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateFormID
                .Parameters.Add("@DescriptionOfOperation", SqlDbType.VarChar, 5000)
                .Parameters(.Parameters.Count - 1).Value = strDescriptionOfOperation

                .Parameters.Add("@IssueDate", SqlDbType.DateTime)
                ' An empty string is sent as NULL. Any other text must convert to a date, or the
                ' execute call fails.
                If strIssueDate = String.Empty Then
                    .Parameters(.Parameters.Count - 1).Value = System.DBNull.Value
                Else
                    .Parameters(.Parameters.Count - 1).Value = strIssueDate
                End If

                .Parameters.Add("@CancellationDays", SqlDbType.Int)
                ' Zero is a valid count and is sent as 0. Only a negative value, such as -1,
                ' becomes NULL.
                If lngCancellationDays >= 0 Then
                    .Parameters(.Parameters.Count - 1).Value = lngCancellationDays
                Else
                    .Parameters(.Parameters.Count - 1).Value = System.DBNull.Value
                End If

                .Parameters.Add("@AdditionalInsured", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = blnAdditionalInsured

                .Parameters.Add("@SpecialFields", SqlDbType.VarChar, 4000)
                .Parameters(.Parameters.Count - 1).Value = strSpecialFields
                .Parameters.Add("@Description", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = strDescription
                .Parameters.Add("@DateAdded", SqlDbType.DateTime)

                ' When no date is given, the current local time of this server is sent rather than
                ' NULL, unlike the issue date above.
                If strDateAdded = String.Empty Then
                    .Parameters(.Parameters.Count - 1).Value = Now
                Else
                    .Parameters(.Parameters.Count - 1).Value = strDateAdded
                End If

                .Parameters.Add("@AddedBy", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = strAddedBy

                .Parameters.Add("@TFDocumentID", SqlDbType.Int)
                ' Only positive document IDs are sent. Zero and negative values both become NULL.
                If lngTFDocumentID > 0 Then
                    .Parameters(.Parameters.Count - 1).Value = lngTFDocumentID
                Else
                    .Parameters(.Parameters.Count - 1).Value = System.DBNull.Value
                End If

                .Parameters.Add("@CertHolderDisplayAddress", SqlDbType.VarChar, 64)
                .Parameters(.Parameters.Count - 1).Value = strCertHolderDisplayAddress
                .Parameters.Add("@CertHolderFullAddress", SqlDbType.VarChar, 250)
                .Parameters(.Parameters.Count - 1).Value = strCertHolderFullAddress
                .Parameters.Add("@PolicyIDs", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = strPolicyIDs
                ' blnDelete is sent as the @IsDelete bit together with the full set of fields, not
                ' in place of them.
                .Parameters.Add("@IsDelete", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = blnDelete

                .Parameters.Add("@ContactName", SqlDbType.VarChar, 200)
                .Parameters(.Parameters.Count - 1).Value = contactName
                .Parameters.Add("@SignatureID", SqlDbType.VarChar, 200)
                .Parameters(.Parameters.Count - 1).Value = signatureID
                .Parameters.Add("@Signature_TFDocumentID", SqlDbType.VarChar, 200)
                .Parameters(.Parameters.Count - 1).Value = signature_TFDocumentID
                .Parameters.Add("@Contact_EmployeeID", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = contact_EmployeeID
                .Parameters.Add("@Attention", SqlDbType.VarChar, 60)
                .Parameters(.Parameters.Count - 1).Value = attention
            End With

            strCommand = "Executing SQL"
            ' CLng turns an empty scalar into 0 but throws on a NULL value. That failure is
            ' wrapped as a save error.
            Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))


        Catch Ex As Exception

            Throw New Exception("CClient.SaveCertificates: Unable to Save Certificate Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Returns certificate data. Whether it is treated as a template depends only on whether
    ''' strTemplateString is non-empty.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetCertificateInfo(ByVal lngCertificateID As Long, ByVal strTemplateString As String) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sPOL_GetCertificateInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateID
                .Parameters.Add("@IsTemplate", System.Data.SqlDbType.Bit)
                ' Only the length is tested: "x" or any other non-empty text sends True, and an
                ' empty string sends False. Nothing would throw on .Length and be wrapped as a
                ' retrieval error.
                .Parameters(.Parameters.Count - 1).Value = strTemplateString.Length > 0
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertificateInfo: Unable to retrieve Certificate Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Checks for a certificate row that already has a document ID, using a parameterized ad hoc
    ''' query against the Certificate table instead of a stored procedure.
    ''' </summary>
    Public Function HasCertificateBeenSaved(ByVal lngCertificateID As Long) As Boolean

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try
            With cmd
                strCommand = "Building command object"
                .CommandText = "SELECT 1 FROM Certificate WHERE CertificateID = @CertificateID AND TFDocumentID IS NOT NULL"
                .CommandType = CommandType.Text
                .Parameters.Add("@CertificateID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateID
            End With

            strCommand = "Executing SQL"
            ' The query returns 1 when a match exists and no row otherwise. Under Option Strict
            ' Off an empty scalar compares as 0, so the method returns False in that case.
            Return mclsAgency.DatabaseProxy.ExecuteScalar(cmd) > 0
        Catch ex As Exception
            Throw New Exception("CClient.HasCertificateBeenSaved: Unable to determine if Certificate has been saved:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the AUTO policy ID that the procedure finds for a certificate. The scalar converts
    ''' implicitly to Long, which turns an empty result into 0 and makes a NULL value throw.
    ''' </summary>
    Public Function GetCertificateAUTOPolicyID(ByVal lngCertificateID As Long) As Long

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try
            With cmd
                strCommand = "Building command object"
                .CommandText = "sCERT_GetAUTOPolicyIDFromCertificate"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateID
            End With

            strCommand = "Executing SQL"
            Return mclsAgency.DatabaseProxy.ExecuteScalar(cmd)

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertificateAUTOPolicyID: Unable to retrieve AUTO Policy Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Fetches the data used to fill a certificate form. The request can be narrowed by vehicle,
    ''' vehicle header, and location and sub-location ID strings, with flags for enterprise and
    ''' template mode.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetCertificateFormInfo(ByVal CertificateID As Long, ByVal strEnterprise As String, ByVal IsTemplate As Boolean, ByVal lngVehicleID As Long, ByVal lngXSetHeaderID As Long, ByVal strLocations As String, ByVal strSubLocations As String) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sFORM_GetCertificateInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CertificateID
                .Parameters.Add("@Enterprise", System.Data.SqlDbType.Bit)
                ' CInt converts the enterprise text before it is bound as a bit: "0" sends false
                ' and "1" sends true. Non-numeric text throws here, before the call.
                .Parameters(.Parameters.Count - 1).Value = CInt(strEnterprise)
                .Parameters.Add("@Template", System.Data.SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = IsTemplate
                .Parameters.Add("@XSetVehicleID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngVehicleID
                .Parameters.Add("@XSetVehicleHeaderID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngXSetHeaderID

                ' The location and sub-location ID strings are each capped at 100 characters.
                .Parameters.Add("@XSetLocationIDs", System.Data.SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = strLocations
                .Parameters.Add("@XSetSubLocationIDs", System.Data.SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = strSubLocations
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertificateFormInfo: Unable to retrieve Certificate Form Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Passes a policy ID list string of at most 100 characters to sCERT_GetLatestPolicyIDandNo and
    ''' returns the first result set.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetLatestPolicyIDAndNo(ByVal strPolicyIDs As String) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_GetLatestPolicyIDandNo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@Policies", System.Data.SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = strPolicyIDs
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetLatestPolicyIDAndNo: Unable to retrieve list of Policies:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Builds mailing-label address rows for a list of profile IDs within an entity. The three
    ''' preference integers are passed through unchanged.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetMailingLabelAddressInfo(ByVal intEntityID As Integer, ByVal strProfileIDs As String, ByVal intUserPreference1 As Integer, ByVal intUserPreference2 As Integer, ByVal intUserPreference3 As Integer) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sSYS_SelMailingLabelAddressInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                ' Text has no fixed length limit, so long ID lists are not cut the way a sized
                ' VarChar would cut them.
                .Parameters.Add("@ProfileIDList", System.Data.SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = strProfileIDs
                .Parameters.Add("@UserPref1", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intUserPreference1
                .Parameters.Add("@UserPref2", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intUserPreference2
                .Parameters.Add("@UserPref3", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intUserPreference3
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetMailingLabelAddressInfo: Unable to retrieve Address Information:" & vbCrLf & Ex.ToString)

        End Try


    End Function

    ''' <summary>
    ''' Returns the comments for a profile of the given type, with the employee ID supplied by the
    ''' caller.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetCommentList(ByVal intEntityID As Integer, ByVal lngProfileID As Long, ByVal strProfileType As String, ByVal iEmployeeID As Integer) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetCommentList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("@ProfileType", System.Data.SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = strProfileType
                .Parameters.Add("@EmployeeID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmployeeID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCommentList: Unable to retrieve Comment List:" & vbCrLf & Ex.ToString)

        End Try

    End Function
    ''' <summary>
    ''' Returns the sub-contacts of a profile of the given type through sCLN_GetSubContactList.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetSubContactList(ByVal intEntityID As Integer, ByVal lngProfileID As Long, ByVal strProfileType As String) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetSubContactList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("@ProfileType", System.Data.SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = strProfileType
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetSubContactList: Unable to retrieve Sub Contact List:" & vbCrLf & Ex.ToString)

        End Try


    End Function

    ''' <summary>
    ''' Returns the documents for a profile, optionally filtered by a date range, the hidden flag
    ''' and a category. Every result set is collected, in order, as GetClient does.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetDocumentList(ByVal iEntityID As Integer, ByVal lProfileID As Long, ByVal sProfileType As String, ByVal sStartDt As String, ByVal sEndDt As String, ByVal bShowHidden As Boolean, ByVal TFCategoryID As Integer) As Collection

        Dim objSQLCommand As New SqlCommand()
        Dim colADORSs As New Collection
        Dim sStep As String = String.Empty

        Dim objDataReader As System.Data.IDataReader
        Dim rsDocumentList As ADODB.Recordset

        Try

            With objSQLCommand

                sStep = "Building command object"
                .CommandText = "sCLN_GetDocumentList"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@ProfileType", SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = sProfileType
                .Parameters.Add("@RefID", SqlDbType.Int)
                ' For this procedure the profile ID is bound to @RefID.
                .Parameters(.Parameters.Count - 1).Value = lProfileID
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                ' IsDate decides for each end of the range. An empty or unparseable string goes as
                ' NULL, so either end can be left open. IIf evaluates both branches, which does no
                ' harm here because neither has side effects.
                .Parameters(.Parameters.Count - 1).Value = IIf(IsDate(sStartDt), sStartDt, DBNull.Value)
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(IsDate(sEndDt), sEndDt, DBNull.Value)
                .Parameters.Add("@ShowHidden", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = bShowHidden
				.Parameters.Add("@TFCategoryID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = TFCategoryID

			End With

			sStep = "Executing SQL"
			objDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objSQLCommand)

			Try

				sStep = "Converting to ADO classic recordset"
				Do
					rsDocumentList = CADOConverter.DataReaderToRecordset(objDataReader)
					colADORSs.Add(rsDocumentList)
				Loop While objDataReader.NextResult

			Finally
				If objDataReader IsNot Nothing Then
					objDataReader.Dispose()
				End If
			End Try

		Catch Ex As Exception
			Throw New Exception("CClient.GetClient: Unable to getClient:" & vbCrLf & Ex.ToString)
		End Try

		Return colADORSs

	End Function

	''' <summary>
	''' Returns the history for a profile of the given reference type. No entity ID is sent.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetHistory(ByVal lngProfileID As Long, ByVal strProfileType As String, ByVal strStartDate As String, ByVal strEndDate As String) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sHIST_GetHistory"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("@RefType", System.Data.SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = strProfileType
                .Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime)
                ' Date handling matches GetDocumentList: text that is not a date becomes NULL,
                ' leaving that end of the range open.
                .Parameters(.Parameters.Count - 1).Value = IIf(IsDate(strStartDate), strStartDate, DBNull.Value)
                .Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(IsDate(strEndDate), strEndDate, DBNull.Value)
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetHistory: Unable to retrieve History:" & vbCrLf & Ex.ToString)

        End Try

    End Function


	<System.CLSCompliant(False)> Public Function GetLinks(ByVal lngEntityID As Long, ByVal lngProfileID As Long, ByVal intClassType As Integer, ByVal employeeID As Integer) As ADODB.Recordset


		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_ProfLinksGet"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("@ClassType", System.Data.SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = intClassType
                .Parameters.Add("@EmployeeID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = employeeID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetLinks: Unable to retrieve History:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Lists the unique data for a profile through sCLN_GetUniqueDataList.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetUniqueData(ByVal lngEntityID As Long, ByVal lngProfileID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetUniqueDataList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID
                .Parameters.Add("@ProfileID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetUniqueData: Unable to retrieve Unique Data:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Creates a certificate template from a form ID, a name of at most 50 characters and a client
    ''' profile. It returns the procedure's scalar as a Long.
    ''' </summary>
    Public Function AddTemplate(ByVal lngCertificateFormID As Long, ByVal strName As String, ByVal lngClientProfileID As Long) As Long

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_AddTemplate"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateFormID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateFormID
                .Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = strName
                .Parameters.Add("@ClientID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngClientProfileID
            End With

            strCommand = "Executing SQL"
            Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))

        Catch Ex As Exception

            Throw New Exception("CClient.AddTemplate: Unable to Add Certificate Template:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    Public Function DeleteTemplate(ByVal lngCertificateTemplateID As Long) As Long

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_DeleteTemplate"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@CertificateFormID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngCertificateTemplateID
            End With

            strCommand = "Executing SQL"
            Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))

        Catch Ex As Exception

            Throw New Exception("CClient.DeleteTemplate: Unable to Delete Certificate Template:" & vbCrLf & Ex.ToString)

        End Try

    End Function


	Private Function HasAttachments(ByVal iClientId As Integer) As Integer


		Dim cmd As New SqlCommand()


		Try

			Dim returnVal As Integer

			'LOAD AND CALL STORED PROC
			With cmd
				.CommandType = CommandType.StoredProcedure
				.CommandText = "sPOL_CheckClientHasAttachments"

				.Parameters.Add("@ClientID", SqlDbType.Int)
				.Parameters("@ClientID").Value = iClientId
				.Parameters("@ClientID").Direction = ParameterDirection.Input

				.Parameters.Add("@ClientDelete", SqlDbType.Bit)
				.Parameters("@ClientDelete").Direction = ParameterDirection.Output

				mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

				' Worked cases: a bit of 0 gives returnVal 0 and a result of 1. A bit of 1 gives a
				' result of 0. NULL sets returnVal to 1, so it also gives 0.
				If IsDBNull(.Parameters("@ClientDelete").Value) Then
					returnVal = 1
				Else
					' Output parameter values can be read only after execution, which is why this
					' check follows the ExecuteNonQuery call.
					returnVal = .Parameters("@ClientDelete").Value
				End If

                ' The command is disposed before returning. The Finally only clears the local
                ' reference.
                .Dispose()

				If returnVal = 0 Then
					Return 1
				Else
					Return 0
				End If

			End With


		Catch ex As Exception
			Throw New Exception("CClient.CheckLock: Error checking if the client has attachments:" & vbCrLf & ex.ToString)
		Finally
			cmd = Nothing
		End Try


	End Function


	''' <summary>
	''' Returns the attachment rows for a client using a classic ADODB command, whereas most members
	''' here use SqlCommand.
	''' </summary>
	Private Function GetAttachments(ByVal iClientId As Integer) As ADODB.Recordset


		Dim cmd As New ADODB.Command
		Dim rs As ADODB.Recordset


		Try

			With cmd
				With cmd
					.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
					.CommandText = "sPOL_GetClientAttachments"
					' Size 0 is passed because adInteger is a fixed-length type.
					.Parameters.Append(.CreateParameter("@ClientId", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iClientId))


				End With
			End With
			rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)

			Return rs


		Catch ex As Exception
			Throw New Exception("CClient.GetAttachments: Error retrieving policy attachments:" & vbCrLf & ex.ToString)
		Finally
			cmd = Nothing
			' Clearing the local in Finally does not affect the reference that Return has already
			' handed to the caller.
			rs = Nothing
		End Try


	End Function


	Private Function Delete(ByVal iClientId As Integer) As Integer


		Dim cmd As New SqlCommand()
		Dim returnVal As Integer
		Dim vReturnSuccess As Integer = 1
		Dim vReturnFail As Integer = 0


		Try

			'LOAD AND CALL STORED PROC
			With cmd
				.CommandType = CommandType.StoredProcedure
				.CommandText = "sPOL_DeleteClient"

				.Parameters.Add("@ClientID", SqlDbType.Int)
				.Parameters("@ClientID").Value = iClientId
				.Parameters("@ClientID").Direction = ParameterDirection.Input

				' SmallInt holds values up to 32767. A larger employee ID makes the call fail, and
				' the method then returns 0.
				.Parameters.Add("@LastUpdatedBy", SqlDbType.SmallInt)
				.Parameters("@LastUpdatedBy").Value = miEmployeeID
				.Parameters("@LastUpdatedBy").Direction = ParameterDirection.Input

				' The affected-row count is ignored; any call that completes counts as success.
				mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

				.Dispose()

                returnVal = vReturnSuccess

				Return returnVal


			End With



		Catch ex As Exception
            returnVal = vReturnFail
		Finally
			cmd = Nothing
		End Try

		Return returnVal

	End Function



	''' <summary>
	''' Delegates to CMove.MoveClient with this instance's agency. The employee and the comment flag
	''' come from the caller, not from the field.
	''' </summary>
	Public Sub MoveClient(ByVal iSourceProfileID As Integer, ByVal iTargetProfileID As Integer, ByVal iEmployeeID As Integer, ByVal iCommentFlag As Integer)


		CMove.MoveClient(mclsAgency, iSourceProfileID, iTargetProfileID, iEmployeeID, iCommentFlag)


	End Sub


	''' <summary>
	''' Delegates to CMove.MoveDocument with this instance's agency. HandleCall supplies the target
	''' object type as an Integer that converts implicitly to enumObjectTypes.
	''' </summary>
	Public Sub MoveDocument(ByVal iTFDocumentID As Integer, ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As PhxLibS.enumObjectTypes, ByVal iEmployeeID As Integer, ByVal iTargetProfileID As Integer)

		CMove.MoveDocument(mclsAgency, iTFDocumentID, iTargetObjectID, eTargetObjectType, iEmployeeID, iTargetProfileID)


	End Sub


    ''' <summary>
    ''' Delegates to CMove.MoveNote, passing the target type as a plain Integer.
    ''' </summary>
    Public Sub MoveNote(ByVal iNoteID As Integer, ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As Integer, ByVal iEmployeeID As Integer, ByVal iTargetProfileID As Integer)

        CMove.MoveNote(mclsAgency, iNoteID, iTargetObjectID, eTargetObjectType, iEmployeeID, iTargetProfileID)


    End Sub

	''' <summary>
	''' Delegates to CMove.MoveIndivudal, passing the source and target object types and the owner
	''' ID.
	''' </summary>
	Public Sub MoveIndividual(ByVal iIndividualID As Integer, ByVal eSourceObjectType As Integer, ByVal iOwnerID As Integer, ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As Integer, ByVal iEmployeeID As Integer)

		CMove.MoveIndivudal(mclsAgency, iIndividualID, eSourceObjectType, iOwnerID, iTargetObjectID, eTargetObjectType, iEmployeeID)

	End Sub

	Private Function GetOwnerRefID(ByVal intEntityID As Integer, ByVal lngProfileID As Long, ByVal strClassType As String) As Long

		Dim objSQLCommand As New SqlCommand()
		Dim strStep As String = String.Empty
		Dim lngReturnValue As Long = 0

		Try

			With objSQLCommand

				strStep = "building command object"
				.CommandText = "sSYS_GetOwnerRefID"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = intEntityID
				.Parameters.Add("@ID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngProfileID
				.Parameters.Add("@IDType", SqlDbType.VarChar, 2)
				.Parameters(.Parameters.Count - 1).Value = strClassType

				.Parameters.Add("@OwnerID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

				.Parameters.Add("@RefID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

				strStep = "executing SQL"
				mclsAgency.DatabaseProxy.ExecuteNonQuery(objSQLCommand)

				If IsDBNull(.Parameters("@OwnerID").Value) Then
					lngReturnValue = 0
				Else
					' This read follows ExecuteNonQuery because output parameters are filled only
					' once execution completes.
					lngReturnValue = CLng(.Parameters("@OwnerID").Value)
				End If

				.Dispose()

			End With

			Return lngReturnValue


		Catch ex As Exception
			Throw New Exception("CClient.GetOwnerRefID: Unable to retrieve Owner Reference ID:" & vbCrLf & ex.ToString)

		End Try


	End Function


	''' <summary>
	''' Returns profile data for a list of IDs of one type through sLE_Profile_Get. The ID list is
	''' sent as Text without a length cap.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetProfileForLE(ByVal lngEntityID As Long, ByVal strProfileType As String, ByVal strIDList As String) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

		Try

			With cmd

				strCommand = "Building command object"
				.CommandText = "sLE_Profile_Get"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = lngEntityID
				' Unlike the other profile-type parameters in this class, this one is fixed-length
				' Char(2) rather than VarChar.
				.Parameters.Add("@ProfileType", System.Data.SqlDbType.Char, 2)
				.Parameters(.Parameters.Count - 1).Value = strProfileType
				.Parameters.Add("@IDList", System.Data.SqlDbType.Text)
				.Parameters(.Parameters.Count - 1).Value = strIDList
			End With

			strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
			Try
				strCommand = "converting to ADO classic recordset"
				Return CADOConverter.DataReaderToRecordset(dr)
			Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetProfileForLE: Unable to retrieve Profile Information for Letter Editor:" & vbCrLf & Ex.ToString)

        End Try

    End Function

	''' <summary>
	''' Looks up city and state for a ZIP code through sCLN_GetCityState.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetCityState(ByVal strZipCode As String) As ADODB.Recordset

		Dim cmd As New System.Data.SqlClient.SqlCommand
		Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_GetCityState"
                .CommandType = CommandType.StoredProcedure
                ' The VarChar of length 5 means only the first five characters are sent. A
                ' nine-digit input such as 123456789 is looked up as 12345.
                .Parameters.Add("@ZipCode", System.Data.SqlDbType.VarChar, 5)
                .Parameters(.Parameters.Count - 1).Value = strZipCode
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCityState: Unable to retrieve City/State Information:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Returns email rows for an email class type name and ID, with a flag that marks certificate
    ''' use.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetEmailByType(ByVal iEntityID As Integer, ByVal sEmailClassType As String, ByVal iEmailClassTypeID As Integer, ByVal bIsCertificate As Boolean) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim sStep As String = String.Empty

        Try

            With cmd

                sStep = "Building command object"
                .CommandText = "sCLN_GetEmailByType"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@EmailClassType", System.Data.SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sEmailClassType
                .Parameters.Add("@EmailClassTypeID", System.Data.SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmailClassTypeID
                .Parameters.Add("@IsCertificate", System.Data.SqlDbType.Bit)
                ' Convert.ToInt32 maps True to 1 and False to 0 for the bit parameter.
                .Parameters(.Parameters.Count - 1).Value = Convert.ToInt32(bIsCertificate)
            End With

            sStep = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                sStep = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetEmailByType: Unable to retrieve email list:" & vbCrLf & Ex.ToString)

        End Try

    End Function

    <System.CLSCompliant(False)> Public Function SaveDocumentDescription(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal iTFDocumentID As Integer, ByVal sDescription As String) As Long
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try
            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_SaveDocumentDescription"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileID
                .Parameters.Add("@TFDocumentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iTFDocumentID
                .Parameters.Add("@Description", SqlDbType.VarChar, 255)
                .Parameters(.Parameters.Count - 1).Value = sDescription
            End With

            strCommand = "Executing SQL"
            Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))


        Catch Ex As Exception

            Throw New Exception("CClient.SaveDocumentDescription: Unable to Save Document Description:" & vbCrLf & Ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Sends the grid data as Text to sCLN_SaveDocumentHideInd, together with the employee field,
    ''' and returns the scalar as a Long.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function SaveDocumentHideInd(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sGridData As String) As Long
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try
            With cmd

                strCommand = "Building command object"
                .CommandText = "sCLN_SaveDocumentHideInd"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileID
                .Parameters.Add("@GridData", SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = sGridData
            End With

            strCommand = "Executing SQL"
            Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))


        Catch Ex As Exception

            Throw New Exception("CClient.SaveDocumentHideInd: Unable to Save Document HideInd:" & vbCrLf & Ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Returns the certificate holders for a set of form IDs and a client, optionally including
    ''' retired ones.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetCertHolderList(ByVal iEntityID As Integer, ByVal sCertificateFormIDs As String, ByVal iClientID As Integer, ByVal bIncludeRetired As Boolean) As ADODB.Recordset
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_GetCertHolderList"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                ' With no size given, SQL Client sizes the VarChar from the value, so the form ID
                ' list is not cut.
                .Parameters.Add("@CertificateFormIDs", SqlDbType.VarChar)
                .Parameters(.Parameters.Count - 1).Value = sCertificateFormIDs
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID
                .Parameters.Add("@IncludeRetired", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = Convert.ToInt32(bIncludeRetired)
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertHolderList: Unable to retrieve Cert Holder list:" & vbCrLf & Ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Returns the client information used for certificates, by entity and profile.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetCertClientInfo(ByVal iEntityID As Integer, ByVal lProfileID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_GetCertClientInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lProfileID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetCertClientInfo: Unable to retrieve Certificate Client Info:" & vbCrLf & Ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Returns the locations and vehicles tied to a certificate within an entity.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function GetLocationsAndVehicles(ByVal iEntityID As Integer, ByVal lCertificateID As Long) As ADODB.Recordset

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim strCommand As String = String.Empty

        Try

            With cmd

                strCommand = "Building command object"
                .CommandText = "sCERT_GetLocationsAndVehicles"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("@CertificateID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lCertificateID
            End With

            strCommand = "Executing SQL"
            Dim dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                strCommand = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch Ex As Exception

            Throw New Exception("CClient.GetLocationsAndVehicles: Unable to get locations and vehicles for certificate" & vbCrLf & Ex.ToString)

        End Try
    End Function

	''' <summary>
	''' Runs sCLN_GetClaimList as a plain SQL string with the three numbers appended and opens the
	''' result as an ADO recordset. For example, entity 5, profile 12 and employee 3 give exec
	''' sCLN_GetClaimList 5,12,3.
	''' </summary>
	<System.CLSCompliant(False)> Public Function GetClaimList(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal iEmployeeID As Integer) As ADODB.Recordset

		Dim sSQL As String
        sSQL = "exec sCLN_GetClaimList " & lEntityID & "," & lProfileID & "," & iEmployeeID

        Try
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        Catch ex As Exception
            Throw New Exception("CClient.GetClaimList: " & _
                          "Unable to get Get claim list:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Saves the unique data string for a profile. Empty input returns Nothing without a database
    ''' call; otherwise the procedure's result is returned as a recordset.
    ''' </summary>
    <System.CLSCompliant(False)> Public Function SaveUniqueData(ByVal lEntityID As Long, ByVal lProfileID As Long, ByVal sData As String) As ADODB.Recordset
        Dim sSQL As String = ""

        Try

            If sData.Length = 0 Then Return Nothing

            ' Single quotes in the data are doubled so the value stays inside one SQL literal,
            ' while the IDs are appended as bare numbers.
            sSQL = "exec dbo.sCLN_SaveUniqueData " & lEntityID & "," & lProfileID & ",'" & Replace(sData, "'", "''") & "'"
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

        Catch ex As Exception
            Throw New Exception("CClient.saveUniqueData: Unable to save UniqueData:" & vbCrLf & ex.ToString)

        End Try


    End Function


End Class
