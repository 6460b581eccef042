Imports ZENNEZO
Imports ADODB

Partial Public Class CPolConfig

	' ******************************************************************************************
	' Name        LoadAL3Config
	'
	' Description Loads the protected groups and field flags of the company group profile for the
	'             transaction type, and the AL3 reference items of the LOB, state and company, and
	'             hands them to a new CAL3Config.
	'
	' Parameters  Profile ID of the Carrier, transaction type, LOB, LOB type, state, company, NAIC
	'
	' Returns     CAL3Config
	'
	' ******************************************************************************************
	'
	Private Function LoadAL3Config(ByVal iCompanyGroupProfileID As Integer _
	, ByVal eTransactionType As CAL3Config.enumTransactionType _
	, ByVal sLOB As String, ByVal sLOBType As String, ByVal sStateCd As String _
	, ByVal sCompanyID As String, ByVal sNAICCd As String) As CAL3Config

		Dim clsAL3Config As New CAL3Config
		Dim saProfile() As String = {"@CompanyGroupProfileID", "@PolAL3TransactionTypeID"}
		Dim oaProfile() As Object = {iCompanyGroupProfileID, CInt(eTransactionType)}

		clsAL3Config.Configure(OpenAL3Procedure("sPOL_GetAL3ProtectedGroups", saProfile, oaProfile), _
			OpenAL3Procedure("sPOL_GetAL3FieldFlags", saProfile, oaProfile), _
			OpenAL3Procedure("sPOL_GetAL3RefItems", New String() {"@LOB", "@LOBType", "@StateCd", "@CompanyCd", "@NAICCd"}, _
				New Object() {sLOB, sLOBType, sStateCd, sCompanyID, sNAICCd}))

		Return clsAL3Config

	End Function

	' Runs a stored procedure with the named input parameters and returns its recordset.
	Private Function OpenAL3Procedure(ByVal sProcedure As String, ByVal saNames() As String, ByVal oaValues() As Object) As Recordset

		Dim cmdAL3 As New ADODB.Command
		Dim i As Integer

		With cmdAL3
			.CommandText = sProcedure
			.CommandType = CommandTypeEnum.adCmdStoredProc
			For i = 0 To saNames.Length - 1
				If TypeOf oaValues(i) Is Integer Then
					.Parameters.Append(.CreateParameter(saNames(i), DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4))
				Else
					.Parameters.Append(.CreateParameter(saNames(i), DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 50))
				End If
				.Parameters(i).Value = oaValues(i)
			Next
		End With

		Return mclsDatabase.OpenADOCommand(cmdAL3, False)

	End Function

End Class
