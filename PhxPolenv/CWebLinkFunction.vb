' Holds one configured web-link function together with header values from the policy it is opened
' for. The function settings come from one of three stored procedures, looked up by function ID,
' by policy and key, or by policy and transaction type. Load then adds values from the policy's
' latest header recordset. Edits through the writable properties are tracked in a status field,
' which is only promoted from fsUnmodified to fsModified when a value really changes. The whole
' state can be flattened into a CRPCBag and rebuilt from one, so the RPCData getter and setter
' must write and read the same 39 values in the same order.
Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan

''' <summary>
''' Every writable property setter follows the same pattern: compare, assign, then mark modified. A
''' new setter should copy it so Status stays accurate.
''' </summary>
Public Class CWebLinkFunction
    ''' <summary>
    ''' Filled from CompanyWebLinkFnID by Load. It can also be replaced later through SetFunctionID.
    ''' </summary>
    Private miFunctionID As Integer = 0
    ''' <summary>
    ''' URL, Method, UseBasicAuthentication, EncryptionType and EncryptionPassword have no setters.
    ''' They are only filled by Load or by the RPCData setter.
    ''' </summary>
    Private msURL As String = ""
    Private mbytMethod As Byte = 0
    Private mbUseBasicAuthentication As Boolean = False
    Private mbytEncryptionType As Byte = 0
    Private msEncryptionPassword As String = ""
    Private msKey As String = ""
    Private msDescription As String = ""
    Private msIconType As String = ""
    Private mbSendPolicy As Boolean = False
    Private msTransactionType As String = ""
    Private msPassString As String = ""
    Private msCustomizationFile As String = ""
    Private mbHidden As Boolean = False
    Private msHeader1 As String = ""
    Private msHeader2 As String = ""
    Private msHeader3 As String = ""
    Private msPostTarget As String = ""
    Private msErrorCode As String = ""
    Private msErrorText As String = ""
    Private msResponseNode As String = ""
    Private mbytNewAction As Byte = 0
    Private msURL1 As String = ""
    Private msURL2 As String = ""
    Private msWaitGraphic As String = ""
    Private mbytShowSplash As Byte = 0
    Private msActivityStatus As String = ""
    ''' <summary>
    ''' Stored as Integer but exposed and serialized as Short. CShort throws OverflowException for
    ''' values outside -32768 to 32767.
    ''' </summary>
    Private mshtLOBID As Integer = 0
    Private msLOBCode As String = ""
    Private msContractNumber As String = ""
    Private miGroupProfileID As Integer = 0
    Private msCSETCode As String = ""
    Private miCompanyNAICID As Integer = 0
    Private msNAICCode As String = ""
    Private msPolicyNumber As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Date gives DateTime.MinValue. Both dates keep that value until Load
    ''' or the RPCData setter fills them.
    ''' </summary>
    Private mdtEffectiveDate As Date = Nothing
    Private mdtExpirationDate As Date = Nothing

    ''' <summary>
    ''' Starts as fsNew. Load, the Friend constructors and SetStatus put it in another state, and
    ''' Delete marks it deleted.
    ''' </summary>
    Private meStatus As enumFunctionStatus = enumFunctionStatus.fsNew
    Private mbCRLFFormat As Boolean = False

    ''' <summary>
    ''' Looks the function up by its ID alone. iPolicyID is only used afterwards by Load to read the
    ''' policy header. Load throws if the procedure returns no row, so no half-filled object
    ''' escapes.
    ''' </summary>
    Public Sub New(ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer, iPolicyID As Integer, ByVal iFunctionID As Integer)
        Dim cmdGetFunction As New SqlCommand("sPOL_WebLink_GetFunctionData")

        With cmdGetFunction
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlParameter("@CompanyWebLinkFnID", iFunctionID))
        End With
        Call Load(clsAgency, cmdGetFunction, iPolicyID, iEmployeeID)

    End Sub
    ''' <summary>
    ''' Unlike the ID lookup, this passes both the policy and the function key to the procedure. The
    ''' result can therefore depend on which policy is open.
    ''' </summary>
    Public Sub New(ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer, iPolicyID As Integer, ByVal sKey As String)
        Dim cmdGetFunction As New SqlCommand("sPOL_WebLink_GetFunctionDataByKey")

        With cmdGetFunction
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
            .Parameters.Add(New SqlParameter("@FunctionKey", sKey))
        End With
        Call Load(clsAgency, cmdGetFunction, iPolicyID, iEmployeeID)
    End Sub
    ''' <summary>
    ''' Rebuilds an object sent through CRPCBag. The bag must have been produced by the RPCData
    ''' getter, because the values are read positionally.
    ''' </summary>
    Public Sub New(ByVal clsBag As CRPCBag)
        RPCData = clsBag
    End Sub
    ''' <summary>
    ''' Lightweight entry that carries only an ID and a description. Everything else keeps its field
    ''' default, and the status is fsUnmodified so that later setter calls can mark it modified.
    ''' </summary>
    Friend Sub New(ByVal iFunctionID As Integer, ByVal sDescription As String)
        miFunctionID = iFunctionID
        msDescription = sDescription
        meStatus = enumFunctionStatus.fsUnmodified
    End Sub
    ''' <summary>
    ''' Fills every editable setting and marks the object fsUnmodified. URL, method, authentication,
    ''' encryption and all policy header values keep their defaults, because nothing here sets them.
    ''' </summary>
    Friend Sub New(ByVal iFunctionID As Integer, ByVal sKey As String, ByVal sDescription As String,
                   ByVal sIconType As String, ByVal bSendPolicy As Boolean, ByVal sTransactionType As String, ByVal sPassString As String,
                   ByVal bHidden As Boolean, ByVal sHeader1 As String, ByVal sHeader2 As String, ByVal sHeader3 As String, ByVal sPostTarget As String,
                   ByVal sErrorCode As String, ByVal sErrorText As String, ByVal sResponseNode As String, ByVal bytNewAction As Byte,
                   ByVal sURL1 As String, ByVal sURL2 As String, ByVal sWaitGraphic As String, ByVal bytShowSplash As Byte,
                   ByVal sCustomizationFile As String, bCRLFFormat As Boolean)

        miFunctionID = iFunctionID
        msKey = sKey
        msDescription = sDescription
        msIconType = sIconType
        mbSendPolicy = bSendPolicy
        msTransactionType = sTransactionType
        msPassString = sPassString
        mbHidden = bHidden
        msHeader1 = sHeader1
        msHeader2 = sHeader2
        msHeader3 = sHeader3
        msPostTarget = sPostTarget
        msErrorCode = sErrorCode
        msErrorText = sErrorText
        msResponseNode = sResponseNode
        mbytNewAction = bytNewAction
        msURL1 = sURL1
        msURL2 = sURL2
        msWaitGraphic = sWaitGraphic
        mbytShowSplash = bytShowSplash
        msCustomizationFile = sCustomizationFile
        meStatus = enumFunctionStatus.fsUnmodified
        mbCRLFFormat = bCRLFFormat
    End Sub
    ''' <summary>
    ''' Only used by GetUpLinkFunction, which needs an empty instance before it calls Load.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Finds the function attached to the policy for the given transaction type. Load throws when
    ''' the procedure returns no row, so a caller gets either a loaded object or an exception, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetUpLinkFunction(ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer, iPolicyID As Integer, sTransactionType As String) As CWebLinkFunction
        Dim cmdGetFunction As New SqlCommand("sPOL_WebLink_GetUpLinkFunction")
        Dim clsFunction As CWebLinkFunction

        With cmdGetFunction
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
            .Parameters.Add(New SqlParameter("@TransactionType", sTransactionType))
        End With

        clsFunction = New CWebLinkFunction
        clsFunction.Load(clsAgency, cmdGetFunction, iPolicyID, iEmployeeID)

        Return clsFunction

    End Function
    Public ReadOnly Property ActivityStatus As String
        Get
            Return msActivityStatus
        End Get
    End Property
    Public ReadOnly Property CompanyNAICID As Integer
        Get
            Return miCompanyNAICID
        End Get
    End Property
    Public ReadOnly Property ContractNumber As String
        Get
            Return msContractNumber
        End Get
    End Property
    Public ReadOnly Property CSETCode As String
        Get
            Return msCSETCode
        End Get
    End Property
    Public Property CustomizationFile As String
        Get
            Return msCustomizationFile
        End Get
        Set(ByVal sFile As String)
            ' VB string comparison treats Nothing and "" as equal. Replacing "" with Nothing
            ' therefore counts as no change and leaves the status alone.
            If (msCustomizationFile <> sFile) Then
                msCustomizationFile = sFile
                ' Only fsUnmodified is promoted. An object that is still fsNew, or already
                ' fsDeleted, keeps that status after edits.
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property Description As String
        Get
            Return msDescription
        End Get
        Set(ByVal sDescription As String)
            If (msDescription <> sDescription) Then
                msDescription = sDescription
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public ReadOnly Property EffectiveDate As Date
        Get
            Return mdtEffectiveDate
        End Get
    End Property
    Public ReadOnly Property EncryptionPassword As String
        Get
            Return msEncryptionPassword
        End Get
    End Property
    Public ReadOnly Property EncryptionType As Byte
        Get
            Return mbytEncryptionType
        End Get
    End Property
    Public Property ErrorCode As String
        Get
            Return msErrorCode
        End Get
        Set(ByVal sErrorCode As String)

            ' Same change test as the other setters. Assigning the current value again does not
            ' mark the object modified.
            If (msErrorCode <> sErrorCode) Then
                msErrorCode = sErrorCode
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If

        End Set
    End Property
    Public Property ErrorText As String
        Get
            Return msErrorText
        End Get
        Set(ByVal sErrorText As String)
            If (msErrorText <> sErrorText) Then
                msErrorText = sErrorText
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public ReadOnly Property ExpirationDate As Date
        Get
            Return mdtExpirationDate
        End Get
    End Property
    Public ReadOnly Property FunctionID As Integer
        Get
            Return miFunctionID
        End Get
    End Property
    Public ReadOnly Property GroupProfileID As Integer
        Get
            Return miGroupProfileID
        End Get
    End Property
    Public Property Header1 As String
        Get
            Return msHeader1
        End Get
        Set(ByVal sHeader1 As String)
            If (msHeader1 <> sHeader1) Then
                msHeader1 = sHeader1
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property Header2 As String
        Get
            Return msHeader2
        End Get
        Set(ByVal sHeader2 As String)
            If (msHeader2 <> sHeader2) Then
                msHeader2 = sHeader2
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property Header3 As String
        Get
            Return msHeader3
        End Get
        Set(ByVal sHeader3 As String)
            If (msHeader3 <> sHeader3) Then
                msHeader3 = sHeader3
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property Hidden As Boolean
        Get
            Return mbHidden
        End Get
        Set(ByVal bHidden As Boolean)
            ' Boolean comparison works the same way. Toggling Hidden from False to True on an
            ' fsUnmodified object gives fsModified, and setting it back to False leaves it
            ' fsModified.
            If (mbHidden <> bHidden) Then
                mbHidden = bHidden
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property IconType As String
        Get
            Return msIconType
        End Get
        Set(ByVal sIconType As String)
            If (msIconType <> sIconType) Then
                msIconType = sIconType
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property Key As String
        Get
            Return msKey
        End Get
        Set(ByVal Value As String)
            If (msKey <> Value) Then
                msKey = Value
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public ReadOnly Property LOBCode As String
        Get
            Return msLOBCode
        End Get
    End Property
    ''' <summary>
    ''' Narrows the Integer field. A header value of 40000, for example, would make this getter
    ''' throw OverflowException.
    ''' </summary>
    Public ReadOnly Property LOBID As Short
        Get
            Return CShort(mshtLOBID)
        End Get
    End Property
    Public ReadOnly Property Method As Byte
        Get
            Return mbytMethod
        End Get
    End Property
    Public ReadOnly Property NAICCode As String
        Get
            Return msNAICCode
        End Get
    End Property
    Public Property NewAction As Byte
        Get
            Return mbytNewAction
        End Get
        Set(ByVal bytNewAction As Byte)
            If (mbytNewAction <> bytNewAction) Then
                mbytNewAction = bytNewAction
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property PassString As String
        Get
            Return msPassString
        End Get
        Set(ByVal sPassString As String)
            If (msPassString <> sPassString) Then
                msPassString = sPassString
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public ReadOnly Property PolicyNumber As String
        Get
            Return msPolicyNumber
        End Get
    End Property
    Public Property PostTarget As String
        Get
            Return msPostTarget
        End Get
        Set(ByVal sPostTarget As String)
            If (msPostTarget <> sPostTarget) Then
                msPostTarget = sPostTarget
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property ResponseNode As String
        Get
            Return msResponseNode
        End Get
        Set(ByVal sResponseNode As String)
            If (msResponseNode <> sResponseNode) Then
                msResponseNode = sResponseNode
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    ''' <summary>
    ''' Serializes all state, including URL, encryption values, policy header values and status, in
    ''' a fixed order. Adding a field means adding it at the same position here and in the setter.
    ''' </summary>
    Public Property RPCData As CRPCBag
        Get
            Dim clsBag As New CRPCBag

            ' Integer fields go through AddLong, so the setter reads them back with GetLong.
            clsBag.AddLong(miFunctionID)
            clsBag.AddString(msURL)
            clsBag.AddByte(mbytMethod)
            clsBag.AddBoolean(mbUseBasicAuthentication)
            clsBag.AddByte(mbytEncryptionType)
            clsBag.AddString(msEncryptionPassword)
            clsBag.AddString(msKey)
            clsBag.AddString(msDescription)
            clsBag.AddString(msIconType)
            clsBag.AddBoolean(mbSendPolicy)
            clsBag.AddString(msTransactionType)
            clsBag.AddString(msPassString)
            clsBag.AddString(msCustomizationFile)
            clsBag.AddBoolean(mbHidden)
            clsBag.AddString(msHeader1)
            clsBag.AddString(msHeader2)
            clsBag.AddString(msHeader3)
            clsBag.AddString(msPostTarget)
            clsBag.AddString(msErrorCode)
            clsBag.AddString(msErrorText)
            clsBag.AddString(msResponseNode)
            clsBag.AddByte(mbytNewAction)
            clsBag.AddString(msURL1)
            clsBag.AddString(msURL2)
            clsBag.AddString(msWaitGraphic)
            clsBag.AddByte(mbytShowSplash)
            clsBag.AddString(msActivityStatus)
            ' The LOB ID is narrowed to Short before it is written, and the setter reads it back
            ' with GetInteger. Keep both sides matched if the type changes.
            clsBag.AddInteger(CType(mshtLOBID, Short))
            clsBag.AddString(msLOBCode)
            clsBag.AddString(msContractNumber)
            clsBag.AddLong(miGroupProfileID)
            clsBag.AddString(msCSETCode)
            clsBag.AddLong(miCompanyNAICID)
            clsBag.AddString(msNAICCode)
            clsBag.AddString(msPolicyNumber)
            clsBag.AddDate(mdtEffectiveDate)
            clsBag.AddDate(mdtExpirationDate)
            ' Status travels as a number, so the receiving side keeps fsNew, fsModified or
            ' fsDeleted rather than starting over.
            clsBag.AddLong(CInt(meStatus))
            ' CRLFFormat is the last value. Anything appended here must also be read after
            ' mbCRLFFormat in the setter.
            clsBag.AddBoolean(mbCRLFFormat)

            Return clsBag
        End Get
        Set(ByVal clsBag As CRPCBag)
            Me.miFunctionID = clsBag.GetLong
            Me.msURL = clsBag.GetString
            Me.mbytMethod = clsBag.GetByte
            Me.mbUseBasicAuthentication = clsBag.GetBoolean
            Me.mbytEncryptionType = clsBag.GetByte
            Me.msEncryptionPassword = clsBag.GetString
            Me.msKey = clsBag.GetString
            msDescription = clsBag.GetString
            msIconType = clsBag.GetString
            mbSendPolicy = clsBag.GetBoolean
            msTransactionType = clsBag.GetString
            msPassString = clsBag.GetString
            msCustomizationFile = clsBag.GetString
            mbHidden = clsBag.GetBoolean
            msHeader1 = clsBag.GetString
            msHeader2 = clsBag.GetString
            msHeader3 = clsBag.GetString
            msPostTarget = clsBag.GetString
            msErrorCode = clsBag.GetString
            msErrorText = clsBag.GetString
            msResponseNode = clsBag.GetString
            mbytNewAction = clsBag.GetByte
            msURL1 = clsBag.GetString
            msURL2 = clsBag.GetString
            msWaitGraphic = clsBag.GetString
            mbytShowSplash = clsBag.GetByte
            msActivityStatus = clsBag.GetString
            mshtLOBID = clsBag.GetInteger
            msLOBCode = clsBag.GetString
            msContractNumber = clsBag.GetString
            miGroupProfileID = clsBag.GetLong
            msCSETCode = clsBag.GetString
            miCompanyNAICID = clsBag.GetLong
            msNAICCode = clsBag.GetString
            msPolicyNumber = clsBag.GetString
            mdtEffectiveDate = clsBag.GetDate
            mdtExpirationDate = clsBag.GetDate
            ' The numeric status is cast back to the enum without a range check. Whatever number
            ' was sent is restored as is.
            meStatus = CType(clsBag.GetLong, enumFunctionStatus)
            mbCRLFFormat = clsBag.GetBoolean

        End Set
    End Property
    Public Property SendPolicy As Boolean
        Get
            Return mbSendPolicy
        End Get
        Set(ByVal bSendPolicy As Boolean)
            If (mbSendPolicy <> bSendPolicy) Then
                mbSendPolicy = bSendPolicy
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property CRLFFormat As Boolean
        Get
            Return mbCRLFFormat
        End Get
        Set(ByVal bCRLFFormat As Boolean)
            If (mbCRLFFormat <> bCRLFFormat) Then
                mbCRLFFormat = bCRLFFormat
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property ShowSplash As Byte
        Get
            Return mbytShowSplash
        End Get
        Set(ByVal bytShowSplash As Byte)
            If (mbytShowSplash <> bytShowSplash) Then
                mbytShowSplash = bytShowSplash
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changed only by the setters' promotion rule, Delete, SetStatus, Load, the constructors and
    ''' RPCData.
    ''' </summary>
    Public ReadOnly Property Status As enumFunctionStatus
        Get
            Return meStatus
        End Get
    End Property
    Public Property TransactionType As String
        Get
            Return msTransactionType
        End Get
        Set(ByVal sTransactionType As String)
            If (msTransactionType <> sTransactionType) Then
                msTransactionType = sTransactionType
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only here. Its value only comes from the database row or from a received bag.
    ''' </summary>
    Public ReadOnly Property URL As String
        Get
            Return msURL
        End Get
    End Property
    Public Property URL1 As String
        Get
            Return msURL1
        End Get
        Set(ByVal sURL1 As String)
            If (msURL1 <> sURL1) Then
                msURL1 = sURL1
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public Property URL2 As String
        Get
            Return msURL2
        End Get
        Set(ByVal sURL2 As String)
            If (msURL2 <> sURL2) Then
                msURL2 = sURL2
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    Public ReadOnly Property UseBasicAuthentication As Boolean
        Get
            Return mbUseBasicAuthentication
        End Get
    End Property
    Public Property WaitGraphic As String
        Get
            Return msWaitGraphic
        End Get
        Set(ByVal sWaitGraphic As String)
            If (msWaitGraphic <> sWaitGraphic) Then
                msWaitGraphic = sWaitGraphic
                If (meStatus = enumFunctionStatus.fsUnmodified) Then meStatus = enumFunctionStatus.fsModified
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only marks the object. No database call happens here, and the fields stay readable.
    ''' </summary>
    Public Sub Delete()
        meStatus = enumFunctionStatus.fsDeleted
    End Sub
    ''' <summary>
    ''' Lets the owning assembly replace the ID without touching the status.
    ''' </summary>
    Friend Sub SetFunctionID(ByVal iFunctionID As Integer)
        miFunctionID = iFunctionID
    End Sub
    ''' <summary>
    ''' Lets the owning assembly set any status directly, bypassing the rule the setters follow.
    ''' </summary>
    Friend Sub SetStatus(ByVal eStatus As enumFunctionStatus)
        meStatus = eStatus
    End Sub
    ''' <summary>
    ''' Runs in two stages. First it fills the function settings from the command's first row, then
    ''' it reads the policy's latest header to fill the policy values and merge fields into the pass
    ''' string. Any failure in either stage propagates to the caller.
    ''' </summary>
    Private Sub Load(ByVal clsAgency As CAgency, ByVal cmdGetFunction As SqlCommand, iPolicyID As Integer, ByVal iEmployeeID As Integer)
        Dim clsPolicy As CPolicy
        Dim rsHeader As ADODB.Recordset

        ' The Using block closes the reader before the policy queries below run. This keeps the
        ' two data reads apart.
        Using rcdData As SqlDataReader = clsAgency.DatabaseProxy.ExecuteReader(cmdGetFunction)
            With rcdData
                ' Only the first row is read, and any further rows the procedure returns are
                ' ignored.
                If .Read Then
                    miFunctionID = CData.GetInteger(rcdData, "CompanyWebLinkFnID")
                    msURL = CData.GetString(rcdData, "URL")
                    mbytMethod = CData.GetByte(rcdData, "Method")
                    mbUseBasicAuthentication = CData.GetBoolean(rcdData, "BasicAuthInd")
                    mbytEncryptionType = CData.GetByte(rcdData, "EncryptionType")
                    msEncryptionPassword = CData.GetString(rcdData, "EncryptedPwd")
                    msKey = CData.GetString(rcdData, "FunctionKey")
                    msDescription = CData.GetString(rcdData, "FunctionDesc")
                    msIconType = CData.GetString(rcdData, "IconType")
                    mbSendPolicy = CData.GetBoolean(rcdData, "SendPolicyInd")
                    msTransactionType = CData.GetString(rcdData, "TransactionType")
                    msPassString = CData.GetString(rcdData, "PassStr")
                    mbHidden = CData.GetBoolean(rcdData, "HiddenInd")
                    msHeader1 = CData.GetString(rcdData, "Header1")
                    msHeader2 = CData.GetString(rcdData, "Header2")
                    msHeader3 = CData.GetString(rcdData, "Header3")
                    msPostTarget = CData.GetString(rcdData, "PostTarget")
                    msErrorCode = CData.GetString(rcdData, "ErrorCode")
                    msErrorText = CData.GetString(rcdData, "ErrorText")
                    msResponseNode = CData.GetString(rcdData, "ResponseNode")
                    mbytNewAction = CData.GetByte(rcdData, "NewAction")
                    msURL1 = CData.GetString(rcdData, "URL1")
                    msURL2 = CData.GetString(rcdData, "URL2")
                    msWaitGraphic = CData.GetString(rcdData, "WaitGraphic")
                    mbytShowSplash = CData.GetByte(rcdData, "ShowSplash")
                    msCustomizationFile = CData.GetString(rcdData, "CustomizationFile")
                    mbCRLFFormat = CData.GetBoolean(rcdData, "CRLFFormatInd")
                Else
                    ' An empty result is treated as an error, not as an empty object.
                    Throw New Exception("Command did not return any rows.")
                End If
            End With
        End Using

        ' The header is always read for the policy's most recent tracking ID, not for a tracking
        ' ID chosen by the caller.
        clsPolicy = New CPolicy(clsAgency, iEmployeeID)
        ' Set to Nothing before the Try block so that Finally can tell whether a recordset was
        ' actually opened.
        rsHeader = Nothing
        Try
            rsHeader = clsPolicy.GetPolicyHeader(0, 0, clsPolicy.GetLatestPolTrackingID(iPolicyID))
            msActivityStatus = CData.GetString(rsHeader, "PolActivityStatus")
            mshtLOBID = CData.GetInteger(rsHeader, "PolLOBID")
            msLOBCode = clsPolicy.GetLOBCode(CShort(mshtLOBID))
            msContractNumber = CData.GetString(rsHeader, "ContractNo")
            ' Company is read as a string and converted. A non-numeric value throws
            ' InvalidCastException and stops the load before the status is set.
            miGroupProfileID = CInt(CData.GetString(rsHeader, "Company"))
            ' The group profile, NAIC ID and LOB ID must be read before these lookups, because
            ' each lookup uses the value just stored.
            msCSETCode = clsPolicy.GetCompanyGroupCSET(miGroupProfileID)
            miCompanyNAICID = CData.GetInteger(rsHeader, "CompanyNAICID")
            msNAICCode = clsPolicy.GetNAICCd(miCompanyNAICID)
            msPolicyNumber = CData.GetString(rsHeader, "PolicyNo")
            mdtEffectiveDate = CData.GetDate(rsHeader, "EffDt")
            mdtExpirationDate = CData.GetDate(rsHeader, "ExpDt")

            ' Marked unmodified only after every header value has been read. If any read fails,
            ' the status stays fsNew and the exception propagates.
            meStatus = enumFunctionStatus.fsUnmodified
            ' The merge runs only for a non-empty pass string, and its result replaces the stored
            ' template. The field is assigned directly after the status is set, so the merged text
            ' does not count as a modification, and it is what RPCData later sends.
            If (msPassString.Length > 0) Then msPassString = clsPolicy.MergeFields(msPassString, clsAgency, iEmployeeID, rsHeader)
        Finally
            ' Closes the header recordset whether the reads succeeded or threw.
            If (rsHeader IsNot Nothing) Then rsHeader.Close()
        End Try

    End Sub
End Class
