Imports System.IO
Imports ZENNEZO
Imports PHX = PhxLibS
Imports SNU = MelviVan


<CLSCompliant(False)> Public Class CPolicy
    Implements PhxLibS.IPhxHandler

    Private Const OBJTYPE As Integer = 12000
    Private Const CLASS_NAME As String = "CPolicy"
    Private Const AL3_STRUCT_PROCESS_NAME As String = "AL3Struct"
    ''' <summary>
    ''' Stylesheet paths in the %DataPath% form that built summaries carry. The seven-argument
    ''' GetPolicySummary overload swaps these for the site-relative paths in the next constants.
    ''' </summary>
    Private Const GARRATIX_SCREEN_CSS As String = "%DataPath%\STYLES\Phoenix.css"
    Private Const PXESITE_SCREEN_CSS As String = "/GARRATIXSite/Content/Policy Summary.css"
    Private Const GARRATIX_PRINT_CSS As String = "%DataPath%\STYLES\PhoenixPrint.css"
    Private Const PXESITE_PRINT_CSS As String = "/GARRATIXSite/Content/PhoenixPrint.css"
    Private Const GARRATIX_IVANS_LOGO As String = "%DataPath%\Icons\IvansLogo.jpg"
    Private Const PXESITE_IVANS_LOGO As String = "/GARRATIXSite/Content/images/icons/IvansLogo.jpg"
    ''' <summary>
    ''' Fallback image written into the ImagePath and TSImagePath fields of the company-group icon
    ''' row when FetchImage finds no file for them.
    ''' </summary>
    Private Const GARRATIX_WEBLINK_LOGO As String = "%DataPath%\IMAGES\weblink1.gif"
    Private Const PXESITE_WEBLINK_LOGO As String = "/GARRATIXSite/Content/images/GARRATIX/weblink1.gif"

    ''' <summary>
    ''' Agency context, set at the start of every HandleCall and by Initialize. Every helper reads
    ''' its DatabaseProxy, ProcessManager, directory and path resolution from here, so a public
    ''' method called outside HandleCall needs Initialize first.
    ''' </summary>
    Private mclsAgency As PHX.CAgency
    Private miEmployeeId As Integer
    ''' <summary>
    ''' Shared policy object, rebuilt on each call. SetActivityStatus, GetInterfaceRequestForm and
    ''' ConvXMLXSET use it, while most other helpers build their own PhxPolenv.CPolicy with the same
    ''' agency and employee.
    ''' </summary>
    Private mclsPolicy As PhxPolenv.CPolicy
    ''' <summary>
    ''' Policy configuration read from the agency on each call. ConvAl3ToXset, ConvXMLXSET and
    ''' ConvXSETToAL3 take their node definition from it, and the mtGetAL3Struct case takes the AL3
    ''' structure from it.
    ''' </summary>
    Private mclsPolConfig As PHXPolicyCfg.CPolConfig

    ''' <summary>
    ''' Entry point for a numbered request. It resets the four fields from the caller's context and,
    ''' when parameter 2 holds bytes, wraps it in an RPC bag. It then branches on MethodType. Each
    ''' case reads its arguments either from Params items, starting at item 2, or from the bag in a
    ''' fixed order. It calls one helper and writes the result into a new CPhxParam. Exceptions not
    ''' caught by a helper pass straight to the caller.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PHX.CPhxMethod, _
        ByVal clsAgency As PHX.CAgency, ByVal iEmployeeId As Integer) As PHX.CPhxParam _
        Implements PhxLibS.IPhxHandler.HandleCall

        Dim objParam As Object
        Dim clsColl As Collection
        Dim clsCodesColl As Collection
        Dim clsPrePolicyColl As Collection
        Dim clsSerPar As PHX.CPhxParam
        Dim clsBag As SNU.CRPCBag = Nothing

        ' The fields are overwritten on each call. The instance therefore always works for the
        ' agency and employee of the latest request, and nothing else carries over between calls.
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId
        mclsPolicy = New PhxPolenv.CPolicy(mclsAgency, iEmployeeId)
        mclsPolConfig = mclsAgency.PolicyConfig.getPolConfig

        ' Parameter 2 is decoded here with True and again with False in many cases below. A bag is
        ' built only when it yields a byte array; otherwise clsBag stays Nothing. The bag-reading
        ' cases, such as mtGetPolicyAsAL3 or mtSetActivityStatus, therefore need the client to
        ' send parameter 2 as bytes.
        If clsMethod.Params.Count >= 2 Then
            objParam = clsMethod.Params.Item(2).DeSerializeParamData(True)
            If TypeOf (objParam) Is Byte() Then
                Dim bytaData() As Byte = objParam
                Dim clsNewBag As New SNU.CRPCBag(bytaData)
                objParam = bytaData
                clsBag = clsNewBag
            End If
        End If
        ' One result parameter per call. Each Case branch makes one serialize call into it, and it
        ' is returned at the end.
        clsSerPar = New PHX.CPhxParam

        Dim oLimClass As PHX.CPhxMethod
        oLimClass = clsMethod
        ' The number is matched against the private enumMethodType below. Its values are the
        ' method numbers clients send.
        Select Case oLimClass.MethodType
            Case enumMethodType.mtBeginCopyPolicy
                ' Queues the copy and returns the request ID as text. The client then polls
                ' mtGetTaskStatus and mtGetTaskResults with that key.
                clsSerPar.SerializeStringParam( _
                    BeginCopyPolicy( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False)))
            Case enumMethodType.mtGetHistoricalPolicy
                clsSerPar.SerializeRecordsetParam( _
                    GetHistoricalPolicy( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))
            ' Clients may leave out the fourth parameter. With fewer than four parameters, False
            ' is passed as bWantXML; otherwise parameter 4 is passed through.
            Case enumMethodType.mtCompareToCurrent
                If oLimClass.Params.Count < 4 Then
                    clsSerPar.SerializeStringParam( _
                    CompareToCurrent( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False), _
                        False))
                Else
                    clsSerPar.SerializeStringParam( _
                    CompareToCurrent( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False), _
                        oLimClass.Params.Item(4).DeSerializeParamData(False)))
                End If
            ' Parameter 2 is the LOB code and parameter 3 the header recordset. The collection
            ' returned by PhxPolenv.CPolicy.CreateNewPolicy is sent as a recordset parameter.
            Case enumMethodType.mtPolicyNew
                clsColl = CreateNewPolicy( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False))
                clsSerPar.SerializeRecordsetParam(clsColl)
            ' The arguments are agency ID, client ID and tracking ID, in that order. The reply is
            ' a collection holding the header recordset under the key POLICYHEADER.
            Case enumMethodType.mtPrePolicy ' 12000,6
                clsPrePolicyColl = GetPrePolicyInfo( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False))
                clsSerPar.SerializeRecordsetParam(clsPrePolicyColl)
            ' Six positional values map to FetchCodes' LOB, subline, state, company, source and
            ' code-name arguments. All six items are read here, so a client sending fewer fails on
            ' Item rather than getting the optional defaults.
            Case enumMethodType.mtFetchCodes ' 12000,7
                clsCodesColl = FetchCodes( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False), _
                    oLimClass.Params.Item(6).DeSerializeParamData(False), _
                    oLimClass.Params.Item(7).DeSerializeParamData(False))
                clsSerPar.SerializeRecordsetParam(clsCodesColl)
            ' Unlike mtPolicySave, this only queues the save and returns a request ID, so the
            ' client must poll for completion.
            Case enumMethodType.mtBeginSavePolicy
                clsSerPar.SerializeStringParam(BeginSavePolicy(oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False), _
                        oLimClass.Params.Item(4).DeSerializeParamData(False)))
            ' Saves synchronously and returns the collection built by
            ' PhxPolenv.CPolicy.SavePolicy.
            Case enumMethodType.mtPolicySave
                Dim clsSavPol As Collection
                clsSavPol = SavePolicy(oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False), _
                        oLimClass.Params.Item(4).DeSerializeParamData(False))
                clsSerPar.SerializeRecordsetParam(clsSavPol)
            ' Sends the node definition bytes taken from the agency's policy configuration, the
            ' same source this class uses to initialize its CXDB instances.
            Case enumMethodType.mtNodeDef
                Dim bytaNodeDef() As Byte
                bytaNodeDef = GetNodeDef()
                clsSerPar.SerializeBinaryParam(bytaNodeDef)
            ' Parameter 2 is the LOB and parameter 3 the AL3 text. The reply is the serialized
            ' XSet as a binary parameter.
            Case enumMethodType.mtXSetFromAL3 ' 12000,11
                Dim bytaXSET As Byte()
                Dim sAL3 As String
                Dim sLOB As String
                sLOB = oLimClass.Params.Item(2).DeSerializeParamData(False)
                sAL3 = oLimClass.Params.Item(3).DeSerializeParamData(False)
                bytaXSET = ConvAl3ToXset(sLOB, sAL3)
                clsSerPar.SerializeBinaryParam(bytaXSET)
            ' One XML document can hold several policies. Each becomes its own packed recordset in
            ' the returned collection.
            Case enumMethodType.mtConvXMLXSet ' 12000,12
                Dim clsLOBColl As Collection
                Dim sXML As String
                Dim sLOB As String
                sLOB = oLimClass.Params.Item(2).DeSerializeParamData(False)
                sXML = oLimClass.Params.Item(3).DeSerializeParamData(False)

                clsLOBColl = ConvXMLXSET(sLOB, sXML)
                clsSerPar.SerializeRecordsetParam(clsLOBColl)
            Case enumMethodType.mtContactList
                clsSerPar.SerializeRecordsetParam(GetContactList( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtIndividualList
                clsSerPar.SerializeRecordsetParam(GetIndividualList( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))

            ' Returns the request ID from the process manager, not printed output.
            Case enumMethodType.mtPrintPolicy
                clsSerPar.SerializeStringParam(PrintPolicy( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False)))
            Case enumMethodType.mtGetClientAddress
                clsSerPar.SerializeRecordsetParam(GetClientAddresses( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtXFormConfig
                clsSerPar.SerializeRecordsetParam(GetXFormConfig( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtStateCodes
                clsSerPar.SerializeRecordsetParam(GetStateCodes)
            Case enumMethodType.mtDefaultCoverages ' 12000,21
                clsSerPar.SerializeRecordsetParam(GetDefaultCoverages( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False)))
            Case enumMethodType.mtSupplimentalForms ' 12000,22
                clsSerPar.SerializeRecordsetParam(GetSupplementalForms( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False)))
            ' Parameter 2 is serialized XSet bytes. The reply is AL3 text with a fixed header line
            ' in front.
            Case enumMethodType.mtConvXSetToAL3 ' 12000,23
                clsSerPar.SerializeStringParam(ConvXSETToAL3( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtGetTmpPolicies 'GetTmpPolicies
                clsSerPar.SerializeRecordsetParam(GetTmpPolicies)
            ' The argument is the policy ID. The reply is whatever PhxPolenv.CPolicy.LockPolicy
            ' returns.
            Case enumMethodType.mtLockPolicy ' long id
                clsSerPar.SerializeRecordsetParam( _
                    LockPolicy(oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetLOBInfo

                ' Reads company group (long) and LOB (string) from the request bag. It answers
                ' with the new bag built by CLOBInfo.Serialize.
                Dim clsLOBBag As SNU.CRPCBag = GetLOBInfo(clsBag)
                clsSerPar.SerializeRPCBag(clsLOBBag)

            Case enumMethodType.mtResolveHeader ' 12000,28
                clsSerPar.SerializeRecordsetParam( _
                    ResolveHeader(oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtPolicyExists
                clsSerPar.SerializeRecordsetParam( _
                    PolicyExists(oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtCopyPolicy
                clsSerPar.SerializeRecordsetParam( _
                    CopyPolicy(oLimClass.Params.Item(2).DeSerializeParamData(False)))
            ' Parameter 3 is the lock flag passed through to PhxPolenv.CPolicy.GetPolicy.
            Case enumMethodType.mtGetPolicy
                clsSerPar.SerializeRecordsetParam( _
                    GetPolicy( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False)))
            Case enumMethodType.mtCancelPolicyLock
                clsSerPar.SerializeRecordsetParam( _
                    CancelPolicyLock( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False)))
            Case enumMethodType.mtGetPolicyHistory
                clsSerPar.SerializeRecordsetParam( _
                GetPolicyHistory( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtCheckLock
                ' The reply is a pipe-separated text of lock indicator and lock user, as built by
                ' CheckLock.
                clsSerPar.SerializeStringParam( _
                    CheckLock(oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtGetAttachments
                clsSerPar.SerializeRecordsetParam( _
                    GetAttachments( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtMoveDocument
                ' The move helpers return nothing, so each of these cases answers True whenever no
                ' exception escapes. A failed move reaches the client only as an exception.
                MoveDocument( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False))
                clsSerPar.SerializeBooleanParam(True)
            Case enumMethodType.mtMoveClaim
                MoveClaim( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False))
                clsSerPar.SerializeBooleanParam(True)
            Case enumMethodType.mtMoveNote
                MoveNote( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False))
                clsSerPar.SerializeBooleanParam(True)
            Case enumMethodType.mtMovePolicy
                MovePolicy( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False))
                clsSerPar.SerializeBooleanParam(True)
            Case enumMethodType.mtMovePolicyAttachments
                MovePolicyAttachments( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False))
                clsSerPar.SerializeBooleanParam(True)

            Case enumMethodType.mtGetObjectNameAndNumber
                clsSerPar.SerializeRecordsetParam( _
                    GetObjectNameAndNumber( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False)))
            Case enumMethodType.mtGetAL3Struct
                Dim bytaData() As Byte
                Dim rsData As ADODB.Recordset
                ' The AL3 structure comes back as ADTG bytes and is turned into a classic
                ' recordset before serialization. The third argument to GetAL3Struct is an empty
                ' string.
                bytaData = mclsPolConfig.GetAL3Struct(AL3_STRUCT_PROCESS_NAME, _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    "")
                rsData = SNU.CADOConverter.AdtgBytesToRecordset(bytaData)
                clsSerPar.SerializeRecordsetParam(rsData)
            Case enumMethodType.mtGetPolicyAsAL3
                Dim lPolID As Integer
                Dim strTransFunc As String
                Dim sAL3 As String
                ' The bag order is policy ID (long), then transaction function (string). The same
                ' bag is cleared and reused for the reply, so the client gets a bag holding one
                ' string, the AL3 text.
                lPolID = clsBag.GetLong
                strTransFunc = clsBag.GetString
                sAL3 = GetPolicyAsAL3(lPolID, strTransFunc)
                clsBag.Clear()
                clsBag.AddString(sAL3)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetPolicyAsPartialAL3
                Dim lPolID As Integer
                Dim strTransFunc As String
                Dim sAL3Partial As String
                ' Same bag order and reply shape as mtGetPolicyAsAL3, but the text comes from
                ' GetPartialAL3.
                lPolID = clsBag.GetLong
                strTransFunc = clsBag.GetString
                sAL3Partial = GetPolicyAsPartialAL3(lPolID, strTransFunc)
                clsBag.Clear()
                clsBag.AddString(sAL3Partial)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtImportAl3PolicyFile 'ImportAL3PolicyFile()
                ' Queues a file import and returns its request ID as text. Status and cancellation
                ' then go through mtGetAl3ImportStatus and mtCancelAl3Import with that ID.
                clsSerPar.SerializeStringParam(ImportAL3PolicyFile( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False), _
                    oLimClass.Params.Item(6).DeSerializeParamData(False)))
            Case enumMethodType.mtImportAL3Policy  'ImportAL3Policy()
                ' Synchronous import of AL3 text. The enumImportAL3PolicyResults value is sent as
                ' an integer.
                clsSerPar.SerializeIntegerParam(ImportAL3Policy( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False), _
                    oLimClass.Params.Item(6).DeSerializeParamData(False), _
                    oLimClass.Params.Item(7).DeSerializeParamData(False)))
            Case enumMethodType.mtGetAl3ImportStatus 'GetImportStatus()
                clsSerPar.SerializeStringParam(GetImportStatus( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtCancelAl3Import 'CancelImport()
                clsSerPar.SerializeIntegerParam(CancelImport( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtDelete
                ' The reply is 1 on success and 0 on any failure, because Delete catches every
                ' exception.
                clsSerPar.SerializeIntegerParam( _
                    Delete(oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetClaimAttachments
                clsSerPar.SerializeRecordsetParam( _
                    GetClaimAttachments( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtPrintForm
                ' Parameter 4 is forced to String with CStr before it becomes the print
                ' parameters. The reply is the byte array from CPrintAcord.PrintForm.
                clsSerPar.SerializeBinaryParam(PrintForm( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    CStr(oLimClass.Params.Item(4).DeSerializeParamData(False)), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False)))

            Case enumMethodType.mtSetActivityStatus
                Dim bSuccess As Boolean
                Dim lTaskNo As Integer
                Dim bStatus As Byte
                Dim sComment As String
                ' The bag order is task number (long), status (byte), then comment (string). The
                ' reply bag carries one Boolean from the shared mclsPolicy.
                lTaskNo = clsBag.GetLong
                bStatus = clsBag.GetByte
                sComment = clsBag.GetString
                bSuccess = mclsPolicy.SetActivityStatus(lTaskNo, bStatus, sComment)
                clsBag.Clear()
                clsBag.AddBoolean(bSuccess)
                clsSerPar.SerializeRPCBag(clsBag)

            'Client Assignment
            Case enumMethodType.mtStartClientAssignment
                Dim bInsCaps As Boolean
                Dim dtTimestamp As DateTime
                Dim iAdd As Integer
                Dim iGroupProfileID As Integer
                Dim iInsNameMatches As Integer
                Dim iSortNameMatches As Integer
                Dim sTaskKey As String

                ' The bag order is group profile, sort-name matches, insured-name matches and
                ' address matches (all longs), then the capitalization flag and the timestamp.
                ' Reading out of order would shift every later value.
                iGroupProfileID = clsBag.GetLong
                iSortNameMatches = clsBag.GetLong
                iInsNameMatches = clsBag.GetLong
                iAdd = clsBag.GetLong
                bInsCaps = clsBag.GetBoolean
                dtTimestamp = clsBag.GetDate

                ' Returns the queued request's ID as text for later polling with mtGetTaskStatus.
                sTaskKey = StartClientAssignment(iGroupProfileID, iSortNameMatches, iInsNameMatches, iAdd, bInsCaps, dtTimestamp)
                clsBag.Clear()
                clsBag.AddString(sTaskKey)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtGetTaskResults
                Dim sResults As String
                Dim sTaskKey As String

                ' The key is the text form of a request ID. GetTaskResults answers an unusable key
                ' with an empty string.
                sTaskKey = clsBag.GetString
                sResults = GetTaskResults(sTaskKey)
                clsBag.Clear()
                clsBag.AddString(sResults)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtGetTaskStatus
                Dim sStatus As String
                Dim sTaskKey As String

                ' The reply text has the form status|message, built by GetTaskStatus.
                sTaskKey = clsBag.GetString
                sStatus = GetTaskStatus(sTaskKey)
                clsBag.Clear()
                clsBag.AddString(sStatus)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtAssignPolicyProducers
                Dim bNoOverwrite As Boolean
                Dim iGroupProfileID As Integer
                Dim shtProdEmployeeID As Short
                Dim lContractID As String
                Dim iOK As Integer
                Dim sProdSubcode As String
                ' The bag order is group profile, contract, producer subcode, producer employee
                ' (read with GetInteger into a Short) and the overwrite flag. The reply is the
                ' helper's integer result, with -1 meaning an exception was caught.
                iGroupProfileID = clsBag.GetLong
                lContractID = clsBag.GetLong
                sProdSubcode = clsBag.GetString
                shtProdEmployeeID = clsBag.GetInteger
                bNoOverwrite = clsBag.GetBoolean

                iOK = AssignPolicyProducers(iGroupProfileID, lContractID, sProdSubcode, shtProdEmployeeID, bNoOverwrite)
                clsBag.Clear()
                clsBag.AddLong(iOK)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtAssignClientProducers
                Dim iGroupProfileID As Integer
                Dim shtProdEmployeeID As Short
                Dim lContractID As String
                Dim iOK As Integer
                Dim sProdSubcode As String
                ' Same order as mtAssignPolicyProducers, without the trailing overwrite flag.
                iGroupProfileID = clsBag.GetLong
                lContractID = clsBag.GetLong
                sProdSubcode = clsBag.GetString
                shtProdEmployeeID = clsBag.GetInteger

                iOK = AssignClientProducers(iGroupProfileID, lContractID, sProdSubcode, shtProdEmployeeID)
                clsBag.Clear()
                clsBag.AddLong(iOK)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtStartCreateDSP
                Dim bCrLfs As Boolean
                Dim iGroupProfileID As Integer
                Dim sTaskKey As String

                ' The bag order is group profile, then the Boolean that becomes bInsertCRLFs. The
                ' reply is the queued request's ID.
                iGroupProfileID = clsBag.GetLong
                bCrLfs = clsBag.GetBoolean

                sTaskKey = StartCreateDSP(iGroupProfileID, bCrLfs)
                clsBag.Clear()
                clsBag.AddString(sTaskKey)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtStartBuildIndividuals
                Dim iGroupProfileID As Integer
                Dim sTaskKey As String
                iGroupProfileID = clsBag.GetLong
                sTaskKey = StartBuildIndividuals(iGroupProfileID)
                clsBag.Clear()
                clsBag.AddString(sTaskKey)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtPurgeEmptyClients
                Dim bTempTableOnly As Boolean
                Dim dtTimestamp As DateTime
                Dim iOK As Integer

                ' The bag order is timestamp, then the temp-table-only flag. The reply is
                ' ExecuteNonQuery's value, or -1 after a caught exception.
                dtTimestamp = clsBag.GetDate
                bTempTableOnly = clsBag.GetBoolean
                iOK = PurgeEmptyClients(dtTimestamp, bTempTableOnly)

                clsBag.Clear()
                clsBag.AddLong(iOK)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetCUFilePaths
                ' The arguments are company ID, state and LOB. The reply is the path text, empty
                ' when no row matches.
                clsSerPar.SerializeStringParam(GetCUFilePath( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False)))
            Case enumMethodType.mtGetCUGroupLongDescription
                clsSerPar.SerializeRecordsetParam( _
                    GetCUGroupLongDescription( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtGetPolicyPriorVersion
                Dim iPolicyId As Integer
                Dim iOK As Integer
                ' The reply bag carries the integer from PhxPolenv.CPolicy.GetPolicyPriorVersion
                ' for the given ID.
                iPolicyId = clsBag.GetLong
                iOK = GetPolicyPriorVersion(iPolicyId)
                clsBag.Clear()
                clsBag.AddLong(iOK)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetCompanyGroupID
                Dim lOrgId As Integer
                Dim sGroupCode As String
                Dim iOK As Integer
                lOrgId = clsBag.GetLong
                sGroupCode = clsBag.GetString
                iOK = GetCompanyGroupID(lOrgId, sGroupCode)
                clsBag.Clear()
                clsBag.AddLong(iOK)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetPolicyCompResults
                Dim iPolTrackingID As Integer
                Dim bytaCompare() As Byte
                ' The tracking ID selects stored compare output. Its bytes go back unchanged in
                ' the reply bag.
                iPolTrackingID = clsBag.GetLong
                bytaCompare = GetPolicyCompareResults(iPolTrackingID)
                clsBag.Clear()
                clsBag.AddByteArray(bytaCompare)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetProducerSubcodes
                Dim iGroupProfileId As Integer
                Dim rsSubcodes As ADODB.Recordset
                iGroupProfileId = clsBag.GetLong
                ' On any database error the helper returns Nothing, and that Nothing is what gets
                ' added to the reply bag.
                rsSubcodes = GetProducerSubcodes(iGroupProfileId)
                clsBag.Clear()
                clsBag.AddRecordSet(rsSubcodes)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtGetInterfaceRequestForm
                Dim iEntityID As Integer
                Dim iGroupProfileID As Integer
                Dim sForm As String

                ' The bag order is group profile, then entity. The form text is produced by the
                ' shared mclsPolicy.
                iGroupProfileID = clsBag.GetLong
                iEntityID = clsBag.GetLong

                sForm = GetInterfaceRequestForm(iGroupProfileID, iEntityID)
                clsBag.Clear()
                clsBag.AddString(sForm)
                clsSerPar.SerializeRPCBag(clsBag)

            Case enumMethodType.mtGetMultipleEntityPolicies
                clsSerPar.SerializeRecordsetParam(GetMultipleEntityPolicies())
            Case enumMethodType.mtMoveDownloadErrorFile
                clsSerPar.SerializeIntegerParam( _
                    MoveDownloadErrorFile( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case enumMethodType.mtComparePolicyVersions
                clsSerPar.SerializeStringParam( _
                    ComparePolicyVersions( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False), _
                        oLimClass.Params.Item(3).DeSerializeParamData(False), _
                        oLimClass.Params.Item(4).DeSerializeParamData(False)))
            Case enumMethodType.mtGetNAICCompany
                Dim iEntityId As Integer
                Dim sNAICCode As String
                Dim iGroupProfileId As Integer
                Dim sCompanyInfo As String

                ' Entity, NAIC code and group profile arrive as separate parameters. The helper
                ' returns recordset XML as text, which is handed to SerializeRecordsetParam.
                iEntityId = oLimClass.Params.Item(2).DeSerializeParamData(False)
                sNAICCode = oLimClass.Params.Item(3).DeSerializeParamData(False)
                iGroupProfileId = oLimClass.Params.Item(4).DeSerializeParamData(False)

                sCompanyInfo = GetNAICCompany(iEntityId, sNAICCode, iGroupProfileId)
                clsSerPar.SerializeRecordsetParam(sCompanyInfo)

            Case enumMethodType.mtGetPolicyList
                Dim lngProfileId As Long
                Dim sPolicyList As String
                ' The deserialized value is widened into a Long before the call.
                lngProfileId = oLimClass.Params.Item(2).DeSerializeParamData(False)
                sPolicyList = GetPolicyList(lngProfileId)
                clsSerPar.SerializeRecordsetParam(sPolicyList)

            Case enumMethodType.mtGetCompanyGroupIcon
                Dim lngPolicyId As Long

                lngPolicyId = oLimClass.Params.Item(2).DeSerializeParamData(False)
                clsSerPar.SerializeRecordsetParam(GetCompanyGroupIcon(lngPolicyId))

            Case enumMethodType.mtGetCompanyGroupProfileCode
                Dim sCode As String
                Dim lPolicyId As Long
                lPolicyId = clsBag.GetLong
                sCode = GetCompanyGroupCodeFromPolicyID(lPolicyId)
                clsBag.Clear()
                clsBag.AddString(sCode)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetPolicyAppendedForms ' 12000,75
                ' State code, LOB code and policy ID are read from parameters 3, 4 and 5.
                ' Parameter 2 is not passed to the helper.
                clsSerPar.SerializeRecordsetParam(GetPolicyAppendedForms( _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False)))

            Case enumMethodType.mtGetFuturePolicyHeader
                clsSerPar.SerializeRecordsetParam(GetFuturePolicyHeader( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False)))

            Case enumMethodType.mtUnlockPolicy '77
                ' The reply is True when the force-unlock procedure runs. A failure is thrown,
                ' never returned as False.
                clsSerPar.SerializeBooleanParam(UnlockPolicy( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetEmployeeSignatureList '78
                clsSerPar.SerializeRecordsetParam( _
                    GetEmployeeSignatureList( _
                        oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetNextClaimCode '79
                clsSerPar.SerializeStringParam(GetNextClaimCode( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetFormClaimInfo '80
                clsSerPar.SerializeStringParam(GetFormClaimInfo( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False), _
                    oLimClass.Params.Item(6).DeSerializeParamData(False), _
                    oLimClass.Params.Item(7).DeSerializeParamData(False)))

            Case enumMethodType.mtGetVehicleInfo '81
                clsSerPar.SerializeRecordsetParam(GetVehicleInfo( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False), _
                    oLimClass.Params.Item(5).DeSerializeParamData(False), _
                    oLimClass.Params.Item(6).DeSerializeParamData(False)))

            Case enumMethodType.mtGetSignatureFileTFID '82
                clsSerPar.SerializeIntegerParam(GetSignatureTFID( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False)))

            Case enumMethodType.mtGetLocationList '83
                clsSerPar.SerializeRecordsetParam(GetLocationList( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False)))

            Case enumMethodType.mtGetDriverInfo '84
                clsSerPar.SerializeRecordsetParam(GetDriverInfo( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False), _
                    oLimClass.Params.Item(3).DeSerializeParamData(False), _
                    oLimClass.Params.Item(4).DeSerializeParamData(False)))

            Case enumMethodType.mtGetPolicyState '85
                clsSerPar.SerializeStringParam(GetPolicyState( _
                   oLimClass.Params.Item(2).DeSerializeParamData(False)))

            Case enumMethodType.mtGetAdditionalInterestList '86
                clsSerPar.SerializeRecordsetParam(GetAdditionalInterestList( _
                oLimClass.Params.Item(2).DeSerializeParamData(False), _
                oLimClass.Params.Item(3).DeSerializeParamData(False)))

            Case enumMethodType.mtGetPolicySummary '87
                Dim lngPolicyID As Integer
                Dim lngBranchID As Integer
                ' The bag order is policy ID, then branch ID. The summary is built with an empty
                ' template name and returnXML False, and the bag it returns is sent as is.
                lngPolicyID = clsBag.GetLong
                lngBranchID = clsBag.GetLong
                clsSerPar.SerializeRPCBag(GetPolicySummary(lngPolicyID, lngBranchID, String.Empty, False))
            Case enumMethodType.mtGetAllCompanyGroupCSetNames
                ' The reader is turned into a recordset before it is disposed. The Finally
                ' disposes it even if conversion or serialization throws. The bag must exist
                ' because it is cleared first.
                Dim rdr As System.Data.IDataReader = Me.GetAllCompanyGroupCSetNames
                Try
                    clsBag.Clear()
                    Dim rs As ADODB.Recordset = SNU.CADOConverter.DataReaderToRecordset(rdr)
                    clsBag.AddRecordSet(rs)
                    clsSerPar.SerializeRPCBag(clsBag)
                Finally
                    If rdr IsNot Nothing Then rdr.Dispose()
                End Try
            Case enumMethodType.mtGetProdCommission
                Dim iEntityID As Integer
                Dim iProdEmpID As Integer
                Dim iCompanyID As Integer
                Dim iLOBID As Integer
                Dim sTrnStatus As String

                ' The bag order is entity, producer employee, company and LOB (all longs), then
                ' the transaction status text.
                iEntityID = clsBag.GetLong
                iProdEmpID = clsBag.GetLong
                iCompanyID = clsBag.GetLong
                iLOBID = clsBag.GetLong
                sTrnStatus = clsBag.GetString

                clsBag.Clear()
                clsBag.AddRecordSet(GetProdCommission(iEntityID, iProdEmpID, iCompanyID, iLOBID, sTrnStatus))
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtImportDebugFile
                Dim stream() As Byte
                Dim lGroup As Long
                Dim lEntity As Long
                Dim sNAIC As String
                ' The bag order is file bytes, company group, entity, then NAIC code. The reply is
                ' always True; an import failure surfaces as an exception instead.
                stream = clsBag.GetByteArray
                lGroup = clsBag.GetLong
                lEntity = clsBag.GetLong
                sNAIC = clsBag.GetString
                clsBag.Clear()
                ImportPolicyDebugFileAsXSet(stream, lGroup, lEntity, sNAIC)
                clsBag.AddBoolean(True)
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtDeleteFromDEA
                Dim fileName As String
                ' The reply Boolean is False only when the stored procedure fails. A failed file
                ' delete still answers True.
                fileName = clsBag.GetString
                clsBag.Clear()
                clsBag.AddBoolean(DeleteFromDEA(fileName))
                clsSerPar.SerializeRPCBag(clsBag)
            Case enumMethodType.mtGetBranchAddress
                Dim actBranchID As Integer
                actBranchID = clsBag.GetLong
                clsBag.Clear()
                clsBag.AddRecordSet(GetBranchAddress(actBranchID))
                clsSerPar.SerializeRPCBag(clsBag)
            Case CPolicy.enumMethodType.mtGetFullStatus
                Dim status As String
                Dim statusType As Integer
                ' The bag order is status text, then status type read with GetInteger.
                status = clsBag.GetString
                statusType = clsBag.GetInteger
                clsBag.Clear()
                clsBag.AddRecordSet(GetFullStatus(status, statusType))
                clsSerPar.SerializeRPCBag(clsBag)
            Case CPolicy.enumMethodType.mtGetLOBsWithRestrictions
                Dim employeeID As Integer
                Dim status As String
                'Always block info that needs viewing permissions in Self-Service
                Dim excludeWebInd As Boolean = True
                ' The bag order is status, employee ID, then the exclusion flag. The flag read
                ' from the bag replaces the True set above.
                status = clsBag.GetString
                employeeID = clsBag.GetInteger()
                excludeWebInd = clsBag.GetBoolean()
                clsBag.Clear()
                clsBag.AddRecordSet(GetLOBsWithRestrictions(status, employeeID, excludeWebInd))
                clsSerPar.SerializeRPCBag(clsBag)
            Case CPolicy.enumMethodType.mtGetWebInd
                ' The reply is the text "1" or "0" from CheckPolicyWeb.
                clsSerPar.SerializeStringParam(CheckPolicyWeb( _
                    oLimClass.Params.Item(2).DeSerializeParamData(False)))
            Case Else
                ' The reported number is ObjType times 1000 plus MethodType. For example, an
                ' ObjType of 12 with method 99 gives #12099.
                Throw New Exception("An unknown method " & _
                    "(#" & oLimClass.ObjType * 1000 + oLimClass.MethodType & ")" & _
                    " was called or has not been implemented.")
        End Select

        oLimClass = Nothing

        Return clsSerPar

    End Function

    ''' <summary>
    ''' Logs a producer-assignment activity for the current employee, then runs
    ''' sPOL_PMUpdateClientProducerCodes. It returns ExecuteNonQuery's value. Any exception,
    ''' including one from the activity insert, is caught and turned into -1, so the caller cannot
    ''' tell which step failed.
    ''' </summary>
    Private Function AssignClientProducers(ByVal iGroupProfileID As Integer,
                                          ByVal lContractID As Long,
                                          ByVal sProducerSubcode As String,
                                          ByVal shtProducerEmployeeID As Short) As Integer

        Dim clsActivity As PHX.CActivities
        Dim iReturn As Integer
        Dim sp As SqlClient.SqlCommand

        Try

            clsActivity = New PHX.CActivities(mclsAgency)
            ' The activity is written first, with the current time as both dates, the Policy
            ' module and the CommandCenter object type. It remains even if the procedure later
            ' fails.
            clsActivity.InsertActivity(0, PhxLibS.CActivities.enumActivityTypes.atProducerAssignment,
                                       Date.Now(), Date.Now(), miEmployeeId, 0, "Initiated producer assignment.",
                                       PhxLibS.CActivities.enumModuleTypes.mtPolicy, PhxLibS.CActivities.enumApplicationTypes.atPhxWorkstation,
                                       0, PhxLibS.enumObjectTypes.CommandCenter, "")

            sp = New SqlClient.SqlCommand("sPOL_PMUpdateClientProducerCodes")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Add(New SqlClient.SqlParameter("@Group_ProfileID", iGroupProfileID))
            sp.Parameters.Add(New SqlClient.SqlParameter("@ContractID", lContractID))
            sp.Parameters.Add(New SqlClient.SqlParameter("@ProdSubcode", sProducerSubcode))
            sp.Parameters.Add(New SqlClient.SqlParameter("@Prod_EmployeeID", shtProducerEmployeeID))

            iReturn = mclsAgency.DatabaseProxy.ExecuteNonQuery(sp)

        Catch ex As Exception
            iReturn = -1

        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Same flow as AssignClientProducers, but it calls the policy procedure and adds an overwrite
    ''' parameter. It also returns -1 after any caught exception.
    ''' </summary>
    Private Function AssignPolicyProducers(ByVal iGroupProfileID As Integer,
                                          ByVal lContractID As Long,
                                          ByVal sProducerSubcode As String,
                                          ByVal shtProducerEmployeeID As Short,
                                          ByVal bNoOverwrite As Boolean) As Integer

        Dim clsActivity As PHX.CActivities
        Dim iReturn As Integer
        Dim sp As SqlClient.SqlCommand

        Try

            clsActivity = New PHX.CActivities(mclsAgency)
            clsActivity.InsertActivity(0, PhxLibS.CActivities.enumActivityTypes.atProducerAssignment,
                                       Date.Now(), Date.Now(), miEmployeeId, 0, "Initiated producer assignment.",
                                       PhxLibS.CActivities.enumModuleTypes.mtPolicy, PhxLibS.CActivities.enumApplicationTypes.atPhxWorkstation,
                                       0, PhxLibS.enumObjectTypes.CommandCenter, "")

            sp = New SqlClient.SqlCommand("sPOL_PMUpdatePolicyProducerCodes")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Add(New SqlClient.SqlParameter("@Group_ProfileID", iGroupProfileID))
            sp.Parameters.Add(New SqlClient.SqlParameter("@ContractID", lContractID))
            sp.Parameters.Add(New SqlClient.SqlParameter("@ProdSubcode", sProducerSubcode))
            sp.Parameters.Add(New SqlClient.SqlParameter("@Prod_EmployeeID", shtProducerEmployeeID))
            ' @NoOverwrite receives the negation of bNoOverwrite. A True read from the request bag
            ' reaches the procedure as False, and False as True.
            sp.Parameters.Add(New SqlClient.SqlParameter("@NoOverwrite", Not bNoOverwrite))

            iReturn = mclsAgency.DatabaseProxy.ExecuteNonQuery(sp)

        Catch ex As Exception
            iReturn = -1

        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Builds a copy request for branch 0 and the current employee and adds it to the agency's
    ''' process manager. The integer ID goes back as text, and GetTaskStatus and GetTaskResults
    ''' parse it back with Integer.TryParse.
    ''' </summary>
    Private Function BeginCopyPolicy _
        (ByVal rsCopyPolicyParams As ADODB.Recordset, ByVal rbPolicyRenewalFlag As Boolean) As String

        Dim requestID As Integer
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreateCopyPolicyRequest _
            (mclsAgency.ID, 0, miEmployeeId, rsCopyPolicyParams, rbPolicyRenewalFlag)

        requestID = mclsAgency.ProcessManager.AddRequest(req)
        Return requestID.ToString
    End Function

    ''' <summary>
    ''' Same queuing pattern for a save. The XSet bytes, header recordset and flags go into the
    ''' request untouched.
    ''' </summary>
    Private Function BeginSavePolicy _
        (ByVal bXSet() As Byte, ByVal rsPolHeader As ADODB.Recordset, ByVal eSaveFlags As SNU.enumSavePolicyFlags) As String

        Dim requestID As Integer
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreateSavePolicyRequest _
            (mclsAgency.ID, 0, miEmployeeId, bXSet, rsPolHeader, eSaveFlags)

        requestID = mclsAgency.ProcessManager.AddRequest(req)
        Return requestID.ToString

    End Function

    ''' <summary>
    ''' Delegates to a new PhxPolenv.CPolicy bound to the stored agency and employee, passing
    ''' bOverride through.
    ''' </summary>
    Private Function CancelPolicyLock(ByVal iPolicyID As Integer,
                                      ByVal bOverride As Boolean) As ADODB.Recordset
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        Return clsPolicy.CancelPolicyLock(iPolicyID, bOverride)
    End Function

    Private Sub Compare(ByVal clsOriginalXSet As TalleVo.CXSet,
                         ByVal clsNewXSet As TalleVo.CXSet,
                         ByRef sCompareText As String,
                         ByRef sPartialAL3 As String,
                         Optional ByVal bWantXML As Boolean = False)
        Dim clsCompare As New PhxPolenv.CPolicyCompare(mclsAgency)
        clsCompare.Compare(clsOriginalXSet, clsNewXSet, sCompareText, sPartialAL3, bWantXML)
    End Sub

    ''' <summary>
    ''' Compares the new XSet bytes with the saved data for iPolicyID through a new
    ''' PhxPolenv.CPolicy. bWantXML is passed through unchanged.
    ''' </summary>
    Private Function CompareToCurrent(ByVal bytNewXSet() As Byte,
                                      ByVal iPolicyID As Integer,
                                      Optional ByVal bWantXML As Boolean = False) As String
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        Return clsPolicy.CompareToCurrent(bytNewXSet, iPolicyID, bWantXML)
    End Function

    ''' <summary>
    ''' Compares two stored versions given by their tracking IDs. The first ID is passed as the
    ''' reference version.
    ''' </summary>
    Private Function ComparePolicyVersions(ByVal iRefPolTrackingID As Integer,
                                      ByVal iPolTrackingID As Integer, ByVal bWantXML As Boolean) As String
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        Return clsPolicy.ComparePolicyVersions(iRefPolTrackingID, iPolTrackingID, bWantXML)
    End Function

    ''' <summary>
    ''' Parses AL3 text into an XSet with the AL3-to-XSet converter and the policy configuration. It
    ''' passes transaction type ttMVR, an empty string, 0 and Nothing as fixed arguments. It then
    ''' serializes the XSet to bytes for the caller.
    ''' </summary>
    Private Function ConvAl3ToXset _
        (ByVal sLOB As String, ByVal sAL3 As String) As Byte()

        Dim bytaXSET As Byte()
        Dim clsAL3Conv As GalbeNia.IAL3ToXSetConverter
        Dim clsConv As PhxPolenv.CConversion
        Dim clsXDB As TalleVo.CXDB
        Dim clsXSET As TalleVo.CXSet

        clsAL3Conv = New GalbeNia.CPhxAL3ToXSet
        clsConv = New PhxPolenv.CConversion

        clsXSET = clsConv.ConvertAL3ToXSet(clsAL3Conv, sAL3, sLOB, mclsPolConfig, _
            mclsAgency, "", 0, ZENNEZO.CAL3Config.enumTransactionType.ttMVR, Nothing)

        ' The CXDB is initialized with the node definition from mclsPolConfig before XSetToBytes.
        ' That is the same configuration GetNodeDef sends to clients.
        clsXDB = New TalleVo.CXDB()
        clsXDB.Initialize(mclsPolConfig.GetNodeDef())
        bytaXSET = clsXDB.XSetToBytes(clsXSET)

        Return bytaXSET
    End Function

    ''' <summary>
    ''' Converts XML text into a collection of serialized XSets, one per policy element. Each gets a
    ''' fresh XSet for sLOB from the shared mclsPolicy, filled by the XML converter.
    ''' </summary>
    Private Function ConvXMLXSET(ByVal sLOB As String, ByVal sXML As String) As Collection
        Dim oCoverter As IXMLConversion.IXMLConversion
        Dim cXSets As Collection
        oCoverter = New SISXMLXSETConv.CXml2Xset()
        cXSets = New Collection()
        Dim clsXml As New Xml.XmlDocument
        Dim clsXDB As New TalleVo.CXDB
        clsXml.LoadXml(sXML)
        clsXDB.Initialize(mclsPolConfig.GetNodeDef)
        ' The XPath selects every element, at any depth, that has a PolicyInfo or CommlPolicyInfo
        ' child, so one document can yield several policies in document order.
        For Each elPolicy As Xml.XmlElement In clsXml.SelectNodes("//*[PolicyInfo or CommlPolicyInfo]")
            Dim clsXSET As TalleVo.CXSet = mclsPolicy.CreateNewXSet(sLOB, Nothing)
            oCoverter.XmlToXSet(elPolicy, clsXSET)
            ' Each XSet is serialized with the node-definition-initialized CXDB and wrapped in its
            ' own recordset. The items are added without a key, so clients read them by position.
            cXSets.Add(PhxPolenv.CPolicyUtility.PackBytesInRecordset(clsXDB.XSetToBytes(clsXSET)))
        Next
        ' A document with no matching element raises an error instead of returning an empty
        ' collection. Malformed XML already fails earlier, in LoadXml.
        If cXSets.Count = 0 Then Throw New Exception("The XML holds no policy.")
        Return cXSets
    End Function

    ''' <summary>
    ''' Rebuilds an XSet from bytes with a CXDB initialized from the policy configuration and
    ''' converts it to AL3 text. A fixed header line is placed in front of the result.
    ''' </summary>
    Private Function ConvXSETToAL3(ByVal bData() As Byte) As String
        Dim clsAL3Conv As GalbeNia.IXSetToAL3Converter
        Dim clsConv As PhxPolenv.CConversion
        Dim clsXDB As TalleVo.CXDB
        Dim clsXSET As TalleVo.CXSet
        Dim sAL3 As String
        Dim sTemp As String

        clsAL3Conv = New GalbeNia.CMain
        clsConv = New PhxPolenv.CConversion
        clsXDB = New TalleVo.CXDB

        ' Fixed header record, ending in a newline, that precedes the converted AL3 text in the
        ' returned string.
        sTemp = "2TRG212                       PCH                                                                                                                                      PCH                                          " & ControlChars.NewLine

        clsXDB.Initialize(mclsPolConfig.GetNodeDef)
        clsXSET = clsXDB.BytesToXSet(bData)

        sAL3 = clsConv.ConvertXSetToAL3(clsAL3Conv, clsXSET, mclsPolConfig, mclsAgency, "")
        Return sTemp & sAL3
    End Function

    Private Function CopyPolicy _
            (ByVal rsCopyPolicyParams As ADODB.Recordset) As ADODB.Recordset

        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim rs As ADODB.Recordset

        ' Synchronous copy. True and Nothing are passed as the second and third arguments of
        ' PhxPolenv.CPolicy.CopyPolicy.
        rs = clsPolicy.CopyPolicy(rsCopyPolicyParams, True, Nothing)

        Return rs
    End Function

    Private Function CreateNewPolicy(ByVal sLOBCd As String,
                         ByVal rsPolicyHeader As ADODB.Recordset) As Collection

        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim clsColl As Collection

        clsColl = clsPolicy.CreateNewPolicy(sLOBCd, rsPolicyHeader)

        Return clsColl
    End Function

    ''' <summary>
    ''' Builds a code list for the agency. Every filter after the LOB defaults to an empty string
    ''' when left out.
    ''' </summary>
    Private Function FetchCodes(ByVal sLOBCd As String,
                         Optional ByVal sSubLine As String = "",
                         Optional ByVal sStateCd As String = "",
                         Optional ByVal sCompanyId As String = "",
                         Optional ByVal sSource As String = "",
                         Optional ByVal sSISCdName As String = "") As Collection

        Dim clsCodeList As New PhxPolenv.CCodeList(mclsAgency)

        Return clsCodeList.FetchCodes(sLOBCd, sSubLine, sStateCd, sCompanyId, sSource, sSISCdName)
    End Function

    Private Function GetClientAddresses _
            (ByVal iClientID As Integer) As ADODB.Recordset

        ' Each CXForm-based helper builds a new CXForm for the stored agency and returns its
        ' result directly.
        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)

        Return clsXForm.GetClientAddresses(iClientID)

    End Function

    Private Function GetContactList _
            (ByVal sSearchName As String) As ADODB.Recordset

        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)

        Return clsXForm.GetContactList(sSearchName)

    End Function

    Private Function GetDefaultCoverages _
            (ByVal sLOBCd As String,
             ByVal sStateProvCd As String,
             ByVal iUsageType As Integer) As ADODB.Recordset

        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)
        Dim rs As ADODB.Recordset

        rs = clsXForm.GetDefaultCoverages(sLOBCd, sStateProvCd, iUsageType)

        Return rs

    End Function

    Private Function GetHistoricalPolicy(ByVal iPolTrackingID As Integer) As Collection

        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        Return clsPolicy.GetHistoricalPolicy(iPolTrackingID)

    End Function

    Private Function GetIndividualList _
        (ByVal iProfileID As Integer) As ADODB.Recordset

        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)

        Return clsXForm.GetIndividualList(iProfileID)

    End Function

    ''' <summary>
    ''' Uses the shared mclsPolicy rather than a new instance.
    ''' </summary>
    Private Function GetInterfaceRequestForm(ByVal iGroupProfileID As Integer,
                                             ByVal iEntityID As Integer) As String
        Return mclsPolicy.GetInterfaceRequestForm(iGroupProfileID, iEntityID)
    End Function

    Private Function GetNodeDef() As Byte()
        ' Reads the configuration again from the agency rather than from mclsPolConfig. Both come
        ' from PolicyConfig.getPolConfig.
        Return PhxPolenv.CPolicyUtility.GetNodeDefAsBytes(mclsAgency.PolicyConfig.getPolConfig())
    End Function

    Private Function GetPolicy(ByVal iPolicyID As Integer, ByVal bLock As Boolean) As Collection
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim clsColl As Collection

        ' bLock is passed through. Whether a lock is taken is decided inside
        ' PhxPolenv.CPolicy.GetPolicy.
        clsColl = clsPolicy.GetPolicy(iPolicyID, bLock)
        Return clsColl
    End Function

    Private Function GetPolicyAsAL3(ByVal iPolicyID As Integer, _
                                    ByVal sTransactionFunction As String) As String
        Dim polcli As PhxPolenv.CAL3
        ' Builds a PhxPolenv.CAL3 for the stored agency and employee. It returns the full AL3 text
        ' for the policy and transaction function.
        polcli = New PhxPolenv.CAL3(mclsAgency, miEmployeeId)
        Return polcli.GetAL3(iPolicyID, sTransactionFunction)
    End Function

    Private Function GetPolicyAsPartialAL3(ByVal iPolicyID As Integer,
                                           ByVal sTransactionFunction As String) As String
        Dim polcli As PhxPolenv.CAL3
        ' Same as GetPolicyAsAL3, but it returns GetPartialAL3's text.
        polcli = New PhxPolenv.CAL3(mclsAgency, miEmployeeId)
        Return polcli.GetPartialAL3(iPolicyID, sTransactionFunction)
    End Function

    Private Function GetPolicyCompareResults(ByVal iPolicyTrackingID As Integer) As Byte()
        Dim clsPolicyDocuments As PhxPolenv.CPolicyDocuments
        Dim bytaCompare() As Byte

        Try
            clsPolicyDocuments = New PhxPolenv.CPolicyDocuments(mclsAgency, miEmployeeId)

            ' Fetches the stored compare bytes for a tracking ID, passing False as GetCompare's
            ' second argument. Any exception is rethrown with the method name and the original
            ' text.
            bytaCompare = clsPolicyDocuments.GetCompare(iPolicyTrackingID, False)

            Return bytaCompare

        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyCompareResults: " & _
                "Error retrieving Compare results :" & ControlChars.NewLine & _
                ex.ToString)

        Finally
            ' Clearing the local reference in Finally does not change the value already returned.
            clsPolicyDocuments = Nothing

        End Try
    End Function

    Private Function GetPolicyHistory(ByVal iPolicyID As Integer) As ADODB.Recordset

        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim rs As ADODB.Recordset

        rs = clsPolicy.GetPolicyHistory(iPolicyID)

        Return rs

    End Function

    ''' <summary>
    ''' Wraps the header recordset in a collection under the key POLICYHEADER, so clients look it up
    ''' by that key. The header comes from PhxPolenv.CPolicy.GetPolicyHeader with all three IDs
    ''' passed through.
    ''' </summary>
    Private Function GetPrePolicyInfo(ByVal iAgencyId As Integer, ByVal iClientID As Integer, ByVal iPolTrackingId As Integer) As Collection
        Dim oPolicy As ADODB.Recordset
        Dim clsPolicy As PhxPolenv.CPolicy
        Dim clsColl As Collection

        clsColl = New Collection

        clsPolicy = New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        oPolicy = clsPolicy.GetPolicyHeader(iAgencyId, iClientID, iPolTrackingId)

        clsColl.Add(oPolicy, "POLICYHEADER")
        Return clsColl
    End Function

    <CLSCompliant(False)> Public Function GetProducerSubcodes(ByVal iGroupProfileID As Integer) As ADODB.Recordset
        Dim oCmd As ADODB.Command
        Dim oRs As ADODB.Recordset

        Try
            oCmd = New ADODB.Command
            oCmd.CommandText = "sPOL_PMGetContractProdCodes"
            oCmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
            ' The group profile is sent as a 4-byte integer input to sPOL_PMGetContractProdCodes
            ' through ADO.
            oCmd.Parameters.Append(oCmd.CreateParameter("@GroupProfileID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iGroupProfileID))

            oRs = mclsAgency.DatabaseProxy.OpenADOCommand(oCmd, False)
        Catch ex As Exception
            ' Any exception yields Nothing instead of a recordset, so callers must test for
            ' Nothing.
            oRs = Nothing
        End Try

        Return oRs

    End Function

    Private Function GetStateCodes() As ADODB.Recordset

        Dim clsCodeList As New PhxPolenv.CCodeList(mclsAgency)
        Dim rs As ADODB.Recordset

        rs = clsCodeList.GetStateCodes

        Return rs

    End Function

    Private Function GetSupplementalForms _
            (ByVal sLOBCd As String, ByVal sStateProvCd As String) As ADODB.Recordset

        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)
        Dim rs As ADODB.Recordset

        rs = clsXForm.GetSupplementalForms(sLOBCd, sStateProvCd)

        Return rs

    End Function

    ''' <summary>
    ''' Parses the key back into the request ID; text that is not an integer returns an empty
    ''' string. Otherwise it reads the first string from the results bag. If that bag is Nothing or
    ''' holds no string, the exception is caught and the reply is also empty. An empty reply
    ''' therefore does not tell a missing task from an empty result.
    ''' </summary>
    Public Function GetTaskResults(ByVal sKey As String) As String
        Dim sResult As String = ""
        Dim iKey As Integer
        Dim bag As SNU.CRPCBag
        If Integer.TryParse(sKey, iKey) = False Then
            Return sResult ' invalid key
        End If
        bag = mclsAgency.ProcessManager.GetResults(iKey)
        Try
            sResult = bag.GetString
        Catch
            sResult = ""
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Reports a queued request as a legacy status number, a pipe and the message. For a legacy
    ''' status of 2 and a message Done the reply is 2|Done. A Nothing message gives 2|, because
    ''' concatenating Nothing yields an empty string.
    ''' </summary>
    Public Function GetTaskStatus(ByVal sKey As String) As String
        Dim eStatus As ObvaNex.enumRequestStatus
        Dim iLegacyStatus As Integer
        Dim iKey As Integer
        Dim sMessage As String = Nothing
        ' Both a key that is not an integer and a key the process manager does not know give the
        ' same -1 error text.
        If Integer.TryParse(sKey, iKey) = False Then
            Return "-1|Error: Invalid key!" ' bad key, so return error
        End If
        If mclsAgency.ProcessManager.GetStatus(iKey, eStatus, sMessage) = False Then
            Return "-1|Error: Invalid key!" ' bad key, so return error
        End If
        ' The process manager's status enum is mapped to the legacy number clients expect before
        ' being joined with the message.
        iLegacyStatus = ObvaNex.CProcessManager.ConvertToLegacyStatus(eStatus)
        Return iLegacyStatus.ToString & "|" & sMessage
    End Function

    Private Function GetTmpPolicies() As ADODB.Recordset

        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)
        Dim rs As ADODB.Recordset

        rs = clsXForm.GetTmpPolicies

        Return rs

    End Function

    Private Function GetXFormConfig _
            (ByVal sFileNames As String) As Collection

        ' The file names arrive as one string and are passed to CXForm.GetXFormConfig unchanged.
        Dim clsXForm As New PhxPolenv.CXForm(mclsAgency)
        Dim clsColl As Collection

        clsColl = clsXForm.GetXFormConfig(sFileNames)

        Return clsColl

    End Function

    Private Function LockPolicy(ByVal iPolicyID As Integer) As ADODB.Recordset
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim rs As ADODB.Recordset

        rs = clsPolicy.LockPolicy(iPolicyID)

        Return rs

    End Function

    Private Function PolicyExists(ByVal rsPolicyExistsParams As ADODB.Recordset) As ADODB.Recordset
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim rs As ADODB.Recordset

        ' The parameter recordset is passed through, and the result recordset comes from
        ' PhxPolenv.CPolicy.PolicyExists.
        rs = clsPolicy.PolicyExists(rsPolicyExistsParams)

        Return rs
    End Function

    Private Function PrintPolicy(ByVal bXSET() As Byte, ByVal rsPolicyHeader As ADODB.Recordset) As String
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreatePrintAcordRequest _
            (mclsAgency.ID, 0, miEmployeeId, bXSET, rsPolicyHeader)

        ' Queues a print request. The integer request ID is converted implicitly to String for the
        ' reply.
        Return mclsAgency.ProcessManager.AddRequest(req)
    End Function

    Private Function PurgeEmptyClients(ByVal dtTimestamp As DateTime, _
                                       Optional ByVal bOnlyDeleteTempTable As Boolean = False) As Integer

        Dim iReturn As Integer
        Dim sp As SqlClient.SqlCommand

        Try

            ' Runs sPOL_PMPurgeEmptyClients for the timestamp and records the current employee as
            ' @DeletedBy. It returns ExecuteNonQuery's value, or -1 if anything throws.
            sp = New SqlClient.SqlCommand("sPOL_PMPurgeEmptyClients")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Add(New SqlClient.SqlParameter("@Timestamp", dtTimestamp))
            sp.Parameters.Add(New SqlClient.SqlParameter("@OnlyDeleteTempTable", bOnlyDeleteTempTable))
            sp.Parameters.Add(New SqlClient.SqlParameter("@DeletedBy", miEmployeeId))

            iReturn = mclsAgency.DatabaseProxy.ExecuteNonQuery(sp)

        Catch ex As Exception
            iReturn = -1

        End Try

        Return iReturn

    End Function

    Private Function ResolveHeader(ByVal rsHeader As ADODB.Recordset) As ADODB.Recordset
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim rsResult As ADODB.Recordset

        rsResult = clsPolicy.ResolveHeader(rsHeader)
        Return rsResult
    End Function

    Private Function SavePolicy _
        (ByVal bXSET() As Byte, ByVal rsPolHeader As ADODB.Recordset,
         ByVal eSaveFlags As SNU.enumSavePolicyFlags) As Collection

        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        ' Delegates to PhxPolenv.CPolicy.SavePolicy with Nothing and three False values as the
        ' trailing arguments.
        Return clsPolicy.SavePolicy(bXSET, rsPolHeader, eSaveFlags, Nothing, False, False, False)

    End Function

    ''' <summary>
    ''' This function checks to see if a policy is locked and returns the lock user name
    ''' </summary>
    ''' <param name="iPolicyID"></param>
    ''' <returns>Pipe delimited string of format "lock indicator|lock user name"
    ''' where lock indicator is -numeric data type(0 - false, 1 - true)-
    ''' and lock user name is -string data type- </returns>
    ''' <remarks></remarks>
    Private Function CheckLock(ByVal iPolicyID As Integer) As String
        Dim oCmd As New SqlClient.SqlCommand
        Const ERR_REFERENCE As String = "CPolicy.CheckLock: "

        Try
            Dim oSprocCmd As SqlClient.SqlCommand
            Dim iLock As Integer
            Dim sLockUser As String

            With oCmd
                ' oSprocCmd refers to the same command object as oCmd. The parameters set through
                ' it are the ones ExecuteNonQuery sends.
                oSprocCmd = oCmd
                oSprocCmd.CommandType = System.Data.CommandType.StoredProcedure
                oSprocCmd.CommandText = "sPOL_CheckPolicyLock"
                oSprocCmd.Parameters.Add("@PolicyID", SqlDbType.Int)
                oSprocCmd.Parameters("@PolicyID").Value = iPolicyID
                oSprocCmd.Parameters("@PolicyID").Direction = ParameterDirection.Input
                ' Both outputs are read only after ExecuteNonQuery returns. The lock user is
                ' declared as varchar of up to 150 characters.
                oSprocCmd.Parameters.Add("@PolicyLocked", SqlDbType.Bit)
                oSprocCmd.Parameters("@PolicyLocked").Direction = ParameterDirection.Output
                oSprocCmd.Parameters.Add("@LockUser", SqlDbType.VarChar, 150)
                oSprocCmd.Parameters("@LockUser").Direction = ParameterDirection.Output
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)

                iLock = IIf(IsDBNull(oSprocCmd.Parameters("@PolicyLocked").Value), 0, _
                       IIf(oSprocCmd.Parameters("@PolicyLocked").Value, 1, 0))

                ' A DBNull lock user becomes the text Unknown in the reply.
                sLockUser = IIf(IsDBNull(oSprocCmd.Parameters("@LockUser").Value), "Unknown", _
                       oSprocCmd.Parameters("@LockUser").Value)

                ' The command is disposed before the Return; Finally only clears the local
                ' reference.
                oSprocCmd.Dispose()

            End With

            Return iLock & "|" & sLockUser

        Catch ex As Exception
            ' Errors are rethrown with the CPolicy.CheckLock prefix and the original exception
            ' text.
            Throw New Exception(ERR_REFERENCE & "Error checking the policy lock:" & ControlChars.NewLine & _
                ex.ToString)
        Finally
            oCmd = Nothing
        End Try


    End Function
    ''' <summary>
    ''' This function checks to see if a policy is enabled for the web
    ''' </summary>
    ''' <param name="PolicyID"></param>
    ''' <returns>0 or 1</returns>
    ''' <remarks></remarks>
    Public Function CheckPolicyWeb(ByVal PolicyID As Integer) As String
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Try
            With Cmd
                ' sProcess records the step in progress and is added to the wrapped error message
                ' if a later step fails.
                sProcess = "Building command object"
                ' Reads WebInd from the policy's LOB row through the join on PolLOBID, with the
                ' policy ID as a parameter.
                .CommandText = "SELECT WebInd FROM dbo.Policy PO INNER JOIN dbo.PolLOB PL on PO.PolLOBID = PL.PolLOBID WHERE PolicyID = @PolicyID"
                .CommandType = CommandType.Text
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID
            End With
            sProcess = "Executing SQL"
            ' The scalar is converted with CBool. A true value gives the text "1" and a false one
            ' "0".
            If CBool(mclsAgency.DatabaseProxy.ExecuteScalar(Cmd)) Then 'Policy Enabled as GARRATIX
                Return "1"
            Else 'Policy Not Enabled
                Return "0"
            End If

        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyState: Unable to retrieve Policy state:" & sProcess & _
                ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Runs sPOL_GetPolicyAttachments through ADO with the policy ID as an integer input and
    ''' returns the open recordset. The Finally clears cmd and rs after the return value is
    ''' captured, so the caller still receives the recordset.
    ''' </summary>
    Private Function GetAttachments(ByVal iPolicyID As Integer) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset
        Const ERR_REFERENCE As String = "CPolicy.GetAttachments: "

        Try
            With cmd
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetPolicyAttachments"
                .Parameters.Append(.CreateParameter("@PoilcyId", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iPolicyID))
            End With

            rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)
            Return rs
        Catch ex As Exception
            Throw New Exception(ERR_REFERENCE & "Error retrieving policy attachments:" & ControlChars.NewLine & _
                ex.ToString)

        Finally
            cmd = Nothing
            rs = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetAttachments, keyed by claim ID and calling sPOL_GetClaimAttachments.
    ''' </summary>
    Private Function GetClaimAttachments(ByVal iClaimID As Integer) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset
        Const ERR_REFERENCE As String = "CPolicy.GetClaimAttachments: "

        Try
            With cmd
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetClaimAttachments"
                .Parameters.Append(.CreateParameter("@ClaimId", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iClaimID))
            End With

            rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)
            Return rs
        Catch ex As Exception
            Throw New Exception(ERR_REFERENCE & "Error retrieving claim attachments:" & ControlChars.NewLine & _
                ex.ToString)

        Finally
            cmd = Nothing
            rs = Nothing

        End Try
    End Function

    Public Sub MoveClaim(ByVal iPolClaimID As Integer,
                         ByVal iPolicyID As Integer,
                         ByVal iEmployeeID As Integer)

        ' The CMove wrappers pass the stored agency. The employee ID is the one sent by the
        ' client, not miEmployeeId.
        CMove.MoveClaim(mclsAgency, iPolClaimID, iPolicyID, iEmployeeID)

    End Sub

    Public Sub MoveDocument(ByVal iTFDocumentID As Integer,
                            ByVal iTargetObjectID As Integer,
                            ByVal eTargetObjectType As PhxLibS.enumObjectTypes,
                            ByVal iEmployeeID As Integer)

        ' Passes 0 as CMove.MoveDocument's last argument.
        CMove.MoveDocument(mclsAgency, iTFDocumentID, iTargetObjectID, eTargetObjectType, iEmployeeID, 0)

    End Sub

    Public Sub MoveNote(ByVal iNoteID As Integer,
                        ByVal iTargetObjectID As Integer,
                        ByVal eTargetObjectType As PhxLibS.enumObjectTypes,
                        ByVal iEmployeeID As Integer)

        ' Passes 0 as CMove.MoveNote's last argument, like MoveDocument.
        CMove.MoveNote(mclsAgency, iNoteID, iTargetObjectID, eTargetObjectType, iEmployeeID, 0)

    End Sub

    Public Sub MovePolicy(ByVal iPolicyID As Integer,
                          ByVal iProfileID As Integer,
                          ByVal iEmployeeID As Integer)

        ' Hands the policy, the target profile ID and the client's employee ID to
        ' CMove.MovePolicy.
        CMove.MovePolicy(mclsAgency, iPolicyID, iProfileID, iEmployeeID)

    End Sub

    Public Sub MovePolicyAttachments(ByVal iSourcePolicyID As Integer,
                                     ByVal iTargetPolicyID As Integer,
                                     ByVal iEmployeeID As Integer)

        ' Moves attachments from the source policy to the target policy through CMove.
        CMove.MovePolicyAttachments(mclsAgency, iSourcePolicyID, iTargetPolicyID, iEmployeeID)

    End Sub

    Private Function GetObjectNameAndNumber(ByVal iObjectId As Integer,
                                            ByVal eObjectType As PhxLibS.enumObjectTypes) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset
        Const ERR_REFERENCE As String = "CPolicy.GetObjectNameAndNumber: "

        Try
            With cmd
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetObjectNameAndNo"
                .Parameters.Append(.CreateParameter("@ObjectID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iObjectId))
                ' The object type enum is sent as its integer value in @ObjectTypeID next to the
                ' object ID.
                .Parameters.Append(.CreateParameter("@ObjectTypeID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, eObjectType))
            End With

            rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)
            Return rs

        Catch ex As Exception
            Throw New Exception(ERR_REFERENCE & "Error retrieving objects Name and Number:" & ControlChars.NewLine & _
                ex.ToString)

        Finally
            cmd = Nothing
            rs = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Synchronous import through a new PhxPolenv.CPolicy. Nothing and 0 fill the third to fifth
    ''' arguments. The activity status defaults to NewBus when the caller leaves it out.
    ''' </summary>
    Private Function ImportAL3Policy(ByVal sAL3Data As String, ByVal nCompanyGroupProfileId As Integer, _
                                     ByVal bNAICCheck As Boolean, _
                                     Optional ByVal iEntityId As Integer = 0, _
                                     Optional ByVal iBranchId As Integer = 0, _
                                     Optional ByVal eActivityStatus As PhxPolenv.enumPolActivity = PhxPolenv.enumPolActivity.NewBus) _
                                     As PhxPolenv.enumImportAL3PolicyResults
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

        Return clsPolicy.ImportAL3Policy(sAL3Data, nCompanyGroupProfileId, Nothing, 0, _
                                         Nothing, bNAICCheck, iEntityId, iBranchId, eActivityStatus)
    End Function

    ''' <summary>
    ''' Queues an AL3 file import and returns the request ID as text. Progress is read with
    ''' GetImportStatus and stopped with CancelImport.
    ''' </summary>
    Public Function ImportAL3PolicyFile(ByVal sFileName As String, _
                                         ByVal nCompanyGroupProfileId As Integer, _
                                         Optional ByVal iEntityID As Integer = 0, _
                                         Optional ByVal iBranchID As Integer = 0, _
                                         Optional ByVal bMultipleEntityDL As Boolean = False) As String
        Dim req As ObvaNex.CRequest
        Dim iEmpID As Integer

        iEmpID = miEmployeeId
        ' A zero or negative employee ID falls back to the agency's house account. That account
        ' then owns the request and is also passed as the importing employee.
        If iEmpID <= 0 Then
            iEmpID = mclsAgency.HouseAccountEmployeeId
        End If

        Dim sFile As String
        ' When the name exists as given and this is a multiple-entity download, it is combined
        ' with the agency directory. Every other case goes through the agency's ResolvePath. For
        ' example, with bMultipleEntityDL False, even an existing file is resolved.
        If File.Exists(sFileName) AndAlso bMultipleEntityDL = True Then
            sFile = SNU.CFileUtility.PathCombine(mclsAgency.AgencyDirectory, sFileName)
        Else
            ' Resolve the filename if it is a relative path
            sFile = mclsAgency.ResolvePath(sFileName)
        End If

        ' iBranchID and iEmpID each appear twice, once as the request's own branch and owner and
        ' once among the import settings.
        req = ObvaNex.CRequestBuilder.CreateImportAL3PolicyFileRequest(mclsAgency.ID, iBranchID, iEmpID,
            sFile, nCompanyGroupProfileId, iEmpID, iEntityID, iBranchID, bMultipleEntityDL)
        Return CStr(mclsAgency.ProcessManager.AddRequest(req))
    End Function

    ''' <summary>
    ''' Returns only the message text from the process manager. Neither the status value nor
    ''' GetStatus's Boolean is used, so an unknown key, an empty message and a key that is not an
    ''' integer all give an empty string.
    ''' </summary>
    Private Function GetImportStatus(ByVal sKey As String) As String

        Dim status As ObvaNex.enumRequestStatus
        Dim iKey As Integer
        Dim sStatus As String = ""

        If Integer.TryParse(sKey, iKey) = False Then
            Return sStatus
        End If

        mclsAgency.ProcessManager.GetStatus(iKey, status, sStatus)

        ' GetStatus may leave the message as Nothing. It is turned into an empty string so the
        ' reply is always text.
        If sStatus Is Nothing Then sStatus = ""

        Return sStatus

    End Function

    ''' <summary>
    ''' Returns 1 when the process manager aborts the request. It returns 0 otherwise, including for
    ''' a key that is not an integer.
    ''' </summary>
    Private Function CancelImport(ByVal sKey As String) As Integer

        Dim iKey As Integer

        If Integer.TryParse(sKey, iKey) = False Then
            Return 0
        End If

        If mclsAgency.ProcessManager.AbortRequest(iKey) = True Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Runs sPOL_DeletePolicy with the policy and current employee, then writes a Delete history
    ''' entry through CMove.RecordHistory. History is recorded only if the procedure did not throw.
    ''' Any exception in either step returns 0; success returns 1.
    ''' </summary>
    Private Function Delete(ByVal iPolicyID As Integer) As Integer

        Dim oCmd As New SqlClient.SqlCommand

        Try
            Dim oSprocCmd As SqlClient.SqlCommand

            With oCmd
                oSprocCmd = oCmd
                oSprocCmd.CommandType = System.Data.CommandType.StoredProcedure
                oSprocCmd.CommandText = "sPOL_DeletePolicy"

                oSprocCmd.Parameters.Add("@PolicyID", SqlDbType.Int)
                oSprocCmd.Parameters("@PolicyID").Value = iPolicyID
                oSprocCmd.Parameters("@PolicyID").Direction = ParameterDirection.Input

                oSprocCmd.Parameters.Add("@EmployeeID", SqlDbType.Int)
                oSprocCmd.Parameters("@EmployeeID").Value = miEmployeeId
                oSprocCmd.Parameters("@EmployeeID").Direction = ParameterDirection.Input

                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)

                oSprocCmd.Dispose()
                oSprocCmd = Nothing


            End With

            ' The history entry uses object type Policy, action Delete, 0 as the fifth argument
            ' and the current employee.
            CMove.RecordHistory(mclsAgency, iPolicyID, _
                PhxLibS.enumObjectTypes.Policy, _
                CMove.enumHistoryActionType.Delete, _
                0, miEmployeeId)

            Return 1
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Private Function PrintForm(ByVal bXSET() As Byte, _
        ByVal ePrintType As PhxPolenv.enumPrintType, _
        ByVal sParameters As String, _
        ByVal rsPolicyHeader As ADODB.Recordset) As Byte()

        Dim clsPrintForm As New PhxPolenv.CPrintAcord(mclsAgency, miEmployeeId)

        ' Prints through PhxPolenv.CPrintAcord and returns its bytes. sParameters is passed
        ' through without parsing.
        Return clsPrintForm.PrintForm(bXSET, ePrintType, sParameters, rsPolicyHeader)

    End Function

    Private Function StartBuildIndividuals(ByVal iGroupProfileID As Integer) As String

        Dim requestID As Integer
        ' Queues a build-individuals request for branch 0 and the current employee, returning the
        ' ID as text for polling.
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreateBuildIndividualsRequest _
            (mclsAgency.ID, 0, miEmployeeId, iGroupProfileID)

        requestID = mclsAgency.ProcessManager.AddRequest(req)
        Return requestID.ToString

    End Function

    Private Function StartClientAssignment(ByVal iGroupProfileID As Integer, _
                                           ByVal iSortNameMatches As Integer, _
                                           ByVal iInsuredNameMatches As Integer, _
                                           ByVal iAddressLineMatches As Integer, _
                                           ByVal bFixCapitalization As Boolean, _
                                           ByVal dtTimestamp As DateTime) As String

        Dim requestID As Integer
        ' Queues a client-assignment request. The three match counts, the capitalization flag and
        ' the timestamp are placed in the request in the order received.
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreateClientAssignmentRequest _
            (mclsAgency.ID, 0, miEmployeeId, iGroupProfileID, iSortNameMatches, iInsuredNameMatches, _
             iAddressLineMatches, bFixCapitalization, dtTimestamp)

        requestID = mclsAgency.ProcessManager.AddRequest(req)
        Return requestID.ToString

    End Function

    Private Function StartCreateDSP(ByVal iGroupProfileID As Integer, ByVal bInsertCRLFs As Boolean) As String

        Dim requestID As Integer
        ' Queues a DSP creation request. bInsertCRLFs travels in the request unchanged.
        Dim req As ObvaNex.CRequest = ObvaNex.CRequestBuilder.CreateCreateDSPRequest _
            (mclsAgency.ID, 0, miEmployeeId, iGroupProfileID, bInsertCRLFs)

        requestID = mclsAgency.ProcessManager.AddRequest(req)
        Return requestID.ToString

    End Function


    Private Function GetCUGroupLongDescription( _
    Optional ByVal sGroup As String = "") As ADODB.Recordset
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset
        Const ERR_REFERENCE As String = "CPolicy.GetCUGroupLongDescription: "

        Try
            With cmd
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetCUGroupLongDescription"
                ' The group name is sent as varchar of up to 50 characters. Leaving the argument
                ' out sends an empty string.
                .Parameters.Append(.CreateParameter("@GroupName", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, sGroup))
            End With

            rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)
            Return rs
        Catch ex As Exception
            Throw New Exception(ERR_REFERENCE & "Error retrieving CU Group Long Descriptoins:" & ControlChars.NewLine & _
                ex.ToString)

        Finally
            cmd = Nothing
            rs = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns FilePath from the first row only. Further rows are ignored, and no row gives an
    ''' empty string.
    ''' </summary>
    Private Function GetCUFilePath(ByVal sCompanyID As String, ByVal sState As String, ByVal sLOB As String) As String
        Dim oCmd As New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Const ERR_REFERENCE As String = "CPolicy.GetCuFilePath: "

        Try
            With oCmd
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "sPOL_GetCUFilePath"
                ' Parameter sizes are company up to 20 characters, state exactly 2 (Char) and LOB
                ' up to 6.
                .Parameters.Add("@CompanyID", SqlDbType.VarChar, 20)
                .Parameters("@CompanyID").Value = sCompanyID
                .Parameters("@CompanyID").Direction = ParameterDirection.Input
                .Parameters.Add("@StateID", SqlDbType.Char, 2)
                .Parameters("@StateID").Value = sState
                .Parameters("@StateID").Direction = ParameterDirection.Input
                .Parameters.Add("@LOBID", SqlDbType.VarChar, 6)
                .Parameters("@LOBID").Value = sLOB
                .Parameters("@LOBID").Direction = ParameterDirection.Input

            End With
            reader = mclsAgency.DatabaseProxy.ExecuteReader(oCmd)
            Try
                If reader.Read Then
                    Return reader("FilePath")
                Else
                    Return ""
                End If
            Finally
                ' The reader is disposed in this inner Finally, before the outer handler wraps any
                ' error with the method prefix.
                If reader IsNot Nothing Then reader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception(ERR_REFERENCE & "Error retrieving CU File Path:" & ControlChars.NewLine & _
                ex.ToString)

        End Try
    End Function

    Private Function GetPolicyPriorVersion(ByVal iPolTrackingID As Integer) As Integer
        Dim clsPolicy As PhxPolenv.CPolicy
        Try
            clsPolicy = New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

            ' Delegates to a new PhxPolenv.CPolicy. Errors are rethrown with the method name and
            ' the original exception text.
            Return clsPolicy.GetPolicyPriorVersion(iPolTrackingID)
        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyPriorVersion: " & _
               "Error retrieving Prior Policy version's ID :" & ControlChars.NewLine & _
               ex.ToString)

        Finally
            clsPolicy = Nothing

        End Try
    End Function

    Private Function GetMultipleEntityPolicies() As ADODB.Recordset
        Dim clsPolicyCode As PhxPolenv.CPolicy
        Try
            clsPolicyCode = New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

            ' Delegates to a new PhxPolenv.CPolicy and wraps any error with the method name.
            Return clsPolicyCode.GetMultipleEntityPolicies()
        Catch ex As Exception
            Throw New Exception("CPolicy.GetMultipleEntityPolicies: " & _
               "Error retrieving Multiple Entity Policies :" & ControlChars.NewLine & _
               ex.ToString)

        Finally
            clsPolicyCode = Nothing

        End Try

    End Function

    Public Function MoveDownloadErrorFile(ByVal sFileName As String) As Integer

        Dim clsPolicy As PhxPolenv.CPolicy

        Try
            clsPolicy = New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)

            ' The file name is taken relative to the agency directory. The Boolean result is
            ' reported as 1 or 0, and exceptions are wrapped.
            If clsPolicy.MoveDownloadErrorFile(SNU.CFileUtility.PathCombine(mclsAgency.AgencyDirectory, sFileName)) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw New Exception("CPolicy.MoveDownloadErrorFile: " & _
               "Error moving Download Error File to Working Folder :" & ControlChars.NewLine & _
               ex.ToString)

        Finally
            clsPolicy = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reads company group (long) and LOB (string) from the incoming bag and returns a new bag
    ''' built by CLOBInfo.Serialize. The parameter variable is reassigned, so the bag returned is
    ''' not the one passed in.
    ''' </summary>
    Public Function GetLOBInfo(ByVal clsBag As SNU.CRPCBag) As SNU.CRPCBag

        Dim oLOBInfo As JaltaVo.CLOBInfo
        Dim iCompanyGroup As Integer
        Dim sLOB As String

        iCompanyGroup = clsBag.GetLong
        sLOB = clsBag.GetString
        oLOBInfo = JaltaVo.CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, iCompanyGroup, sLOB)
        clsBag = oLOBInfo.Serialize()

        Return clsBag
    End Function

    ''' <summary>
    ''' Returns the procedure's rows as recordset XML text rather than as a recordset object.
    ''' </summary>
    Public Function GetNAICCompany(ByVal iEntityId As Integer, ByVal sNAICCode As String, ByVal iGroupProfileId As Integer) As String
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        cmd.CommandText = "sPOL_NAICCompanyExists"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@EntityId", iEntityId))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@NAICCode", sNAICCode))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@GroupProfileId", iGroupProfileId))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordsetXml(idr)
    End Function
    ''' <summary>
    ''' Same as GetNAICCompany: sPOL_GetPolicyList rows for the profile, returned as recordset XML
    ''' text.
    ''' </summary>
    Public Function GetPolicyList(ByVal lngProfileId As Long) As String
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        cmd.CommandText = "sPOL_GetPolicyList"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ProfileId", lngProfileId))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordsetXml(idr)
    End Function

    ''' <summary>
    ''' Returns the company-group icon rows for a policy as a classic recordset. GetPolicySummary
    ''' reads ImagePath, TSImagePath, WebLink and CompanyName from it and rewrites some of them.
    ''' </summary>
    Public Function GetCompanyGroupIcon(ByVal lngPolicyId As Long) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        cmd.CommandText = "sPOL_GetCompanyGroupIcon"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@PolicyId", lngPolicyId))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordset(idr)
    End Function

    Public Function GetCompanyGroupCodeFromPolicyID(ByVal lngPolicyId As Long) As String
        Dim cmd As New SqlClient.SqlCommand
        cmd.CommandText = "sPOL_GetCompanyGroupCodeFromPolicyID"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@PolicyId", lngPolicyId))
        ' The scalar from the procedure is converted to text with CStr.
        Return CStr(mclsAgency.DatabaseProxy.ExecuteScalar(cmd))
    End Function

    ''' <summary>
    ''' State up to 2 characters, LOB up to 10, plus the policy ID. The reader is converted to a
    ''' classic recordset and disposed in the inner Finally, and errors are wrapped with the method
    ''' name.
    ''' </summary>
    <CLSCompliant(False)> Public Function GetPolicyAppendedForms(ByVal strStateCode As String, ByVal strLOBCode As String, ByVal lngPolicyID As Integer) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetAppendedForms"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@StateCode", SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = strStateCode
                .Parameters.Add("@LOBCode", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = strLOBCode
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngPolicyID
            End With

            'Execute command
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyAppendedForms: Unable to retrieve ACORD Form list:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Policy number up to 30 characters plus the client profile ID. The rows come back as a
    ''' classic recordset.
    ''' </summary>
    <CLSCompliant(False)> Public Function GetFuturePolicyHeader(ByVal strPolicyNumber As String, ByVal intClientProfileID As Integer) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader

        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetFuturePolicyHeader"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyNo", SqlDbType.VarChar, 30)
                .Parameters(.Parameters.Count - 1).Value = strPolicyNumber
                .Parameters.Add("@Client_ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intClientProfileID
            End With

            'Execute command
            sProcess = "Executing SQL"

            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetFuturePolicyHeader: Unable to retrieve future policy header:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Runs sPol_ForceUnlock for the policy. It returns True after the procedure completes and
    ''' throws a wrapped exception on any failure.
    ''' </summary>
    <CLSCompliant(False)> Public Function UnlockPolicy(ByVal intPolicyID As Integer) As Boolean
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty

        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPol_ForceUnlock"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intPolicyID
            End With
            sProcess = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(Cmd)
            Return True
        Catch ex As Exception
            Throw New Exception("CPolicy.UnlockPolicy: Unable to unlock policy:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    <CLSCompliant(False)> Public Function GetEmployeeSignatureList(ByVal EntityID As Integer) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetEmployeeSignatureList"
                .CommandType = CommandType.StoredProcedure
            End With
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return MelviVan.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetEmployeeSignatureList: Unable to retrieve list of employees with signatures:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    Public Function GetNextClaimCode(ByVal EntityID As Integer) As String
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim lngClaimCode As Long
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetNextClaimCode"
                .CommandType = CommandType.StoredProcedure
            End With
            sProcess = "Executing SQL"
            ' Converts the procedure's scalar with CLng. A code of 0 is reported as an empty
            ' string, and any other value as its digits; for example, 1042 becomes "1042".
            lngClaimCode = CLng(mclsAgency.DatabaseProxy.ExecuteScalar(Cmd))
            If lngClaimCode = 0 Then
                Return String.Empty
            Else
                Return lngClaimCode.ToString
            End If
        Catch ex As Exception
            Throw New Exception("CPolicy.GetNextClaimCode: Unable to generate new claim code:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as a string, or an empty string when there is no
    ''' row. Enterprise is sent as a bit.
    ''' </summary>
    <CLSCompliant(False)> Public Function GetFormClaimInfo(ByVal PolClaimID As Integer, ByVal DriverID As Integer, ByVal DriverHeaderID As Integer, ByVal VehicleID As Integer, ByVal VehicleHeaderID As Integer, ByVal Enterprise As Boolean) As String
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sFORM_GetClaimInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ClaimID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolClaimID
                .Parameters.Add("@DriverID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = DriverID
                .Parameters.Add("@DriverHeaderID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = DriverHeaderID
                .Parameters.Add("@VehicleID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = VehicleID
                .Parameters.Add("@VehicleHeaderID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = VehicleHeaderID
                .Parameters.Add("@Enterprise", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = Enterprise
            End With
            'Execute command
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "Getting Generic XML value"
                If oReader.Read Then
                    Return oReader.GetString(0)
                End If
                Return String.Empty
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetFormClaimInfo: Unable to retrieve claim info for the form:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    <CLSCompliant(False)> Public Function GetVehicleInfo(ByVal VehicleID As Integer, ByVal ClaimID As Integer, ByVal PolicyID As Integer, ByVal XSetHeaderID As Integer, Optional ByVal CertificateID As Integer = 0) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader

        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetVehicleInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@XSetVehicleID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = VehicleID
                .Parameters.Add("@ClaimID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ClaimID
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID
                .Parameters.Add("@XSetHeaderID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = XSetHeaderID
                ' When the caller leaves out the certificate, 0 is sent as @CertificateID.
                .Parameters.Add("@CertificateID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CertificateID
            End With
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetVehicleInfo: Unable to retrieve vehicle information:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    Public Function GetSignatureTFID(ByVal ClientPolicyFlag As String, ByVal ID As Integer) As Integer
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty

        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetEmployeeSignatureTFID"
                .CommandType = CommandType.StoredProcedure
                ' The flag is sent as varchar of up to 10 characters. The scalar result is
                ' converted with CInt.
                .Parameters.Add("@ClientPolicyType", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = ClientPolicyFlag
                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID
            End With
            sProcess = "Executing SQL"
            Return CInt(mclsAgency.DatabaseProxy.ExecuteScalar(Cmd))
        Catch ex As Exception
            Throw New Exception("CPolicy.GetSignatureTFID: Unable to retrieve Signature TFile ID:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    <CLSCompliant(False)> Public Function GetLocationList(ByVal ID As Integer, ByVal IDType As String) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetLocationList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID
                ' IDType is sent as a one-character Char with the integer ID. On failure, the step
                ' text in sProcess is included in the error message.
                .Parameters.Add("@IDType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = IDType
            End With

            'Execute command
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetLocationList: Unable to retrieve location list:" & sProcess & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    <CLSCompliant(False)> Public Function GetDriverInfo(ByVal DriverID As Integer, ByVal ClaimID As Integer, ByVal PolicyID As Integer) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader
        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetDriverInfo"
                .CommandType = CommandType.StoredProcedure
                ' The driver, claim and policy IDs are sent as integers, and the rows come back as
                ' a classic recordset.
                .Parameters.Add("@XSetDriverID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = DriverID
                .Parameters.Add("@ClaimID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ClaimID
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID
            End With
            'Execute command
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception("CPolicy.GetDriverInfo: Unable to retrieve driver information:" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    Public Function GetPolicyState(ByVal PolicyID As Integer) As String
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim sState As String

        Try
            With Cmd
                sProcess = "Building command object"
                ' Reads POLState with a parameterized text query. DBNull is reported as an empty
                ' string.
                .CommandText = "SELECT POLState FROM Policy WHERE PolicyID = @PolicyID"
                .CommandType = CommandType.Text
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID
            End With
            sProcess = "Executing SQL"
            Dim oState As Object = mclsAgency.DatabaseProxy.ExecuteScalar(Cmd)
            If IsDBNull(oState) Then
                Return String.Empty
            Else
                sState = CStr(oState)
                Return sState
            End If
        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyState: Unable to retrieve Policy state:" & sProcess & _
                ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    <CLSCompliant(False)> Public Function GetAdditionalInterestList(ByVal ID As Integer, ByVal IDType As String) As ADODB.Recordset
        Dim Cmd As New SqlClient.SqlCommand
        Dim sProcess As String = String.Empty
        Dim oReader As IDataReader

        Try
            With Cmd
                sProcess = "Building command object"
                .CommandText = "sPOL_GetAdditionalInterestList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID
                ' Same pattern as GetLocationList: an integer ID and a one-character type, with
                ' the step text included in any error.
                .Parameters.Add("@IDType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = IDType
            End With
            sProcess = "Executing SQL"
            oReader = mclsAgency.DatabaseProxy.ExecuteReader(Cmd)
            Try
                sProcess = "converting to ADO classic recordset"
                Return SNU.CADOConverter.DataReaderToRecordset(oReader)
            Finally
                If oReader IsNot Nothing Then oReader.Dispose()
            End Try

        Catch ex As Exception
            Throw New Exception("CPolicy.GetAdditionalInterestList: Unable to retrieve Additional Interest list:" & sProcess & ControlChars.NewLine & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Packs a summary and its images into a bag in a fixed layout: summary text, image count, then
    ''' a path and its bytes for each image. With two images the bag holds text, 2, path1, bytes1,
    ''' path2, bytes2, so readers must follow that order.
    ''' </summary>
    Public Function GetPolicySummary(ByVal iPolicyID As Integer, ByVal iActBranchId As Integer, Optional ByVal templateName As String = "", Optional ByVal returnXML As Boolean = False) As SNU.CRPCBag
        Dim sPolicySummary As String
        Dim clsImagePaths As IList(Of String) = Nothing
        Dim clsImages As IList(Of Byte()) = Nothing
        Dim i As Integer
        ' This call resolves to the overload with ByRef lists, which replaces the Nothing values
        ' with filled lists. The loop relies on both lists being filled pairwise so index i
        ' matches in each.
        sPolicySummary = GetPolicySummary(iPolicyID, clsImagePaths, clsImages, iActBranchId, templateName, returnXML)
        Dim clsBag As New SNU.CRPCBag()
        clsBag.AddString(sPolicySummary)
        clsBag.AddLong(clsImagePaths.Count)
        For i = 0 To clsImagePaths.Count - 1
            clsBag.AddString(clsImagePaths(i))
            clsBag.AddByteArray(clsImages(i))
        Next
        Return clsBag
    End Function
    ''' <summary>
    ''' Looks up a cached summary by policy and template name. A missing row or any failure gives an
    ''' empty string, which callers treat as not cached and rebuild.
    ''' </summary>
    Private Function GetSavedPolicySummary(ByVal iPolicyID As Integer, Optional ByVal templateName As String = "") As String
        Dim rdr As IDataReader
        Dim summaryData As String = ""
        Try
            Dim cmd As New SqlClient.SqlCommand
            With cmd
                .CommandText = "sPOL_GetPolicySummary"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iPolicyID
                .Parameters.Add("@TemplateName", SqlDbType.VarChar, 128)
                .Parameters(.Parameters.Count - 1).Value = templateName
            End With
            rdr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                If rdr.Read() Then
                    summaryData = rdr.GetString(0)
                End If
            Finally
                If rdr IsNot Nothing Then rdr.Dispose()
            End Try
        Catch
        End Try
        Return summaryData
    End Function
    ''' <summary>
    ''' Stores the built summary under policy and template name. Errors are swallowed so a failed
    ''' cache write never stops the summary from being returned.
    ''' </summary>
    Private Sub SetSavedPolicySummary(ByVal iPolicyID As Integer, ByVal templateName As String, ByVal summaryData As String)
        Try
            Dim cmd As New SqlClient.SqlCommand
            With cmd
                .CommandText = "sPOL_SetPolicySummary"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iPolicyID
                .Parameters.Add("@TemplateName", SqlDbType.VarChar, 128)
                .Parameters(.Parameters.Count - 1).Value = templateName
                .Parameters.Add("@SummaryData", SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = summaryData
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads or builds the summary for a policy under an explicitly given agency and employee. It
    ''' then rewrites %DataPath% image and stylesheet paths into site-relative ones and applies the
    ''' SSN and commission filters. Because it replaces mclsAgency and miEmployeeId, later calls on
    ''' this instance use them too.
    ''' </summary>
    Public Function GetPolicySummary(ByVal iPolicyID As Integer, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer, _
                                     ByVal iPreview As Integer, ByVal iActBranchId As Integer, Optional ByVal templateName As String = "", _
                                     Optional ByVal returnXML As Boolean = False) _
                                     As String
        Dim baImage() As Byte
        Dim clsCodeList As PhxPolenv.CCodeList
        Dim clsImagePaths As IList(Of String) = Nothing
        Dim clsImages As IList(Of Byte()) = Nothing
        Dim sPath As String
        baImage = Nothing

        ' The agency must be set before GetSavedPolicySummary, which queries through
        ' mclsAgency.DatabaseProxy. The employee is set just after; the cache lookup does not use
        ' it.
        mclsAgency = clsAgency

        Dim sPolicySummary As String = GetSavedPolicySummary(iPolicyID, templateName)
        miEmployeeId = iEmployeeId

        clsImagePaths = New List(Of String)()
        clsImages = New List(Of Byte())()
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim iPolTrackingID As Integer
        ' The header and, when needed, the XSet come from the latest tracking entry for the
        ' policy, not from a chosen version.
        iPolTrackingID = clsPolicy.GetLatestPolTrackingID(iPolicyID)
        Dim rsPolicyHeader As ADODB.Recordset
        rsPolicyHeader = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
        clsCodeList = New PhxPolenv.CCodeList(mclsAgency)

        'Strings and Recordsets
        'Company Group Icon
        Dim rsCompanyGroupImage As ADODB.Recordset
        ' When no icon row exists, the recordset reaches the summarizer unchanged and no company
        ' images are collected.
        rsCompanyGroupImage = GetCompanyGroupIcon(iPolicyID)
        If rsCompanyGroupImage.RecordCount > 0 Then
            ' A Null ImagePath joined with an empty string becomes an empty name. FetchImage then
            ' tests only a directory path, File.Exists is false for directories, and the fallback
            ' branch runs.
            If (FetchImage(rsCompanyGroupImage.Fields("ImagePath").Value & "", baImage) = True) Then
                ' The row is rewritten to the %DataPath%\Icons\ form, which the Replace calls
                ' below turn into a site path. Each path is added together with its bytes, so the
                ' two lists stay aligned by index.
                sPath = "%DataPath%\Icons\" & rsCompanyGroupImage.Fields("ImagePath").Value
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsCompanyGroupImage.Fields("ImagePath").Value = sPath
                If rsCompanyGroupImage.Fields("WebLink").Value Then
                    rsCompanyGroupImage.Fields("CompanyName").Value = "Weblink"
                Else
                    rsCompanyGroupImage.Fields("CompanyName").Value = Trim(rsCompanyGroupImage.Fields("CompanyName").Value) & ""
                End If
            Else
                ' No file was found, so the row points at the fallback logo. Unless WebLink is
                ' set, the company name gets a suffix; for example, ABC becomes ABC (Default
                ' logo).
                rsCompanyGroupImage.Fields("ImagePath").Value = GARRATIX_WEBLINK_LOGO
                If rsCompanyGroupImage.Fields("WebLink").Value Then
                    rsCompanyGroupImage.Fields("CompanyName").Value = "Weblink"
                Else
                    rsCompanyGroupImage.Fields("CompanyName").Value = Trim(rsCompanyGroupImage.Fields("CompanyName").Value) & " (Default logo)"
                End If
            End If
            ' TSImagePath goes through the same lookup and fallback, but the company name is left
            ' alone.
            If (FetchImage(rsCompanyGroupImage.Fields("TSImagePath").Value & "", baImage) = True) Then
                sPath = "%DataPath%\Icons\" & rsCompanyGroupImage.Fields("TSImagePath").Value
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsCompanyGroupImage.Fields("TSImagePath").Value = sPath
            Else
                rsCompanyGroupImage.Fields("TSImagePath").Value = GARRATIX_WEBLINK_LOGO
            End If
        End If

        Dim rsAgentname As ADODB.Recordset
        ' The agency logo is looked up by the header's Entity_AgencyID. When found, its path
        ' becomes the ^^ImagePath^^ token; otherwise it points to a blank image.
        rsAgentname = GetAgencyLogo(CLng(rsPolicyHeader.Fields("Entity_AgencyID").Value))
        If rsAgentname.RecordCount > 0 Then
            If (FetchImage(rsAgentname.Fields("ImagePath").Value & "", baImage) = True) Then
                sPath = "^^ImagePath^^"
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsAgentname.Fields("ImagePath").Value = sPath
            Else
                rsAgentname.Fields("ImagePath").Value = "%DataPath%\IMAGES\blank.png"
            End If
        End If

        ' Build a policy summary for this policy.
        If sPolicySummary = "" Then
            Dim clsXSet As TalleVo.CXSet
            Dim clsData As JaltaVo.CLOBInfo
            Dim rsTemplates As ADODB.Recordset
            Dim rsHTMLPolicySummary As ADODB.Recordset
            Dim clsPolicySummary As PhxPolenv.CPolicySummarizer
            ' This block runs only when no cached summary exists. It fetches the XSet, LOB data,
            ' templates and layout rows, renders the summary, and saves it before any path
            ' rewriting, so the cache holds the %DataPath% form.
            clsXSet = clsPolicy.FetchPolicyXSET(iPolTrackingID)
            clsData = JaltaVo.CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, clsXSet.LOB)
            rsTemplates = GetHTMLTemplate()
            rsHTMLPolicySummary = GetHTMLPolicySummary()
            clsPolicySummary = New PhxPolenv.CPolicySummarizer()
            clsPolicySummary.EmpID = miEmployeeId
            ' The summarizer receives the rewritten icon and agency rows, so the paths set above
            ' are the ones it can place in the output.
            sPolicySummary = clsPolicySummary.GetPolicySummary(clsXSet, rsPolicyHeader, rsCompanyGroupImage, clsCodeList, clsData, _
                                         rsTemplates, rsHTMLPolicySummary, mclsAgency, rsAgentname, iActBranchId, templateName, returnXML)
            SetSavedPolicySummary(iPolicyID, templateName, sPolicySummary)
        End If
        ' The rewriting runs on every call, including cache hits. %DataPath%\Icons\ and
        ' %DataPath%\IMAGES\ each map to a folder under ..\Content\images\.
        sPolicySummary = sPolicySummary.Replace("%DataPath%\Icons\", "..\Content\images\Icons\")
        sPolicySummary = sPolicySummary.Replace("%DataPath%\IMAGES\", "..\Content\images\GARRATIX\")
        ' An iPreview of 0 maps the screen sheet to the site screen sheet and the print sheet to
        ' the site print sheet. Any other value maps both to the site print sheet. The fourth
        ' argument of Replace is the start position 1, so every occurrence is replaced.
        If iPreview = 0 Then
            sPolicySummary = Replace(sPolicySummary, GARRATIX_SCREEN_CSS, PXESITE_SCREEN_CSS, 1)
            sPolicySummary = Replace(sPolicySummary, GARRATIX_PRINT_CSS, PXESITE_PRINT_CSS, 1)
        Else
            sPolicySummary = Replace(sPolicySummary, GARRATIX_SCREEN_CSS, PXESITE_PRINT_CSS, 1)
            sPolicySummary = Replace(sPolicySummary, GARRATIX_PRINT_CSS, PXESITE_PRINT_CSS, 1)
        End If

        ' The filters run last, so they also apply to cached text: first the SSN cells, then the
        ' commission markers.
        sPolicySummary = CheckSSNViewPerm(sPolicySummary, rsPolicyHeader)
        sPolicySummary = CheckViewCommPerm(sPolicySummary, rsPolicyHeader)

        Return sPolicySummary
    End Function

    ''' <summary>
    ''' Same pipeline as the seven-argument overload, but it uses the stored agency and employee. It
    ''' hands the image paths and bytes back through the ByRef lists instead of rewriting paths to
    ''' site form.
    ''' </summary>
    Public Function GetPolicySummary(ByVal iPolicyID As Integer, ByRef clsImagePaths As IList(Of String), ByRef clsImages As IList(Of Byte()), _
                                     ByVal iActBranchId As Integer, Optional ByVal templateName As String = "", Optional ByVal returnXML As Boolean = False) _
                                     As String
        Dim baImage() As Byte = Nothing
        Dim clsCodeList As PhxPolenv.CCodeList
        Dim sPath As String

        Dim sPolicySummary As String = GetSavedPolicySummary(iPolicyID, templateName)
        ' Both lists are replaced with new empty lists, discarding whatever the caller passed in.
        clsImagePaths = New List(Of String)()
        clsImages = New List(Of Byte())()
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        Dim iPolTrackingID As Integer
        iPolTrackingID = clsPolicy.GetLatestPolTrackingID(iPolicyID)
        Dim rsPolicyHeader As ADODB.Recordset
        rsPolicyHeader = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
        clsCodeList = New PhxPolenv.CCodeList(mclsAgency)

        'Strings and Recordsets
        'Company Group Icon
        Dim rsCompanyGroupImage As ADODB.Recordset
        rsCompanyGroupImage = GetCompanyGroupIcon(iPolicyID)
        If rsCompanyGroupImage.RecordCount > 0 Then
            If (FetchImage(rsCompanyGroupImage.Fields("ImagePath").Value & "", baImage) = True) Then
                sPath = "%DataPath%\Icons\" & rsCompanyGroupImage.Fields("ImagePath").Value
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsCompanyGroupImage.Fields("ImagePath").Value = sPath
                If rsCompanyGroupImage.Fields("WebLink").Value Then
                    rsCompanyGroupImage.Fields("CompanyName").Value = "Weblink"
                Else
                    rsCompanyGroupImage.Fields("CompanyName").Value = Trim(rsCompanyGroupImage.Fields("CompanyName").Value) & ""
                End If
            Else
                rsCompanyGroupImage.Fields("ImagePath").Value = GARRATIX_WEBLINK_LOGO
                If rsCompanyGroupImage.Fields("WebLink").Value Then
                    rsCompanyGroupImage.Fields("CompanyName").Value = "Weblink"
                Else
                    rsCompanyGroupImage.Fields("CompanyName").Value = Trim(rsCompanyGroupImage.Fields("CompanyName").Value) & " (Default logo)"
                End If
            End If
            If (FetchImage(rsCompanyGroupImage.Fields("TSImagePath").Value & "", baImage) = True) Then
                sPath = "%DataPath%\Icons\" & rsCompanyGroupImage.Fields("TSImagePath").Value
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsCompanyGroupImage.Fields("TSImagePath").Value = sPath
            Else
                rsCompanyGroupImage.Fields("TSImagePath").Value = GARRATIX_WEBLINK_LOGO
            End If
        End If

        Dim rsAgentname As ADODB.Recordset
        rsAgentname = GetAgencyLogo(CLng(rsPolicyHeader.Fields("Entity_AgencyID").Value))
        If rsAgentname.RecordCount > 0 Then
            If (FetchImage(rsAgentname.Fields("ImagePath").Value & "", baImage) = True) Then
                ' Here the agency logo keeps its %DataPath%\Icons\Logos\ path, which is later put
                ' into the text in place of LOGO_PATH_PLACEHOLDER.
                sPath = "%DataPath%\Icons\Logos\" & rsAgentname.Fields("ImagePath").Value
                clsImagePaths.Add(sPath)
                clsImages.Add(baImage)
                rsAgentname.Fields("ImagePath").Value = sPath
            Else
                rsAgentname.Fields("ImagePath").Value = "%DataPath%\IMAGES\blank.png"
            End If
        End If

        ' Build a policy summary for this policy.
        If sPolicySummary = "" Then
            Dim clsXSet As TalleVo.CXSet
            Dim clsData As JaltaVo.CLOBInfo
            Dim rsTemplates As ADODB.Recordset
            Dim rsHTMLPolicySummary As ADODB.Recordset
            Dim clsPolicySummary As PhxPolenv.CPolicySummarizer
            clsXSet = clsPolicy.FetchPolicyXSET(iPolTrackingID)
            clsData = JaltaVo.CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, clsXSet.LOB)
            rsTemplates = GetHTMLTemplate()
            rsHTMLPolicySummary = GetHTMLPolicySummary()
            clsPolicySummary = New PhxPolenv.CPolicySummarizer()
            clsPolicySummary.EmpID = miEmployeeId
            sPolicySummary = clsPolicySummary.GetPolicySummary(clsXSet, rsPolicyHeader, rsCompanyGroupImage, clsCodeList, clsData, _
                                         rsTemplates, rsHTMLPolicySummary, mclsAgency, rsAgentname, iActBranchId, templateName, returnXML)
            SetSavedPolicySummary(iPolicyID, templateName, sPolicySummary)
        End If
        ' Puts the agency logo path, whether from the file lookup or the blank image, where the
        ' summary carries LOGO_PATH_PLACEHOLDER.
        sPolicySummary = sPolicySummary.Replace("LOGO_PATH_PLACEHOLDER", rsAgentname.Fields("ImagePath").Value)
        sPolicySummary = CheckSSNViewPerm(sPolicySummary, rsPolicyHeader)
        sPolicySummary = CheckViewCommPerm(sPolicySummary, rsPolicyHeader)

        Return sPolicySummary
    End Function

    ''' <summary>
    ''' Searches for sPath under the agency-resolved Icons\, \Global\Icons\ and Logos\ folders, in
    ''' that order, and loads the first file found into baImage. It returns False and leaves baImage
    ''' unchanged when none exists. A rooted sPath is returned as is by Path.Combine, so the same
    ''' file is tested three times.
    ''' </summary>
    Private Function FetchImage(ByVal sPath As String, ByRef baImage() As Byte) As Boolean
        Dim sFileName As String
        Dim sDir As String

        sDir = mclsAgency.ResolvePath("Icons\")
        sFileName = Path.Combine(sDir, sPath)
        If File.Exists(sFileName) Then
            ' ReadAllBytes returns a new array each time, so reusing baImage across calls does not
            ' make list entries share data.
            baImage = File.ReadAllBytes(sFileName)
            Return True
        End If

        sDir = mclsAgency.ResolvePath("\Global\Icons\")
        sFileName = Path.Combine(sDir, sPath)
        If File.Exists(sFileName) Then
            baImage = File.ReadAllBytes(sFileName)
            Return True
        End If

        sDir = mclsAgency.ResolvePath("Logos\")
        sFileName = Path.Combine(sDir, sPath)
        If File.Exists(sFileName) Then
            baImage = File.ReadAllBytes(sFileName)
            Return True
        End If

        Return False
    End Function

    Private Function GetHTMLTemplate() As ADODB.Recordset
        Const sSQL As String = "SELECT [HTMLTemplateID], [TemplateName], [TemplateHTML], [RepeatingInd], [FieldMapping] FROM [HTMLTemplate]"
        ' Loads every HTML template row from the system database. The summarizer receives it when
        ' a summary must be built.
        Return mclsAgency.SysDatabaseProxy.OpenADORecordset(sSQL, False)

    End Function

    Private Function GetHTMLPolicySummary() As ADODB.Recordset
        Const sSQL As String = "SELECT [HTMLPolicySummaryID], [Name], [ParentName], [TemplateName], [sectionheader], [sectionheaderonly], [indentionlevel], " & _
                               "[isfieldlistrecordset], [useparentrecordset], [parentxmark], [RelationshipString], [fielddefinition], [LOBFilter], [Seq], " & _
                               "[Multiroot] " & _
                               "FROM [HTMLPolicySummary]"
        ' Loads every summary layout row from the system database in one query, for the
        ' summarizer.
        Return mclsAgency.SysDatabaseProxy.OpenADORecordset(sSQL, False)

    End Function

    Private Function GetCompanyGroupID(ByVal iSelectedEntityID As Integer, _
                                       ByVal sCompanyGroupCode As String) As Integer
        Dim clsPolicy As PhxPolenv.CPolicy
        Try
            clsPolicy = New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
            ' Delegates to a new PhxPolenv.CPolicy and wraps any error with the method name.
            Return clsPolicy.GetCompanyGroupID(iSelectedEntityID, sCompanyGroupCode)
        Catch ex As Exception
            Throw New Exception("CPolicy.GetCompanyGroupID: " & _
               "Error retrieving CompanyGroupID :" & ControlChars.NewLine & _
               ex.ToString)

        Finally
            clsPolicy = Nothing

        End Try

    End Function

    Public Function GetAllCompanyGroupCSetNames() As System.Data.IDataReader
        ' Returns an open reader. The caller owns it and must dispose it, as HandleCall does in
        ' its Finally.
        Return mclsAgency.DatabaseProxy.ExecuteReader("SELECT DISTINCT CSETName FROM vSYS_CompanyGroup")
    End Function

    Public Function GetProdCommission(ByVal entityID As Integer, _
                                      ByVal prodEmpID As Integer, _
                                      ByVal companyID As Integer, _
                                      ByVal LOBID As Integer, _
                                      ByVal trnStatus As String) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        ' Entity, producer employee, company, LOB and transaction status go to
        ' sPOL_GetEmpCommission. The rows come back as a classic recordset.
        cmd.CommandText = "sPOL_GetEmpCommission"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@EntityID", entityID))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", prodEmpID))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@Company_ProfileID", companyID))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@PolLOBID", LOBID))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@TrnStatus", trnStatus))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordset(idr)

    End Function

    ''' <summary>
    ''' Sets the same four fields HandleCall sets, for callers that use the public methods directly.
    ''' Without it mclsAgency is Nothing and every database call fails.
    ''' </summary>
    Public Sub Initialize(ByVal clsAgency As PHX.CAgency, ByVal iEmployeeID As Integer)
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeID
        mclsPolicy = New PhxPolenv.CPolicy(mclsAgency, iEmployeeID)
        mclsPolConfig = mclsAgency.PolicyConfig.getPolConfig
    End Sub

    Public Function ImportPolicyDebugFileAsXSet(ByVal fileStream() As Byte,
                                      ByVal lCompanyGroup As Long,
                                      ByVal lEntityID As Long,
                                      ByVal sNAICCd As String) As Boolean
        ' Returns True whenever PhxPolenv.CPolicy's import does not throw; failures reach the
        ' caller as exceptions.
        Dim clsPolicy As New PhxPolenv.CPolicy(mclsAgency, miEmployeeId)
        clsPolicy.ImportPolicyDebugFileAsXSet(fileStream, lCompanyGroup, lEntityID, sNAICCd)
        Return True
    End Function

    Public Function GetAgencyLogo(ByVal lngEntityId As Long) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader

        ' Returns the agency logo rows for an entity as a classic recordset. ImagePath is later
        ' rewritten by GetPolicySummary.
        cmd.CommandText = "sADM_AgencyLogo_GET"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@EntityId", lngEntityId))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordset(idr)
    End Function

    Public Function DeleteFromDEA(ByVal sFileName As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand

        Try

            cmd.CommandText = "sPOL_RemoveMultipleEntityDownload"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlClient.SqlParameter("@FileName", sFileName))
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlClient.SqlParameter("@LogDelete", 1))
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", miEmployeeId))

            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            Try
                ' The full path replaces sFileName. The procedure received the name as the caller
                ' sent it, while the delete uses the combined path.
                sFileName = SNU.CFileUtility.PathCombine(mclsAgency.AgencyDirectory, sFileName)
                If IO.File.Exists(sFileName) Then
                    IO.File.Delete(sFileName)
                End If
            Catch

            End Try
            Return True

        Catch ex As Exception
            Return (False)
        End Try
    End Function

    Public Function GetBranchAddress(ByVal actBranchID As Integer) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader

        ' Returns the branch address rows for the branch ID as a classic recordset.
        cmd.CommandText = "sPOL_GetBranchAddress"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ActBranchID", actBranchID))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return MelviVan.CADOConverter.DataReaderToRecordset(idr)
    End Function

    ''' <summary>
    ''' Masks SSN cells in the summary HTML when the employee's viewSSN permission is allowed.
    ''' Permissions come from the ACL list for the policy's agency entity. If the marker is absent
    ''' or the permission is not allowed, the text comes back unchanged.
    ''' </summary>
    Private Function CheckSSNViewPerm(sHTML As String, rsPolicyHeader As ADODB.Recordset) As String
        Const SSN_FIELD As String = "<td class=""SocialSecurityNumber"">"
        Dim data As String = sHTML
        Dim iLength As Integer = data.Length
        Dim iStart As Integer = 0, SSNStartNumberLocation As Integer
        Dim iLocationOfSSNMarker As Integer = 0
        Dim iFirstSSNMarker As Integer
        Dim sSSN As String
        Dim oPerm As New PHX.CPermission
        Dim oEncrypt As New PHX.CEncryption
        Dim sAclList As String
        Dim SSNMarkerAndNumber As String, SSNMarker As String
        Dim rs As ADODB.Recordset
        Dim iLevel As Integer
        Dim bHasAccess As Boolean

        iFirstSSNMarker = data.IndexOf(SSN_FIELD)

        ' The ACL list is read from the ACList field, decoded, and loaded at level -255 before the
        ' permission is asked for.
        rs = oPerm.GetACLs(CInt(rsPolicyHeader.Fields("Entity_AgencyID").Value), Me.miEmployeeId, Me.mclsAgency)
        sAclList = CStr(rs.Fields("ACList").Value)
        sAclList = oEncrypt.Decode(PHX.CEncryption.enumDecodeMethod.[Default], sAclList, -1).ToString

        iLevel = -255
        oPerm.Load(sAclList, iLevel)
        ' viewSSN is the Hide SSN permission (as CClient's mskAccFIN): granted, the numbers are masked.
        bHasAccess = (oPerm.GetPermission(PHX.CPermission.ACLEnum.viewSSN) = PHX.CPermission.ACLReturns.accAllowed)

        If bHasAccess = True And iFirstSSNMarker <> -1 Then
            Dim iNoOfSSNsProcessed As Integer = 0
            Dim CheckString As String
            Dim iLocOfSSNMarker As Integer

            ' Each pass searches the rest of the text with 1-based InStr. For example, a marker at
            ' 0-based index 100 gives InStr 101. The number then starts at 101 - 1 + 0 + 33 = 133,
            ' since the marker is 33 characters, and iStart also becomes 133.
            While iStart < iLength

                CheckString = Mid(data, iStart + 1, Len(data) - iStart)
                iLocOfSSNMarker = InStr(CheckString, SSN_FIELD)

                If iLocOfSSNMarker > 0 Then
                    iNoOfSSNsProcessed = iNoOfSSNsProcessed + 1

                    iStart = iStart + (iLocOfSSNMarker + Len(SSN_FIELD) - 1)

                    SSNStartNumberLocation = iLocOfSSNMarker - 1 + iLocationOfSSNMarker + SSN_FIELD.Length

                    ' Only the five characters after the marker are taken and replaced with XXXXX.
                    ' The replacement has the same length, so later offsets stay valid. Replace
                    ' changes every occurrence of that exact marker-plus-five sequence.
                    sSSN = data.Substring(SSNStartNumberLocation, 5)

                    SSNMarkerAndNumber = SSN_FIELD & sSSN
                    SSNMarker = SSN_FIELD
                    data = data.Replace(SSNMarkerAndNumber, SSNMarker & "XXXXX")
                    ' 32 is the marker length minus one. It keeps iLocationOfSSNMarker equal to
                    ' iStart for the next search.
                    iLocationOfSSNMarker = iLocationOfSSNMarker + iLocOfSSNMarker + 32
                Else
                    iStart = iLength
                End If
            End While
        End If
        Return data
    End Function

    ''' <summary>
    ''' Handles commission values tagged with ==comm== in the summary HTML. Without the
    ''' viewCommissions permission, each marker and the text after it up to the next &lt;/td&gt; are
    ''' removed. With it, only the markers are removed. Unlike the SSN filter, this runs whenever a
    ''' marker exists, so markers never reach the client.
    ''' </summary>
    Private Function CheckViewCommPerm(sHTML As String, rsPolicyHeader As ADODB.Recordset) As String
        Const COMM_STR_LEN As String = "==comm=="
        Dim data As String = sHTML
        Dim iLength As Integer = data.Length
        Dim iStart As Integer = 0, iCommStart As Integer
        Dim iLocationOfCommMarker As Integer = 0
        Dim iFirstCommMarker As Integer
        Dim sComm As String
        Dim oPerm As New PHX.CPermission
        Dim oEncrypt As New PHX.CEncryption
        Dim sAclList As String
        Dim CommMarkerAndNumber As String, commMarker As String
        Dim rs As ADODB.Recordset
        Dim iLevel As Integer
        Dim bHasAccess As Boolean

        iFirstCommMarker = data.IndexOf(COMM_STR_LEN)

        ' Permissions are loaded the same way as in CheckSSNViewPerm: ACL list for the agency
        ' entity, decoded, at level -255.
        rs = oPerm.GetACLs(CInt(rsPolicyHeader.Fields("Entity_AgencyID").Value), Me.miEmployeeId, Me.mclsAgency)
        sAclList = CStr(rs.Fields("ACList").Value)
        sAclList = oEncrypt.Decode(PHX.CEncryption.enumDecodeMethod.[Default], sAclList, -1).ToString

        iLevel = -255
        oPerm.Load(sAclList, iLevel)
        ' Commissions View Permission check.
        bHasAccess = (oPerm.GetPermission(PHX.CPermission.ACLEnum.viewCommissions) = PHX.CPermission.ACLReturns.accAllowed)

        If iFirstCommMarker <> -1 Then
            Dim iNoOfCommSemiConsProcessed As Integer = 0
            Dim CheckString As String
            Dim iLocOfCommMarker As Integer

            Dim iLocOfEndString As Integer

            While iStart < iLength

                CheckString = Mid(data, iStart + 1, Len(data) - iStart)
                iLocOfCommMarker = InStr(CheckString, COMM_STR_LEN)

                Dim commEndString As String = "</td>"
                ' The value is sought in the 50 characters after the marker. iLocOfEndString is
                ' the 0-based position of </td> in that window and becomes the value length. For
                ' example, ==comm==12.50</td> gives InStr 6, so the five characters 12.50 are cut.
                Dim sComCheck As String = data.Substring(iLocOfCommMarker - 1 + iLocationOfCommMarker + Len(COMM_STR_LEN), 50)
                iLocOfEndString = InStr(sComCheck, commEndString) - 1

                If iLocOfCommMarker > 0 Then
                    iNoOfCommSemiConsProcessed = iNoOfCommSemiConsProcessed + 1

                    iStart = iStart + (iLocOfCommMarker + Len(COMM_STR_LEN) - 1)

                    iCommStart = iLocOfCommMarker - 1 + iLocationOfCommMarker + Len(COMM_STR_LEN)
                    sComm = data.Substring(iCommStart, iLocOfEndString)

                    CommMarkerAndNumber = COMM_STR_LEN & sComm
                    commMarker = COMM_STR_LEN
                    ' Without access, the marker and its value are dropped together. With access,
                    ' only the marker text is removed and the value stays visible.
                    If bHasAccess = False Then
                        data = data.Replace(CommMarkerAndNumber, "")
                    Else
                        data = data.Replace(COMM_STR_LEN, "")
                    End If
                    ' 7 is the marker length minus one, mirroring the 32 used for the SSN marker.
                    iLocationOfCommMarker = iLocationOfCommMarker + iLocOfCommMarker + 7
                Else
                    iStart = iLength
                End If
            End While
        End If
        Return data
    End Function

    Public Function GetFullStatus(ByVal status As String, ByVal statusType As Integer) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        ' Status text and status type go to sPOL_GetFullStatus. The rows come back as a classic
        ' recordset.
        cmd.CommandText = "sPOL_GetFullStatus"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@Status", status))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@StatusType", statusType))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return SNU.CADOConverter.DataReaderToRecordset(idr)
    End Function

    Public Function GetLOBsWithRestrictions(ByVal status As String, ByVal employeeID As Integer, Optional ByVal excludeWebInd As Boolean = True) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim idr As IDataReader
        cmd.CommandText = "sPOL_GetLOBsWithUP"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", employeeID))
        ' The exclusion flag is sent as 1 or 0 in @ExcludeWebInd alongside @EmployeeID.
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ExcludeWebInd", If(excludeWebInd, 1, 0)))
        idr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        Return SNU.CADOConverter.DataReaderToRecordset(idr)
    End Function

    ''' <summary>
    ''' Method numbers as clients send them. Each value must stay stable, because HandleCall matches
    ''' the received number against these. The 12000,n comments pair the class's object-type number
    ''' with the method.
    ''' </summary>
    Private Enum enumMethodType
        mtBeginCopyPolicy = 2
        mtGetHistoricalPolicy = 3 ' 12000,3
        mtCompareToCurrent = 4
        mtPolicyNew = 5 ' 12000,5
        mtPrePolicy = 6 ' 12000,6
        mtFetchCodes = 7 ' 12000,7
        mtBeginSavePolicy = 8
        mtPolicySave = 9 ' 12000,9
        mtNodeDef = 10 ' 12000,10
        mtXSetFromAL3 = 11 ' 12000,11
        mtConvXMLXSet = 12
        mtConvXSetXML = 13
        mtContactList = 14 ' 12000,14
        mtIndividualList = 15
        mtPrintPolicy = 16 ' 12000,16
        mtGetClientAddress = 17 ' 12000,17
        mtXFormConfig = 18 ' 12000,18
        mtStateCodes = 19 ' 12000,19
        mtGetPolicyAcordApp = 20
        mtDefaultCoverages = 21 ' 12000,21
        mtSupplimentalForms = 22 ' 12000,22
        mtConvXSetToAL3 = 23 ' 12000,23
        mtGetTmpPolicies = 24 ' 12000,24
        mtLockPolicy = 25
        mtGetLOBInfo = 26
        mtResolveHeader = 28 ' 12000,28
        mtPolicyExists = 29 ' 12000,29
        mtCopyPolicy = 30
        mtGetPolicy = 31
        mtCancelPolicyLock = 32 ' 12000,32
        mtGetPolicyHistory = 33 ' 12000,33
        mtGetPolicyCompResults = 34
        mtCheckLock = 35
        mtGetAttachments = 36
        '-----CAl3------
        mtGetObjectNameAndNumber = 38
        mtGetAL3Struct = 39
        mtGetPolicyAsAL3 = 40
        mtImportAl3PolicyFile = 41
        mtCancelAl3Import = 42
        mtGetAl3ImportStatus = 43
        mtDelete = 44
        mtGetClaimAttachments = 45
        mtImportAL3Policy = 46 ' 12000,46
        mtGetPolicyAsPartialAL3 = 47
        mtPrintForm = 48

        'Activities
        mtSetActivityStatus = 49

        'Client Assignment
        mtStartClientAssignment = 50
        mtStartCreateDSP = 51
        mtStartBuildIndividuals = 52
        mtGetTaskStatus = 53
        mtGetTaskResults = 54
        'Producer code validator methods
        mtGetProducerSubcodes = 55
        mtAssignPolicyProducers = 56
        mtAssignClientProducers = 57

        'Purge empty clients
        mtPurgeEmptyClients = 58
        'Common Use file paths
        mtGetCUFilePaths = 59
        mtGetCUGroupLongDescription = 60
        mtGetPolicyPriorVersion = 61
        mtGetInterfaceRequestForm = 62

        mtGetMultipleEntityPolicies = 63
        mtMoveDownloadErrorFile = 64
        mtMoveClaim = 65
        mtMoveDocument = 66
        mtMoveNote = 67
        mtMovePolicy = 68
        mtMovePolicyAttachments = 69
        mtComparePolicyVersions = 70
        mtGetNAICCompany = 71
        mtGetPolicyList = 72  'Retrieve Policy list for the Filter Principal
        mtGetCompanyGroupIcon = 73
        mtGetCompanyGroupProfileCode = 74
        mtGetPolicyAppendedForms = 75 ' 12000,75
        mtGetFuturePolicyHeader = 76 ' 12000,76

        mtUnlockPolicy = 77
        mtGetEmployeeSignatureList = 78
        mtGetNextClaimCode = 79
        mtGetFormClaimInfo = 80
        mtGetVehicleInfo = 81
        mtGetSignatureFileTFID = 82
        mtGetLocationList = 83
        mtGetDriverInfo = 84
        mtGetPolicyState = 85
        mtGetAdditionalInterestList = 86
        mtGetPolicySummary = 87
        mtGetCompanyGroupID = 88
        mtGetAllCompanyGroupCSetNames = 89
        mtGetProdCommission = 90
        mtImportDebugFile = 91
        mtDeleteFromDEA = 92
        mtGetBranchAddress = 93
        mtGetFullStatus = 94
        mtGetLOBsWithRestrictions = 95
        mtGetWIPPolicy = 96
        mtGetWebInd = 97
    End Enum

End Class
