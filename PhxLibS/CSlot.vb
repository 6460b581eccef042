''' <summary>
''' Carries one license slot: license ID, slot number, fixed and roaming codes and names, and the
''' license key held as a CKeyCode. It is built either from explicit values or from a CRPCBag, and
''' the latter simply assigns RPCData. The RPCData getter packs a fresh bag as a Long, an Integer
''' and then five strings, and the setter unpacks them in exactly that order. Any change to one side
''' must be mirrored on the other, or the fields shift. The key travels as mclsKeyCode.KeyCode in
''' both directions, and each load makes a new CKeyCode. Every public property is read-only, so
''' assigning RPCData is the only way to replace the values after construction.
''' </summary>
Public Class CSlot
	Private mlLicenseID As Integer
	Private miSlotNo As Short
	Private msFixedCode As String
	Private msRoamingCode As String
	Private msFixedName As String
	Private msRoamingName As String
	Private msLicenseKey As String
	Private mclsKeyCode As CKeyCode

#Region " ************** Methods **************** "
	Public Sub New(ByVal lLicenseID As Integer, ByVal iSlotNo As Short, ByVal sFixedCode As String, ByVal sRoamingCode As String, ByVal sFixedName As String, ByVal sRoamingName As String, ByVal sLicenseKey As String)
		mlLicenseID = lLicenseID
		miSlotNo = iSlotNo
		msFixedCode = sFixedCode
		msRoamingCode = sRoamingCode
		msFixedName = sFixedName
		msRoamingName = sRoamingName
		msLicenseKey = sLicenseKey
		mclsKeyCode = New CKeyCode
		mclsKeyCode.KeyCode = msLicenseKey
	End Sub
	Public Sub New(ByVal clsRPCBag As MelviVan.CRPCBag)
		Me.RPCData = clsRPCBag
	End Sub
#End Region

#Region " ************** Properties **************** "
	Public ReadOnly Property LicenseID() As Integer
		Get
			LicenseID = mlLicenseID
		End Get
	End Property
	Public ReadOnly Property SlotNo() As Short
		Get
			SlotNo = miSlotNo
		End Get
	End Property
	Public ReadOnly Property FixedCode() As String
		Get
			FixedCode = msFixedCode
		End Get
	End Property
	Public ReadOnly Property RoamingCode() As String
		Get
			RoamingCode = msRoamingCode
		End Get
	End Property
	Public ReadOnly Property FixedName() As String
		Get
			FixedName = msFixedName
		End Get
	End Property
	Public ReadOnly Property RoamingName() As String
		Get
			RoamingName = msRoamingName
		End Get
	End Property
	Public ReadOnly Property Lickey() As CKeyCode
		Get
			Lickey = mclsKeyCode
		End Get
	End Property
	Public Property RPCData() As MelviVan.CRPCBag
		Get
			RPCData = New MelviVan.CRPCBag
			With RPCData
				.AddLong(mlLicenseID)
				.AddInteger(miSlotNo)
				.AddString(msFixedCode)
				.AddString(msRoamingCode)
				.AddString(msFixedName)
				.AddString(msRoamingName)
				.AddString(mclsKeyCode.KeyCode)
			End With
		End Get
		Set(ByVal Value As MelviVan.CRPCBag)
			With Value
				mlLicenseID = .GetLong
				miSlotNo = .GetInteger
				msFixedCode = .GetString
				msRoamingCode = .GetString
				msFixedName = .GetString
				msRoamingName = .GetString
				mclsKeyCode = New CKeyCode
				mclsKeyCode.KeyCode = .GetString
			End With
		End Set
	End Property
#End Region

End Class
