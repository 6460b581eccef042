' Adds three import paths to the policy class. ImportPolicyDebugFileAsXSet decodes an XSet byte
' image and reads the policy key, insured name and prior-policy fields. It then uses a second
' CPolicy instance to match, lock or create a client profile, fills a policy tracking recordset
' and saves the data as a new transaction. LaunchImportXMLClaimFile and LaunchImportXMLFile each
' build a command line, run an importer executable from the agency server directory and poll it
' every three seconds. While polling they release a per-request named mutex on abort and kill the
' child after 20 minutes without request progress. All three rely on the shared mclsAgency,
' miEmployeeId and mclsLog members.
Option Strict Off
Option Explicit On

Imports ADODB
Imports PhxLibS
Imports GalbeNia
Imports System.IO
Imports MelviVan
Imports TalleVo
Imports JaltaVo
Imports PHXPolicyCfg

Partial Public Class CPolicy

    ''' <summary>
    ''' Key passed to CAppSettings.FlagValue; the resulting flag is forwarded to FindAlternateMatch
    ''' as the smart-match switch.
    ''' </summary>
    Private Const CST_APP_SETTING_ENABLE_SMART_MATCH As String = "Download\SecProcess"

    Private mnEmployeeID As Integer
    ''' <summary>
    ''' Set to paImport at the start of ImportPolicyDebugFileAsXSet and later written into the
    ''' PolActivityID field of the tracking record.
    ''' </summary>
    Private meActivity As enumPolActivity

    ''' <summary>
    ''' Decodes the XSet, reads key fields from PolicyInfo (LOBType "P") or CommlPolicyInfo, and
    ''' asks FindAlternateMatch for a policy and profile match. When no profile matched, it creates
    ''' a prospect profile. It then fills and updates a tracking row and saves it with
    ''' precSaveNewTranOnly. lEntityID serves as both entity and branch agency id, and lCompanyGroup
    ''' is written to Company only on an exact or assign-logic match. Only the InceptionDt copy is
    ''' guarded, so other failures propagate as exceptions and True is returned whenever the end is
    ''' reached.
    ''' </summary>
    Public Function ImportPolicyDebugFileAsXSet(ByVal fileStream() As Byte, _
                                               ByVal lCompanyGroup As Long, _
                                               ByVal lEntityID As Long, _
                                               ByVal sNAICCd As String) As Boolean
        ' Receives the re-serialized XSet that is handed to SavePolicy.
        Dim aFile() As Byte
        Dim fldPolKey As ADODB.Recordset
        ' Holds the Insured node; only its current row's XSETID is read.
        Dim fldAgent As ADODB.Recordset
        ' Holds the insured's NameInfo rows; after the name loop it stays on the matched row,
        ' which later supplies the LName for the new profile.
        Dim fldNAICCd As ADODB.Recordset

        Dim clsAppSettings As PhxLibS.CAppSettings 'MatchAndPlaceholder - get app flag
        Dim clsPolicy As CPolicy 'MatchAndPlaceholder - to match placeholder
        Dim recTransItem As Collection 'MatchAndPlaceholder - to match placeholder
        Dim clsXDB As TalleVo.CXDB
        Dim clsXSet As TalleVo.CXSet
        ' Starts at the enum's default value and is only ORed with precSaveNewTranOnly before the
        ' save.
        Dim flgCopyType As MelviVan.enumSavePolicyFlags
        Dim iBranchAgencyID As Integer
        ' After FindAlternateMatch a value above zero is treated as a found policy and triggers
        ' loading, locking and reading of its header.
        Dim iPolicyID As Integer
        Dim vInfo As String = ""

        Dim clsIns As ADODB.Recordset 'insured address
        Dim clsCob As ADODB.Recordset 'insured communication
        Dim clsOPP As ADODB.Recordset 'otherOrPrior
        Dim clsPolTrak As ADODB.Recordset 'PolicyTracking
        Dim strPriorPolNum As String = ""
        Dim dtPriorExpirationDate As String = ""
        Dim strPolNum As String = ""
        Dim strLOB As String = ""
        Dim strProdCode As String = ""
        Dim strCompanyCode As String = ""
        Dim strAgentCode As String = ""
        Dim strPrimaryName As String = ""
        Dim strAMSClientNo As String = ""
        Dim strClientCode As String = ""
        Dim sClientID As String = ""
        Dim dtPolicyDate As String = ""
        Dim iCompanyNAICID As Integer = 0
        ' ExactMatch and AssignLogicMatch make the code write into the loaded existing header;
        ' every other value builds a new header.
        Dim eFoundMatchType As enumPolicyMatchTypes = enumPolicyMatchTypes.None
        ' Zero after matching means no client profile was found, which creates a new prospect
        ' profile and replaces this value with its id.
        Dim iLocalClientProfileID As Integer = 0
        Dim iMatchCompAgencyId As Integer = 0
        Dim bSmartMatchEnabled As Boolean = False
        Dim sProdSubCd As String = ""
        Dim lProdEmployeeId As Long = 0
        Dim lCSR_EmployeeID As Long = 0
        ' The account branch, division and department taken from a matched policy; zero means the
        ' defaults for the profile are used instead.
        Dim lAct_BranchID As Long = 0
        Dim lAct_DivID As Long = 0
        Dim lAct_DeptID As Long = 0
        ' Receives GetLatestPolTrackingID for the matched policy and is passed as the third
        ' argument of GetPolicyHeader to load that header.
        Dim iFoundCompanyNAICID As Integer = 0
        Dim bLocked As Boolean = False
        Dim iLockedByID As Integer = 0
        Dim sCodeCsrEmployeeID As String = ""
        Dim sAgencyPhone As String = ""
        Dim sAgencyPhoneExt As String = ""
        Dim sBusPhone As String = ""
        Dim sBusPhoneExt As String = ""
        Dim sProdPhone As String = ""
        Dim sWebPage As String = ""
        Dim sEmail As String = ""
        Dim sFax As String = ""
        Dim sFaxExt As String = ""
        Dim iBranchID As Long = 0
        Dim iDivisionID As Long = 0
        Dim iDepartmentID As Long = 0
        Dim bCreatedNewClient As Boolean = False 'is set to true when new classapcode prospect is created
        Dim sAddr1 As String = ""
        Dim sAddr2 As String = ""
        Dim sCity As String = ""
        Dim sState As String = ""
        Dim sZip As String = ""
        Dim sCounty As String = ""

        ' The settings object is bound to this agency before the flag is read, so the flag value
        ' is agency specific.
        clsAppSettings = New PhxLibS.CAppSettings
        clsAppSettings.Agency = mclsAgency

        bSmartMatchEnabled = clsAppSettings.FlagValue(CST_APP_SETTING_ENABLE_SMART_MATCH)


        meActivity = enumPolActivity.paImport

        ' The XDB is initialized with the node definitions of the current policy configuration
        ' before BytesToXSet decodes the bytes against them.
        clsXDB = New TalleVo.CXDB
        clsXDB.Initialize(mclsPolConfig.GetNodeDef)
        clsXSet = clsXDB.BytesToXSet(fileStream)

        ' Placeholder recordset; it is replaced by GetPolicyHeader on a policy hit or in the
        ' non-match branch before any field is written.
        clsPolTrak = New ADODB.Recordset
        ' A separate CPolicy for the same agency and employee performs the company lookup,
        ' matching, locking, profile creation and save.
        clsPolicy = New CPolicy(mclsAgency, miEmployeeId)

        ' The entity id doubles as branch agency id; the Long is narrowed to Integer, so a value
        ' outside Integer range raises an overflow.
        iBranchAgencyID = lEntityID

        ' Both branches read the same four fields; fldPolKey stays on its first row and is read
        ' again when the tracking record is filled.
        If clsXSet.LOBType = "P" Then
            fldPolKey = clsXSet.Node("PolicyInfo")

            If fldPolKey.EOF = False Then
                strPolNum = fldPolKey("PolicyNo").Value.ToString
                ' CDate fails on a null EffDt; the result is six characters of two-digit year,
                ' month and day, passed to matching as the policy date.
                dtPolicyDate = CDate(fldPolKey("EffDt").Value).ToString("yyMMdd")
                ' Figure out the product code
                If Not IsNothing(fldPolKey("ProdCd").Value) Then strProdCode = fldPolKey("ProdCd").Value.ToString
                strLOB = fldPolKey("LOBCd").Value.ToString

            End If
        Else
            fldPolKey = clsXSet.Node("CommlPolicyInfo")

            If fldPolKey.EOF = False Then

                strPolNum = fldPolKey("PolicyNo").Value.ToString
                dtPolicyDate = CDate(fldPolKey("EffDt").Value).ToString("yyMMdd")
                ' Figure out the product code
                If Not IsNothing(fldPolKey("ProdCd").Value) Then strProdCode = fldPolKey("ProdCd").Value.ToString
                strLOB = fldPolKey("LOBCd").Value.ToString

            End If
        End If


        ' Insured
        fldAgent = clsXSet.Node("Insured")
        ' The NameInfo node is addressed through the insured's XSETID, e.g. an insured XSETID "X1"
        ' selects node "X1.NameInfo".
        fldNAICCd = clsXSet.Node(GetString(clsXSet.Node("Insured").Fields("XSETID")) & ".NameInfo")
        clsOPP = clsXSet.Node("OtherOrPriorPolicy")
        ' Compared against each NameInfo row's VRefXSETID to find the insured's name row.
        sClientID = fldAgent("XSETID").Value.ToString

        ' The scan stops at the first NameInfo row referencing the insured; if none does,
        ' strPrimaryName and strClientCode stay empty and the recordset ends at EOF.
        If Not fldNAICCd Is Nothing AndAlso fldNAICCd.RecordCount <> 0 Then
            fldNAICCd.MoveFirst()
            Dim FirstName As String
            Dim LastName As String
            While Not fldNAICCd.EOF
                If fldNAICCd("VRefXSETID").Value.ToString = sClientID Then
                    ' A NameTcd of family, p or person (any case) builds First Middle Last. FName
                    ' and LName are proper-cased and MName is kept as given, so FName "ab", MName
                    ' "c", LName "de" gives "Ab c De"; empty parts drop their space.
                    If GetString(fldNAICCd.Fields("NameTcd")).ToLower = "family" Or _
                        GetString(fldNAICCd.Fields("NameTcd")).ToLower = "p" Or _
                            GetString(fldNAICCd.Fields("NameTcd")).ToLower = "person" Then
                        FirstName = StrConv(GetString(fldNAICCd.Fields("FName")), VbStrConv.ProperCase)
                        If GetString(fldNAICCd.Fields("MName")).Length > 0 Then
                            ' LastName accumulates the first and middle names here; the surname is
                            ' appended below.
                            LastName = FirstName & " " & GetString(fldNAICCd.Fields("MName"))
                        Else
                            LastName = FirstName
                        End If
                        If GetString(fldNAICCd.Fields("LName")).Length > 0 Then
                            strPrimaryName = LastName & " " & StrConv(GetString(fldNAICCd.Fields("LName")), VbStrConv.ProperCase)
                        Else
                            strPrimaryName = LastName
                        End If
                        ' This XSETID later prefixes the Address and Communication node names used
                        ' to build a new profile.
                        strClientCode = fldNAICCd.Fields("XSETID").Value.ToString
                    Else
                        ' Any other name type uses FName alone as the whole name, proper-cased; a
                        ' DBNull FName becomes an empty string.
                        strPrimaryName = StrConv(fldNAICCd.Fields("FName").Value.ToString, VbStrConv.ProperCase)
                        strClientCode = fldNAICCd.Fields("XSETID").Value.ToString
                    End If
                    Exit While
                End If
                fldNAICCd.MoveNext()
            End While
        End If

        ' PriorPolicy
        If Not clsOPP Is Nothing AndAlso clsOPP.RecordCount <> 0 Then
            strPriorPolNum = clsOPP("PolicyNo").Value.ToString
            dtPriorExpirationDate = clsOPP("ExpDt").Value.ToString
        End If

        'Agency Code
        clsPolicy.GetCompanyNAICID(lEntityID, _
                         lCompanyGroup, _
                         sNAICCd, _
                         iMatchCompAgencyId, _
                         iCompanyNAICID, _
                         strAMSClientNo)

        ' find for policy match
        clsPolicy.FindAlternateMatch(lEntityID, _
                         strPolNum, _
                         iCompanyNAICID, _
                         dtPolicyDate, _
                         "PCH", _
                         strCompanyCode, _
                         strProdCode, _
                         strPrimaryName, _
                         strAgentCode, _
                         strPriorPolNum, _
                         dtPriorExpirationDate, _
                         strLOB, _
                         bSmartMatchEnabled, _
                         iPolicyID, _
                         iLocalClientProfileID, _
                         eFoundMatchType, _
                         False, _
                         "", _
                         vInfo)

        ' On a policy hit the existing header is loaded and the policy is locked under the current
        ' employee before its values are read.
        If iPolicyID > 0 Then
            iFoundCompanyNAICID = clsPolicy.GetLatestPolTrackingID(iPolicyID)
            clsPolTrak = clsPolicy.GetPolicyHeader(iBranchAgencyID, _
                                         iLocalClientProfileID, _
                                         iFoundCompanyNAICID)

            bLocked = clsPolicy.LockPolicy(clsPolTrak.Fields("PolicyID").Value, miEmployeeId, sCodeCsrEmployeeID, iLockedByID)

            ' Each header value is copied only when not DBNull; otherwise the local keeps its
            ' empty or zero default.
            If Not IsDBNull(clsPolTrak.Fields("ProdSubCode").Value) Then
                sProdSubCd = clsPolTrak.Fields("ProdSubCode").Value
            End If
            If Not IsDBNull(clsPolTrak.Fields("Prod_EmployeeID").Value) Then
                lProdEmployeeId = clsPolTrak.Fields("Prod_EmployeeID").Value
            End If
            If Not IsDBNull(clsPolTrak.Fields("CSR_EmployeeID").Value) Then
                lCSR_EmployeeID = clsPolTrak.Fields("CSR_EmployeeID").Value
            End If
            If Not IsDBNull(clsPolTrak.Fields("ActBranchID").Value) Then
                lAct_BranchID = clsPolTrak.Fields("ActBranchID").Value
            End If
            If Not IsDBNull(clsPolTrak.Fields("ActDivisionID").Value) Then
                lAct_DivID = clsPolTrak.Fields("ActDivisionID").Value
            End If
            If Not IsDBNull(clsPolTrak.Fields("ActDepartmentID").Value) Then
                lAct_DeptID = clsPolTrak.Fields("ActDepartmentID").Value
            End If
        End If

        ' no client profile match found then
        ' need creating new prospect
        If iLocalClientProfileID = 0 Then
            clsIns = clsXSet.Node(strClientCode & ".Address")
            clsCOB = clsXSet.Node(strClientCode & ".Communication")
            If Not clsCOB Is Nothing Then
                ' Each ADO Filter replaces the previous one, RecordCount then counts only the
                ' filtered rows, and the first filtered row is read. The day phone fills the
                ' agency phone slot, and every communication type takes its value from the URL
                ' column.
                clsCOB.Filter = "CommunicationTcd='Phone' AND CommunicationUseCd='Day'"
                If clsCOB.RecordCount <> 0 Then
                    sAgencyPhone = GetString(clsCOB.Fields("URL"))
                    sAgencyPhoneExt = GetString(clsCOB.Fields("Extension"))
                End If
                clsCOB.Filter = "CommunicationTcd='Phone' AND CommunicationUseCd='Business'"
                If clsCOB.RecordCount <> 0 Then
                    sBusPhone = GetString(clsCOB.Fields("URL"))
                    sBusPhoneExt = GetString(clsCOB.Fields("Extension"))
                End If
                clsCOB.Filter = "CommunicationTcd='Fax'"
                If clsCOB.RecordCount <> 0 Then
                    sFax = GetString(clsCOB.Fields("URL"))
                    sFaxExt = GetString(clsCOB.Fields("Extension"))
                End If

                clsCOB.Filter = "CommunicationTcd='Web'"
                If clsCOB.RecordCount <> 0 Then
                    sWebPage = GetString(clsCOB.Fields("URL"))
                End If

                clsCOB.Filter = "CommunicationTcd='Email'"
                If clsCOB.RecordCount <> 0 Then
                    sEmail = GetString(clsCOB.Fields("URL"))
                End If

            End If

            ' Default branch, division, department need to create profile
            iBranchID = GetDefaultBranch(lEntityID, iLocalClientProfileID)
            iDivisionID = GetDefaultDivision(lEntityID, iLocalClientProfileID)
            iDepartmentID = GetDefaultDepartment(lEntityID, iLocalClientProfileID)
            ' Cleared so that a missing or empty Address node produces blank address fields for
            ' the new profile.
            sAddr1 = String.Empty
            sAddr2 = String.Empty
            sCity = String.Empty
            sState = String.Empty
            sZip = String.Empty
            sCounty = String.Empty

            ' Only the first address row is used.
            If Not clsIns Is Nothing AndAlso clsIns.RecordCount <> 0 Then
                sAddr1 = GetString(clsIns.Fields("Addr1"))
                sAddr2 = GetString(clsIns.Fields("Addr2"))
                sCity = GetString(clsIns.Fields("City"))
                sState = GetString(clsIns.Fields("StateCd"))
                sZip = GetString(clsIns.Fields("ZIPCd"))
                sCounty = GetString(clsIns.Fields("County"))
            End If

            ' The surname argument is read from the NameInfo row where the scan stopped, or is
            ' empty when the scan ran to EOF; the returned id replaces the zero profile id.
            iLocalClientProfileID = clsPolicy.CreateNewClientProfile(miEmployeeId, lEntityID, True, strCompanyCode, strPrimaryName, _
                                                    iBranchID, iDivisionID, iDepartmentID, If(fldNAICCd Is Nothing OrElse fldNAICCd.EOF, "", GetString(fldNAICCd.Fields("LName"))), _
                                                    sAddr1, sAddr2, sCity, sState, sZip, sCounty, _
                                                    sAgencyPhone, sAgencyPhoneExt, sBusPhone, sBusPhoneExt, sEmail, _
                                                    sFax, sFaxExt, sWebPage)
            bCreatedNewClient = True
        End If

        ' set the activity ID for the descriptive value
        If eFoundMatchType = enumPolicyMatchTypes.ExactMatch _
            OrElse eFoundMatchType = enumPolicyMatchTypes.AssignLogicMatch Then
            ' copy to the existing policy and assign
            clsPolTrak.Fields("Company").Value = lCompanyGroup
            clsPolTrak.Fields("ActivityDesc").Value = "Policy updated from external source"
        Else
            ' build a pseudo header
            clsPolTrak = clsPolicy.GetPolicyHeader(iBranchAgencyID, _
                                         iLocalClientProfileID, _
                                         0)
            ' PolicyID and PolTrackingID are zeroed on the new header; Term_PolicyID carries any
            ' matched policy id, which stays zero when nothing was found.
            clsPolTrak.Fields("PolicyID").Value = 0
            ' used by the logic commands to lookup policy
            clsPolTrak.Fields("Term_PolicyID").Value = iPolicyID
            clsPolTrak.Fields("PolTrackingID").Value = 0
            ' set the other requited fields
            clsPolTrak.Fields("Entity_AgencyID").Value = lEntityID
            clsPolTrak.Fields("Branch_AgencyID").Value = iBranchAgencyID
            clsPolTrak.Fields("Client_ProfileID").Value = iLocalClientProfileID
            clsPolTrak.Fields("CompanyNAICID").Value = iCompanyNAICID

            clsPolTrak.Fields("ActivityDesc").Value = "Policy updated from external source"
        End If


        ' These values come from the same policy node row read at the start, so fldPolKey must not
        ' have moved since then.
        clsPolTrak.Fields("PolicyNo").Value = fldPolKey.Fields("PolicyNo").Value
        clsPolTrak.Fields("EffDt").Value = fldPolKey.Fields("EffDt").Value
        clsPolTrak.Fields("ExpDt").Value = fldPolKey.Fields("ExpDt").Value
        ' The guarded copy skips InceptionDt when reading or assigning it fails, leaving the
        ' header's existing value.
        Try
            clsPolTrak.Fields("InceptionDt").Value = fldPolKey.Fields("InceptionDt").Value
        Catch
            'do nothing
        End Try
        clsPolTrak.Fields("PolActivityID").Value = meActivity



        'set the status
        clsPolTrak.Fields("Status").Value = If(fldPolKey.Fields("PolicyStatusCd").Value Is DBNull.Value, "A", fldPolKey.Fields("PolicyStatusCd").Value)
        clsPolTrak.Fields("Premium").Value = fldPolKey.Fields("CurTermAmt").Value
        ' The XSet transaction timestamp is converted through StringToDate into the transaction
        ' effective time.
        clsPolTrak.Fields("TrnEffTs").Value = CPolicyImportLogic.StringToDate(clsXSet.TransDTS.ToString)

        ' there is no contract ID so no contract
        clsPolTrak.Fields("ContractID").Value = System.DBNull.Value

        clsPolTrak.Fields("CoProductCode").Value = strProdCode
        ' The LOB code is mapped to its id through the policy instance.
        clsPolTrak.Fields("PolLOBID").Value = clsPolicy.GetLOBID(CStr(fldPolKey.Fields("LOBCd").Value))
        clsPolTrak.Fields("LOBSubCode").Value = fldPolKey.Fields("LOBSubCd").Value
        clsPolTrak.Fields("PolState").Value = clsXSet.ControllingState
        ' The same "PCH" status was used for matching above.
        clsPolTrak.Fields("TrnStatus").Value = "PCH"

        ' Adjust CSR_EmployeeID, Prod_EmployeeID
        If Not IsDBNull(clsPolTrak.Fields("Prod_EmployeeID").Value) AndAlso clsPolTrak.Fields("Prod_EmployeeID").Value <= 0 Then
            clsPolTrak.Fields("Prod_EmployeeID").Value = System.DBNull.Value
        End If
        If Not IsDBNull(clsPolTrak.Fields("CSR_EmployeeID").Value) AndAlso clsPolTrak.Fields("CSR_EmployeeID").Value <= 0 Then
            clsPolTrak.Fields("CSR_EmployeeID").Value = System.DBNull.Value
        End If

        ' Account org units from a matched policy are kept when positive; otherwise defaults are
        ' looked up for the profile now on the header.
        If lAct_BranchID > 0 Then
            clsPolTrak.Fields("ActBranchID").Value = lAct_BranchID
        Else
            clsPolTrak.Fields("ActBranchID").Value = clsPolicy.GetDefaultBranch(lEntityID, clsPolTrak.Fields("Client_ProfileID").Value)
        End If
        If lAct_DivID > 0 Then
            clsPolTrak.Fields("ActDivisionID").Value = lAct_DivID
        Else
            clsPolTrak.Fields("ActDivisionID").Value = clsPolicy.GetDefaultDivision(lEntityID, clsPolTrak.Fields("Client_ProfileID").Value)
        End If
        If lAct_DeptID > 0 Then
            clsPolTrak.Fields("ActDepartmentID").Value = lAct_DeptID
        Else
            clsPolTrak.Fields("ActDepartmentID").Value = clsPolicy.GetDefaultDepartment(lEntityID, clsPolTrak.Fields("Client_ProfileID").Value)
        End If

        ' Commits the edited fields to the recordset before it is passed to SavePolicy.
        clsPolTrak.Update()

        ' create a new XSet file
        aFile = CPolicyUtility.SerializeXSet(mclsAgency.PolicyConfig.getPolConfig, clsXSet)

        ' Only a new transaction is saved.
        flgCopyType = flgCopyType Or MelviVan.enumSavePolicyFlags.precSaveNewTranOnly

        recTransItem = clsPolicy.SavePolicy(aFile, clsPolTrak, flgCopyType, Nothing, False, False, False)
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty string for a DBNull or Nothing value, otherwise its ToString. The Field
    ''' itself must not be Nothing, since its Value is read directly. Both conditions are evaluated,
    ''' which is harmless here.
    ''' </summary>
    Function GetString(ByVal F As Field) As String

        If IsDBNull(F.Value) Or F.Value Is Nothing Then
            GetString = ""
        Else
            GetString = F.Value.ToString
        End If

    End Function
    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' This function launches ClaimXMLImporter.exe to load the XML claim file, parse the data and create a policy
    ''' </summary>
    ''' <param name="sInputFile">Mandatory parameter that specifies the file to import</param>
    ''' <param name="iGroupProfileID">Mandatory parameter that indicates the group profile id</param>
    ''' <param name="clsTaskStatusNotify">Mandatory parameter that tracks the task status</param>
    ''' <param name="iPMRequestID">Mandatory parameter that tracks the request</param>
    ''' <param name="iParentActivityID">Optional parameter that is identifies the file parent activity</param>
    ''' <param name="sArchiveFolder">Optional parameter that indicates the import archive folder</param>
    ''' <param name="sErrorFolder">Optional parameter that indicates the import error folder</param>
    ''' <param name="iEntityID">Optional parameter that specifies the entity id</param>
    ''' <param name="iBranchID">Optional parameter that specifies the branch id</param>
    ''' <param name="eActivityStatus">Optional parameter that specifies the activity status</param>
    ''' <param name="bIsDownload"></param>
    ''' <returns>The import file result.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function LaunchImportXMLClaimFile _
        (ByVal sInputFile As String, _
         ByVal iGroupProfileID As Int32, _
         ByVal clsTaskStatusNotify As ITaskStatusNotify, _
         ByVal iPMRequestID As Int32, _
         Optional ByVal iParentActivityID As Int32 = 0, _
         Optional ByVal sArchiveFolder As String = "", _
         Optional ByVal sErrorFolder As String = "", _
         Optional ByVal iEntityID As Int32 = 0, _
         Optional ByVal iBranchID As Int32 = 0, _
         Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
         Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyFileResults

        ' Per-request mutex name, e.g. request 57 gives "AbortImport57". It is requested as
        ' initially owned, but ownership is only granted when this call creates the mutex.
        ' Releasing it is the abort signal to anything waiting on the same name.
        Dim sAbortMutexName As String = "AbortImport" & iPMRequestID
        Dim objMutex As System.Threading.Mutex = New System.Threading.Mutex(True, sAbortMutexName)

        Dim iActivityStatus As Int32 = CType(eActivityStatus, Int32)
        ' VB converts True to -1 and False to 0, so the child receives "-isdownload -1" for a
        ' download.
        Dim iIsDownload As Int32 = CType(bIsDownload, Int32)
        ' Only the file and folder values are quoted; the other placeholders are numeric ids.
        Dim ArgFormats As String = "-file ""{0}"" -agencyid {1} -employeeid {2} -groupprofileid {3} "
        ArgFormats += "-pmrequestid {4} -parentactivityid {5} -archivefolder ""{6}"" -errorfolder ""{7}"" -entityid {8} "
        ArgFormats += "-branchid {9} -activitystatus {10} -isdownload {11}"
        Dim sArguments As String = String.Format(ArgFormats, _
                                                 sInputFile, _
                                                 mclsAgency.ID, _
                                                 miEmployeeId, _
                                                 iGroupProfileID, _
                                                 iPMRequestID, _
                                                 iParentActivityID, _
                                                 sArchiveFolder, _
                                                 sErrorFolder, _
                                                 iEntityID, _
                                                 iBranchID, _
                                                 iActivityStatus, _
                                                 iIsDownload)

        mclsLog.LogInfo("About to call ClaimXMLImporter.exe with command line: " & sArguments)

        Dim exeProcStart As ProcessStartInfo = New ProcessStartInfo()
        ' The executable is expected in the agency server directory; a missing file throws
        ' FileNotFoundException instead of returning a result code.
        exeProcStart.FileName = Path.Combine(mclsAgency.ServerDirectory, "ClaimXMLImporter.exe")
        exeProcStart.Arguments = sArguments
        exeProcStart.UseShellExecute = False 'Do not open any window
        exeProcStart.CreateNoWindow = True 'Create no window

        If Not File.Exists(exeProcStart.FileName) Then
            Throw New IO.FileNotFoundException(String.Format("The program '{0}' does not exist.", exeProcStart.FileName))
        End If

        Dim proc As System.Diagnostics.Process
        Try
            ' Start failures are logged and reported as ipfProcessingError.
            proc = Process.Start(exeProcStart)
        Catch ex As Exception
            mclsLog.LogError("ClaimXMLImporter.exe failed to start due to an exception.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try

        Try
            Dim bContinue As Boolean = True
            Dim bAbortReleased As Boolean = False
            ' The loop waits up to three seconds per pass. The abort mutex is released at most
            ' once, because bAbortReleased blocks a second release. Waiting continues after an
            ' abort until the child exits or stalls.
            While bContinue = True
                'Wait for the process to end for 3 sec and then continue loop
                If Not proc.WaitForExit(3000) Then
                    If clsTaskStatusNotify.AbortRequests = 1 And Not bAbortReleased Then
                        objMutex.ReleaseMutex()
                        bAbortReleased = True
                    End If
                    ' Kill the import activity only when it hung at least for 20 minutes and beyond
                    Dim objRequestInfo As ObvaNex.CRequestInfo = mclsAgency.ProcessManager.GetRequestInfoById(iPMRequestID)
                    Dim timeElapsed As TimeSpan = Date.UtcNow - objRequestInfo.LastUpdateTimeUTC
                    Dim timeThreshold As New TimeSpan(0, 20, 0)
                    If timeElapsed > timeThreshold Then
                        bContinue = False
                        mclsLog.LogError("ClaimXMLImporter.exe was stalled with command line: " & sArguments)
                        proc.Kill()
                        Throw New ApplicationException("Import process has been stalled for at least 20 minutes and has been terminated.")
                    End If
                End If
                ' Also ends the loop when WaitForExit returned True, since the process has exited
                ' at that point.
                If proc.HasExited Then
                    bContinue = False
                End If
            End While
        Catch ex As Exception
            mclsLog.LogError("Exception occurred while waiting for ClaimXMLImporter.exe to finish.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try

        ' The exit code is cast directly to the result enum. Any code other than the three success
        ' values is logged as a warning but still returned unchanged.
        Dim eReturnCode As enumImportAL3PolicyFileResults = proc.ExitCode
        If (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessed) _
        And (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings) _
        And (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed) Then
            ' Log warning
            mclsLog.LogWarn("Import process returned a non-successful return code of : " & eReturnCode)
        End If

        LaunchImportXMLClaimFile = eReturnCode
    End Function

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' This function launches AcordXMLImporter.exe to load the XML policy transaction file, parse the data and load into the policy table.
    ''' </summary>
    ''' <param name="sInputFile">Mandatory parameter that specifies the file to import</param>
    ''' <param name="iGroupProfileID">Mandatory parameter that indicates the group profile id</param>
    ''' <param name="clsTaskStatusNotify">Mandatory parameter that tracks the task status</param>
    ''' <param name="iPMRequestID">Mandatory parameter that tracks the request</param>
    ''' <param name="iParentActivityID">Optional parameter that is identifies the file parent activity</param>
    ''' <param name="sArchiveFolder">Optional parameter that indicates the import archive folder</param>
    ''' <param name="sErrorFolder">Optional parameter that indicates the import error folder</param>
    ''' <param name="iEntityID">Optional parameter that specifies the entity id</param>
    ''' <param name="iBranchID">Optional parameter that specifies the branch id</param>
    ''' <param name="eActivityStatus">Optional parameter that specifies the activity status</param>
    ''' <param name="bIsDownload"></param>
    ''' <returns>The import file result.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function LaunchImportXMLFile _
        (ByVal sInputFile As String, _
         ByVal iGroupProfileID As Int32, _
         ByVal clsTaskStatusNotify As ITaskStatusNotify, _
         ByVal iPMRequestID As Int32, _
         Optional ByVal iParentActivityID As Int32 = 0, _
         Optional ByVal sArchiveFolder As String = "", _
         Optional ByVal sErrorFolder As String = "", _
         Optional ByVal iEntityID As Int32 = 0, _
         Optional ByVal iBranchID As Int32 = 0, _
         Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
         Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyFileResults

        ' Same abort mutex scheme as the claim launcher; only the executable name and log text
        ' differ below.
        Dim sAbortMutexName As String = "AbortImport" & iPMRequestID
        Dim objMutex As System.Threading.Mutex = New System.Threading.Mutex(True, sAbortMutexName)

        Dim iActivityStatus As Int32 = CType(eActivityStatus, Int32)
        Dim iIsDownload As Int32 = CType(bIsDownload, Int32)
        Dim ArgFormats As String = "-file ""{0}"" -agencyid {1} -employeeid {2} -groupprofileid {3} "
        ArgFormats += "-pmrequestid {4} -parentactivityid {5} -archivefolder ""{6}"" -errorfolder ""{7}"" -entityid {8} "
        ArgFormats += "-branchid {9} -activitystatus {10} -isdownload {11}"
        Dim sArguments As String = String.Format(ArgFormats, _
                                                 sInputFile, _
                                                 mclsAgency.ID, _
                                                 miEmployeeId, _
                                                 iGroupProfileID, _
                                                 iPMRequestID, _
                                                 iParentActivityID, _
                                                 sArchiveFolder, _
                                                 sErrorFolder, _
                                                 iEntityID, _
                                                 iBranchID, _
                                                 iActivityStatus, _
                                                 iIsDownload)


        mclsLog.LogInfo("About to call AcordXMLImporter.exe with command line: " & sArguments)

        Dim exeProcStart As ProcessStartInfo = New ProcessStartInfo()
        ' AcordXMLImporter.exe is expected in the agency server directory, and the same existence
        ' check follows.
        exeProcStart.FileName = Path.Combine(mclsAgency.ServerDirectory, "AcordXMLImporter.exe")
        exeProcStart.Arguments = sArguments
        exeProcStart.UseShellExecute = False 'Do not open any window
        exeProcStart.CreateNoWindow = True 'Create no window

        If Not File.Exists(exeProcStart.FileName) Then
            Throw New IO.FileNotFoundException(String.Format("The program '{0}' does not exist.", exeProcStart.FileName))
        End If

        Dim proc As System.Diagnostics.Process
        Try
            proc = Process.Start(exeProcStart)
        Catch ex As Exception
            mclsLog.LogError("AcordXMLImporter.exe failed to start due to an exception.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try

        Try
            Dim bContinue As Boolean = True
            Dim bAbortReleased As Boolean = False
            ' Same three-second polling with a single abort release and a 20-minute stall kill
            ' measured from the request's last update.
            While bContinue = True
                'Wait for the process to end for 3 sec and then continue loop
                If Not proc.WaitForExit(3000) Then
                    If clsTaskStatusNotify.AbortRequests = 1 And Not bAbortReleased Then
                        objMutex.ReleaseMutex()
                        bAbortReleased = True
                    End If
                    ' Kill the import activity only when it hung at least for 20 minutes and beyond
                    Dim objRequestInfo As ObvaNex.CRequestInfo = mclsAgency.ProcessManager.GetRequestInfoById(iPMRequestID)
                    Dim timeElapsed As TimeSpan = Date.UtcNow - objRequestInfo.LastUpdateTimeUTC
                    Dim timeThreshold As New TimeSpan(0, 20, 0)
                    If timeElapsed > timeThreshold Then
                        bContinue = False
                        mclsLog.LogError("AcordXMLImporter.exe was stalled with command line: " & sArguments)
                        proc.Kill()
                        Throw New ApplicationException("Import process has been stalled for at least 20 minutes and has been terminated.")
                    End If
                End If
                If proc.HasExited Then
                    bContinue = False
                End If
            End While
        Catch ex As Exception
            mclsLog.LogError("Exception occurred while waiting for AcordXMLImporter.exe to finish.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try

        ' Non-success exit codes are logged as warnings and returned, just as in the claim
        ' launcher.
        Dim eReturnCode As enumImportAL3PolicyFileResults = proc.ExitCode
        If (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessed) _
        And (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings) _
        And (eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed) Then
            ' Log warning
            mclsLog.LogWarn("Import process returned a non-successful return code of : " & eReturnCode)
        End If

        LaunchImportXMLFile = eReturnCode
    End Function

    ''' <summary>
    ''' Private copy-mode values numbered 0 to 2.
    ''' </summary>
    Private Enum EnumCopyType As Integer
        Direct = 0
        CreatePackage = 1
        ExtractMonoline = 2
    End Enum
End Class
