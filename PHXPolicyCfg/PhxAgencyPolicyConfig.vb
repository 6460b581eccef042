Namespace Global.PHXAgyPolCfg

	''' <summary>
	''' An agency's policy configuration: the CPolConfig it was started with (CAgency.PolicyConfig).
	''' </summary>
	Public Class PhxAgencyPolicyConfig

		Private mclsPolConfig As PHXPolicyCfg.CPolConfig
		Private msAgencyConfigPath As String

		Public Sub New(ByVal clsPolConfig As PHXPolicyCfg.CPolConfig, ByVal sAgencyConfigPath As String)
			mclsPolConfig = clsPolConfig
			msAgencyConfigPath = sAgencyConfigPath
		End Sub

		Public Function getPolConfig() As PHXPolicyCfg.CPolConfig
			Return mclsPolConfig
		End Function

	End Class

End Namespace
