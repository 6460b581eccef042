' Loads a company group's weblink settings and its list of functions from stored procedures, ships
' them across an RPC property bag, and writes them back. The database constructor reads one
' company row and, only when that row carries a positive weblink id, fills the functions
' collection through LoadFunctions. Save writes the company row first and takes back the ids the
' procedure returns, then SaveFunctions writes each function against that company id, and finally
' an active weblink triggers the configuration import. The RPCData getter and setter share one
' field order, so both must change together.
Option Explicit On
Option Strict On

''' <summary>
''' Class encapsulating the company weblink.
''' </summary>
Public Class CWebLinkCompany

    Private miCompanyWebLinkID As Integer = 0
    Private miCompanyGroupID As Integer = 0
    Private miGroupProfileID As Integer = 0
    Private msURL As String = ""
    ''' <summary>
    ''' Kept when no company row is found; the bag and database paths overwrite it.
    ''' </summary>
    Private meMethodType As enumMethodType = enumMethodType.mtGet
    Private mbBasicAuthentication As Boolean = False
    Private meEncryptionType As enumEncryptionType = enumEncryptionType.etBlowfish
    Private msEncryptionPassword As String = ""
    ''' <summary>
    ''' Owned by this object and filled by LoadFunctions, pruned by SaveFunctions, and refilled
    ''' through the RPCData setter.
    ''' </summary>
    Private mclsFunctions As New CWebLinkFunctions
    Private mbActive As Boolean = False
    ''' <summary>
    ''' Not read from the company row; it comes from the constructor argument or the RPC bag.
    ''' </summary>
    Private miEntityID As Integer

    '''<summary>
    ''' Class constructor.
    ''' </summary>
    ''' <param name="clsAgency">An instance of the CAgency class.</param>
    ''' <param name="iCompanyGroupID">The id of the Company Group</param>
    ''' <param name="iEntityID">The id of the entity.</param>
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iCompanyGroupID As Integer, ByVal iEntityID As Integer)
        Dim clsCmd As New SqlClient.SqlCommand("sPOL_GetWebLinkCompany")
        Dim clsReader As SqlClient.SqlDataReader

        With clsCmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@CompanyGroupID", iCompanyGroupID))
            .Parameters.Add(New SqlClient.SqlParameter("@EntityId", iEntityID))
        End With

        ' The reader is obtained before the Try, so a failing ExecuteReader leaves nothing to
        ' dispose.
        clsReader = clsAgency.DatabaseProxy.ExecuteReader(clsCmd)
        Try
            ' Only the first returned row is used; any further rows are ignored.
            If clsReader.Read Then
                miCompanyWebLinkID = CData.GetInteger(clsReader, "CompanyWebLinkID")
                miCompanyGroupID = CData.GetInteger(clsReader, "CompanyGroupID")
                miGroupProfileID = CData.GetInteger(clsReader, "Group_ProfileID")
                msURL = CData.GetString(clsReader, "URL")
                meMethodType = CType(CData.GetByte(clsReader, "Method"), enumMethodType)
                mbBasicAuthentication = CData.GetBoolean(clsReader, "BasicAuthInd")
                meEncryptionType = CType(CData.GetByte(clsReader, "EncryptionType"), enumEncryptionType)
                msEncryptionPassword = CData.GetString(clsReader, "EncryptedPwd")
                mbActive = CData.GetBoolean(clsReader, "Active")
            Else  'No weblink for this company group.
                ' With no row, CompanyWebLinkID stays 0 and every setting keeps its default, so a
                ' later Save sends id 0 for this group.
                miCompanyGroupID = iCompanyGroupID
            End If
        Finally
            If clsReader IsNot Nothing Then
                clsReader.Dispose()
            End If
        End Try


        ' Set whether or not a row was found, so Save always writes the caller's entity.
        miEntityID = iEntityID

        ' A zero id means no stored weblink, so there are no functions to fetch and the collection
        ' stays empty.
        If miCompanyWebLinkID > 0 Then
            LoadFunctions(clsAgency)
        End If
    End Sub

    ''' <summary>
    ''' Class constructor.
    ''' </summary>
    ''' <param name="clsBag"></param>
    Public Sub New(ByVal clsBag As MelviVan.CRPCBag)
        ' Every field, including the functions collection, is filled by the RPCData setter, in the
        ' getter's order.
        RPCData = clsBag
    End Sub

    ''' <summary>
    ''' Returns the Weblink Company id.
    ''' </summary>
    Public ReadOnly Property CompanyWebLinkID() As Integer
        Get
            CompanyWebLinkID = miCompanyWebLinkID
        End Get
    End Property

    ''' <summary>
    ''' Returns the weblink company's weblink profile id.
    ''' </summary>
    Public ReadOnly Property GroupProfileID() As Integer
        Get
            GroupProfileID = miGroupProfileID
        End Get
    End Property

    ''' <summary>
    ''' Returns the weblink company's company group id.
    ''' </summary>
    Public ReadOnly Property CompanyGroupID() As Integer
        Get
            CompanyGroupID = miCompanyGroupID
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the weblink company's URL.
    ''' </summary>
    Public Property URL() As String
        Get
            URL = msURL
        End Get
        Set(ByVal Value As String)
            msURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the weblink company's Method Type.
    ''' </summary>
    Public Property MethodType() As enumMethodType
        Get
            MethodType = meMethodType
        End Get
        Set(ByVal Value As enumMethodType)
            meMethodType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the weblink company's Basic Authentication flag.
    ''' </summary>
    Public Property BasicAuthentication() As Boolean
        Get
            BasicAuthentication = mbBasicAuthentication
        End Get
        Set(ByVal Value As Boolean)
            mbBasicAuthentication = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the weblink company's Encryption Type.
    ''' </summary>
    Public Property EncryptionType() As enumEncryptionType
        Get
            EncryptionType = meEncryptionType
        End Get
        Set(ByVal Value As enumEncryptionType)
            meEncryptionType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the weblink company's Encryption Password.
    ''' </summary>
    Public Property EncryptionPassword() As String
        Get
            EncryptionPassword = msEncryptionPassword
        End Get
        Set(ByVal Value As String)
            msEncryptionPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns company functions
    ''' </summary>
    Public ReadOnly Property Functions() As CWebLinkFunctions
        Get
            Functions = mclsFunctions
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the RPCData of the CWebLinkCompany Object
    ''' </summary>
    Public Property RPCData() As MelviVan.CRPCBag
        Get
            ' A fresh bag is built on each read, so changing the returned bag does not touch this
            ' object.
            Dim clsBag As New MelviVan.CRPCBag

            ' The order of these Add calls is the bag layout the setter reads back. Group profile
            ' id and entity id follow Active here, not their declaration order.
            clsBag.AddLong(miCompanyWebLinkID)
            clsBag.AddLong(miCompanyGroupID)
            clsBag.AddString(msURL)
            ' Enums travel as integers and are cast back to their enum types by the setter.
            clsBag.AddLong(CType(meMethodType, Integer))
            clsBag.AddBoolean(mbBasicAuthentication)
            clsBag.AddLong(CType(meEncryptionType, Integer))
            clsBag.AddString(msEncryptionPassword)
            clsBag.AddBoolean(mbActive)
            clsBag.AddLong(miGroupProfileID)
            clsBag.AddLong(miEntityID)
            ' The functions travel as one nested bag, always last.
            clsBag.AddPropertyBag(mclsFunctions.RPCData)
            RPCData = clsBag

        End Get
        Set(ByVal Value As MelviVan.CRPCBag)
            ' Values are read strictly in sequence, so a bag built in any other order shifts
            ' values into the wrong fields.
            miCompanyWebLinkID = CInt(Value.GetLong)
            miCompanyGroupID = CInt(Value.GetLong)
            msURL = Value.GetString
            meMethodType = CType(Value.GetLong, enumMethodType)
            mbBasicAuthentication = Value.GetBoolean
            meEncryptionType = CType(Value.GetLong, enumEncryptionType)
            msEncryptionPassword = Value.GetString
            mbActive = Value.GetBoolean
            miGroupProfileID = CInt(Value.GetLong)
            miEntityID = CInt(Value.GetLong)
            ' The functions collection reads its own nested bag.
            mclsFunctions.RPCData = Value.GetPropertyBag
        End Set
    End Property

    ''' <summary>
    ''' Save changes to the current weblink company.
    ''' </summary>
    ''' <param name="clsAgency">An instance of the CAgency class.</param>
    ''' <param name="iEmployeeID">The id of the current employee.</param>
    Public Sub Save(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer)
        Dim clsCmd As New SqlClient.SqlCommand("sPOL_UpdateWebLinkCompany")
        Dim clsImportCmd As SqlClient.SqlCommand

        With clsCmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@CompanyWebLinkID", miCompanyWebLinkID))
            ' InputOutput: the current id goes in, and the value the procedure writes back
            ' replaces the field at the read-back below. A new company starts at 0.
            .Parameters("@CompanyWebLinkID").Direction = ParameterDirection.InputOutput
            .Parameters.Add(New SqlClient.SqlParameter("@CompanyGroupID", miCompanyGroupID))
            .Parameters.Add(New SqlClient.SqlParameter("@URL", msURL))
            .Parameters.Add(New SqlClient.SqlParameter("@Method", meMethodType))
            .Parameters.Add(New SqlClient.SqlParameter("@BasicAuthInd", mbBasicAuthentication))
            .Parameters.Add(New SqlClient.SqlParameter("@EncryptionType", meEncryptionType))
            .Parameters.Add(New SqlClient.SqlParameter("@EncryptedPwd", msEncryptionPassword))
            ' Save never asks for the company row to be deleted.
            .Parameters.Add(New SqlClient.SqlParameter("@Delete", 0))
            .Parameters.Add(New SqlClient.SqlParameter("@Active", mbActive))
            .Parameters.Add(New SqlClient.SqlParameter("@EntityID", miEntityID))
            .Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", iEmployeeID))
            .Parameters.Add(New SqlClient.SqlParameter("@GroupProfileID", miGroupProfileID))
            ' Also InputOutput, so the group profile id the procedure returns is picked up as
            ' well.
            .Parameters("@GroupProfileID").Direction = ParameterDirection.InputOutput
        End With

        clsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

        ' Output values exist only after ExecuteNonQuery, so these reads must follow it.
        miCompanyWebLinkID = CInt(clsCmd.Parameters("@CompanyWebLinkID").Value)
        miGroupProfileID = CInt(clsCmd.Parameters("@GroupProfileID").Value)
        ' Must run after the id is read back, because every function row is written with
        ' miCompanyWebLinkID. Before that, a new company would still hold 0.
        SaveFunctions(clsAgency)

        ' The import runs only for an active weblink, after the functions are saved, and is keyed
        ' by the group profile id just returned.
        If mbActive = True Then
            clsImportCmd = New SqlClient.SqlCommand("sPOL_WebLink_ImportConfigurationToSys")
            clsImportCmd.CommandType = CommandType.StoredProcedure
            clsImportCmd.Parameters.Add(New SqlClient.SqlParameter("@Group_ProfileID", miGroupProfileID))

            clsAgency.DatabaseProxy.ExecuteNonQuery(clsImportCmd)
        End If
    End Sub

    ''' <summary>
    ''' Load the weblink Functions.
    ''' </summary>
    ''' <param name="clsAgency">An instance of the CAgency class.</param>
    Private Sub LoadFunctions(ByVal clsAgency As PhxLibS.CAgency)
        Dim clsCmd As New SqlClient.SqlCommand("sPOL_GetWebLinkFunctions")
        Dim clsReader As SqlClient.SqlDataReader
        Dim iFunctionID As Integer
        Dim sKey As String
        Dim sDescription As String
        Dim sIconType As String
        Dim bSendPolicy As Boolean
        Dim sTransType As String
        Dim sPassString As String
        Dim bHidden As Boolean

        Dim sHeader1 As String
        Dim sHeader2 As String
        Dim sHeader3 As String
        Dim sPostTarget As String
        Dim sErrorCode As String
        Dim sErrorText As String
        Dim sResponseNode As String
        Dim iNewAction As Byte
        Dim sURL1 As String
        Dim sURL2 As String
        Dim sWaitGraphic As String
        Dim iShowSplash As Byte
        Dim sCustomizationFile As String
        Dim bCRLFFormat As Boolean

        With clsCmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@CompanyWebLinkID", miCompanyWebLinkID))
        End With

        ' The reader is disposed in the Finally even if building a function throws partway
        ' through.
        clsReader = clsAgency.DatabaseProxy.ExecuteReader(clsCmd)
        Try
            ' Each row becomes one CWebLinkFunction appended to the collection, which is not
            ' cleared first.
            Do While clsReader.Read
                iFunctionID = CData.GetInteger(clsReader, "CompanyWebLinkFnID")
                sKey = CData.GetString(clsReader, "FunctionKey")
                sDescription = CData.GetString(clsReader, "FunctionDesc")
                sIconType = CData.GetString(clsReader, "IconType")
                bSendPolicy = CData.GetBoolean(clsReader, "SendPolicyInd")
                sTransType = CData.GetString(clsReader, "TransactionType")
                sPassString = CData.GetString(clsReader, "PassStr")
                bHidden = CData.GetBoolean(clsReader, "HiddenInd")

                sHeader1 = CData.GetString(clsReader, "Header1")
                sHeader2 = CData.GetString(clsReader, "Header2")
                sHeader3 = CData.GetString(clsReader, "Header3")
                sPostTarget = CData.GetString(clsReader, "PostTarget")
                sErrorCode = CData.GetString(clsReader, "ErrorCode")
                sErrorText = CData.GetString(clsReader, "ErrorText")
                sResponseNode = CData.GetString(clsReader, "ResponseNode")
                ' NewAction and ShowSplash are read as bytes to match the CWebLinkFunction
                ' constructor.
                iNewAction = CData.GetByte(clsReader, "NewAction")
                sURL1 = CData.GetString(clsReader, "URL1")
                sURL2 = CData.GetString(clsReader, "URL2")
                sWaitGraphic = CData.GetString(clsReader, "WaitGraphic")
                iShowSplash = CData.GetByte(clsReader, "ShowSplash")
                sCustomizationFile = CData.GetString(clsReader, "TemplateXML")
                bCRLFFormat = CData.GetBoolean(clsReader, "CRLFFormatInd")

                ' The arguments follow the constructor's parameter order, not the column order of
                ' the reader.
                mclsFunctions.Add(New CWebLinkFunction(iFunctionID, sKey, sDescription, sIconType, bSendPolicy, sTransType, sPassString, bHidden, _
                                       sHeader1, sHeader2, sHeader3, sPostTarget, sErrorCode, sErrorText, _
                                       sResponseNode, iNewAction, sURL1, sURL2, sWaitGraphic, iShowSplash, _
                                       sCustomizationFile, bCRLFFormat), "", Nothing, Nothing)
            Loop
        Finally
            If clsReader IsNot Nothing Then
                clsReader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Save the weblink functions.
    ''' </summary>
    ''' <param name="clsAgency">An instance of the CAgency class.</param>
    Private Sub SaveFunctions(ByVal clsAgency As PhxLibS.CAgency)
        Dim clsCmd As SqlClient.SqlCommand
        Dim clsFunction As CWebLinkFunction

        ' The loop walks from Count down to 1 so that removing item iLoop never shifts an item not
        ' yet visited. For example, with 3 items and item 2 deleted, it visits 3, then removes 2,
        ' which moves the old item 3 to slot 2, already done, and then visits 1.
        For iLoop As Integer = CInt(mclsFunctions.Count()) To 1 Step -1
            clsFunction = mclsFunctions.Item(iLoop)
            clsCmd = New SqlClient.SqlCommand("sPOL_UpdateWebLinkFunction")

            With clsCmd
                .CommandType = CommandType.StoredProcedure
                ' Every function is sent, whatever its status. The id is InputOutput so a new
                ' function gets back the id the procedure assigns.
                .Parameters.Add(New SqlClient.SqlParameter("@CompanyWebLinkFnID", CInt(clsFunction.FunctionID)))
                .Parameters("@CompanyWebLinkFnID").Direction = ParameterDirection.InputOutput
                .Parameters.Add(New SqlClient.SqlParameter("@CompanyWebLinkID", miCompanyWebLinkID))
                .Parameters.Add(New SqlClient.SqlParameter("@FunctionKey", clsFunction.Key))
                .Parameters.Add(New SqlClient.SqlParameter("@FunctionDesc", clsFunction.Description))
                .Parameters.Add(New SqlClient.SqlParameter("@IconType", clsFunction.IconType))
                .Parameters.Add(New SqlClient.SqlParameter("@SendPolicyInd", clsFunction.SendPolicy))
                .Parameters.Add(New SqlClient.SqlParameter("@TransactionType", clsFunction.TransactionType))
                .Parameters.Add(New SqlClient.SqlParameter("@PassStr", clsFunction.PassString))
                .Parameters.Add(New SqlClient.SqlParameter("@HiddenInd", clsFunction.Hidden))

            'Header1, Header2, Header3, PostTarget
            .Parameters.Add(New SqlClient.SqlParameter("@Header1", clsFunction.Header1))
            .Parameters.Add(New SqlClient.SqlParameter("@Header2", clsFunction.Header2))
            .Parameters.Add(New SqlClient.SqlParameter("@Header3", clsFunction.Header3))
            .Parameters.Add(New SqlClient.SqlParameter("@PostTarget", clsFunction.PostTarget))

            'ErrorCode, ErrorText, ResponseNode, NewAction
            .Parameters.Add(New SqlClient.SqlParameter("@ErrorCode", clsFunction.ErrorCode))
            .Parameters.Add(New SqlClient.SqlParameter("@ErrorText", clsFunction.ErrorText))
            .Parameters.Add(New SqlClient.SqlParameter("@ResponseNode", clsFunction.ResponseNode))
            .Parameters.Add(New SqlClient.SqlParameter("@NewAction", clsFunction.NewAction))

            'URL1, URL2, WaitGraphic, ShowSplash
            .Parameters.Add(New SqlClient.SqlParameter("@URL1", clsFunction.URL1))
            .Parameters.Add(New SqlClient.SqlParameter("@URL2", clsFunction.URL2))
            .Parameters.Add(New SqlClient.SqlParameter("@WaitGraphic", clsFunction.WaitGraphic))
            .Parameters.Add(New SqlClient.SqlParameter("@ShowSplash", clsFunction.ShowSplash))
            .Parameters.Add(New SqlClient.SqlParameter("@TemplateXML", clsFunction.CustomizationFile))
            .Parameters.Add(New SqlClient.SqlParameter("@CRLFFormatInd", clsFunction.CRLFFormat))
            ' Only fsDeleted asks the procedure to delete; every other status, unmodified
            ' included, is sent as an update with @Delete 0.
            If clsFunction.Status = enumFunctionStatus.fsDeleted Then
                    .Parameters.Add(New SqlClient.SqlParameter("@Delete", 1))
                Else
                    .Parameters.Add(New SqlClient.SqlParameter("@Delete", 0))
                End If
            End With

            clsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

            ' A deleted function leaves the collection only after its database call has run.
            If clsFunction.Status = enumFunctionStatus.fsDeleted Then
                mclsFunctions.Remove(iLoop)
            Else
                ' The returned id and the reset to fsUnmodified make the in-memory function match
                ' its stored row.
                clsFunction.SetFunctionID(CInt(clsCmd.Parameters("@CompanyWebLinkFnID").Value))
                clsFunction.SetStatus(enumFunctionStatus.fsUnmodified)
            End If
        Next
    End Sub

End Class
