' Handles license remote calls for one agency. HandleCall stores the agency, dispatches on the
' method type, and serializes the answer into a CPhxParam. The methods report slot availability,
' return or save slot data, replace the license key, or return the current key. Replacing a key
' first checks it against the agency's current license, then writes it to the system database
' before the in-memory license and session count change.
Imports MelviVan

Public Class CLicense
	Implements IPhxHandler

	''' <summary>
	''' Values start at 2 and rise by one, so IsSlotAvailable is 2 and QueryRegSvr is 7; the
	''' incoming MethodType is matched against these numbers.
	''' </summary>
	Private Enum enumMethodType
		efunc_IsSlotAvailable = 2
		efunc_GetAllSlots
		efunc_UpdateSlot
		efunc_UpdateSlots
		efunc_UpdateRegSvr
		efunc_QueryRegSvr
	End Enum

	Private Const OBJTYPE = 34000
	Private Const CLASS_NAME = "CLicense"
	Private Const SP_UPDATE_LICENSE As String = "sSYS_LicenseUpdateAgencyKey"
	''' <summary>
	''' Set on every HandleCall and read by the private helpers, so they act on the agency of the
	''' current call.
	''' </summary>
	Private mclsAgency As CAgency

	Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsCommandInfo As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
		Dim clsRetParam As PhxLibS.CPhxParam
		Dim bIsSlotAvailable As Boolean
		Dim sReturnValue As String
		Dim clsCmd As PhxLibS.CPhxMethod
		Dim sLicenseKey As String
		Dim bReturnValue As Boolean
		Dim bytaSlotData As Byte()
		Dim clsSlotData As CRPCBag

		clsRetParam = New PhxLibS.CPhxParam
		mclsAgency = clsAgency

		Try
			clsCmd = clsCommandInfo
			Select Case clsCmd.MethodType
				Case enumMethodType.efunc_IsSlotAvailable
					bIsSlotAvailable = mclsAgency.Slots.IsSlotAvailable()
					clsRetParam.SerializeBooleanParam(bIsSlotAvailable)
				Case enumMethodType.efunc_GetAllSlots
					clsRetParam.SerializeRPCBag(mclsAgency.Slots.RPCData)
				Case enumMethodType.efunc_UpdateSlot
					' not used
				Case enumMethodType.efunc_UpdateSlots
					' The slot payload is taken from parameter 2 as raw bytes and rebuilt into a
					' CRPCBag before saving.
					bytaSlotData = CType(clsCmd.Params(2).DeSerializeParamData(True), Byte())
					clsSlotData = New CRPCBag(bytaSlotData)
					bReturnValue = DoUpdateSlots(clsSlotData)
					clsRetParam.SerializeBooleanParam(bReturnValue)
				Case enumMethodType.efunc_UpdateRegSvr
					' Update the agency license with the new key
					sLicenseKey = CType(clsCmd.Params(2).DeSerializeParamData(False), String)
					clsRetParam.SerializeBooleanParam(UpdateAgencyLicense(sLicenseKey))
				Case enumMethodType.efunc_QueryRegSvr
					' Get the current license key
					If mclsAgency.License Is Nothing Then
						sReturnValue = mclsAgency.CDKey.KeyCode
					Else
						sReturnValue = mclsAgency.License.KeyCode
					End If
					clsRetParam.SerializeStringParam(sReturnValue)
				Case Else
					' The reported reference is ObjType times 1000 plus MethodType, so object type
					' 34 with method 9 reads 34009.
					Throw New Exception(CLASS_NAME & ": Not implemented MethodRef: " & clsCmd.ObjType * 1000 + clsCmd.MethodType)
			End Select

			' The fields must be terminated with empty fields
			clsCmd.Params(1).SerializeStringParam("")
			Return clsRetParam
		Catch excep As Exception
			Throw New Exception(CLASS_NAME & ": " & excep.ToString)
		End Try
	End Function

	Private Function DoUpdateSlots(ByVal clsSlotData As CRPCBag) As Boolean
		Dim clsSlots As CSlots
		Try
			clsSlots = New CSlots
			clsSlots.Agency = mclsAgency
			clsSlots.RPCData = clsSlotData
			Return clsSlots.SaveSlots()
		Catch ex As Exception
			Throw New Exception(CLASS_NAME & ".DoUpdateSlots: " & ex.ToString)
		End Try
	End Function
	''' <summary>
	''' Returns False without touching the database when the key fails IsNewLicenseLegit; the
	''' session count stored is the Licenses value parsed from the new key.
	''' </summary>
	Private Function UpdateAgencyLicense(ByVal sLicenseKey As String) As Boolean
		Dim cmd As SqlClient.SqlCommand
		Dim clsKeyCode As CKeyCode

		If Not IsNewLicenseLegit(mclsAgency, sLicenseKey) Then
			Diagnostics.Debug.WriteLine("* CLicense: new license doesn't look legit: " & sLicenseKey)
			Return False
		End If

		clsKeyCode = New CKeyCode
		clsKeyCode.KeyCode = sLicenseKey

		Try
			' Update the database
         cmd = New SqlClient.SqlCommand(SP_UPDATE_LICENSE)
         cmd.CommandType = CommandType.StoredProcedure

         With cmd
            .Parameters.AddWithValue("@AgencyID", mclsAgency.ID)
            .Parameters.AddWithValue("@LicenseKey", sLicenseKey)
            .Parameters.AddWithValue("@SessionCount", clsKeyCode.Licenses)
         End With

         ' The in-memory license changes only after the stored procedure succeeds, so a database
         ' failure leaves the agency's key as it was.
         mclsAgency.SysDatabaseProxy.ExecuteNonQuery(cmd)

         mclsAgency.License.KeyCode = sLicenseKey
         mclsAgency.UpdateSessionCount(mclsAgency.License.Licenses)

         Return True
		Catch ex As Exception
			Diagnostics.Debug.WriteLine(CLASS_NAME & ".UpdateAgencyLicense: Error setting key:" & vbCrLf & ex.ToString)
			Throw New Exception(CLASS_NAME & ".UpdateAgencyLicense: Error setting key:" & vbCrLf & ex.ToString)
		End Try
	End Function
	''' <summary>
	''' Accepts the new key only if it is a license key. When the current key is also a license key,
	''' the new one must carry the same agency ID; a current key of any other type allows any agency
	''' ID.
	''' </summary>
	Private Function IsNewLicenseLegit(ByVal clsAgency As CAgency, ByVal sNewLicense As String) As Boolean
		Dim clsNewKey As CKeyCode
		Dim clsOldKey As CKeyCode
		clsNewKey = New CKeyCode
		IsNewLicenseLegit = True	' True until found false
		clsOldKey = clsAgency.License
		clsNewKey.KeyCode = sNewLicense
		If clsOldKey.KeyType = CKeyCode.enumKeyCodeTypes.kycdLicenseKey Then
			If clsOldKey.AgencyID <> clsNewKey.AgencyID Then
				IsNewLicenseLegit = False
			End If
		End If
		If IsNewLicenseLegit Then
			IsNewLicenseLegit = (clsNewKey.KeyType = CKeyCode.enumKeyCodeTypes.kycdLicenseKey)
		End If
	End Function

End Class
