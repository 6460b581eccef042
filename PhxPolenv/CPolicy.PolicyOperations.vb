Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ADODB
Imports MelviVan
Imports PhxLibS

Partial Public Class CPolicy

    ''' <summary>
    ''' Binds the policy engine to one agency and the employee it works for. The employee is the
    ''' lock owner and the author of saves, copies and documents.
    ''' </summary>
    Public Sub New(ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer)
        mclsAgency = clsAgency
        mclsAgencyDB = clsAgency.DatabaseProxy
        mclsPolConfig = clsAgency.PolicyConfig.getPolConfig
        miEmployeeId = iEmployeeId
        mclsLog = New MelviVan.CLog(Me.GetType())
    End Sub

    ''' <summary>
    ''' Returns the current version of a policy: the XSet packed under "POLICY" and its header
    ''' under "PolicyHeader". With bLock the policy is locked for the employee first.
    ''' </summary>
    Public Function GetPolicy(ByVal iPolicyID As Integer, ByVal bLock As Boolean) As Collection
        Dim colResults As New Collection
        Dim iPolTrackingID As Integer

        If bLock Then LockPolicy(iPolicyID)
        iPolTrackingID = GetLatestPolTrackingID(iPolicyID)
        colResults.Add(CPolicyUtility.PackBytesInRecordset(CPolicyUtility.SerializeXSet(mclsPolConfig, FetchPolicyXSET(iPolTrackingID)), SavePolicyResultItems.Policy), SavePolicyResultItems.Policy)
        colResults.Add(GetPolicyHeader(0, 0, iPolTrackingID), SavePolicyResultItems.PolicyHeader)
        Return colResults
    End Function

    ''' <summary>
    ''' Returns one stored version of a policy, with the header's policy values taken from that
    ''' version's XSet.
    ''' </summary>
    Public Function GetHistoricalPolicy(ByVal iPolTrackingID As Integer) As Collection
        Dim colResults As New Collection
        Dim clsXSet As TalleVo.CXSet = FetchPolicyXSET(iPolTrackingID)
        Dim rsHeader As ADODB.Recordset = GetPolicyHeader(0, 0, iPolTrackingID)

        MakeHistoryHeader(clsXSet, rsHeader)
        colResults.Add(CPolicyUtility.PackBytesInRecordset(CPolicyUtility.SerializeXSet(mclsPolConfig, clsXSet), SavePolicyResultItems.Policy), SavePolicyResultItems.Policy)
        colResults.Add(rsHeader, SavePolicyResultItems.PolicyHeader)
        Return colResults
    End Function

    ''' <summary>
    ''' Returns an empty XSet for the line of business with the header the caller filled in.
    ''' </summary>
    Public Function CreateNewPolicy(ByVal sLOBCd As String, ByVal rsPolicyHeader As ADODB.Recordset) As Collection
        Dim colResults As New Collection

        colResults.Add(CPolicyUtility.PackBytesInRecordset(CPolicyUtility.SerializeXSet(mclsPolConfig, CreateNewXSet(sLOBCd, Nothing)), SavePolicyResultItems.Policy), SavePolicyResultItems.Policy)
        colResults.Add(rsPolicyHeader, SavePolicyResultItems.PolicyHeader)
        Return colResults
    End Function

    ''' <summary>
    ''' Creates an empty XSet for the line of business; a company code, when given, is set on it.
    ''' </summary>
    Public Function CreateNewXSet(ByVal sLOBCd As String, ByVal sCompanyCode As String) As TalleVo.CXSet
        Dim clsXSet As TalleVo.CXSet = New JaltaVo.CXSETData().CreateNewXSet(mclsAgency, sLOBCd)
        If sCompanyCode IsNot Nothing Then clsXSet.CompanyID = sCompanyCode.Trim
        Return clsXSet
    End Function

    ''' <summary>
    ''' Copies a policy into a new policy (renewal, rewrite, or a move into or out of a package)
    ''' from the NewPolicyNo, NewCompanyNAICID, NewEffDt, NewExpDt, NewCurTermAmt and NewLOBCd
    ''' values of the parameter row, then copies its notes and documents. Returns the new policy's
    ''' header, or the save result when the save did not go through.
    ''' </summary>
    Public Function CopyPolicy(ByVal rsCopyPolicyParams As ADODB.Recordset, ByVal bIsRenewal As Boolean, _
                               ByVal clsTask As ITaskStatusNotify) As ADODB.Recordset
        Dim iPolicyID As Integer = CInt(rsCopyPolicyParams.Fields("PolicyID").Value)
        Dim sNewLOBCd As String = CStr(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWLOBCD).Value).ToUpper
        Dim eCopyType As EnumCopyType = EnumCopyType.Direct
        Dim clsOldXSet As TalleVo.CXSet
        Dim clsNewXSet As TalleVo.CXSet
        Dim rsHeader As ADODB.Recordset
        Dim colSave As Collection
        Dim iNewPolicyID As Integer
        Dim iNewPolTrackingID As Integer

        SetTaskStatus(clsTask, CopyPolicyStatus.GetOldPolicy)
        Dim iPolTrackingID As Integer = GetLatestPolTrackingID(iPolicyID)
        rsHeader = GetPolicyHeader(0, 0, iPolTrackingID)
        Dim iClientProfileID As Integer = CInt(rsHeader.Fields("Client_ProfileID").Value)
        clsOldXSet = FetchPolicyXSET(iPolTrackingID)
        clsOldXSet.PolicyHeader = rsHeader
        Dim sOldLOBCd As String = clsOldXSet.LOB.ToUpper

        SetTaskStatus(clsTask, CopyPolicyStatus.DetermineCopyType)
        If sOldLOBCd <> sNewLOBCd Then
            If IsPackageLOB(sNewLOBCd) And Not IsPackageLOB(sOldLOBCd) Then
                eCopyType = EnumCopyType.ExtractMonoline
            ElseIf IsPackageLOB(sOldLOBCd) And Not IsPackageLOB(sNewLOBCd) Then
                eCopyType = EnumCopyType.CreatePackage
            End If
        End If
        Dim bNewTerm As Boolean = IsNewTerm(clsOldXSet, rsCopyPolicyParams)
        Dim sActivityDesc As String = CreateCopyActivityDesc(eCopyType, If(bIsRenewal, "Renewed", "Copied"), sOldLOBCd, sNewLOBCd, GetEmployeeName(miEmployeeId))

        If eCopyType = EnumCopyType.ExtractMonoline Then
            ' The monoline policy is copied into a new package by the database.
            SetTaskStatus(clsTask, CopyPolicyStatus.SaveNewPolicy)
            iNewPolicyID = CopyToPackage(rsCopyPolicyParams, sNewLOBCd)
            If iNewPolicyID <= 0 Then Throw New Exception("CPolicy.CopyPolicy: Unable to copy policy '" & iPolicyID & "' into a package.")
            iNewPolTrackingID = GetLatestPolTrackingID(iNewPolicyID)
        Else
            SetTaskStatus(clsTask, CopyPolicyStatus.BuildNewPolicy)
            If eCopyType = EnumCopyType.CreatePackage Then
                clsNewXSet = CopyFromPackage(clsOldXSet, sNewLOBCd)
                clsNewXSet.PolicyHeader = rsHeader
            Else
                clsNewXSet = clsOldXSet
            End If
            OverlayCopiedPolicy(clsNewXSet, rsCopyPolicyParams)
            rsHeader.Fields("Term_PolicyID").Value = If(bNewTerm, iPolicyID, 0)
            rsHeader.Fields("PolActivityID").Value = CInt(enumPolActivity.paCopyRenewPolicy)
            rsHeader.Fields("ActivityDesc").Value = sActivityDesc

            SetTaskStatus(clsTask, CopyPolicyStatus.SaveNewPolicy)
            colSave = SavePolicy(CPolicyUtility.SerializeXSet(mclsPolConfig, clsNewXSet), rsHeader, _
                                 enumSavePolicyFlags.epInsert Or enumSavePolicyFlags.epSystemUser, clsTask, bIsRenewal, True)
            If Not colSave.Contains(SavePolicyResultItems.PolicyHeader) Then Return CType(colSave("Results"), ADODB.Recordset)
            rsHeader = CType(colSave(SavePolicyResultItems.PolicyHeader), ADODB.Recordset)
            iNewPolicyID = CInt(rsHeader.Fields("PolicyID").Value)
            iNewPolTrackingID = CInt(rsHeader.Fields("PolTrackingID").Value)
        End If

        SetTaskStatus(clsTask, CopyPolicyStatus.CopyNotes)
        CopyNotes(iPolicyID, iNewPolicyID)

        SetTaskStatus(clsTask, CopyPolicyStatus.CopyDocuments)
        CopyDocuments(iClientProfileID, iPolicyID, iNewPolicyID, iNewPolTrackingID)

        SetTaskStatus(clsTask, CopyPolicyStatus.PackResults)
        Return GetPolicyHeader(0, 0, iNewPolTrackingID)
    End Function

    ''' <summary>
    ''' The package lines of business (LOBCodes).
    ''' </summary>
    Private Shared Function IsPackageLOB(ByVal sLOBCd As String) As Boolean
        Return sLOBCd = LOBCodes.CPKGE Or sLOBCd = LOBCodes.PPKGE Or sLOBCd = LOBCodes.INMRC
    End Function

    ''' <summary>
    ''' Compares the given XSet with the policy's current version. Returns the compare text, or the
    ''' compare XML when bWantXML is set.
    ''' </summary>
    Public Function CompareToCurrent(ByVal bytNewXSet() As Byte, ByVal iPolicyID As Integer, ByVal bWantXML As Boolean) As String
        Dim sCompareText As String = Nothing
        Dim sPartialAL3 As String = Nothing
        Dim clsNewXSet As TalleVo.CXSet = CPolicyUtility.DeSerializeXSet(mclsPolConfig, bytNewXSet)
        Dim clsOldXSet As TalleVo.CXSet = FetchPolicyXSET(GetLatestPolTrackingID(iPolicyID))
        Dim clsCompare As New CPolicyCompare(mclsAgency)

        clsCompare.Compare(clsOldXSet, clsNewXSet, sCompareText, sPartialAL3, bWantXML)
        Return sCompareText
    End Function

    ''' <summary>
    ''' Compares two stored versions, iRefPolTrackingID being the older one.
    ''' </summary>
    Public Function ComparePolicyVersions(ByVal iRefPolTrackingID As Integer, ByVal iPolTrackingID As Integer, ByVal bWantXML As Boolean) As String
        Dim sCompareText As String = Nothing
        Dim sPartialAL3 As String = Nothing
        Dim clsCompare As New CPolicyCompare(mclsAgency)

        clsCompare.Compare(FetchPolicyXSET(iRefPolTrackingID), FetchPolicyXSET(iPolTrackingID), sCompareText, sPartialAL3, bWantXML)
        Return sCompareText
    End Function

    ''' <summary>
    ''' Builds the request form an agency sends a company group to set up its download interface:
    ''' Name=Value pairs separated by commas, each value encoded by EncodeValue.
    ''' </summary>
    Public Function GetInterfaceRequestForm(ByVal iGroupProfileID As Integer, ByVal iEntityID As Integer) As String
        Dim sbForm As New System.Text.StringBuilder
        Dim sParamNames() As String = {"@EntityID"}
        Dim oParamValues() As Object = {iEntityID}
        Dim iProfileID As Integer = CInt(mclsAgencyDB.ExecuteScalar("SELECT ProfileID FROM dbo.Entity WHERE EntityID = @EntityID", sParamNames, oParamValues))
        Dim tAgencyName As TName = GetProfileFullName(iProfileID)
        Dim rsEntity As ADODB.Recordset = GetEntityData(iEntityID)
        Dim rsIvans As ADODB.Recordset = GetIvansSettings(iEntityID)
        Dim bEntity As Boolean = Not rsEntity.EOF And Not rsEntity.BOF
        Dim bIvans As Boolean = Not rsIvans.EOF And Not rsIvans.BOF

        AddFormValue(sbForm, "CompanyGroup", GetProfileName(iGroupProfileID))
        AddFormValue(sbForm, "AgencyName", tAgencyName.FName)
        AddFormValue(sbForm, "TaxID", GetTaxID(iProfileID))
        For Each sField As String In New String() {"Addr1", "Addr2", "City", "State", "ZipCode", "PrimaryPhone", "Fax", "Email"}
            AddFormValue(sbForm, sField, If(bEntity, CData.GetString(rsEntity, sField), ""))
        Next
        AddFormValue(sbForm, "IvansAccount", If(bIvans, CData.GetString(rsIvans, "Account"), ""))
        AddFormValue(sbForm, "IvansUserID", If(bIvans, CData.GetString(rsIvans, "UserID"), ""))
        Return sbForm.ToString
    End Function

    Private Shared Sub AddFormValue(ByVal sbForm As System.Text.StringBuilder, ByVal sName As String, ByVal sValue As String)
        If sbForm.Length > 0 Then sbForm.Append(",")
        sbForm.Append(sName).Append("=").Append(EncodeValue(sValue & ""))
    End Sub

    ''' <summary>
    ''' Releases the employee's lock on a policy (any employee's lock with bOverride) and returns
    ''' the procedure's Result and Message row.
    ''' </summary>
    Public Function CancelPolicyLock(ByVal iPolicyID As Integer, ByVal bOverride As Boolean) As ADODB.Recordset
        Dim adoParams(2) As ADODB.Parameter

        adoParams(0) = CPolicyUtility.CreateADOParameter("PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)
        adoParams(1) = CPolicyUtility.CreateADOParameter("EmployeeID", ADODB.DataTypeEnum.adInteger, 4, miEmployeeId)
        adoParams(2) = CPolicyUtility.CreateADOParameter("Override", ADODB.DataTypeEnum.adInteger, 4, If(bOverride, 1, 0))
        Return mclsAgencyDB.OpenADOSproc("sPOL_CancelPolicyLock", adoParams, True)
    End Function

    ''' <summary>
    ''' Retrieving the most recent PolTrackingID for a policy; -1 when it has none.
    ''' </summary>
    Public Function GetLatestPolTrackingID(ByVal iPolicyID As Integer) As Integer
        Dim colParams(0) As String
        colParams(0) = "@PolicyID"
        Dim colValues() As Object = {iPolicyID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetLatestPolTrackingID @PolicyID", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("PolTrackingID")
                Else
                    Return -1
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetLatestPolTrackingID: Unable to find tracking ID for policy '" & iPolicyID & "'" & vbCrLf & ex.ToString, ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the XSet stored for one policy version from the XSET tables.
    ''' </summary>
    Public Function FetchPolicyXSET(ByVal iPolTrackingID As Integer) As TalleVo.CXSet
        Return New JaltaVo.CXSETData().BuildXSET(GetPolicyXSetHeaderID(iPolTrackingID), mclsAgency)
    End Function

    ''' <summary>
    ''' True when the company group of the company wants partial image files.
    ''' </summary>
    Public Function CompanyRequiresPartialImage(ByVal iCompanyNAICID As Integer) As Boolean
        Return GroupRequiresPartialImage(GetGroupProfileFromCompanyNAIC(iCompanyNAICID))
    End Function

    ''' <summary>
    ''' The CSET code of a company group; "" when the group has no row.
    ''' </summary>
    Public Function GetCompanyGroupCSET(ByVal iGroupProfileID As Integer) As String
        Dim colParams(0) As String
        colParams(0) = "@ProfileID"
        Dim colValues() As Object = {iGroupProfileID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetCompanyGroup @ProfileID", colParams, colValues)
                If dr.Read() Then Return dr.Item("CSETName") & ""
                Return ""
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetCompanyGroupCSET: Unable to find company group ID '" & iGroupProfileID & "'" & vbCrLf & ex.ToString, ex)
        End Try
    End Function

    ''' <summary>
    ''' The name of the company group with the CSET code; "" when there is none.
    ''' </summary>
    Public Function GetCompanyGroupName(ByVal sCSETCode As String) As String
        Dim colParams(0) As String
        colParams(0) = "@CSetID"
        Dim colValues() As Object = {sCSETCode}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetCompanyGroupDetails @CSetID", colParams, colValues)
                If dr.Read() Then Return dr.Item("GroupCompanyName") & ""
                Return ""
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetCompanyGroupName: Unable to find company group '" & sCSETCode & "'" & vbCrLf & ex.ToString, ex)
        End Try
    End Function

End Class
