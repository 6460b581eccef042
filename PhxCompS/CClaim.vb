Imports TalleVo
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports PhxLibS
Imports MelviVan

Public Class CClaim
    Implements IPhxHandler

#Region " Phoenix Serialized Program Logic "
    Private Const OBJTYPE As Long = 35000
    Private Const CLASS_NAME As String = "CClaim"

    Private mclsAgency As PhxLibS.CAgency
    Private msState As String
    Private miEntityID As Integer
    ''' <summary>
    ''' Kept from HandleCall so that SaveClaimXSet can stamp the filed document with the calling
    ''' employee.
    ''' </summary>
    Private miEmployeeId As Integer


    Private Enum enumMethodType
        mtCreateNewXSet = 1
        mtOpenClaimXSet = 2
        mtSaveClaimXSet = 3
    End Enum

    Private Property State() As String
        Get
            State = msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
        Dim clsPhxParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As CRPCBag
        Dim sXSET As String
        Dim XSetID As Integer
        Dim ClaimXSetID As Integer

        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId

        Try
            With clsMethod

                '  Always the EntityId
                Dim bytaParams() As Byte = .Params.Item(2).DeSerializeParamData(True)
                clsRPCBag = New CRPCBag(bytaParams)
                miEntityID = clsRPCBag.GetLong
                '******************End generic code


                Select Case .MethodType
                    Case enumMethodType.mtCreateNewXSet
                        ' The one string serves as both the template code and the XSet name for
                        ' CreateNewXSet. The result is serialized with the agency's policy
                        ' configuration into a fresh reply bag.
                        sXSET = clsRPCBag.GetString()

                        'Both XSetName and TemplateName are the same.
                        ' Originally, XSETName was used to "sort" the claim XSET by a unique
                        ' name.  However, the user wasn't committed to saving them first, and
                        ' the file was left behind in the templates folder with the name 
                        ' "Claim XSET " & XSetID.  So now they are all left behind.
                        Dim CXSet As New JaltaVo.CXSETData()
                        Dim XSetName As String = sXSET
                        clsRPCBag = New CRPCBag
                        clsRPCBag.AddByteArray(PhxPolenv.CPolicyUtility.SerializeXSet(CType(mclsAgency.PolicyConfig.getPolConfig, PHXPolicyCfg.CPolConfig), CXSet.CreateNewXSet(mclsAgency, sXSET, XSetName)))

                    Case enumMethodType.mtOpenClaimXSet
                        ' The XSet id follows the entity id in the bag.
                        XSetID = clsRPCBag.GetLong()
                        clsRPCBag = New CRPCBag()
                        clsRPCBag.AddByteArray(PhxPolenv.CPolicyUtility.SerializeXSet(CType(mclsAgency.PolicyConfig.getPolConfig, PHXPolicyCfg.CPolConfig), OpenClaimXSet(XSetID)))

                    Case enumMethodType.mtSaveClaimXSet
                        Dim clsXDB As New TalleVo.CXDB
                        Dim PhxCfg As PHXPolicyCfg.CPolConfig
                        PhxCfg = CType(mclsAgency.PolicyConfig.getPolConfig, PHXPolicyCfg.CPolConfig)
                        ' The XDB must be initialized with the policy node definitions before
                        ' BytesToXSet can turn the bytes back into an XSet.
                        clsXDB.Initialize(PhxCfg.GetNodeDef)
                        ''The XSet being saved is a claim XSET
                        Dim XSet As TalleVo.CXSet = clsXDB.BytesToXSet(clsRPCBag.GetByteArray())
                        ' Arguments evaluate left to right, so after the XSet bytes the bag yields
                        ' the claim tracking id, then the template text. The reply carries only
                        ' the resulting XSet id.
                        ClaimXSetID = SaveClaimXSet(XSet, clsRPCBag.GetLong, clsRPCBag.GetString)
                        clsRPCBag = New CRPCBag
                        clsRPCBag.AddLong(ClaimXSetID)

                    Case Else
                        ' The reported reference packs object type and method as ObjType times
                        ' 1000 plus MethodType. For example, object type 35 with method 9 shows as
                        ' 35009.
                        Throw New System.Exception("Not implemented MethodRef: " & clsMethod.ObjType * 1000 + clsMethod.MethodType)
                End Select

                ' Each case leaves its reply in clsRPCBag in place of the request bag, so this one
                ' line serializes whichever result was built.
                clsPhxParam.SerializeRPCBag(clsRPCBag)
            End With

        Return clsPhxParam

        Catch Exc As System.Exception
            ' Only the message text is carried forward, prefixed with the class name.
            Throw New System.Exception(CLASS_NAME + ": " + Exc.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Passes only the agency and the code, unlike HandleCall, which also supplies a separate XSet
    ''' name.
    ''' </summary>
    Private Function CreateNewXSet(ByVal strLOBCode As String) As Object
        Dim clsXsetData As New JaltaVo.CXSETData
        Return clsXsetData.CreateNewXSet(mclsAgency, strLOBCode)
    End Function

    Private Function OpenClaimXSet(ByVal XSetID As Integer) As TalleVo.CXSet

        Try
            Dim clsXSetData As New JaltaVo.CXSETData
            Dim XSet As TalleVo.CXSet

            XSet = clsXSetData.BuildXSET(XSetID, mclsAgency)
            ' BuildXSET can return Nothing instead of throwing. That case is raised as an error
            ' naming the id, so it reaches the wrapper below.
            If XSet Is Nothing Then
                Throw New ApplicationException( _
                    String.Format( _
                        "JaltaVo.CXSETData.BuildXSET() unexpectedly returned nothing. Check XSET tables for XSet ID {0}.", _
                        XSetID.ToString()))
            End If
            Return XSet

        Catch Exc As Exception
            ' The wrapper message includes the id, a line break and the inner exception's full
            ' ToString, so the inner stack trace travels in the text.
            Throw New Exception( _
                String.Format( _
                    "Unable to retrieve XSet ID {0}:{1}{2}", _
                    XSetID.ToString(), ControlChars.CrLf, Exc.ToString()))
        End Try

    End Function

    Private Function SaveClaimXSet(ByVal XSet As TalleVo.CXSet, ByVal PolClaimTrackingID As Long, ByVal Template As String) As Integer

        Try
            Dim sSQL As String
            Dim clsXSetData As New JaltaVo.CXSETData
            ' ConvertXSET stores the XSet and returns its id. Only a positive id triggers the
            ' link, lookup and filing steps. Any other value is returned with none of them run.
            Dim XSetID As Integer = clsXSetData.ConvertXSET(XSet, mclsAgency)
            Dim PolClaimID As Integer
            Dim Client_ProfileID As Integer

            If XSetID > 0 Then
                ' Links the claim tracking row to the saved XSet header. Both ids are numeric
                ' values concatenated into the statement.
                sSQL = "UPDATE PolClaimTracking " & _
                       "SET XSetHeaderID = " & XSetID & " " & _
                       "WHERE PolClaimTrackingID = " & PolClaimTrackingID
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)

                Dim filerequest As New PhxLibS.CTFileRequest(mclsAgency)
                ' Joins claim, tracking and policy to find the client profile that owns the claim
                ' and the claim's own id. The document below needs both.
                sSQL = "SELECT Client_ProfileID, PC.PolClaimTrackingID, PC.PolClaimID " & _
                       "FROM PolClaim PC, PolTracking PT, Policy P " & _
                       "WHERE PC.PolTrackingID = PT.PolTrackingID And PT.PolicyID = P.PolicyID And PC.PolClaimTrackingID = " & PolClaimTrackingID
                Using DataReader As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                    With DataReader
                        ' Only the first row is read. Its two columns fill the owner and claim
                        ' ids.
                        .Read()
                        Client_ProfileID = .GetInt32(DataReader.GetOrdinal("Client_ProfileID"))
                        PolClaimID = .GetInt32(DataReader.GetOrdinal("PolClaimID"))
                    End With
                End Using

                ' The document ties back through several ids: Ext carries the tracking id,
                ' ObjectTypeID the claim, OwnerID the client profile and VersionRefID the XSet.
                ' The template text is stored as ASCII bytes.
                Dim tfdocument As New PhxLibS.CTFDocument
                With tfdocument
                    .Contents = New ASCIIEncoding().GetBytes(Template)
                    .DocDesc = "Auto Loss Notice (" & Now.ToShortDateString() & ")"
                    .EmployeeID = miEmployeeId
                    .Ext = PolClaimTrackingID
                    .Filename = "Auto Loss Notice " & XSetID & ".xst"
                    .ObjectType = PhxLibS.CTFileSystem.enumTFObjectTypes.tfotClaimMng
                    .ObjectTypeID = PolClaimID 'The ID of the Policy Claim
                    .OwnerID = Client_ProfileID
                    .PurgeCycle = PhxLibS.CTFileSystem.enumTFPurgeCycles.tfpcNever
                    .VersionRefID = XSetID
                End With
                filerequest.Add(tfdocument, True, "")

            End If
            ' Returns the converted id whether or not the link and filing steps ran.
            Return XSetID

        Catch Exc As Exception
            Throw Exc
        End Try

    End Function

End Class
