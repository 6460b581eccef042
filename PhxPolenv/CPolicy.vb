Option Strict Off
Option Explicit On 

Imports System.Text
Imports ADODB
Imports PhxLibS
Imports System.Data.SqlClient
Imports MelviVan
Imports ObvaNex
Imports System.IO
Imports TalleVo

Partial Public Class CPolicy

#Region "Private constants"

    ''' <summary>
    ''' This is the column read from the GetPolicyNotes reader in CopyNotes.
    ''' </summary>
    Private Const FIELD_NOTEID As String = "NoteID"

#End Region

#Region "Private variables"

    Private mclsAgency As CAgency
    Private mclsAgencyDB As MelviVan.CDatabase
    Private mclsPolConfig As PHXPolicyCfg.CPolConfig
    ''' <summary>
    ''' Used as the lock owner and as LastUpdatedBy on copied documents. LockPolicy requires it to
    ''' be positive.
    ''' </summary>
    Private miEmployeeId As Integer

#End Region

#Region "Public methods"

    ' ****************************************************************************************************************************************************
    '   Routine:    GetPolicyHeader
    '   Abstract:   Gets a policy header based on a foreign key and a valid ID
    '   Inputs:     AgencyID, ClientProfileID
    '               PolTrackingID
    '               
    '               Must use AgencyID for one and PolTrackingId for the other
    '               or just PolTrackingID
    '   Returns:    ADO Recordset
    ' ****************************************************************************************************************************************************
    Public Function GetPolicyHeader(ByVal iAgencyID As Integer, ByVal iClientProfileID As Integer, ByVal iPolTrackingId As Integer) As ADODB.Recordset

        'Setup call to stored procedure.
        Dim rsPolicyHdr As Recordset
        Dim adoParams(2) As ADODB.Parameter

        ' Callers in this class pass 0 for agency and client profile and look up by tracking ID
        ' alone.
        adoParams(0) = CPolicyUtility.CreateADOParameter("PolTrackingID", ADODB.DataTypeEnum.adInteger, 4, iPolTrackingId)
        adoParams(1) = CPolicyUtility.CreateADOParameter("Client_ProfileID", ADODB.DataTypeEnum.adInteger, 4, iClientProfileID)
        adoParams(2) = CPolicyUtility.CreateADOParameter("Branch_AgencyID", ADODB.DataTypeEnum.adInteger, 4, iAgencyID)
        rsPolicyHdr = mclsAgencyDB.OpenADOSproc("sPOL_Header", adoParams, True)

        ' Do a quick sanity check on the data we got back.
        ' ...If for some reason the stored proc didn't see the fields, we are already screwed for other reasons.
        If rsPolicyHdr.Fields("Entity_AgencyID").Value Is DBNull.Value Then
            ' A header without Entity_AgencyID is rejected here, before the recordset reaches
            ' callers.
            Throw New Exception("Unable to get policy header: Entity_AgencyID is null!")
        End If

        ' Return the populated recordset
        rsPolicyHdr = MelviVan.CDatabase.GetUpdatableRecordSet(rsPolicyHdr, True)

        ' This returns the recordset produced by GetUpdatableRecordSet, not the one opened by the
        ' stored procedure.
        Return rsPolicyHdr

    End Function

    ''' <summary>
    ''' The procedure's recordset is returned unchanged. No empty or null check is made.
    ''' </summary>
    Public Function GetPolicyHistory(ByVal iPolicyID As Integer) As ADODB.Recordset
        'Setup call to stored procedure.
        Dim rs As Recordset
        Dim adoParams(0) As ADODB.Parameter
        adoParams(0) = CPolicyUtility.CreateADOParameter("PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)
        rs = mclsAgencyDB.OpenADOSproc("sPOL_GetPolicyHistory", adoParams, True)
        Return rs
    End Function

    ''' <summary>
    ''' Retrieving the most recent PolTrackingID for a specified policy.
    ''' </summary>
    ''' <param name="iPolTrackingID"></param>
    ''' <returns>The PolID of the previous version.</returns>
    ''' <remarks></remarks>
    Public Function GetPolicyPriorVersion(ByVal iPolTrackingID As Integer) As Integer

        Dim colParams(0) As String
        colParams(0) = "@PolTrackingID"
        Dim colValues() As Object = {iPolTrackingID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetPolicyPriorVersion @PolTrackingID", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("PolTrackingID")
                Else
                    ' -1 means no prior version. A database error is wrapped and rethrown with the
                    ' tracking ID, so callers see an exception, not -1.
                    Return -1
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyPriorVersion: Unable to find prior version for tracking ID '" & iPolTrackingID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves the earliest tracking id for the provided tracking id
    ''' </summary>
    ''' <param name="iPolTrackingID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPolicyPriorDayVersion(ByVal iPolTrackingID As Integer) As Integer

        Dim colParams(0) As String
        colParams(0) = "@PolTrackingID"
        Dim colValues() As Object = {iPolTrackingID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetPolicyPriorDayVersion @PolTrackingID", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("PolTrackingID")
                Else
                    ' -1 means no earlier version. Errors are wrapped and rethrown instead of
                    ' returning -1.
                    Return -1
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetPolicyPriorDayVersion: Unable to find prior day version for tracking ID '" & iPolTrackingID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Retrieving a boolean which determines if a Group (Company) requires sending partial image.
    ''' </summary>
    ''' <param name="iGroupProfileID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GroupRequiresPartialImage(ByVal iGroupProfileID As Integer) As Boolean

        Dim colParams(0) As String
        colParams(0) = "@ProfileID"
        Dim colValues() As Object = {iGroupProfileID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetCompanyGroup @ProfileID", colParams, colValues)
                If dr.Read() Then
                    If dr.Item("ALLOWPARTIALULIND") = True Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' A company group with no row counts as not allowing a partial image.
                    Return False
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GroupRequiresPartialImage: Unable to find company group ID '" & iGroupProfileID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Lock the specified policy so that the lock involves reloading the header data after locking.
    ''' </summary>
    ''' <param name="iPolicyID">ID of the policy being locked.</param>
    ''' <returns>The header data for the policy.</returns>
	''' <remarks></remarks>
	Public Function LockPolicy(ByVal iPolicyID As Integer) As ADODB.Recordset

		Dim rs As ADODB.Recordset
		Dim iSuppressResults As Integer

        Dim colParams(2) As String
        Dim colValues(2) As Object
        Dim adoParams(2) As ADODB.Parameter

        ' The lock is recorded against miEmployeeId, so a missing or invalid login is rejected
        ' before the database is touched.
        If miEmployeeId <= 0 Then Throw New Exception(String.Format("EmployeeID was unexpectedly invalid ({0}). Please log in again.", miEmployeeId))

        ' With 0, the procedure is expected to return the header rows. An empty result is treated
        ' as a missing policy below.
        iSuppressResults = 0

        adoParams(0) = CPolicyUtility.CreateADOParameter("PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)
        adoParams(1) = CPolicyUtility.CreateADOParameter("LockEmployeeID", ADODB.DataTypeEnum.adInteger, 4, miEmployeeId)
        adoParams(2) = CPolicyUtility.CreateADOParameter("SuppressResults", ADODB.DataTypeEnum.adInteger, 4, iSuppressResults)

        Try
            rs = mclsAgencyDB.OpenADOSproc("sPOL_PolicyLock", adoParams, True)
        Catch ex As Exception
            Throw New Exception("CPolicy.LockPolicy: Unable to lock policy ID '" & iPolicyID & "'" & vbCrLf & ex.ToString, ex)
        End Try

        ' The recordset from the lock call is what callers get back as the header data.
        If rs.EOF Then Throw New Exception(String.Format("Policy Id {0} does not exist.", iPolicyID))
        Return rs

    End Function

    ''' <summary>
    ''' Merges policy header info into a string. Handy for inserting merge fields into Word Docs, emails, etc...
    ''' </summary>
    ''' <param name="sOriginal">Original string.</param>
    ''' <param name="clsAgency">Active agency object.</param>
    ''' <param name="iEmployeeID">Employee ID for who we want to get the name of for the merge.</param>
    ''' <param name="rsHeader">Header RS.</param>
    ''' <returns>Formatted string.</returns>
    ''' <remarks></remarks>
    Public Function MergeFields(ByVal sOriginal As String, ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer, ByVal rsHeader As ADODB.Recordset) As String

        Dim iEnd As Integer
        Dim iPos As Integer
        Dim iStart As Integer
        Dim rsClientProfile As ADODB.Recordset

        ' Get the entity, client profile, and Ivans settings data to be used for replacement fields
        Dim rsBranchAgency As ADODB.Recordset = GetEntityData(CData.GetInteger(rsHeader, "Entity_AgencyID"))
        ' These lookups run before the loop, so they happen even when sOriginal has no
        ' placeholders.
        rsClientProfile = GetProfileData(CData.GetInteger(rsHeader, "Client_ProfileID"))
        Dim rsIvansSettings As ADODB.Recordset = GetIvansSettings(CData.GetInteger(rsHeader, "Entity_AgencyID"))

        Dim sbMerged As New StringBuilder()

        iPos = 0
        iStart = 0
        iEnd = 0

        ' Get each placeholder field in the original and replace it in the string
        Do While iPos < sOriginal.Length
            ' Placeholders are written as <<Field>>. For "Hi <<X>>!", iStart is 3 and iEnd is 6,
            ' and the field is Substring(5, 1) = "X". iPos then moves to 8, so "!" is copied next.
            iStart = sOriginal.IndexOf("<<", iPos)
            If iStart = -1 Then
                sbMerged.Append(sOriginal.Substring(iPos))
                Exit Do
            End If

            iEnd = sOriginal.IndexOf(">>", iStart)
            ' An opening "<<" with no later ">>" throws rather than copying the text through.
            If iEnd = -1 Then Throw New Exception("The input string was formatted badly.")

            sbMerged.Append(sOriginal.Substring(iPos, iStart - iPos))

            ' Get the field we want to replace and call the replacement function
            Dim sField As String = sOriginal.Substring(iStart + 2, iEnd - iStart - 2)
            ' The field name is passed untrimmed, exactly as written between the markers. "<<>>"
            ' yields an empty name.
            Dim sValue As String = GetReplacementValue(sField, clsAgency, iEmployeeID, rsHeader, rsBranchAgency, rsClientProfile, rsIvansSettings)

            ' Append it together now
            sbMerged.Append(sValue)

            ' A ">>" with no opening "<<" before it is copied as plain text.
            iPos = iEnd + 2
        Loop

        Return sbMerged.ToString()

	End Function

	Public Function PolicyExists(ByVal rsPolicyExistsParams As Recordset) As Recordset

		'Setup call to stored procedure.
		Dim rsPolicyID As Recordset
		Dim adoParams(4) As ADODB.Parameter

		' The five fields must all exist in rsPolicyExistsParams. They are passed in this order.
		adoParams(0) = CPolicyUtility.CreateADOParameter(rsPolicyExistsParams.Fields("Entity_AgencyID"))
		adoParams(1) = CPolicyUtility.CreateADOParameter(rsPolicyExistsParams.Fields("CompanyNAICID"))
		adoParams(2) = CPolicyUtility.CreateADOParameter(rsPolicyExistsParams.Fields("PolicyNo"))
		adoParams(3) = CPolicyUtility.CreateADOParameter(rsPolicyExistsParams.Fields("EffDt"))
		adoParams(4) = CPolicyUtility.CreateADOParameter(rsPolicyExistsParams.Fields("ExpDt"))

		rsPolicyID = mclsAgencyDB.OpenADOSproc("sPOL_PolicyExists", adoParams, True)

		Return rsPolicyID

	End Function

	Friend Function PolicyExists(ByVal iEntityId As Integer, ByVal sPolicyNo As String, ByVal iCompanyNAICID As Integer, ByVal datEffDt As Date) As Integer

		'Setup call to stored procedure.
		Dim rsPolicyID As Recordset
		Dim adoParams(4) As ADODB.Parameter

        adoParams(0) = CPolicyUtility.CreateADOParameter("Entity_AgencyID", ADODB.DataTypeEnum.adInteger, 4, iEntityId)
        adoParams(1) = CPolicyUtility.CreateADOParameter("CompanyNAICID", ADODB.DataTypeEnum.adInteger, 4, iCompanyNAICID)
        adoParams(2) = CPolicyUtility.CreateADOParameter("PolicyNo", ADODB.DataTypeEnum.adVarChar, 30, sPolicyNo)
        adoParams(3) = CPolicyUtility.CreateADOParameter("EffDt", ADODB.DataTypeEnum.adDate, 8, datEffDt)
        ' ExpDt is passed as null, so this overload looks up without an expiration date. It
        ' returns 0 when nothing matches.
        adoParams(4) = CPolicyUtility.CreateADOParameter("ExpDt", ADODB.DataTypeEnum.adDate, 8, DBNull.Value)

        rsPolicyID = mclsAgencyDB.OpenADOSproc("sPOL_PolicyExists", adoParams, True)

        If Not rsPolicyID.EOF Then
            Return CInt(rsPolicyID.Fields("PolicyID").Value)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Check to see if a policy exists based on the Entity, Policy Number, NAIC, Effective Date and possibly the Expiration Date
    ''' </summary>
    ''' <param name="sPolicyNo">Policy Number to look for</param>
    ''' <param name="sNAICCode">Client NAIC code</param>
    ''' <param name="datEffDt">Policy Effective Date</param>
    ''' <param name="datExpDt">Policy Expiration Date</param>
    ''' <param name="iMatchOnNAICCode">Whether or not to include the NAIC code in the match criteria</param>
    ''' <param name="iCompanyNAICID">Reference to the CompanyNAICId, will be set to the company that matched in the database</param>
    ''' <param name="iEntityID">Mathcing Entity for the match</param>
    ''' <returns>If found, the PolicyID for the matching criteria or 0 if nothing was found</returns>
    ''' <remarks>Will query on the Entity, PolicyNumber, NAICCode and effective date.  Will query on expiration date if provided
    ''' If the match criteria was ambiguous and resulted in two matches the most recent policy will be returned.</remarks>
    Friend Function PolicyExists(ByVal sPolicyNo As String, ByVal sNAICCode As String, ByVal datEffDt As Date, ByVal datExpDt As Date, ByVal iMatchOnNAICCode As Integer, ByRef iCompanyNAICID As Integer, ByRef iEntityID As Integer) As Integer

        'Setup call to stored procedure.
        Dim rsPolicyID As Recordset
        Dim adoParams(4) As ADODB.Parameter

        adoParams(0) = CPolicyUtility.CreateADOParameter("PolicyNo", ADODB.DataTypeEnum.adVarChar, 30, sPolicyNo)
        adoParams(1) = CPolicyUtility.CreateADOParameter("NAICCode", ADODB.DataTypeEnum.adVarChar, 30, sNAICCode)
        adoParams(2) = CPolicyUtility.CreateADOParameter("EffDt", ADODB.DataTypeEnum.adDate, 8, datEffDt)
        adoParams(3) = CPolicyUtility.CreateADOParameter("ExpDt", ADODB.DataTypeEnum.adDate, 8, datExpDt)
        adoParams(4) = CPolicyUtility.CreateADOParameter("MatchNAICCode", ADODB.DataTypeEnum.adInteger, 16, iMatchOnNAICCode)

        rsPolicyID = mclsAgencyDB.OpenADOSproc("sPOL_PolicyExistsByKeyFields", adoParams, True)

        ' iCompanyNAICID and iEntityID are written only when a match is found. With no match they
        ' keep the caller's values, and 0 is returned.
        If Not rsPolicyID.EOF Then
            iCompanyNAICID = CInt(rsPolicyID.Fields("CompanyNAICID").Value)
            iEntityID = CInt(rsPolicyID.Fields("EntityID").Value)
            Return CInt(rsPolicyID.Fields("PolicyID").Value)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Provides account product, sales rep, and stage of business data based on the app version, client profile, 
    ''' and app type.
    ''' </summary>
    ''' <param name="rsHeader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResolveHeader(ByVal rsHeader As ADODB.Recordset) As ADODB.Recordset

        'Setup call to stored procedure.
        Dim rsText As ADODB.Recordset
		Dim adoParams(1) As ADODB.Parameter

		adoParams(0) = CPolicyUtility.CreateADOParameter(rsHeader.Fields("PolLOBID"))
		adoParams(1) = CPolicyUtility.CreateADOParameter(rsHeader.Fields("CompanyNAICID"))

		rsText = mclsAgencyDB.OpenADOSproc("sPol_ResolveHeader", adoParams, True)

		Return rsText

	End Function

    ''' <summary>
    ''' This  routine saves a header record and XSET to the database.
    ''' This can be an insert or an update.
    ''' </summary>
    ''' <param name="bXSET"></param>
    ''' <param name="rsPolHeader"></param>
    ''' <param name="eSaveFlags"></param>
    ''' <param name="clsTask"></param>
    ''' <param name="bIsRenewal"></param>
    ''' <param name="bIsCopy"></param>
    ''' <param name="bCacheSummary"></param>
    ''' <returns>A collection with the results of the save including the updated policy header</returns>
    ''' <remarks></remarks>
    Public Function SavePolicy(ByVal bXSET As Byte(), _
		ByVal rsPolHeader As ADODB.Recordset, _
		ByVal eSaveFlags As MelviVan.enumSavePolicyFlags, _
		Optional ByVal clsTask As ITaskStatusNotify = Nothing, _
		Optional ByVal bIsRenewal As Boolean = False, _
		Optional ByVal bIsCopy As Boolean = False, _
		Optional ByVal bCacheSummary As Boolean = False) As Collection

		Dim rs As ADODB.Recordset

		Dim rsResult As ADODB.Recordset
		Dim bComp As Byte()
		Dim iResult As Integer
		Dim bPartialAl3 As Byte()
		Dim bChangeRequest As Byte()
        Dim bAutoIdCard As Byte()
		Dim clsPrintAcord As CPrintAcord

        Dim iPolicyId As Integer
		Dim iPolTrackingId As Integer
		Dim sCompareResult As String = Nothing
		Dim sPartialAL3 As String = Nothing
		Dim bDoCompare As Boolean

        Dim iClientProfileId As Integer

        'Update variables
		Dim clsXSet As TalleVo.CXSet
		Dim clsXSetData As JaltaVo.CXSETData
		Dim iXSETHeaderID As Integer

		bChangeRequest = Nothing
		bPartialAl3 = Nothing
		bComp = Nothing
        bAutoIdCard = Nothing

        rs = Nothing
		Dim colResults As New Collection
		clsPrintAcord = New CPrintAcord(mclsAgency, miEmployeeId)

        ' Client_ProfileID must be present, because it is used to file the compare and
        ' partial-image documents.
        iClientProfileId = rsPolHeader.Fields("Client_ProfileID").Value

		' Get policy and tracking IDs from recordset if present
		If Not rsPolHeader.Fields("PolTrackingID").Value Is DBNull.Value Then
			iPolicyId = rsPolHeader.Fields("PolicyID").Value
			iPolTrackingId = rsPolHeader.Fields("PolTrackingID").Value
		End If

		' Unpack the XSET into an XSET object and save it to the database
		CPolicyUtility.SetTaskStatus(clsTask, "Unpacking Policy")
		clsXSet = CPolicyUtility.DeSerializeXSet(mclsPolConfig, bXSET)

		' Populate the header recordset with data from XSET
		CPolicyUtility.SetTaskStatus(clsTask, "Updating Header")
		' Header fields are filled from the XSET before the header is written, and XSETHeaderID is
		' set below. Both steps must stay ahead of the insert or update.
		Call SaveXSetDataToHeader(clsXSet, rsPolHeader)

        ' Compare the XSET to the current version if present and option set
        If iPolTrackingId > 0 Then
            rs = GetPolicyHeader(0, 0, iPolTrackingId)
        End If
        ' The comparison needs an existing policy and runs before the new version is saved. So the
        ' latest stored version it loads is still the prior one.
        If (eSaveFlags And enumSavePolicyFlags.epCompare) = enumSavePolicyFlags.epCompare Then
			If iPolicyId > 0 Then
				CPolicyUtility.SetTaskStatus(clsTask, "Comparing to Prior Version")
				Call CompareToCurrent(clsXSet, rsPolHeader.Fields("PolicyID").Value, sCompareResult, sPartialAL3)
			End If
		End If

		' Determine if this is a system user
		bDoCompare = (eSaveFlags And enumSavePolicyFlags.epSystemUser) = enumSavePolicyFlags.epSystemUser

        ' Save the policy/xset
        CPolicyUtility.SetTaskStatus(clsTask, "Saving Policy")
		clsXSetData = New JaltaVo.CXSETData
		iXSETHeaderID = clsXSetData.ConvertXSET(clsXSet, mclsAgency)
		' Links the header to the XSET just converted. The insert or update below stores this ID.
		rsPolHeader.Fields("XSETHeaderID").Value = iXSETHeaderID

		' Save the header
		' Setup call to stored procedure.
		CPolicyUtility.SetTaskStatus(clsTask, "Saving Header")
		' A header without PolTrackingID leaves iPolicyId at 0, which forces the insert path.
		' epInsert also forces an insert, even for an existing policy. The update path keeps the
		' known PolicyID and takes only the new tracking ID from the result.
		If iPolicyId <= 0 Or (eSaveFlags And enumSavePolicyFlags.epInsert) = enumSavePolicyFlags.epInsert Then
			' bDoCompare holds the epSystemUser flag, not epCompare, and is handed to the header
			' save as is.
			rsResult = InsertPolicyHeader(rsPolHeader, bDoCompare, bIsRenewal, bIsCopy)
			iPolicyId = rsResult.Fields("PolicyID").Value
			iPolTrackingId = rsResult.Fields("PolTrackingId").Value
            iResult = rsResult.Fields("Result").Value
        Else
			rsResult = UpdatePolicyHeader(rsPolHeader, bDoCompare)
            iPolTrackingId = rsResult.Fields("PolTrackingId").Value
            iResult = rsResult.Fields("Result").Value
        End If

		colResults.Add(rsResult, "Results")

        'Default the ActBranchID in case the RS POLHeader does not have an ActBranchID
        Dim iBranchID As Integer = 1
        ' ActBranchID is read only to pass to the summary process. If the field is absent or its
        ' value cannot be converted, the exception is ignored and branch 1 is used.
        Try
            iBranchID = rsPolHeader.Fields("ActBranchID").Value
        Catch
        End Try

        'See if the calling process wants us to generate the summary cache here
        If bCacheSummary Then
            ' This starts before the save result is checked, so the summary process launches even
            ' when the save returns exists, cancel or an error. Any failure to start it is
            ' swallowed, and the save goes on.
            Try
                'This call is in it's own process so we can yield the UI
                'or longer running processes
                Dim prs As New ProcessStartInfo
                prs.FileName = Path.Combine(mclsAgency.ServerDirectory, "GARRATIXPolicySummary.exe")
                ' Arguments are space-separated in the order policy ID, agency ID, branch ID,
                ' employee ID. For policy 1200, agency 5, branch 1 and employee 42 this gives
                ' "1200 5 1 42".
                prs.Arguments = iPolicyId & " " & mclsAgency.ID & " " & iBranchID & " " & miEmployeeId
                Using p As Process = Process.Start(prs)
                    p.PriorityClass = ProcessPriorityClass.BelowNormal
                End Using
            Catch ex As Exception
                'We may not want to shut down the process if this action
                'fails right now.
            End Try
        End If
        'If we fail to save or update an existing policy, return with just the result message.
        Select Case iResult
			' Only epSaved falls through to storing the compare result, the partial image and the
			' refreshed header. epExists and epCancel return with just the "Results" entry. Any
			' other result throws, using the Message column as the exception text.
			Case enumPolicySaveResult.epSaved
			Case enumPolicySaveResult.epExists, enumPolicySaveResult.epCancel
				Return colResults
			Case Else
				Throw New Exception(rsResult.Fields("Message").Value)
		End Select

		' Save the compare result to the database.
		If Not sCompareResult Is Nothing Then
			CPolicyUtility.SetTaskStatus(clsTask, "Saving Comparison")

			' Convert to byte array
			bComp = System.Text.Encoding.ASCII.GetBytes(sCompareResult)

			' Encoding.ASCII turns characters outside ASCII into '?'. So the stored and returned
			' Compare bytes can differ from sCompareResult.
			SavePolicyDocument(iPolicyId, iPolTrackingId, iClientProfileId, miEmployeeId, "Compare_Result_{0}.txt", "txt", "Policy Compare Result", CTFileSystem.enumTFObjectTypes.tfPolicy, bComp)
		End If

		' Determine if the carrier group wants a partial image file upload
		If Not sPartialAL3 Is Nothing Then
            ' A partial image exists only when the comparison ran. It is stored only if the
            ' carrier company allows it, and as a diary object rather than a policy object like
            ' the compare result.
            If CompanyRequiresPartialImage(rsPolHeader.Fields("CompanyNAICID").Value) Then

                CPolicyUtility.SetTaskStatus(clsTask, "Saving Partial Image")
                bPartialAl3 = System.Text.Encoding.ASCII.GetBytes(sPartialAL3)

                SavePolicyDocument(iPolicyId, iPolTrackingId, iClientProfileId, miEmployeeId, "Partial_Image_AL3_{0}.al3", "al3", "Partial Image AL3", CTFileSystem.enumTFObjectTypes.tfDiary, bPartialAl3)

            End If
        End If

        'Return results back to the caller
        CPolicyUtility.SetTaskStatus(clsTask, "Packing Results")
        ' The header is re-read by the new tracking ID, so the caller gets it as stored. Compare
        ' is added only when a comparison was saved.
        colResults.Add(Me.GetPolicyHeader(0, 0, iPolTrackingId), "PolicyHeader")
        If Not bComp Is Nothing Then colResults.Add(CPolicyUtility.PackBytesInRecordset(bComp, "Compare"), "Compare")
        If Not bChangeRequest Is Nothing Then colResults.Add(CPolicyUtility.PackBytesInRecordset(bChangeRequest, "ChangeRequest"), "ChangeRequest")
        If Not bAutoIdCard Is Nothing Then colResults.Add(CPolicyUtility.PackBytesInRecordset(bAutoIdCard, "AutoIdCard"), "AutoIdCard")

        Return colResults

    End Function

    Private Sub CompareToCurrent(ByVal clsNewXSet As TalleVo.CXSet, ByVal iPolicyID As Integer, ByRef sCompareText As String, ByRef sPartialAL3 As String)

        'Retrieving the most recent PolTrackingID for the current policy.
        Dim iPolTrackingID As Integer = GetLatestPolTrackingID(iPolicyID)

        Dim clsOldXSet As TalleVo.CXSet = FetchPolicyXSET(iPolTrackingID)
        Dim clsCompare As CPolicyCompare
        clsCompare = New CPolicyCompare(mclsAgency)

        clsCompare.Compare(clsOldXSet, clsNewXSet, sCompareText, sPartialAL3, False)

    End Sub

    Private Sub CopyDocuments(ByVal iClientProfileId As Integer, ByVal iPolicyID As Integer, ByVal iNewPolicyID As Integer, ByVal iNewPolTrackingID As Integer)

        Dim clsTFSearches As CTFSearches
        Dim clsTFDocuments As CTFDocuments
        Dim oKvp As DictionaryEntry
        Dim clsTFDocument As CTFDocument

        'Get all documents associated with the specified policy.
        clsTFSearches = New CTFSearches(mclsAgency)
        ' Only tfOCDoc documents referenced by this profile and policy are copied.
        clsTFDocuments = clsTFSearches.ByClassReference(iClientProfileId, iPolicyID, CTFileSystem.enumTFObjectClass.tfOCDoc)

        'Copy each document that currently refers to a specific PolicyID.
        For Each oKvp In clsTFDocuments
            ' The search result is keyed, and the document itself is each entry's Value.
            clsTFDocument = oKvp.Value
            Call CopyDocument(clsTFDocument, iNewPolicyID, iNewPolTrackingID)
        Next

    End Sub

    Private Sub CopyDocument(ByVal clsDocument As CTFDocument, ByVal iNewPolicyID As Integer, ByVal iNewPolTrackingID As Integer)

        Dim clsTFDocument As CTFDocument
        Dim clsTFFileRequest As CTFileRequest

        'Create a new document.
        clsTFDocument = New CTFDocument(mclsAgency.TFileSystem)

        With clsDocument
            'Fill the new document with data from the old document.
            clsTFDocument.OwnerID = .OwnerID
            clsTFDocument.ObjectType = .ObjectType
            ' The copy is attached to the new policy. .xst files keep their old VersionRefID,
            ' while every other file points at the new tracking ID. The extension check ignores
            ' case.
            clsTFDocument.ObjectTypeID = iNewPolicyID
            'Modify DI / CI Version reference
            If .Filename.ToLower.EndsWith(".xst") Then
                'XSTs stay with the policy
                clsTFDocument.VersionRefID = .VersionRefID
            Else
                'Send AL# reference the new tracking info
                clsTFDocument.VersionRefID = iNewPolTrackingID
            End If
            clsTFDocument.EmployeeID = .EmployeeID
            clsTFDocument.Filename = .Filename
            clsTFDocument.Ext = .Ext
            clsTFDocument.DocDesc = .DocDesc
            clsTFDocument.Contents = .Contents
            clsTFDocument.Filed = .Filed
            clsTFDocument.TFCategoryID = .TFCategoryID
            ' EmployeeID keeps the original document's value, while LastUpdatedBy records the
            ' employee making the copy.
            clsTFDocument.LastUpdatedBy = miEmployeeId
        End With

        'Save the new document.
        clsTFFileRequest = New CTFileRequest(mclsAgency)
        Call clsTFFileRequest.Add(clsTFDocument, True, "")

    End Sub

    Private Sub CopyNotes(ByVal iPolicyID As Integer, ByVal iNewPolicyID As Integer)

        'Retrieve all notes for the specified policy.
        Using rsNotes As SqlClient.SqlDataReader = GetPolicyNotes(iPolicyID)
            ' Each note is copied with its own call while the reader is still open. A failure in
            ' CopyNote ends the loop and is rethrown.
            Do While rsNotes.Read
                'Copy each note to the new policy.
                Call CopyNote(rsNotes(FIELD_NOTEID), iNewPolicyID)
            Loop
        End Using

    End Sub

    Private Sub CopyNote(ByVal iNoteID As Integer, ByVal iNewPolicyID As Integer)

        Dim colParams(1) As String
        colParams(0) = "@NoteID"
        colParams(1) = "@PolicyID"
        Dim colValues() As Object = {iNoteID, iNewPolicyID}

        Try
            mclsAgencyDB.ExecuteNonQuery("EXEC sPOL_CopyNote @NoteID, @PolicyID", colParams, colValues)
        Catch ex As Exception
            Throw New Exception("CPolicy.CopyNote: Unable to copy note '" & iNoteID & "' to policy '" & iNewPolicyID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Retrieving an employee name if passing in the valid Employee ID.
    ''' </summary>
    ''' <param name="iEmployeeID"></param>
    ''' <returns>A string which returns the name of the Employee.</returns>
    ''' <remarks></remarks>
    Private Function GetEmployeeName(ByVal iEmployeeID As Integer) As String

        Dim colParams(0) As String
        colParams(0) = "@EmployeeId"
        Dim colValues() As Object = {iEmployeeID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("SELECT FullName From vSYS_Employee WHERE EmployeeId = @EmployeeId", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("FullName")
                Else
                    ' An unknown employee ID gives Nothing rather than an error.
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetEmployeeName: Unable to find name for employee ID '" & iEmployeeID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' We get the policy Line of Business abbreviated Code.
    ''' Very rare occasions we might have null entries which can be discarded since we save only a few.
    ''' Check for NULL/ Value assignment and return the result set.
    ''' </summary>
    ''' <param name="shtLOBID">ID of the Line of Business.</param>
    ''' <returns>Returns the Line of Business Code.</returns>
    ''' <remarks></remarks>
    Public Function GetLOBCode(ByVal shtLOBID As Short) As String

        Dim xxSQLCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sPOL_GetLOBCode")
        Dim oResult As Object

        With xxSQLCmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@LOBID", shtLOBID))
        End With

        Try
            oResult = mclsAgencyDB.ExecuteScalar(xxSQLCmd)
        Catch ex As Exception
            Throw New Exception("Unable to find the LOBCode for LOBID " & CInt(shtLOBID) & ".", ex)
        End Try

        ' Only a DBNull result becomes an empty string. Any other result, including Nothing, is
        ' returned as is.
        If IsDBNull(oResult) Then
            Return ""
        Else
            Return oResult
        End If

    End Function

    ''' <summary>
    ''' This function retrieves the LOBID on the basis of LOBCd which is passed in.
    ''' It returns a Recordset querying the table based on the code and returns the Id associated with it.
    ''' </summary>
    ''' <param name="sLOBCd">3 character Line of Business Code.</param>
    ''' <returns>Returns the appropriate ID assigned to the Code
    ''' If no such ID exists, the policy has to be checked out immediately otherwise the Line of Business might be neglected.</returns>
    ''' <remarks></remarks>
    Friend Function GetLOBID(ByVal sLOBCd As String) As Integer

        Dim colParams(0) As String
        colParams(0) = "@LOBCd"
        Dim colValues() As Object = {sLOBCd}

        Try
            Using dr As SqlClient.SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetLOBId @LOBCd", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("LOBId")
                Else
                    ' -1 marks an unknown LOB code. Errors are wrapped and rethrown.
                    Return -1
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetLOBID: Unable to find LOB ID for LOB Code '" & sLOBCd & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Retrieving a Profile ID for the given CompanyNAICId if passing in the valid CompanyNAICID.
    ''' </summary>
    ''' <param name="iCompanyNAICID"></param>
    ''' <returns>An integer GroupProfileID.</returns>
    ''' <remarks></remarks>
    Friend Function GetGroupProfileFromCompanyNAIC(ByVal iCompanyNAICID As Integer) As Integer

        Dim colParams(0) As String
        colParams(0) = "@CompanyNAICID"
        Dim colValues() As Object = {iCompanyNAICID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetCompanyGroupByCompanyNAICID @CompanyNAICID", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("ProfileID")
                Else
                    ' Nothing becomes 0 for an Integer return, so a missing group reads as profile
                    ' ID 0.
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetGroupProfileFromCompanyNAIC: Unable to find Group Profile ID for Company NAIC ID '" & iCompanyNAICID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Retrieving a code to identify the Company (Carrier). Each carrier is represented by a unique NAIC code.
    ''' </summary>
    ''' <param name="iCompanyNAICID"></param>
    ''' <returns>A string meaning the NAICCode.</returns>
    ''' <remarks></remarks>
    Friend Function GetNAICCd(ByVal iCompanyNAICID As Integer) As String

        Dim colParams(0) As String
        colParams(0) = "@CompanyNAICID"
        Dim colValues() As Object = {iCompanyNAICID}

        Try
            Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetNAICCd @CompanyNAICID", colParams, colValues)
                If dr.Read() Then
                    Return dr.Item("NAICCd")
                Else
                    ' No row gives Nothing, not an empty string.
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetNAICCd: Unable to find NAIC code for Company NAIC ID '" & iCompanyNAICID & "'" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    Friend Function GetNameType(ByVal sLOBCd As String, ByVal iGroupProfileID As Integer, ByVal sLayoutName As String, ByVal sFieldName As String) As String

        Dim colParams(3) As String
        colParams(0) = "@Group_ProfileID"
        colParams(1) = "@LOBCd"
        colParams(2) = "@LayoutName"
        colParams(3) = "@FieldName"
        Dim colValues() As Object = {iGroupProfileID, sLOBCd, sLayoutName, sFieldName}
        Dim sNameTCd As String

        Try
            Using dr As SqlClient.SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetNameTypeCd @Group_ProfileID, @LOBCd, @LayoutName, @FieldName", colParams, colValues)
                If dr.Read() Then
                    sNameTCd = dr.Item("NameTCd")
                    Return sNameTCd
                Else
                    ' No match gives an empty string.
                    Return ""
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicy.GetNameType: Unable to find name type for '" & sLOBCd & "', '" & sLayoutName & "', '" & sFieldName & "', '" & vbCrLf & ex.ToString, ex)
        End Try

    End Function

    ''' <summary>
    ''' Retrieving a Policy ID for a specified tracking ID.  NOTE: The policy ID associated will be poited to the most CURRENT version of the policy
    ''' </summary>
    ''' <param name="iPolTrackingId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Function GetPolicyIDForPolTrackingID(ByVal iPolTrackingId As Integer) As Integer

		Dim colParams(0) As String
		colParams(0) = "@PolTrackingID"
		Dim colValues() As Object = {iPolTrackingId}

		Try
			Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetPolicyIDForPolTrackingID @PolTrackingID", colParams, colValues)
				If dr.Read() Then
					Return dr.Item("PolicyID")
				Else
					' -1 marks an unknown tracking ID. Errors are wrapped and rethrown.
					Return -1
				End If
			End Using
		Catch ex As Exception
			Throw New Exception("CPolicy.GetLatestPolTrackingID: Unable to find policy ID for tracking record '" & iPolTrackingId & "'" & vbCrLf & ex.ToString, ex)
		End Try

	End Function

#End Region

End Class
