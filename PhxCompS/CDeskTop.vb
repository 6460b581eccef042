Option Strict Off
Option Explicit On
Imports PhxPolenv
Imports MelviVan.CRPCBag

''' <summary>
''' Serves one desktop object type through the IPhxHandler interface. HandleCall unpacks a CRPCBag
''' of arguments, sets the per-call entity and employee fields, and dispatches on the method type to
''' one private helper. Each helper runs a stored procedure, runs SQL text, queues a Process Manager
''' request or saves an XSet. HandleCall then packs the result into a fresh CRPCBag and returns it
''' inside a CPhxParam. Every helper reads mclsAgency, miEntityID and miEmployeeID, so they are only
''' valid after HandleCall has assigned them for the current call.
''' </summary>
Public Class CDeskTop
    Implements PhxLibS.IPhxHandler

    ''' <summary>
    ''' Codes matched against method.MethodType in HandleCall. The numbering is not in declaration
    ''' order: the two WIP codes are 33 and 34 but sit after 15. Adding a code therefore needs both
    ''' a new value here and a matching Case branch, or the call falls through to the Not
    ''' implemented exception.
    ''' </summary>
    Private Enum enumMethodType As Integer
        efuncDSK_Search_Simple = 1
        efuncDSK_Search_Advanced = 2
        efuncDSK_Search_UniqueData = 3
        efuncDSK_Search_ListQuery = 4
        efuncDSK_EmpQueryList_Get = 5
        efuncDSK_Search_Summary_Get = 6
        efuncDSK_Get_User_Preferences = 7
        efuncDSK_CompanyMsg_Convert = 8
        efuncDSK_CompanyMsg_Clear = 9
        efuncDSK_Claims_GetPolicyHeader = 10
        efuncDSK_Claims_GetClaims = 11
        efuncDSK_Claims_GetContacts = 12
        efuncDSK_Claims_GetPayments = 13
        efuncDSK_Claims_GetPaymentDetails = 14
        efuncDSK_Claims_DeleteClaim = 15
        efuncDSK_Claims_Set_WIP = 33
        efuncDSK_Claims_Clear_WIP = 34
        efuncDSK_Call_ProcessManager = 16
        efuncDSK_CreateNewXSet = 17
        efuncDSK_GetXSet = 18
        efuncDSK_SaveClaim = 19
        efuncDSK_SaveCertificate = 20
        efuncDSK_SaveGenericXSet = 21
        efuncDSK_Notes_Content_Get = 22
        efuncSEARCH_Get_RSForTree = 23
        efuncDSK_Search_Resolve_Owner = 24
        efuncDSK_LST_QueryCustomer = 25
        efuncDSK_LST_QueryCustomerDuplicateCheck = 26
        efuncDSK_LST_UpdateQueryCustomer = 27
        efuncDSK_LST_LookupTable = 28
        efuncDSK_LST_EmpSharedQuery_Get = 29
        efuncDSK_LST_CompanyMessages = 30
        efuncDSK_LST_GetEmpMarketingList = 31
        efuncDSK_UpdateDocPrintTS = 32
    End Enum
    Private Const OBJTYPE As Long = 29000
    Private Const CLASS_NAME As String = "CDeskTop"

    Private Const PARAM_ENTITY_ID As String = "@EntityID"
    Private Const PARAM_EMPLOYEE_ID As String = "@EmployeeID"

    ''' <summary>
    ''' Logger created against the runtime type. Each helper with a stage description logs through
    ''' it before wrapping and rethrowing, so a failure is recorded here even if the caller discards
    ''' the message.
    ''' </summary>
    Private mclsLog As New MelviVan.CLog(Me.GetType)

    ''' <summary>
    ''' Assigned at the start of every HandleCall. Helpers reach the database proxy, Process
    ''' Manager, policy configuration and agency ID through it. A helper called before HandleCall
    ''' would dereference Nothing.
    ''' </summary>
    Private mclsAgency As PhxLibS.CAgency
    Private msState As String

    Private miEntityID As Integer
    ''' <summary>
    ''' Comes from the caller's iEmployeeId argument, not from the request bag. The client cannot
    ''' choose which employee a query or saved document is attributed to.
    ''' </summary>
    Private miEmployeeID As Integer

    ''' <summary>
    ''' Only read, and only inside the error-message builders, where its value is formatted in as
    ''' "Client State is {1}".
    ''' </summary>
    Private Property State() As String
        Get
            State = msState
        End Get

        Set(ByVal value As String)
            msState = value
        End Set
    End Property

    ''' <summary>
    ''' The request arguments are read from clsMethod.Params(2), not from bytaPhxReq. Each Case
    ''' reads values with Get calls that take no key, so the client must write them in exactly this
    ''' order and with matching types. Each branch ends with phxrpc holding the reply: either a new
    ''' bag with one value or the bag a helper built. The request bag is dropped at that point.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall

        'create a CPhxParam to pass back to the client
        Dim clsPhxParam As New PhxLibS.CPhxParam
        Dim method As PhxLibS.CPhxMethod

        Dim sHtml As String
        Dim iSearchID As Integer
        Dim sSearchOption As String
        Dim sParaAdv As String
        Dim bOverride As Boolean
        Dim sSPname As String
        Dim sValue As String
        Dim iNoteID As Integer
        Dim iChk As Integer
        Dim sCur As String
        Dim phxrpc As MelviVan.CRPCBag
        Dim bytaRes() As Byte
        Dim lEntityID As Integer
        Dim lNoteID As Integer
        Dim lOwnerID As Integer
        Dim lRefID As Integer
        Dim lNoteTypeID As Integer
        Dim sType As String
        Dim sViewType As String
        Dim sCaption As String
        ' Set before the Try so that every helper, and any error path that touches the agency,
        ' sees this call's agency rather than one left over from an earlier call on the same
        ' instance.
        mclsAgency = clsAgency

        Try
            method = clsMethod

            bytaRes = method.Params(2).DeSerializeParamData(True)
            phxrpc = New MelviVan.CRPCBag(bytaRes)

            ' Always the first value in the bag, even for methods that never use an entity ID,
            ' such as CallDeskTopPM or LST_QueryCustomerDuplicateCheck. Every client request must
            ' begin with it or all later reads shift by one value.
            miEntityID = phxrpc.GetLong

            miEmployeeID = iEmployeeId
            ' Dispatch on the method type. Helpers that return a scalar get wrapped in a new bag
            ' here. Helpers that return a CRPCBag replace phxrpc directly, so the reply shape is
            ' decided by the helper.
            Select Case method.MethodType

                ' Read order is option string, within-option long, parameter string, override
                ' flag. The string sent back is the Process Manager process ID returned by
                ' Search_Simple, even though it is held in sHtml.
                Case enumMethodType.efuncDSK_Search_Simple
                    sSearchOption = phxrpc.GetString
                    iSearchID = phxrpc.GetLong
                    sParaAdv = phxrpc.GetString
                    bOverride = phxrpc.GetBoolean
                    sHtml = Search_Simple(sSearchOption, iSearchID, sParaAdv, bOverride)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddString(sHtml)


                ' Same shape as the simple search but without the within-option value. The reply
                ' is again a Process Manager process ID.
                Case enumMethodType.efuncDSK_Search_Advanced
                    sSearchOption = phxrpc.GetString
                    sParaAdv = phxrpc.GetString
                    bOverride = phxrpc.GetBoolean
                    sHtml = Search_Advanced(sSearchOption, sParaAdv, bOverride)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddString(sHtml)


                Case enumMethodType.efuncDSK_Search_UniqueData
                    sSearchOption = phxrpc.GetString
                    sParaAdv = phxrpc.GetString
                    bOverride = phxrpc.GetBoolean
                    sHtml = Search_UniqueData(sSearchOption, sParaAdv, bOverride)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddString(sHtml)


                ' The first string is passed on as a stored procedure name and the second as its
                ' value string. Both go into a list-type search request.
                Case enumMethodType.efuncDSK_Search_ListQuery
                    sSPname = phxrpc.GetString
                    sValue = phxrpc.GetString
                    sHtml = Search_QueryList_Get(sSPname, sValue)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddString(sHtml)


                ' Needs no values after the entity ID; the employee comes from miEmployeeID.
                Case enumMethodType.efuncDSK_EmpQueryList_Get
                    phxrpc = GetEmpListQuery()


                ' The reply is a collection of recordsets, one per result set returned by
                ' sSearch_QuickView, rather than a single recordset.
                Case enumMethodType.efuncDSK_Search_Summary_Get
                    iSearchID = phxrpc.GetLong
                    sViewType = phxrpc.GetString
                    lOwnerID = phxrpc.GetLong

                    phxrpc = Search_Summary_Get(iSearchID, sViewType, lOwnerID)

                Case enumMethodType.efuncDSK_Notes_Content_Get
                    iNoteID = phxrpc.GetLong
                    phxrpc = GetNotesContent(iNoteID)

                Case enumMethodType.efuncDSK_Get_User_Preferences
                    phxrpc = UserPreferences_Get()

                ' Four longs in order: note, owner, reference and note type. The reply is the
                ' value the procedure leaves in its @NoteID output parameter.
                Case enumMethodType.efuncDSK_CompanyMsg_Convert
                    lNoteID = phxrpc.GetLong
                    lOwnerID = phxrpc.GetLong
                    lRefID = phxrpc.GetLong
                    lNoteTypeID = phxrpc.GetLong
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddLong((Convert_CompanyMessage(lNoteID, lOwnerID, lRefID, lNoteTypeID)))
                ' The reply is always True when this branch completes, because
                ' Clear_CompanyMessage throws instead of returning False.
                Case enumMethodType.efuncDSK_CompanyMsg_Clear
                    lNoteID = phxrpc.GetLong
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddBoolean((Clear_CompanyMessage(lNoteID)))

                Case enumMethodType.efuncDSK_Claims_GetPolicyHeader
                    lOwnerID = phxrpc.GetLong
                    Dim rsPolicy As ADODB.Recordset = Me.GetPolicyHeader(lOwnerID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddRecordSet(rsPolicy)

                ' The claim ID is read before the owner ID, which GetClaims receives as the policy
                ' ID. The client must write them in that order.
                Case enumMethodType.efuncDSK_Claims_GetClaims
                    Dim iClaimID As Integer = phxrpc.GetLong
                    lOwnerID = phxrpc.GetLong
                    Dim rsClaims As ADODB.Recordset = Me.GetClaims(iClaimID, lOwnerID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddRecordSet(rsClaims)

                Case enumMethodType.efuncDSK_Claims_GetContacts
                    Dim iContactID As Integer = phxrpc.GetLong
                    Dim iClaimID As Integer = phxrpc.GetLong
                    Dim rsContacts As ADODB.Recordset = Me.GetContacts(iContactID, iClaimID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddRecordSet(rsContacts)

                Case enumMethodType.efuncDSK_Claims_GetPayments
                    Dim iPaymentID As Integer = phxrpc.GetLong
                    Dim iClaimID As Integer = phxrpc.GetLong
                    Dim rsPayments As ADODB.Recordset = Me.GetPayments(iPaymentID, iClaimID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddRecordSet(rsPayments)

                ' The coverage string is sent as an ADO varchar of size 5.
                Case enumMethodType.efuncDSK_Claims_GetPaymentDetails
                    Dim iPaymentID As Integer = phxrpc.GetLong
                    Dim sCoverage As String = phxrpc.GetString
                    Dim rsPaymentDetails As ADODB.Recordset = Me.GetPaymentDetails(iPaymentID, sCoverage)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddRecordSet(rsPaymentDetails)

                ' True only when the proxy reports at least one affected row. A delete that
                ' matches nothing comes back as False rather than as an error.
                Case enumMethodType.efuncDSK_Claims_DeleteClaim
                    Dim iClaimID As Integer = phxrpc.GetLong
                    Dim bDeleted As Boolean = Me.DeleteClaims(iClaimID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddBoolean(bDeleted)

                ' Queues a general Process Manager request from one string and returns its process
                ' ID.
                Case enumMethodType.efuncDSK_Call_ProcessManager
                    Dim sParam As String = phxrpc.GetString
                    Dim sProcessID As String = Me.CallDeskTopPM(sParam)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddString(sProcessID)

                ' The line-of-business code is the only value read. CreateNewXSet returns an
                ' Object, which is cast to CXSet before being serialized against the agency's
                ' policy configuration.
                Case enumMethodType.efuncDSK_CreateNewXSet
                    ' Create XSet - get a new XSet from the product back end
                    Dim sLOBCode As String = phxrpc.GetString
                    Dim XSetData As New JaltaVo.CXSETData
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddByteArray(CPolicyUtility.SerializeXSet(CType(mclsAgency.PolicyConfig.getPolConfig(), PHXPolicyCfg.CPolConfig), CType(CreateNewXSet(sLOBCode), TalleVo.CXSet)))

                ' The reply carries two values: the serialized XSet bytes, then its GenericXML
                ' text. An empty string is sent when GenericXML is Nothing, so the client can
                ' always read a second string.
                Case enumMethodType.efuncDSK_GetXSet
                    ' Open XSet - get the requested XSet from the data base and deliver it to the client.
                    Dim XSetID As Integer = phxrpc.GetLong
                    Dim XSet As TalleVo.CXSet = OpenXSet(XSetID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddByteArray(CPolicyUtility.SerializeXSet(CType(mclsAgency.PolicyConfig.getPolConfig(), PHXPolicyCfg.CPolConfig), XSet))
                    If XSet.GenericXML Is Nothing Then
                        phxrpc.AddString("")
                    Else
                        phxrpc.AddString(XSet.GenericXML)
                    End If

                ' The CXDB is initialized with the policy configuration's node definitions before
                ' BytesToXSet, because the bytes are decoded against those definitions. The reply
                ' is the XSet header ID that SaveClaimXSet returns, though it is stored in
                ' iClaimId.
                Case enumMethodType.efuncDSK_SaveClaim
                    Dim iClaimId As Integer
                    Dim ClaimXSet As TalleVo.CXSet
                    Dim XDB As New TalleVo.CXDB
                    XDB.Initialize(CType(mclsAgency.PolicyConfig.getPolConfig(), PHXPolicyCfg.CPolConfig).GetNodeDef)
                    ClaimXSet = XDB.BytesToXSet(phxrpc.GetByteArray())
                    Dim Template As Long = CLng(phxrpc.GetLong)
                    Dim Template2 As String = phxrpc.GetString
                    iClaimId = SaveClaimXSet(ClaimXSet, Template, Template2)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddLong(iClaimId)


                ' Read order: XSet bytes, GenericXML, certificate ID, template text, template
                ' flag, printing flag, category ID. GenericXML is attached to the XSet before
                ' saving so that SaveCertificateXSet can insert it.
                Case enumMethodType.efuncDSK_SaveCertificate
                    Dim iCertificateId As Integer
                    Dim CertificateXSet As TalleVo.CXSet
                    Dim XDB As New TalleVo.CXDB
                    Dim Parm As Boolean
                    Dim Parm2 As Boolean
                    Dim lTFCategoryID As Long

                    XDB.Initialize(CType(mclsAgency.PolicyConfig.getPolConfig(), PHXPolicyCfg.CPolConfig).GetNodeDef)
                    CertificateXSet = XDB.BytesToXSet(phxrpc.GetByteArray())
                    CertificateXSet.GenericXML = phxrpc.GetString
                    Dim Template As Long = CLng(phxrpc.GetLong)
                    Dim Template2 As String = phxrpc.GetString
                    Parm = phxrpc.GetBoolean
                    Parm2 = phxrpc.GetBoolean
                    lTFCategoryID = phxrpc.GetLong
                    iCertificateId = SaveCertificateXSet(CertificateXSet, Template, Template2, Parm, Parm2, lTFCategoryID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddLong(iCertificateId)

                ' Read order: XSet bytes, GenericXML, owner or policy/claim ID, template text,
                ' type string, existing document ID, printing flag, category ID. SaveGenericXSet
                ' uses the type string ("P", "CLAIM" or anything else) to pick the owner lookup
                ' and the document object type.
                Case enumMethodType.efuncDSK_SaveGenericXSet
                    Dim iGenericXId As Integer
                    Dim GenericXSet As TalleVo.CXSet
                    Dim XDB As New TalleVo.CXDB
                    Dim Parm As String
                    Dim TFDocID As Long
                    Dim bPrinting As Boolean
                    Dim lTFCategoryID As Long

                    XDB.Initialize(CType(mclsAgency.PolicyConfig.getPolConfig(), PHXPolicyCfg.CPolConfig).GetNodeDef)
                    GenericXSet = XDB.BytesToXSet(phxrpc.GetByteArray())
                    GenericXSet.GenericXML = phxrpc.GetString

                    Dim Template As Long = CLng(phxrpc.GetLong)
                    Dim Template2 As String = phxrpc.GetString
                    Parm = phxrpc.GetString
                    TFDocID = phxrpc.GetLong
                    bPrinting = phxrpc.GetBoolean
                    lTFCategoryID = phxrpc.GetLong
                    iGenericXId = SaveGenericXSet(GenericXSet, Template, Template2, Parm, TFDocID, bPrinting, lTFCategoryID)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddLong(iGenericXId)

                ' The entity ID comes from the value already read into miEntityID, not from a
                ' second read. Only the profile type and profile ID follow it in the bag.
                Case enumMethodType.efuncSEARCH_Get_RSForTree
                    lEntityID = miEntityID
                    sType = phxrpc.GetString
                    lOwnerID = phxrpc.GetLong
                    phxrpc = GetRSForTree(lEntityID, sType, lOwnerID)
                Case enumMethodType.efuncDSK_Search_Resolve_Owner
                    iSearchID = phxrpc.GetLong
                    sViewType = phxrpc.GetString

                    phxrpc = Resolve_OwnerID_Search(iSearchID, sViewType)

                ' These list methods read with GetInteger rather than GetLong, so the client must
                ' write the matching type for each value.
                Case enumMethodType.efuncDSK_LST_QueryCustomer
                    iSearchID = phxrpc.GetInteger
                    sCaption = phxrpc.GetString
                    iChk = phxrpc.GetInteger
                    sValue = phxrpc.GetString
                    sType = phxrpc.GetString
                    phxrpc = LST_QueryCustomer(iSearchID, sCaption, iChk, sValue, sType)
                Case enumMethodType.efuncDSK_LST_QueryCustomerDuplicateCheck
                    iSearchID = phxrpc.GetInteger
                    sValue = phxrpc.GetString
                    phxrpc = LST_QueryCustomerDuplicateCheck(iSearchID, sValue)

                Case enumMethodType.efuncDSK_LST_UpdateQueryCustomer
                    iSearchID = phxrpc.GetInteger
                    sValue = phxrpc.GetString
                    sCaption = phxrpc.GetString
                    phxrpc = LST_UpdateQueryCustomer(iSearchID, sValue, sCaption)

                Case enumMethodType.efuncDSK_LST_LookupTable
                    sSPname = phxrpc.GetString
                    phxrpc = LST_LookupTable(sSPname)

                ' GetInteger is stored in a String and converted back to Integer when passed to
                ' LST_GetEmpSharedQuery. Option Strict Off allows both implicit conversions.
                Case enumMethodType.efuncDSK_LST_EmpSharedQuery_Get
                    sCur = phxrpc.GetInteger
                    phxrpc = LST_GetEmpSharedQuery(sCur)

                Case enumMethodType.efuncDSK_LST_CompanyMessages
                    Dim sPara As String = phxrpc.GetString()
                    phxrpc = GetCompanyMessages(sPara)

                Case enumMethodType.efuncDSK_LST_GetEmpMarketingList
                    Dim bActive As Boolean = phxrpc.GetBoolean()
                    phxrpc = GetEmpMarketingList(bActive)

                Case enumMethodType.efuncDSK_UpdateDocPrintTS
                    Dim lDocumentID As Long = phxrpc.GetLong()
                    phxrpc = UpdateDocPrintTS(lDocumentID)

                ' Set and Clear share SetWIPClaim and differ only in the indicator passed: 1 to
                ' set, 0 to clear.
                Case enumMethodType.efuncDSK_Claims_Set_WIP
                    Dim iClaimID As Integer = phxrpc.GetLong
                    Dim bSet As Boolean = Me.SetWIPClaim(iClaimID, 1)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddBoolean(bSet)

                Case enumMethodType.efuncDSK_Claims_Clear_WIP
                    Dim iClaimID As Integer = phxrpc.GetLong
                    Dim bClear As Boolean = Me.SetWIPClaim(iClaimID, 0)
                    phxrpc = New MelviVan.CRPCBag
                    phxrpc.AddBoolean(bClear)

                Case Else
                    ' The arithmetic runs before the string concatenation because & binds more
                    ' loosely than * and +. For example, ObjType 29 and MethodType 40 give "Not
                    ' implemented MethodRef: 29040".
                    Throw (New Exception("Not implemented MethodRef: " & method.ObjType * 1000 + method.MethodType))

            End Select

            ' Every branch above has assigned the reply bag by this point. This is the only place
            ' the reply is serialized into the returned CPhxParam.
            clsPhxParam.SerializeRPCBag(phxrpc)
            HandleCall = clsPhxParam

        Catch ex As Exception
            ' Only the message text of the caught exception is carried into the new one, prefixed
            ' with the class name. Helpers that log first therefore hold the fuller details.
            Throw New Exception("CDeskTop: " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Does not run the search itself. It builds a desktop search request with type eSimple and
    ''' hands it to the agency's Process Manager, returning the process ID that AddRequest gives
    ''' back. The second builder argument is always 0 here.
    ''' </summary>
    Private Function Search_Simple(ByVal sSearchOption As String, ByVal iWithInOption As Integer, ByVal sPara As String, ByVal bOverride As Boolean) As String

        Dim sDesc As String = ""
        Dim Request As ObvaNex.CRequest
        Dim sProcessId As String
        Try
            ' sDesc names the current stage so that the error message says whether the request
            ' build or the hand-off to the Process Manager failed.
            sDesc = "Creating Desktop Search Process Manager Request"
            Request = ObvaNex.CRequestBuilder.CreateDesktopSearchRequest _
                        (mclsAgency.ID, 0, miEmployeeID, MelviVan.enumTypeOfSearches.eSimple, miEntityID, sSearchOption, iWithInOption, sPara, bOverride)
            sDesc = "Returning ProcessID through Request"
            sProcessId = mclsAgency.ProcessManager.AddRequest(Request)

            Return sProcessId

        Catch ex As Exception
            ' The logged message and the rethrown message share the same text. The rethrown one
            ' also appends the full exception text.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Simple Search Results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Search_Simple: " & sMsg & System.Environment.NewLine & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Differs from Search_Simple only in the search type eAdvance and in passing 0 as the
    ''' within-option.
    ''' </summary>
    Private Function Search_Advanced(ByVal sSearchOption As String, ByVal sParaAdv As String, ByVal bOverride As Boolean) As String

        Dim sDesc As String = ""
        Dim Request As ObvaNex.CRequest
        Dim sProcessId As String
        Try
            sDesc = "Creating Desktop Search Process Manager Request"
            Request = ObvaNex.CRequestBuilder.CreateDesktopSearchRequest _
                        (mclsAgency.ID, 0, miEmployeeID, MelviVan.enumTypeOfSearches.eAdvance, miEntityID, sSearchOption, 0, sParaAdv, bOverride)
            sDesc = "Returning ProcessID through Request"
            sProcessId = mclsAgency.ProcessManager.AddRequest(Request)

            Return sProcessId

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Advance Search Results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Search_Advanced: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Same request as the advanced search but typed eUnique. The caller's override flag is passed
    ''' through unchanged.
    ''' </summary>
    Private Function Search_UniqueData(ByVal sSearchOption As String, ByVal sParaAdv As String, ByVal bOverride As Boolean) As String
        Dim sDesc As String = ""
        Dim Request As ObvaNex.CRequest
        Dim sProcessId As String
        Try
            sDesc = "Creating Desktop Search Process Manager Request"
            Request = ObvaNex.CRequestBuilder.CreateDesktopSearchRequest _
                        (mclsAgency.ID, 0, miEmployeeID, MelviVan.enumTypeOfSearches.eUnique, miEntityID, sSearchOption, 0, sParaAdv, bOverride)
            sDesc = "Returning ProcessID through Request"
            sProcessId = mclsAgency.ProcessManager.AddRequest(Request)
            Return sProcessId

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Advance Search(UniqueData) results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Search_UniqueData: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Reuses the desktop search request as a list query. The procedure name goes in the
    ''' search-option slot, the value string in the parameter slot, and override is always True.
    ''' </summary>
    Private Function Search_QueryList_Get(ByVal sSpName As String, ByVal sValue As String) As String

        Dim sDesc As String = ""
        Dim Request As ObvaNex.CRequest
        Dim sProcessId As String
        Try
            sDesc = "Creating Desktop Search Process Manager Request"
            Request = ObvaNex.CRequestBuilder.CreateDesktopSearchRequest _
                        (mclsAgency.ID, 0, miEmployeeID, MelviVan.enumTypeOfSearches.eList, miEntityID, sSpName, 0, sValue, True)
            sDesc = "Returning ProcessID through Request"
            sProcessId = mclsAgency.ProcessManager.AddRequest(Request)
            Return sProcessId

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Search List Query results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Search_QueryList_Get: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

    End Function


    Private Function GetEmpListQuery() As MelviVan.CRPCBag

        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsQueryList As ADODB.Recordset

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_GetEmpListQuery"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                ' Each parameter's value is set by index Count - 1, which is the parameter just
                ' added. Adding a parameter without a value in between would misplace later
                ' assignments.
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmpID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            ' The reader comes back through the agency's database proxy. The inner Finally
            ' disposes it even when the conversion to a recordset fails.
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsQueryList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsQueryList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try


        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Employees Query List. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.GetEmpListQuery: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

        ' Reached only on success; any failure has already been logged and rethrown, so a partly
        ' filled bag is never returned.
        Return rpcOut

    End Function

    ''' <summary>
    ''' Runs sSearch_QuickView and returns every result set it yields, each as its own recordset, in
    ''' procedure order inside one collection. Clients index the collection by position, so adding
    ''' or reordering result sets in the procedure changes what they read.
    ''' </summary>
    Private Function Search_Summary_Get(ByVal iCurID As Integer, ByVal sViewType As String, ByVal iOwnerID As Integer) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim rsCol As New Microsoft.VisualBasic.Collection
        Dim sDesc As String = ""
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sSearch_QuickView"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ViewID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iCurID
                .Parameters.Add("@ViewType", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = sViewType
                .Parameters.Add("@OwnerID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iOwnerID
                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                ' The loop converts the current result set before checking NextResult, so the
                ' first set is always taken. For three result sets: convert first, NextResult
                ' True, convert second, True, convert third, False, stop; the collection holds 3.
                Do
                    rsCol.Add(MelviVan.CADOConverter.DataReaderToRecordset(dr))
                Loop Until dr.NextResult = False
                '-- ...and make it part of the outbound RPC bag:
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try
            ' Added only after the reader has been disposed in the Finally, so the collection is
            ' complete when it goes into the bag.
            rpcOut.AddRsCollection(rsCol)

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Search summary Results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Search_Summary_Get: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut

    End Function

    ''' <summary>
    ''' Fetches one note's content through sNOTE_GetNoteContent, scoped by entity, as a single
    ''' recordset.
    ''' </summary>
    Private Function GetNotesContent(ByVal iNoteID As Integer) As MelviVan.CRPCBag

        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsQueryList As ADODB.Recordset

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sNOTE_GetNoteContent"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iNoteID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsQueryList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsQueryList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try


        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Notes Content Query List. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.GetNotesContent: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

        Return rpcOut

    End Function

    ''' <summary>
    ''' Returns all result sets of sDSK_UserPreferences_GET for the current entity and employee as a
    ''' recordset collection, in procedure order, using the same loop as Search_Summary_Get.
    ''' </summary>
    Private Function UserPreferences_Get() As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim rsCol As New Microsoft.VisualBasic.Collection
        Dim sDesc As String = ""
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sDSK_UserPreferences_GET"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                Do
                    rsCol.Add(MelviVan.CADOConverter.DataReaderToRecordset(dr))
                Loop Until dr.NextResult = False
                '-- ...and make it part of the outbound RPC bag:
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try
            rpcOut.AddRsCollection(rsCol)

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting UserPreference values. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.UserPreferences_Get: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    Private Function Convert_CompanyMessage(ByRef lNoteID As Integer, ByVal lOwnerID As Integer, ByVal lRefID As Integer, ByVal lNoteTypeID As Integer) As Long

        Dim cmd As New SqlClient.SqlCommand
        Dim sDesc As String = ""
        Dim lValue As Long
        Try
            ' Cleared before the Try body so that the value reflects this call only.
            lValue = 0
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sNOTE_ConvertCompanyMsgToNote"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID
                .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.InputOutput
                .Parameters.Add("@OwnerID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lOwnerID
                .Parameters.Add("@RefID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lRefID
                .Parameters.Add("@NoteTypeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteTypeID
                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
            End With
            sDesc = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
            sDesc = "Getting Value back from the return param"
            ' Read after ExecuteNonQuery, when output parameters hold their final value. If the
            ' procedure leaves @NoteID NULL, CLng raises and the catch below logs and rethrows.
            lValue = CLng(cmd.Parameters("@NoteID").Value)

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in converting Company Message. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Convert_CompanyMessage: " & sMsg & System.Environment.NewLine & ex.ToString)
        End Try

        Return lValue

    End Function

    ''' <summary>
    ''' Runs sNOTE_ClearCompanyMessage for one note. It returns True on success and otherwise
    ''' throws, so False is never returned.
    ''' </summary>
    Private Function Clear_CompanyMessage(ByVal lNoteID As Integer) As Boolean

        Dim cmd As New SqlClient.SqlCommand
        Dim sDesc As String = ""
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sNOTE_ClearCompanyMessage"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID
                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
            End With
            sDesc = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
            sDesc = "SQL execution finished"
            Return True
        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Clearing Company Message. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Clear_CompanyMessage: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Unlike the SqlClient helpers, the claims readers pass an array of ADO parameters to
    ''' OpenADOSproc and return the ADO recordset directly. Parameter names here carry no "@"
    ''' prefix. The owner ID from the client is sent as PolicyID.
    ''' </summary>
    Private Function GetPolicyHeader(ByVal iPolicyID As Integer) As ADODB.Recordset

        ' VB array bounds are inclusive, so (0) holds one parameter and (1) in the later helpers
        ' holds two.
        Dim dbpParams(0) As ADODB.Parameter
        Dim rsResults As ADODB.Recordset
        Try
            dbpParams(0) = CreateADOParameter("PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)
            rsResults = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_GetPolicyClaimHeader", dbpParams, True)
            Return rsResults

        Catch ex As Exception
            Throw New Exception("CDeskTop.GetPolicyHeader: Error in Getting Policy Claim Header:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Sends ClaimID first and then PolicyID to sPOL_GetClaims, in the order the procedure's
    ''' parameters are built.
    ''' </summary>
    Private Function GetClaims(ByVal iClaimID As Integer, ByVal iPolicyID As Integer) As ADODB.Recordset

        Dim dbpParams(1) As ADODB.Parameter
        Dim rsResults As ADODB.Recordset
        Try
            dbpParams(0) = CreateADOParameter("ClaimID", ADODB.DataTypeEnum.adInteger, 4, iClaimID)
            dbpParams(1) = CreateADOParameter("PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)
            rsResults = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_GetClaims", dbpParams, True)
            Return rsResults

        Catch ex As Exception
            Throw New Exception("CDeskTop.GetClaims: Error in Getting Claims:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Builds the call as command text by appending the claim ID to the procedure name; for claim
    ''' 42 it runs "sPOL_DeleteClaim 42". The result depends only on the row count the proxy
    ''' reports: above zero gives True, zero or less gives False.
    ''' </summary>
    Private Function DeleteClaims(ByVal iClaimID As Integer) As Boolean

        Dim sSQL As String = "sPOL_DeleteClaim " & iClaimID.ToString
        Dim iRows As Integer = 0
        Try
            iRows = mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)

            If iRows > 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Throw New Exception("CDeskTop.DeleteClaim: Error Deleting Claim:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Calls the procedure with claim ID and indicator as positional text, for example
    ''' "sPOL_SetWIPClaim 42, 1" to set and "sPOL_SetWIPClaim 42, 0" to clear. Success is judged by
    ''' the reported row count, as in DeleteClaims.
    ''' </summary>
    Private Function SetWIPClaim(ByVal iClaimID As Integer, ByVal iWIPInd As Integer) As Boolean

        Dim sSQL As String = "sPOL_SetWIPClaim " & iClaimID.ToString & ", " & iWIPInd.ToString
        Dim iRows As Integer = 0
        Try
            iRows = mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)

            If iRows > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception("CDeskTop.SetWIPClaim: Error locking/unlocking claim:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the contacts recordset from sPOL_GetContacts for the given contact and claim IDs.
    ''' </summary>
    Private Function GetContacts(ByVal iContactID As Integer, ByVal iClaimID As Integer) As ADODB.Recordset

        Dim dbpParams(1) As ADODB.Parameter
        Dim rsResults As ADODB.Recordset
        Try
            dbpParams(0) = CreateADOParameter("ContactID", ADODB.DataTypeEnum.adInteger, 4, iContactID)
            dbpParams(1) = CreateADOParameter("ClaimID", ADODB.DataTypeEnum.adInteger, 4, iClaimID)
            rsResults = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_GetContacts", dbpParams, True)
            Return rsResults

        Catch ex As Exception
            Throw New Exception("CDeskTop.GetContacts: Error in Getting Claims Contacts:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the payments recordset from sPOL_GetPayments for the given payment and claim IDs.
    ''' </summary>
    Private Function GetPayments(ByVal iPaymentID As Integer, ByVal iClaimID As Integer) As ADODB.Recordset

        Dim dbpParams(1) As ADODB.Parameter
        Dim rsResults As ADODB.Recordset
        Try
            dbpParams(0) = CreateADOParameter("PaymentID", ADODB.DataTypeEnum.adInteger, 4, iPaymentID)
            dbpParams(1) = CreateADOParameter("ClaimID", ADODB.DataTypeEnum.adInteger, 4, iClaimID)
            rsResults = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_GetPayments", dbpParams, True)
            Return rsResults

        Catch ex As Exception
            Throw New Exception("CDeskTop.GetContacts: Error in Getting Claims Payments:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' The coverage code is sent as varchar with a declared size of 5, while the payment ID goes as
    ''' a 4-byte integer.
    ''' </summary>
    Private Function GetPaymentDetails(ByVal iPaymentID As Integer, ByVal sCoverage As String) As ADODB.Recordset

        Dim dbpParams(1) As ADODB.Parameter
        Dim rsResults As ADODB.Recordset
        Try
            dbpParams(0) = CreateADOParameter("PaymentID", ADODB.DataTypeEnum.adInteger, 4, iPaymentID)
            dbpParams(1) = CreateADOParameter("Coverage", ADODB.DataTypeEnum.adVarChar, 5, sCoverage)
            rsResults = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_GetPaymentDetails", dbpParams, True)
            Return rsResults

        Catch ex As Exception
            Throw New Exception("CDeskTop.GetContacts: Error in Getting Claims Payment Details:" & vbCrLf & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Builds one ADO parameter, always input-only. Every caller in this class passes size 4 for
    ''' adInteger values and an explicit length for strings.
    ''' </summary>
    Private Function CreateADOParameter(ByVal sName As String,
                                        ByVal eType As ADODB.DataTypeEnum,
                                        ByVal iSize As Integer,
                                        ByVal oValue As Object) As ADODB.Parameter

        Dim dbp As ADODB.Parameter = New ADODB.Parameter
        dbp.Name = sName
        dbp.Type = eType
        dbp.Size = iSize
        dbp.Direction = ADODB.ParameterDirectionEnum.adParamInput
        dbp.Value = oValue

        Return dbp

    End Function

    ''' <summary>
    ''' Queues a general desktop Process Manager request carrying only the agency ID, 0, the
    ''' employee and the caller's string. Unlike the searches, no entity ID is passed. Returns the
    ''' process ID from AddRequest.
    ''' </summary>
    Private Function CallDeskTopPM(ByVal sParam As String) As String

        Dim sDesc As String = ""
        Dim Request As ObvaNex.CRequest
        Dim sProcessId As String
        Try
            sDesc = "Creating Desktop Process Manager Request"
            Request = ObvaNex.CRequestBuilder.CreateDesktopPMRequest _
                        (mclsAgency.ID, 0, miEmployeeID, sParam)
            sDesc = "Returning ProcessID through Request"
            sProcessId = mclsAgency.ProcessManager.AddRequest(Request)

            Return sProcessId

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting Process Manager Query Results. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.CallDeskTopPM: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so under Option Strict Off the function returns Object, and
    ''' HandleCall casts it to CXSet. The LOB code is passed for both of the last two arguments of
    ''' CreateNewXSet.
    ''' </summary>
    Private Function CreateNewXSet(ByVal strLOBCode As String)
        ' Purpose: Create a new header for an XSet.  Once this is done
        '          deliver the XSet to the caller.
        Dim XSetData As New JaltaVo.CXSETData()
        Return XSetData.CreateNewXSet(mclsAgency, strLOBCode, strLOBCode)
    End Function

    ''' <summary>
    ''' Two steps: BuildXSET loads the header and nodes, then any GenericXML row for the same header
    ''' ID is attached. A Nothing from BuildXSET is turned into an explicit exception before the
    ''' second query runs.
    ''' </summary>
    Private Function OpenXSet(ByVal XSetID As Integer) As TalleVo.CXSet
        ' Purpose: Open an XSet.  Get an XSet from the back end and deliver it
        '          to the caller.

        Dim XSet As TalleVo.CXSet
        Try
            ' Build the XSet with header and nodes.
            Dim XSetData As New JaltaVo.CXSETData()
            XSet = XSetData.BuildXSET(XSetID, mclsAgency)  ' Build XSet
            If XSet Is Nothing Then
                Throw New ApplicationException(String.Format("JaltaVo.CXSETData.BuildXSET() unexpectedly returned nothing. Check XSET tables for XSet ID {0}.", XSetID.ToString))
            End If
            ' ISNULL turns a NULL XML column into an empty string, so GetString below does not
            ' fail on a row whose XML is unset.
            Dim SQL As String = "SELECT ISNULL(XML, '') AS XML FROM GenericXML WHERE XSetHeaderID = " & XSetID
            Dim XML As String = String.Empty
            Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SQL)
                ' The result of Read is not checked; HasRows decides instead. When no GenericXML
                ' row exists, XML stays empty. If several rows exist, only the first is used.
                dr.Read()
                If dr.HasRows Then
                    XML = dr.GetString(dr.GetOrdinal("XML"))
                End If
            End Using
            ' Text of four characters or fewer is ignored and GenericXML keeps whatever BuildXSET
            ' set. "" or "<a/>" is dropped; "<ab/>" (five characters) is kept.
            If XML.Length > 4 Then XSet.GenericXML = XML

            Return XSet

        Catch ex As Exception
            ' Any failure from either step is reported with the XSet ID and the full exception
            ' text.
            Throw New Exception(String.Format("Unable to retrieve XSet ID {0}:{1}{2}", XSetID.ToString, vbCrLf, ex.ToString))

        End Try

    End Function

    ''' <summary>
    ''' ConvertXSET stores the XSet and returns its header ID. Only when that ID is positive does
    ''' the method link the claim tracking row to it, look up the client profile and claim, and
    ''' store the template as a document owned by that client. The header ID is returned, not a
    ''' claim ID, and 0 or less means nothing else was written.
    ''' </summary>
    Private Function SaveClaimXSet(ByVal XSet As TalleVo.CXSet, ByVal PolClaimTrackingID As Long, ByVal Template As String) As Integer
        ' Purpose: Save the XML for an XSet (the XSet data) and
        '          update the tracking table.
        Try

            Dim XSetData As New JaltaVo.CXSETData()
            Dim Updatestr As String
            Dim iClaimId As Integer
            ' Convert the XSet's XML to a SQL statement.
            Dim XSetHeaderID As Integer = XSetData.ConvertXSET(XSet, mclsAgency)

            ' Now that the XSetHeaderID is known, we need to update the PolClaimTracking row
            ' with this ID:
            If XSetHeaderID > 0 Then

                Updatestr = "UPDATE PolClaimTracking " &
                            "SET XSetHeaderID = " & XSetHeaderID &
                            " WHERE PolClaimTrackingID = " & PolClaimTrackingID

                ' Runs before the lookup below so that the tracking row already points at the new
                ' header. The lookup itself does not depend on it.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(Updatestr)
                'Below to update TFDocument
                Dim TFileReq As New PhxLibS.CTFileRequest(mclsAgency)

                Updatestr = "SELECT " &
                                "Client_ProfileID, " &
                                "PC.PolClaimTrackingID, " &
                                "PC.PolClaimID " &
                            "FROM " &
                                "PolClaim PC, PolTracking PT, Policy P " &
                            "WHERE " &
                                "PC.PolTrackingID = PT.PolTrackingID " &
                            "And " &
                                "PT.PolicyID = P.PolicyID " &
                            "And " &
                                "PC.PolClaimTrackingID = " & PolClaimTrackingID


                Dim iClientProfileID As Integer
                ' using statement will dispose of the reader after use.
                Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(Updatestr)
                    dr.Read()
                    iClientProfileID = dr.GetInt32(dr.GetOrdinal("Client_ProfileID"))
                    iClaimId = dr.GetInt32(dr.GetOrdinal("PolClaimID"))
                End Using
                'DB Storage File 
                '   -- XST String Stored in DB
                Dim TFFile As New PhxLibS.CTFDocument
                With TFFile
                    ' ASCIIEncoding stores any character outside 7-bit ASCII as '?', so the
                    ' template bytes keep only ASCII text.
                    .Contents = New System.Text.ASCIIEncoding().GetBytes(Template) 'byte representation of XSET template
                    .DocDesc = "Auto Loss Notice" & " (" & Now.ToShortDateString & ")"
                    .EmployeeID = miEmployeeID
                    .Ext = PolClaimTrackingID
                    ' The header ID is appended directly after the label; header 812 gives "Auto
                    ' Loss Notice 812.xst".
                    .Filename = "Auto Loss Notice " & XSetHeaderID & ".xst"
                    .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.etfCertificate
                    ' The claim ID from the lookup identifies the object, while OwnerID ties the
                    ' document to the policy's client profile.
                    .ObjectTypeID = iClaimId
                    .OwnerID = iClientProfileID
                    .PurgeCycle = PhxLibS.CTFileSystem.enumTFPurgeCycles.etfPCDefault
                    .VersionRefID = XSetHeaderID
                End With
                TFileReq.Add(TFFile, True, "")
            End If

            Return XSetHeaderID

        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Behaves differently by IsCertificateTemplate. For a certificate, CertificateID is a
    ''' Certificate row: a tracking row is inserted and linked, and the certificate's details are
    ''' read. For a template, the same argument is treated as a CertificateFormID: certificates of
    ''' that form lose their document and tracking links, and the form's own details are read. Both
    ''' paths then store the template as a document and record its ID.
    ''' </summary>
    Private Function SaveCertificateXSet(ByVal XSet As TalleVo.CXSet, ByVal CertificateID As Long, ByVal Template As String, ByVal IsCertificateTemplate As Boolean, Optional ByVal IsPrinting As Boolean = False, Optional ByVal lTFCategoryID As Long = 0) As Integer
        ' Purpose: Save the XML of a Certificate XSet (in XSET tables).  If it isn't a template
        '          also update the tracking table.

        Try
            Dim XSetData As New JaltaVo.CXSETData()

            ' Convert the XSet's XML to a SQL statement.
            Dim XSetID As Integer = XSetData.ConvertXSET(XSet, mclsAgency)

            ' A header ID of 0 or less skips every later write, and the method returns that ID
            ' unchanged.
            If XSetID > 0 Then

                ' Insert the XSet's XML in the GenericXML table.

                Dim SQL As String = String.Empty
                Dim CertificateTrackingID As Long = 0
                ' VALUES is positional, so this relies on GenericXML having exactly three columns
                ' in the order XML, header ID, document ID. The insert in SaveGenericXSet depends
                ' on the same order.
                SQL = "INSERT INTO GenericXML VALUES (@XML," & XSetID & ", NULL)"
                Dim cmdXml As New SqlClient.SqlCommand
                cmdXml.CommandText = SQL
                ' A Nothing GenericXML is stored as an empty string.
                cmdXml.Parameters.AddWithValue("@XML", If(XSet.GenericXML, String.Empty))
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdXml)

                If Not IsCertificateTemplate Then
                    '-- Next, add the corresponding entry in the certificate tracking table:
                    SQL = "INSERT INTO CertificateTracking (CertificateID, Added_EmployeeID, XSetHeaderID) VALUES (" & CertificateID.ToString() & ", " & miEmployeeID & ", " & XSetID & "); SELECT SCOPE_IDENTITY()"

                    CertificateTrackingID = mclsAgency.DatabaseProxy.ExecuteScalar(SQL)

                    '-- Lastly, update the certificate itself with the certificate tracking ID:
                    SQL = "UPDATE Certificate SET CertificateTrackingID = " & CertificateTrackingID & " WHERE CertificateID = " & CertificateID
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(SQL)
                    '-- XST String Stored in TFDocument table and AGW
                    SQL = "SELECT C.ClientID, ISNULL(C.TFDocumentID, 0) AS TFDocumentID, CF.FormName, ISNULL(C.Template, CAST(0 AS BIT)) AS Template, CF.CertificateFormID, COALESCE(P.FName, cc.ContactName) AS CertHolderName " &
                    "FROM Certificate C LEFT JOIN Profile P ON P.ProfileID = C.CertHolderID " &
                    "INNER JOIN CertificateForm CF ON C.CertificateFormID = CF.CertificateFormID " &
                    "LEFT JOIN dbo.CertificateContact CC ON CC.CertificateContactID = C.CertificateContactID " &
                    "WHERE C.CertificateFormID = CF.CertificateFormID " &
                    "AND C.CertificateID = " & CertificateID

                Else
                    ' Zero certificate tracking ID and certificate document id since we've already updated the document itself.
                    SQL = "UPDATE Certificate SET TFDocumentID = NULL, CertificateTrackingID = NULL WHERE CertificateFormID = " & CertificateID
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(SQL)
                    ' Template is forced to 1, so the form update further down always runs on this
                    ' path. This query has no CertHolderName column.
                    SQL = "SELECT ClientID, ISNULL(TFDocumentID, 0) AS TFDocumentID, FormName, CertificateFormID, CAST(1 AS BIT) AS 'Template' FROM CertificateForm WHERE CertificateFormID = " & CertificateID
                End If

                Dim bInfoUpdate As Boolean = False
                Dim bTemplate As Boolean = False

                Dim certHolderName As String
                Dim clientID, TFDocumentID, CertificateFormID As Integer
                Dim CertificateTemplate As String

                ' using statement will dispose of the reader after use.
                Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SQL)

                    ' Read is not checked. A certificate or form ID with no matching row makes the
                    ' column reads raise, and the save fails after the earlier inserts have run.
                    dr.Read()
                    ' A ClientID that cannot be read as Int32, including NULL, becomes 0 instead
                    ' of failing the save.
                    Try
                        clientID = dr.GetInt32(dr.GetOrdinal("ClientID"))
                    Catch
                        clientID = 0
                    End Try

                    ' ISNULL in both queries guarantees a value, and an unsaved document reads as
                    ' 0. The SqlInt32 converts implicitly to Integer.
                    TFDocumentID = dr.GetSqlInt32(dr.GetOrdinal("TFDocumentID"))
                    CertificateTemplate = dr.GetString(dr.GetOrdinal("FormName"))
                    CertificateFormID = dr.GetInt32(dr.GetOrdinal("CertificateFormID"))
                    bTemplate = dr.GetBoolean(dr.GetOrdinal("Template"))
                    ' The error is swallowed when the column is missing, as in the template query,
                    ' or NULL. certHolderName then stays Nothing and the description gets " - No
                    ' Specified Cert Holder".
                    Try
                        certHolderName = dr.GetString(dr.GetOrdinal("CertHolderName"))
                    Catch

                    End Try
                End Using
                If Not String.IsNullOrEmpty(certHolderName) Then
                    certHolderName = " - " & certHolderName
                Else
                    certHolderName = " - No Specified Cert Holder"
                End If
                Dim TFileReq As New PhxLibS.CTFileRequest(mclsAgency)
                Dim TFFile As New PhxLibS.CTFDocument

                With TFFile

                    'add template info to build request
                    If TFDocumentID <> 0 Then
                        .TFDocumentID = TFDocumentID
                        bInfoUpdate = True
                    End If
                    .Contents = New System.Text.ASCIIEncoding().GetBytes(Template) 'byte representation of XSET template
                    ' Built as form name, cert holder suffix and today's date, for example "Form
                    ' 25 - No Specified Cert Holder (…)".
                    .DocDesc = CertificateTemplate & certHolderName & " (" & Now.ToShortDateString & ")"
                    .EmployeeID = miEmployeeID
                    .Ext = CertificateTrackingID
                    ' Removes / \ : * ? < > | and the double quote, which are not allowed in
                    ' Windows file names, then appends the header ID with no separator; "Cert:
                    ' A/B" with header 77 gives "Cert AB77.xst".
                    .Filename = CertificateTemplate.Replace("/", "").Replace("\", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("<", "").Replace(">", "").Replace("|", "").Replace(Chr(34), "") & XSetID & ".xst"
                    .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.etfDocument
                    .ObjectTypeID = CertificateID
                    .OwnerID = clientID
                    .TFCategoryID = lTFCategoryID
                    .PurgeCycle = PhxLibS.CTFileSystem.enumTFPurgeCycles.etfPCDefault
                    .VersionRefID = XSetID
                    ' The print date is set only when the client flagged the save as printing.
                    If IsPrinting = True Then
                        .LastPrintedDate = Now
                    End If
                End With
                TFileReq.Add(TFFile, True, "")

                ' The parentheses are needed because VB's And binds tighter than Or. The
                ' certificate row is updated when no document existed before, or when Add left a
                ' different ID on TFFile, and never for templates. For example, prior ID 55 kept
                ' as 55 skips the update, while prior 0 always writes the new ID.
                If (bInfoUpdate = False Or TFDocumentID <> TFFile.TFDocumentID) And Not IsCertificateTemplate Then
                    SQL = "UPDATE Certificate SET TFDocumentID = " & TFFile.TFDocumentID & " WHERE CertificateID = " & CertificateID
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(SQL)
                End If

                ' if its a template then update certificate table.
                If bTemplate Then
                    SQL = "UPDATE CertificateForm SET TFDocumentID = " & TFFile.TFDocumentID & ", XSetHeaderID = " & XSetID & " WHERE CertificateFormID = " & CertificateFormID
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(SQL)
                End If

            End If

            ' Returns the header ID from ConvertXSET. A value of 0 or less tells the client that
            ' nothing was saved.
            Return XSetID

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ClientPolicyID is an owner ID, a policy ID or a claim ID depending on ClientPolicy ("P",
    ''' "CLAIM" or anything else). After the GenericXML insert, the method extracts the document
    ''' name from the template's Caption property. It then resolves the owner and stores the
    ''' template as a document typed by ClientPolicy.
    ''' </summary>
    Private Function SaveGenericXSet(ByVal XSet As TalleVo.CXSet, ByVal ClientPolicyID As Long, ByVal Template As String, ByVal ClientPolicy As String, Optional ByVal TFDocumentID As Long = 0, Optional ByVal IsPrinting As Boolean = False, Optional ByVal lTFCategoryID As Long = 0) As Integer

        Try
            Dim XSetData As New JaltaVo.CXSETData()
            Dim SQL As String = String.Empty
            Dim TFDocName As String
            Dim TFDocNameStart As Integer
            Dim TFDocNameLength As Integer
            Dim TFDocName1 As String
            '-- Convert the XSet's XML to a SQL statement.
            Dim XSetHeaderID As Integer = XSetData.ConvertXSET(XSet, mclsAgency)

            If XSetHeaderID > 0 Then
                '-- Insert the XSet's XML in the GenericXML table.
                'Needs to match DEVCOM Insert Statement
                SQL = "INSERT INTO GenericXML VALUES (@XML," & XSetHeaderID & ","
                If TFDocumentID <> 0 Then
                    SQL = SQL & TFDocumentID & ")"
                Else
                    SQL = SQL & " NULL)"
                End If
                Dim cmdXml As New SqlClient.SqlCommand
                cmdXml.CommandText = SQL
                cmdXml.Parameters.AddWithValue("@XML", If(XSet.GenericXML, String.Empty))
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdXml)
                ' Below to Save To TFDocument
                TFDocNameStart = Template.IndexOf("<PROPERTY name=""Caption"" value=""")
                TFDocNameLength = "<PROPERTY name=""Caption"" value=""".Length
                If TFDocNameStart >= 0 Then
                    TFDocName = Template.Substring(TFDocNameStart + TFDocNameLength, Template.IndexOf("></PROPERTY>", TFDocNameStart) - TFDocNameStart - 1 - TFDocNameLength)
                Else
                    TFDocName = String.Empty
                End If
                ' An empty caption, or no Caption property at all, names the document "UNNAMED
                ' ACORD FORM".
                If TFDocName.Length > 0 Then
                    TFDocName1 = TFDocName
                Else
                    TFDocName1 = "UNNAMED ACORD FORM"
                End If

                ' Defaults to the passed ID, which stays the owner for any type other than "P" or
                ' "CLAIM". The Long narrows implicitly to Integer.
                Dim OwnerID As Integer = ClientPolicyID
                Dim PolicyClaimID As Integer = 0
                Dim bInfoUpdate As Boolean = False

                ' Both operands of And are always evaluated. With an existing document and no ID
                ' from the client, owner and object ID are taken from that document's row, and
                ' ClientPolicyID is overwritten so ObjectTypeID below reuses it.
                If TFDocumentID > 0 And ClientPolicyID = 0 Then
                    SQL = "SELECT OwnerID, ObjectTypeID FROM TFDocument WHERE TFDocumentID = " & TFDocumentID
                    Dim dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SQL)
                    Using dr
                        dr.Read()
                        OwnerID = dr.GetInt32(dr.GetOrdinal("OwnerID"))
                        ClientPolicyID = dr.GetInt32(dr.GetOrdinal("ObjectTypeID"))
                    End Using
                Else
                    ' For a policy, the owner becomes the policy's client profile. The Read result
                    ' is not checked, so an unknown policy ID raises.
                    If ClientPolicy = "P" Then
                        SQL = "SELECT Client_ProfileID FROM Policy WHERE PolicyID = " & ClientPolicyID
                        Dim dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SQL)
                        Using dr
                            dr.Read()
                            OwnerID = dr.GetInt32(dr.GetOrdinal("Client_ProfileID"))
                        End Using
                    ElseIf ClientPolicy = "CLAIM" Then
                        ' For a claim, the owner is resolved through claim, tracking and policy to
                        ' the policy's client profile. The claim ID itself stays as the object ID.
                        SQL = "SELECT " &
                                "Client_ProfileID, " &
                                "PC.PolClaimTrackingID, " &
                                "PC.PolClaimID " &
                            "FROM " &
                                "PolClaim PC, PolTracking PT, Policy P " &
                            "WHERE " &
                                "PC.PolTrackingID = PT.PolTrackingID " &
                            "And " &
                                "PT.PolicyID = P.PolicyID " &
                            "And " &
                                "PC.PolClaimID = " & ClientPolicyID
                        Dim dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SQL)
                        Using dr
                            dr.Read()
                            OwnerID = dr.GetInt32(dr.GetOrdinal("Client_ProfileID"))
                            PolicyClaimID = ClientPolicyID

                        End Using

                    End If
                End If
                Dim TFileReq As New PhxLibS.CTFileRequest(mclsAgency)

                Dim TFFile As New PhxLibS.CTFDocument
                With TFFile

                    'add template info to build request
                    If TFDocumentID <> 0 Then
                        .TFDocumentID = TFDocumentID
                        bInfoUpdate = True
                    End If
                    .Contents = New System.Text.ASCIIEncoding().GetBytes(Template) 'byte representation of XSET template
                    .DocDesc = TFDocName1 & " (" & Now.ToShortDateString & ")"
                    .EmployeeID = miEmployeeID
                    .Filename = TFDocName1.Replace("/", "").Replace("\", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("<", "").Replace(">", "").Replace("|", "").Replace(Chr(34), "") & XSetHeaderID & ".xst"
                    ' The same ClientPolicy string that chose the owner lookup also chooses the
                    ' object type. Any value other than "P" or "CLAIM" files the template as a
                    ' plain document.
                    Select Case ClientPolicy
                        Case "P"
                            .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.etfPolicy
                        Case "CLAIM"
                            .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.etfClaim
                        Case Else
                            .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.etfDocument
                    End Select

                    .ObjectTypeID = ClientPolicyID
                    .OwnerID = OwnerID
                    .TFCategoryID = lTFCategoryID
                    .PurgeCycle = PhxLibS.CTFileSystem.enumTFPurgeCycles.etfPCDefault
                    .VersionRefID = XSetHeaderID
                    If IsPrinting = True Then
                        .LastPrintedDate = Now
                    End If
                End With
                TFileReq.Add(TFFile, True, "")

            End If

            ' Like the other savers, it returns the header ID, and 0 or less means only
            ' ConvertXSET ran.
            Return XSetHeaderID

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Collects every result set of sDoC_GetProfileStructure into one collection. For profile types
    ''' C, P and L it also appends every result set of sDOC_GetActivePolicyAndClaims. The client
    ''' therefore receives more recordsets for those types, with the structure sets first. EntityID
    ''' comes from miEntityID through HandleCall.
    ''' </summary>
    Private Function GetRSForTree(ByVal EntityID As Long, ByVal ProfileType As String, ByVal ProfileID As Long) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim rsCol As New Microsoft.VisualBasic.Collection
        Dim sDesc As String = ""

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sDoC_GetProfileStructure"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EntityID
                ' The profile type goes as a fixed-length Char(3).
                .Parameters.Add("@IDType", SqlDbType.Char, 3)
                .Parameters(.Parameters.Count - 1).Value = ProfileType
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ProfileID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                Do
                    rsCol.Add(MelviVan.CADOConverter.DataReaderToRecordset(dr))
                Loop Until dr.NextResult = False
                '-- ...and make it part of the outbound RPC bag:
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

            ' The type is compared after ToUpper, so "c" and "C" both add the policy and claim
            ' result sets.
            Select Case ProfileType.ToUpper
                Case "C", "P", "L"
                    ' A new command is built because the first one already carries parameters that
                    ' sDOC_GetActivePolicyAndClaims does not take.
                    cmd = New SqlClient.SqlCommand
                    With cmd
                        '-- First, build the sql command object:
                        sDesc = "Building command object"
                        .CommandText = "sDOC_GetActivePolicyAndClaims"
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                        .Parameters(.Parameters.Count - 1).Value = EntityID
                        .Parameters.Add("@ProfileID", SqlDbType.Int)
                        .Parameters(.Parameters.Count - 1).Value = ProfileID
                    End With
                    '-- Now, execute the command:
                    dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
                    Try
                        '-- Yes it does, so package it in a classic recordset...
                        sDesc = "Converting to ADO classic recordset"
                        Do
                            rsCol.Add(MelviVan.CADOConverter.DataReaderToRecordset(dr))
                        Loop Until dr.NextResult = False
                        '-- ...and make it part of the outbound RPC bag:
                    Finally
                        '-- Make sure we always release the data reader.
                        If dr IsNot Nothing Then
                            dr.Dispose()
                        End If
                    End Try
            End Select

            ' Added once, after both readers are disposed, so the bag holds a single collection
            ' whatever the profile type.
            rpcOut.AddRsCollection(rsCol)

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in Get Recordsets for tree. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.GetRSForTree: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut

    End Function


    ''' <summary>
    ''' Runs sSEARCH_Resolve for a view ID and type within the entity and returns the first result
    ''' set as one recordset.
    ''' </summary>
    Private Function Resolve_OwnerID_Search(ByVal iViewID As Integer, ByVal sViewType As String) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsResult As ADODB.Recordset
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sSEARCH_Resolve"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ViewID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iViewID
                .Parameters.Add("@ViewType", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = sViewType
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsResult = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsResult)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in resolving Owner ID for Note or Document. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.Resolve_OwnerID_Search: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    Private Function LST_QueryCustomer(ByVal iQueryID As Integer, ByVal sCaption As String, ByVal iParamInd As Integer, ByVal sValues As String, ByVal SQueryType As String) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_QueryCustomer"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EmpID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@QryID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iQueryID
                .Parameters.Add("@DisplayName", SqlDbType.VarChar, 80)
                .Parameters(.Parameters.Count - 1).Value = sCaption
                .Parameters.Add("@ParamInd", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iParamInd
                .Parameters.Add("@Values", SqlDbType.VarChar, 5000)
                .Parameters(.Parameters.Count - 1).Value = sValues
                .Parameters.Add("@QueryType", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = SQueryType
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in saving customer query. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.LST_QueryCustomer: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    ''' <summary>
    ''' Sends only the query-customer ID and the employee list string, with no entity or employee
    ''' scope, and returns the procedure's first result set.
    ''' </summary>
    Private Function LST_QueryCustomerDuplicateCheck(ByVal iQueryID As Integer, ByVal sEmpList As String) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_QueryCustomerDuplicateCheck"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@QryCustID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iQueryID
                .Parameters.Add("@EmpList", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sEmpList
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in checking duplicate customer query. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.LST_QueryCustomerDuplicateCheck: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    Private Function LST_UpdateQueryCustomer(ByVal iQueryCustID As Integer, ByVal sEmpList As String, ByVal sQryInd As String) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim sDesc As String = ""
        Dim bStatus As Boolean = False
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_UpdateQueryCustomer"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@QryCustID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iQueryCustID
                .Parameters.Add("@EmpList", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sEmpList
                .Parameters.Add("@QryInd", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sQryInd
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
            bStatus = True

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in updating customer query. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.LST_UpdateQueryCustomer: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

        ' The bag always carries True, because any failure was rethrown before this point.
        rpcOut.AddBoolean(bStatus)
        Return rpcOut
    End Function

    ''' <summary>
    ''' The table name is passed to sLST_LookupTable as varchar(50) within the current entity, and
    ''' the result comes back as one recordset.
    ''' </summary>
    Private Function LST_LookupTable(ByVal sTableName As String) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_LookupTable"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@TableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sTableName
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in getting quick list lookup. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.LST_LookupTable: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    Private Function LST_GetEmpSharedQuery(ByVal iQueryCustomerID As Integer) As MelviVan.CRPCBag
        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset
        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_GetEmpSharedQuery"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@UserID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@QueryCustomerID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iQueryCustomerID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in getting Employee Shared List. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.LST_GetEmpSharedQuery: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    ''' <summary>
    ''' The client's parameter string is passed as varchar(1000) to sLST_CompanyMessages, scoped by
    ''' entity; the first result set is returned.
    ''' </summary>
    Private Function GetCompanyMessages(ByVal Parameters As String) As MelviVan.CRPCBag

        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_CompanyMessages"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@Para", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = Parameters
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try
        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in getting company message list. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.GetCompanyMessages: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function


    Private Function GetEmpMarketingList(ByVal IsActive As Boolean) As MelviVan.CRPCBag

        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim dr As IDataReader
        Dim sDesc As String = ""
        Dim rsList As ADODB.Recordset

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sLST_GetEmpMarketingListQuery"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmpID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@ActiveInd", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = IsActive
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                '-- Yes it does, so package it in a classic recordset...
                sDesc = "Converting to ADO classic recordset"
                rsList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                '-- ...and make it part of the outbound RPC bag:
                rpcOut.AddRecordSet(rsList)
            Finally
                '-- Make sure we always release the data reader.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try
        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in getting employee marketing list. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.GetEmpMarketingList: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try
        Return rpcOut
    End Function

    ''' <summary>
    ''' Runs sDOC_UpdatePrintTS for one document. The Long ID is sent as a SQL Int, so it must fit
    ''' in 32 bits.
    ''' </summary>
    Private Function UpdateDocPrintTS(ByVal lTFDocumentID As Long) As MelviVan.CRPCBag

        Dim cmd As New SqlClient.SqlCommand
        Dim rpcOut As New MelviVan.CRPCBag
        Dim sDesc As String = ""

        Try
            With cmd
                '-- First, build the sql command object:
                sDesc = "Building command object"
                .CommandText = "sDOC_UpdatePrintTS"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@TFDocumentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lTFDocumentID
            End With
            '-- Now, execute the command:
            sDesc = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

        Catch ex As Exception
            Dim sMsg As String = String.Format("Exception raised while {0} in UpdateDocPrintTS. Client State is {1}", sDesc, State)
            mclsLog.LogError(sMsg, ex)
            Throw New Exception("CDeskTop.UpdateDocPrintTS: " & sMsg & System.Environment.NewLine & ex.ToString)

        End Try

        ' Always True, because a failed update throws instead of reaching this line.
        rpcOut.AddBoolean(True)
        Return rpcOut

    End Function

End Class
