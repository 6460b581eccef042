' Copies policy data between recordsets and writes a new policy header. MakeHistoryHeader copies
' values from an XSet's policy-info and producer nodes onto a header recordset. InsertPolicyHeader
' turns a source recordset into seventy ADO parameters for sPOL_InsertPolicy and returns the
' recordset that call produces. Along the way it writes defaults and cleared values back into the
' caller's source recordset. The two IsNewTerm overloads decide whether a policy copy is a new
' term or a rewrite: the XSet overload gathers the old and new values and hands them to the
' six-value overload.
Option Strict Off
Option Explicit On


Partial Public Class CPolicy

#Region "Constants"
    ''' <summary>
    ''' Field name in the copy-policy parameters recordset that holds the target line-of-business
    ''' code; IsNewTerm reads it.
    ''' </summary>
    Private Const RS_COPYPOLICY_NEWLOBCD As String = "NewLOBCd"
    ' Renewal ReturnStatus
    Private Const RENEWAL_TRN_STATUS As String = "RWL"
#End Region

#Region "Variables"
#End Region

#Region "MakeHistoryHeader"
    ''' <summary>
    ''' Fills rsPolicyHeader's current row from the XSet. A source value is written only when it is
    ''' not null, so a null source leaves the header's existing value in place. Source and target
    ''' names differ in several places (LOBSubCd to LOBSubCode, PolicyStatusCd to Status, ProdCd to
    ''' CoProductCode, BilMethodCd to BillTypeCode). The method does not call Update, so the caller
    ''' must position and save the header row.
    ''' </summary>
    Private Sub MakeHistoryHeader(ByVal clsXSet As TalleVo.CXSet, ByVal rsPolicyHeader As ADODB.Recordset)

        Dim rsInfo As ADODB.Recordset
        Dim sNodeName As String

        ' LOBType "P" reads the personal-lines PolicyInfo node; any other value, empty included,
        ' reads CommlPolicyInfo.
        If clsXSet.LOBType = "P" Then
            sNodeName = "PolicyInfo"
        Else
            sNodeName = "CommlPolicyInfo"
        End If

        rsInfo = clsXSet.Node(sNodeName)
        ' Only the node's current row is read, and only when the node reports rows; an empty node
        ' leaves every header field untouched.
        If rsInfo.RecordCount > 0 Then
            ' Appending "" converts the value to a string before it is stored; the date fields
            ' below are copied without conversion, so they keep their type.
            If rsInfo.Fields("PolicyNo").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("PolicyNo").Value = rsInfo.Fields("PolicyNo").Value & ""
            If rsInfo.Fields("LOBSubCd").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("LOBSubCode").Value = rsInfo.Fields("LOBSubCd").Value & ""
            If rsInfo.Fields("PolicyStatusCd").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("Status").Value = rsInfo.Fields("PolicyStatusCd").Value & ""
            If rsInfo.Fields("ProducerSubCd").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("ProdSubCode").Value = rsInfo.Fields("ProducerSubCd").Value & ""
            If rsInfo.Fields("ProdCd").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("CoProductCode").Value = rsInfo.Fields("ProdCd").Value & ""
            If rsInfo.Fields("InceptionDt").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("InceptionDt").Value = rsInfo.Fields("InceptionDt").Value
            If rsInfo.Fields("EffDt").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("EffDt").Value = rsInfo.Fields("EffDt").Value
            If rsInfo.Fields("ExpDt").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("ExpDt").Value = rsInfo.Fields("ExpDt").Value
            If rsInfo.Fields("BilMethodCd").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("BillTypeCode").Value = rsInfo.Fields("BilMethodCd").Value & ""
        End If
        ' Dropping the reference lets the same variable hold the Producer node next.
        rsInfo = Nothing

        'Get the producer information
        rsInfo = clsXSet.Node("Producer")
        If rsInfo.RecordCount > 0 Then
            ' ContractNo is copied without string conversion, unlike the policy-info text fields.
            If rsInfo.Fields("ContractNo").Value IsNot DBNull.Value Then _
                rsPolicyHeader.Fields("ContractNo").Value = rsInfo.Fields("ContractNo").Value
        End If
        rsInfo = Nothing

    End Sub
#End Region

#Region "InsertPolicyHeader"
    ''' <summary>
    ''' Builds a seventy-slot parameter array (indices 0 to 69) and runs sPOL_InsertPolicy with it.
    ''' Each value's place is fixed by its array index, not by statement order; some slots are
    ''' filled out of sequence, for example 36 before 33. For renewals and copies, producer and
    ''' commission fields whose lock flag is off are nulled in rsSource itself before being sent.
    ''' Null lock flags are replaced with 0 in rsSource, so the caller's recordset is changed by
    ''' this call.
    ''' </summary>
    Private Function InsertPolicyHeader( _
                                        ByVal rsSource As ADODB.Recordset, _
                                        ByVal bUnlockPolicy As Boolean, _
                                        Optional ByVal bIsRenewal As Boolean = False, _
                                        Optional ByVal bIsCopy As Boolean = False) As ADODB.Recordset
        'Purpose : Inserts a policy row into the Phoenix Policy Head table
        'Inputs  : Pass in recordset containing the policy data to insert
        '          Add in agencyid and locations, which were asked for but are not part of the schema yet
        'Outputs : Recordset containing inserted policy
        'Dependencies :  None

        Dim [ParamArray](69) As ADODB.Parameter
        Dim rsResult As ADODB.Recordset

        [ParamArray](0) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Entity_AgencyID"))
        ' The employee id comes from the class field miEmployeeId, not from the source row.
        [ParamArray](1) = CPolicyUtility.CreateADOParameter("EmployeeId", ADODB.DataTypeEnum.adInteger, 4, miEmployeeId)
        [ParamArray](2) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolicyID"))
        [ParamArray](3) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Term_PolicyID"))
        [ParamArray](4) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Branch_AgencyID"))
        [ParamArray](5) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Client_ProfileID"))
        [ParamArray](6) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID"))
        [ParamArray](7) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CompanyNAICID"))
        [ParamArray](8) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ContractID"))
        [ParamArray](9) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CoProductCode"))
        [ParamArray](10) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ProdSubCode"))
        [ParamArray](11) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CSR_EmployeeID"))
        [ParamArray](12) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolicyNo"))
        [ParamArray](13) = CPolicyUtility.CreateADOParameter(rsSource.Fields("EffDt"))
        [ParamArray](14) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ExpDt"))
        [ParamArray](15) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Status"))
        [ParamArray](16) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolLOBID"))
        [ParamArray](17) = CPolicyUtility.CreateADOParameter(rsSource.Fields("LOBSubCode"))
        [ParamArray](18) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolState"))
        [ParamArray](19) = CPolicyUtility.CreateADOParameter(rsSource.Fields("TrnEffTs"))
        ' For a renewal the status is forced to RENEWAL_TRN_STATUS, and the source TrnStatus is
        ' ignored; otherwise the source value passes through.
        If bIsRenewal Then
            ' The new ParameterClass is replaced at once by the result of CreateParameter on a
            ' throwaway Command, which builds an input varchar of size 3.
            Dim prm As ADODB.Parameter = New ADODB.ParameterClass
            Dim prmCmd As ADODB.Command
            prmCmd = New ADODB.CommandClass
            prm = prmCmd.CreateParameter("TrnStatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, RENEWAL_TRN_STATUS)
            [ParamArray](20) = prm
        Else
            [ParamArray](20) = CPolicyUtility.CreateADOParameter(rsSource.Fields("TrnStatus"))
        End If
        [ParamArray](21) = CPolicyUtility.CreateADOParameter(rsSource.Fields("InceptionDt"))
        [ParamArray](22) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolActivityStatus"))
        [ParamArray](23) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CanPurgeInd"))
        ' BillTypeCode is always sent as a null varchar(10); the source row's BillTypeCode is not
        ' read here.
        [ParamArray](24) = CPolicyUtility.CreateADOParameter("BillTypeCode", ADODB.DataTypeEnum.adVarChar, 10, DBNull.Value)
        [ParamArray](25) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Comments"))
        [ParamArray](26) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Premium"))
        ' PolFormat is always the single character "P".
        [ParamArray](27) = CPolicyUtility.CreateADOParameter("PolFormat", ADODB.DataTypeEnum.adVarChar, 1, "P")
        [ParamArray](28) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolActivityID"))
        [ParamArray](29) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActivityDesc"))
        ' The flag is inverted: passing bUnlockPolicy = True sends KeepLock = False, and False
        ' sends True.
        [ParamArray](30) = CPolicyUtility.CreateADOParameter("KeepLock", ADODB.DataTypeEnum.adBoolean, 1, Not bUnlockPolicy)
        [ParamArray](31) = CPolicyUtility.CreateADOParameter(rsSource.Fields("XSETHeaderID"))

        ' A null lock flag becomes 0 and is written back into rsSource. The test below then never
        ' sees null, and the stored 0 is what slot 36 sends.
        If IsDBNull(rsSource.Fields("Prod_LockInd2").Value) Then rsSource.Fields("Prod_LockInd2").Value = 0

        ' Producer 2 is cleared only on a renewal or copy with the lock off. Example: bIsCopy True
        ' and Prod_LockInd2 null gives 0, so Prod_EmployeeID2 is nulled and sent as null. With the
        ' lock at 1, or on a plain insert, the existing id is sent. Both branches build the
        ' parameter from the same field; the only difference is the clearing.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_LockInd2").Value = 0 Then 'Clear producer 2, if we are renewing and the lock is off.
            rsSource.Fields("Prod_EmployeeID2").Value = DBNull.Value
            'Default agent 2 from website customer to be blank on rewrite
            [ParamArray](32) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID2"))
        Else
            [ParamArray](32) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID2"))
        End If
        ' Producer ids 2 to 5 occupy slots 32 to 35, and their lock flags occupy slots 36 to 39 in
        ' the same order.
        [ParamArray](36) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd2"))

        If IsDBNull(rsSource.Fields("Prod_LockInd3").Value) Then rsSource.Fields("Prod_LockInd3").Value = 0

        ' Same rule for producer 3: cleared on renewal or copy only while Prod_LockInd3 is 0.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_LockInd3").Value = 0 Then 'Clear producer 3, if we are renewing and the lock is off.
            rsSource.Fields("Prod_EmployeeID3").Value = DBNull.Value
            'Default agent 3 from website customer to be blank on rewrite
            [ParamArray](33) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID3"))
        Else
            [ParamArray](33) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID3"))
        End If
        [ParamArray](37) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd3"))

        If IsDBNull(rsSource.Fields("Prod_LockInd4").Value) Then rsSource.Fields("Prod_LockInd4").Value = 0

        ' Same rule for producer 4, driven by Prod_LockInd4.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_LockInd4").Value = 0 Then 'Clear producer 4, if we are renewing and the lock is off.
            rsSource.Fields("Prod_EmployeeID4").Value = DBNull.Value
            'Default agent 4 from website customer to be blank on rewrite
            [ParamArray](34) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID4"))
        Else
            [ParamArray](34) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID4"))
        End If
        [ParamArray](38) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd4"))

        If IsDBNull(rsSource.Fields("Prod_LockInd5").Value) Then rsSource.Fields("Prod_LockInd5").Value = 0

        ' Same rule for producer 5, driven by Prod_LockInd5.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_LockInd5").Value = 0 Then 'Clear producer 5, if we are renewing and the lock is off.
            rsSource.Fields("Prod_EmployeeID5").Value = DBNull.Value
            'Default agent 5 from website customer to be blank on rewrite
            [ParamArray](35) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID5"))
        Else
            [ParamArray](35) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID5"))
        End If

        [ParamArray](39) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd5"))

        ' Commission blocks use slots 40 to 44 for amounts, 45 to 49 for types and 50 to 54 for
        ' their lock flags. The first producer's amount field is Prod_Commission, with no number,
        ' while its type is Prod_CommType1.
        If IsDBNull(rsSource.Fields("Prod_CommLockInd1").Value) Then rsSource.Fields("Prod_CommLockInd1").Value = 0

        ' On a renewal or copy with the commission lock off, both the amount and the type are
        ' nulled together, so neither carries over alone.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_CommLockInd1").Value = 0 Then 'Clear producer 1, if we are renewing and the lock is off.
            rsSource.Fields("Prod_Commission").Value = DBNull.Value
            rsSource.Fields("Prod_CommType1").Value = DBNull.Value
            'Default commission from web to be blank on rewrite
            [ParamArray](40) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission"))
            [ParamArray](45) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType1"))
        Else
            [ParamArray](40) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission"))
            [ParamArray](45) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType1"))
        End If

        [ParamArray](50) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd1"))

        If IsDBNull(rsSource.Fields("Prod_CommLockInd2").Value) Then rsSource.Fields("Prod_CommLockInd2").Value = 0

        ' Same commission rule for producer 2, driven by Prod_CommLockInd2.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_CommLockInd2").Value = 0 Then 'Clear producer 2, if we are renewing and the lock is off.
            rsSource.Fields("Prod_Commission2").Value = DBNull.Value
            rsSource.Fields("Prod_CommType2").Value = DBNull.Value
            'Default commission from web to be blank on rewrite
            [ParamArray](41) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission2"))
            [ParamArray](46) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType2"))
        Else
            [ParamArray](41) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission2"))
            [ParamArray](46) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType2"))
        End If

        [ParamArray](51) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd2"))

        If IsDBNull(rsSource.Fields("Prod_CommLockInd3").Value) Then rsSource.Fields("Prod_CommLockInd3").Value = 0

        ' Same commission rule for producer 3, driven by Prod_CommLockInd3.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_CommLockInd3").Value = 0 Then 'Clear producer 3, if we are renewing and the lock is off.
            rsSource.Fields("Prod_Commission3").Value = DBNull.Value
            rsSource.Fields("Prod_CommType3").Value = DBNull.Value
            'Default commission from web to be blank on rewrite
            [ParamArray](42) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission3"))
            [ParamArray](47) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType3"))
        Else
            [ParamArray](42) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission3"))
            [ParamArray](47) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType3"))
        End If

        [ParamArray](52) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd3"))

        If IsDBNull(rsSource.Fields("Prod_CommLockInd4").Value) Then rsSource.Fields("Prod_CommLockInd4").Value = 0

        ' Same commission rule for producer 4, driven by Prod_CommLockInd4.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_CommLockInd4").Value = 0 Then 'Clear producer 4, if we are renewing and the lock is off.
            rsSource.Fields("Prod_Commission4").Value = DBNull.Value
            rsSource.Fields("Prod_CommType4").Value = DBNull.Value
            'Default commission from web to be blank on rewrite
            [ParamArray](43) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission4"))
            [ParamArray](48) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType4"))
        Else
            [ParamArray](43) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission4"))
            [ParamArray](48) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType4"))
        End If

        [ParamArray](53) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd4"))

        If IsDBNull(rsSource.Fields("Prod_CommLockInd5").Value) Then rsSource.Fields("Prod_CommLockInd5").Value = 0

        ' Same commission rule for producer 5, driven by Prod_CommLockInd5.
        If (bIsRenewal Or bIsCopy) And rsSource.Fields("Prod_CommLockInd5").Value = 0 Then 'Clear producer 5, if we are renewing and the lock is off.
            rsSource.Fields("Prod_Commission5").Value = DBNull.Value
            rsSource.Fields("Prod_CommType5").Value = DBNull.Value
            'Default commission from web to be blank on rewrite
            [ParamArray](44) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission5"))
            [ParamArray](49) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType5"))
        Else
            [ParamArray](44) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission5"))
            [ParamArray](49) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType5"))
        End If

        [ParamArray](54) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd5"))
        ' Branch, division and department ids pass through unchanged in slots 55 to 57.
        [ParamArray](55) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActBranchID"))
        [ParamArray](56) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActDivisionID"))
        [ParamArray](57) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActDepartmentID"))

        ' The description is blanked only on a renewal whose POLDescRenewalInd is present and
        ' false. If the flag is true, the description is kept. If the flag is null, it falls to
        ' the Else branch and is kept, with the flag sent as 0. Non-renewals always keep it.
        ' AndAlso stops Not from being applied to a null value.
        If (bIsRenewal And Not (IsDBNull(rsSource.Fields("POLDescRenewalInd").Value))) AndAlso _
            (Not rsSource.Fields("POLDescRenewalInd").Value) Then

            Dim prm As ADODB.Parameter = New ADODB.ParameterClass
            Dim prmCmd As ADODB.Command
            prmCmd = New ADODB.CommandClass
            ' The description id is sent as a null integer, detaching the renewed policy from its
            ' description.
            prm = prmCmd.CreateParameter("POLDescriptionID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, DBNull.Value)
            [ParamArray](58) = prm
            ' A fresh Command builds the second parameter, an empty varchar(80) description.
            prmCmd = New ADODB.CommandClass
            prm = prmCmd.CreateParameter("POLDescription", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 80, "")
            [ParamArray](59) = prm

            ' The flag is sent as read, which on this branch is false.
            [ParamArray](60) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescRenewalInd"))

        Else
            [ParamArray](58) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescriptionID"))
            [ParamArray](59) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescription"))
            ' A null flag is stored back into rsSource as 0 before being sent.
            If IsDBNull(rsSource.Fields("POLDescRenewalInd").Value) Then rsSource.Fields("POLDescRenewalInd").Value = 0
            [ParamArray](60) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescRenewalInd"))
        End If

        ' Submission and pipeline fields in slots 61 to 68 pass through unchanged.
        [ParamArray](61) = CPolicyUtility.CreateADOParameter(rsSource.Fields("SubmissionID"))
        [ParamArray](62) = CPolicyUtility.CreateADOParameter(rsSource.Fields("SalesStageID"))
        [ParamArray](63) = CPolicyUtility.CreateADOParameter(rsSource.Fields("SubmissionDescriptionID"))
        [ParamArray](64) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CloseDt"))
        [ParamArray](65) = CPolicyUtility.CreateADOParameter(rsSource.Fields("SubmittedDt"))
        [ParamArray](66) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PipelineInd"))
        [ParamArray](67) = CPolicyUtility.CreateADOParameter(rsSource.Fields("DetailsInd"))
        [ParamArray](68) = CPolicyUtility.CreateADOParameter(rsSource.Fields("SubmissionDescription"))

        ' A null inception-date lock becomes 0 in rsSource, then is sent in the last slot, 69.
        If IsDBNull(rsSource.Fields("InceptionDtLock").Value) Then rsSource.Fields("InceptionDtLock").Value = 0

        [ParamArray](69) = CPolicyUtility.CreateADOParameter(rsSource.Fields("InceptionDtLock"))

        ' The filled array goes to the stored procedure through mclsAgencyDB; the recordset
        ' returned is passed back to the caller unchanged.
        rsResult = mclsAgencyDB.OpenADOSproc("sPOL_InsertPolicy", [ParamArray], True)

        InsertPolicyHeader = rsResult
    End Function
#End Region

#Region "IsNewTerm"
    ''' <summary>
    ''' Returns True only when the policy numbers match and the LOB codes match, both ignoring case,
    ''' and both company NAIC ids map to the same group profile. Example: "ab12" with "PA" and
    ''' "AB12" with "pa" under two NAIC ids in one group gives True. Any string mismatch returns
    ''' False before any group lookup. The string arguments must not be Nothing, since ToUpper is
    ''' called on each.
    ''' </summary>
    Private Function IsNewTerm(ByVal iOldCompanyNAICID As Integer, ByVal sOldPolicyNo As String, ByVal sOldLOBCd As String, _
        ByVal iNewCompanyNAICID As Integer, ByVal sNewPolicyNo As String, ByVal sNewLOBCd As String) As Boolean
        'Purpose: Compare policy number and lob to see if it's a new term or rewrite 
        'Inputs: Company naicid, policy number, and lob code of old and new policy
        'Outputs: True if new term, false if rewrite
        Dim igroupProfileNew As Integer
        ' Group profiles are compared instead of the NAIC ids, so a change of company within one
        ' group still counts as a new term.
        Dim igroupProfileOld As Integer

        'If the policy no and lob are the same, then we're assuming new term
        If (sOldPolicyNo.ToUpper <> sNewPolicyNo.ToUpper) Or (sOldLOBCd.ToUpper <> sNewLOBCd.ToUpper) Then
            ' A differing number or line means a rewrite, and the group lookups are skipped.
            IsNewTerm = False
            Exit Function
        End If

        'Compare group from new company naicid with group from old company naicid
        igroupProfileOld = GetGroupProfileFromCompanyNAIC(iOldCompanyNAICID)
        igroupProfileNew = GetGroupProfileFromCompanyNAIC(iNewCompanyNAICID)

        ' Different groups mean a rewrite even when the number and line agree.
        If igroupProfileOld <> igroupProfileNew Then
            IsNewTerm = False
            Exit Function
        End If

        IsNewTerm = True
    End Function
    ''' <summary>
    ''' Gathers the old policy's company, number and LOB from the XSet and the new ones from the
    ''' copy-policy parameters, then applies the six-value overload. The old values come from the
    ''' current row of clsOldXSet.PolicyHeader. CInt and CStr throw on null field values, so all of
    ''' these fields must be filled.
    ''' </summary>
    Private Function IsNewTerm(ByVal clsOldXSet As TalleVo.CXSet, ByVal rsCopyPolicyParams As ADODB.Recordset) As Boolean
        'Purpose: See if we are copying to a new term. If lob code, policy No, and company are the
        '         same, then we are including renewal endorsements.  Otherwise, it's an endorsement rewrite.
        Dim iNewCompanyNAICID As Integer
        Dim iOldCompanyNAICID As Integer
        Dim rs As ADODB.Recordset
        Dim sOldPolicyNo As String
        Dim sNewPolicyNo As String
        Dim sOldLOBCd As String
        Dim sNewLOBCd As String

        'Get company naicid and policy number from the old policy
        rs = clsOldXSet.PolicyHeader
        iOldCompanyNAICID = CInt(rs.Fields("CompanyNAICID").Value)
        sOldPolicyNo = CStr(rs.Fields("PolicyNo").Value)

        ' The old LOB comes from the XSet's LOB property rather than from the header row.
        sOldLOBCd = clsOldXSet.LOB 'Get lob off of entity information for renewal and rewrites

        'Get company, policy no, and lob cd. from copy policy form
        iNewCompanyNAICID = CInt(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCOMPANYNAICID).Value)
        sNewPolicyNo = CStr(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWPOLICYNO).Value)
        sNewLOBCd = CStr(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWLOBCD).Value)

        ' Returns the six-value overload's result unchanged.
        IsNewTerm = IsNewTerm(iOldCompanyNAICID, sOldPolicyNo, sOldLOBCd, _
                iNewCompanyNAICID, sNewPolicyNo, sNewLOBCd)
    End Function
#End Region

End Class
