Imports MelviVan

Partial Public Class CProfile
    Implements PhxLibS.IPhxHandler

    'object info for logging
    Const OBJTYPE As Integer = 7000

#Region "Constants"
    ''' <summary>
    ''' Name of this class as a string, kept alongside the OBJTYPE logging id.
    ''' </summary>
    Private Const CLASS_NAME As String = "CProfile"
    Private Const ROW_SEPERATOR As String = "~|~"
    ''' <summary>
    ''' SaveClientSettings splits its settings string on this; it passes CChar of the constant, so
    ''' the split uses its first character as the field delimiter.
    ''' </summary>
    Private Const COLUMN_SEPERATOR As String = "~"
    Private Const ADD_FLAG As String = "A"
    Private Const UPDATE_FLAG As String = "U"
    ''' <summary>
    ''' Action flags compared with the upper-cased first field of a SaveClientSettings string; only
    ''' UPDATE_FLAG leads to a save there.
    ''' </summary>
    Private Const DELETE_FLAG As String = "D"

    'stored procedure
    Private Const SP_SAVE_PASSWORD As String = "sCLN_SavePassword"
    ''' <summary>
    ''' Stored procedure names for calls built with SqlCommand or ADODB.Command; several methods
    ''' below instead write the procedure name straight into their EXEC text.
    ''' </summary>
    Private Const SP_VALIDATE_PASSWORD As String = "sCLN_ValidatePassword"
    Private Const SP_ADDRESS_BOOK_GET As String = "sCLN_AddressBookGet"
    Private Const SP_GET_SHARED_ADDRESS_LIST As String = "sCLN_GetSharedAddressList"
    Private Const SP_GET_ADDRESS As String = "sCLN_GetAddress"
    Private Const SP_GET_CLIENT As String = "sCLN_GetClient"
    Private Const SP_GET_COMMENT As String = "sCLN_GetComment"
    Private Const SP_SAVE_COMMENT As String = "sCLN_SaveComment"
    Private Const SP_GET_UNIQUE_DATA As String = "sCLN_GetUniqueData"
    Private Const SP_SAVE_UNIQUE_DATA As String = "sCLN_SaveUniqueData"
    Private Const SP_GET_PROFILE_ATTACHED As String = "sCLN_GetProfileAttached"
    Private Const SP_PROF_PROFILE_MODIFY As String = "sCLN_ProfProfileModify"
    Private Const SP_PROF_CLIENT_INSERT As String = "sCLN_ProfClientInsert"
    Private Const SP_PROF_CLIENT_UPDATE As String = "sCLN_ProfClientUpdate"
    Private Const SP_PROF_CONVERT_INDIVIDUALS As String = "sCLN_ProfConvertIndividuals"
    Private Const SP_PROF_SHARED_ADDRESSLIST_GET As String = "sCLN_ProfSharedAddressListGet"
    Private Const SP_PROF_SHARED_PHONELIST_GET As String = "sCLN_ProfSharedPhoneListGet"

    'parameters
    Private Const PARAM_ENTERPRISE_ID As String = "@EnterpriseID"
    ''' <summary>
    ''' Parameter names shared by the SqlClient, ADO and name/value-array calls below; each must
    ''' match the stored procedure's declared parameter name exactly.
    ''' </summary>
    Private Const PARAM_ENTITY_ID As String = "@EntityID"
    Private Const PARAM_EMPLOYEE_ID As String = "@EmployeeID"
    Private Const PARAM_PROFILE_ID As String = "@ProfileID"
    Private Const PARAM_PROFILE_TYPE_ID As String = "@ProfileTypeID"
    Private Const PARAM_PARENT_PROFILE_ID As String = "@ParentProfileID"
    Private Const PARAM_CLASS_TYPE As String = "@ClassType"
    Private Const PARAM_USEGLACCT As String = "@UseGLAcct"
    Private Const PARAM_LINKIND As String = "@LinkInd"
    Private Const PARAM_ADDRESSID As String = "@AddressID"
    Private Const PARAM_ADDRESSTYPEID As String = "@AddressTypeID"
    Private Const PARAM_ADDR1 As String = "@Addr1"
    Private Const PARAM_ADDR2 As String = "@Addr2"
    Private Const PARAM_CITY As String = "@City"
    Private Const PARAM_STATE As String = "@State"
    Private Const PARAM_ZIPCODE As String = "@Zipcode"
    Private Const PARAM_COUNTY As String = "@County"
    Private Const PARAM_DESCRIPTION As String = "@Description"
#End Region

    ''' <summary>
    ''' Method numbers matched against clsMethod.MethodType in HandleCall; a caller sending any
    ''' number outside this list reaches the Case Else error, so values must stay in step with the
    ''' callers.
    ''' </summary>
    Private Enum enumMethodType
        efuncSavePassword = 1
        efuncValidatePassword = 2
        efuncSaveAddressBook = 3
        efuncGetAddressBook = 4
        efuncSaveComment = 5
        efuncGetComment = 6
        efuncGetProfileData = 7
        efuncSaveUniqueData = 8
        efuncGetUniqueData = 9
        efuncHasAttachedProfile = 10
        efuncConvertIndividuals = 11
        efuncGetSharedAddressList = 12
        efuncGetSharedPhoneList = 13
        efuncGetClientSetttings = 14
        efuncSaveClientSetttings = 15
        efuncGetSharedList = 16
        efuncCanDeleteProfile = 17
        efuncUnLinkProfile = 18
        efuncIsProfileIDExists = 19
        efuncLinkProfile = 20
        efuncCreateProfileID = 21
        efuncGetEmployeeSetttings = 22
        efuncSaveEmployeeSetttings = 23
        efuncDeleteProfile = 24
        efuncGetProfileCode = 25
        efuncGetProfileName = 26
        efuncGetSubContact = 27
    End Enum
    ''' <summary>
    ''' Profile class numbers; SaveAddressBook tests the raw literals 1, 2, 3, 8, 9 and 14, which
    ''' are pctClient, pctContact, pctIndividual, pctContactIndividual, pctClientIndividual and
    ''' pctSubContact, so renumbering here must be mirrored there.
    ''' </summary>
    Public Enum enumProfileClassType
        pctNone = 0
        pctClient = 1
        pctContact = 2
        pctIndividual = 3
        pctVendor = 4
        pctBank = 5
        pctCompanyGroup = 6
        pctEmployee = 7
        pctContactIndividual = 8
        pctClientIndividual = 9
        pctBranch = 10
        pctEntity = 11
        pctEnterprise = 12
        pctCompanyNAIC = 13
        pctSubContact = 14
    End Enum
    ''' <summary>
    ''' List kinds GetSharedList receives as a plain Integer and uses to choose between the shared
    ''' address and shared phone procedures.
    ''' </summary>
    Private Enum enumSharedListType
        elstAddress = 1
        elstPhone = 2
    End Enum
    ''' <summary>
    ''' Password kinds; ValidatePassword takes the kind as a plain Integer and forwards it to its
    ''' stored procedure unchanged.
    ''' </summary>
    Private Enum enumPasswordType
        eLoginPassword = 1
        eSigPassword = 2
    End Enum

    ''' <summary>
    ''' Logger created per instance for the runtime type; GetAddressBook, GetProfileName and
    ''' GetSubContact write errors to it before rethrowing.
    ''' </summary>
    Private mclsLog As New CLog(Me.GetType)
    ''' <summary>
    ''' Supplies License.AgencyID for the password salt and the DatabaseProxy used by every database
    ''' call here, so it must be set before any method runs.
    ''' </summary>
    Private mclsAgency As PhxLibS.CAgency
    ''' <summary>
    ''' Filled from request parameter 1 at the start of each HandleCall and written back to that
    ''' parameter after the method returns.
    ''' </summary>
    Private msState As String
    ''' <summary>
    ''' Employee used by SaveComment and GetProfileData, and passed by HandleCall into
    ''' SaveAddressBook, SaveClientSettings, SaveEmployeeSettings and DeleteProfile in place of any
    ''' employee sent in the request.
    ''' </summary>
    Private miEmployeeID As Integer
    ''' <summary>
    ''' Leaves the agency and employee unset; HandleCall assigns both before dispatching, so an
    ''' instance made this way is only usable through HandleCall.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer)
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeId
    End Sub
    ''' <summary>
    ''' Unpacks the request's parameter list, calls the method named by MethodType and serializes
    ''' its result with the serializer that fits the return type (integer, boolean, string, one
    ''' recordset or a collection of recordsets); parameter 1 carries state, parameter 2 the entity,
    ''' and method arguments start at parameter 3.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
        Dim clsResult As New PhxLibS.CPhxParam
        ' Each call overwrites whatever the constructor stored, so the agency and employee always
        ' come from the current request.
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeId
        'call the intended method
        Dim iEntityID As Integer
        Try
            With clsMethod
                ' Parameters 1 and 2 are read for every method, including those that take no
                ' entity such as LinkProfile, UnLinkProfile, IsProfileIDExists, CreateProfileID,
                ' GetProfileCode and GetProfileName.
                msState = CType(.Params(1).DeSerializeParamData(False), String)
                iEntityID = CType(.Params(2).DeSerializeParamData(False), Integer)
                Select Case .MethodType
                    Case enumMethodType.efuncSavePassword
                        ' Arguments are entity, profile, password text and password type, in
                        ' request parameters 3 to 5.
                        clsResult.SerializeIntegerParam( _
                        SavePassword(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer), CType(.Params(4).DeSerializeParamData(False), String), CType(.Params(5).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncValidatePassword
                        clsResult.SerializeIntegerParam(ValidatePassword(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer), CType(.Params(4).DeSerializeParamData(False), String), CType(.Params(5).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncSaveAddressBook
                        ' Profile, address, phone, email and unique data come as strings in
                        ' parameters 6 to 10; the employee is the handler's own, parameter 12 is
                        ' the link flag and parameter 13 the parent profile.
                        clsResult.SerializeMultipleRecordsetParam(SaveAddressBook(iEntityID, _
                                                                                CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(5).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(6).DeSerializeParamData(False), String), _
                                                                                CType(.Params(7).DeSerializeParamData(False), String), _
                                                                                CType(.Params(8).DeSerializeParamData(False), String), _
                                                                                CType(.Params(9).DeSerializeParamData(False), String), _
                                                                                CType(.Params(10).DeSerializeParamData(False), String), _
                                                                                CType(.Params(11).DeSerializeParamData(False), Integer), _
                                                                                miEmployeeID, _
                                                                                CType(.Params(12).DeSerializeParamData(False), Boolean), _
                                                                                CType(.Params(13).DeSerializeParamData(False), Integer)))
                    ' Parameters 3 to 6 are profile, class type, return mask and parent profile;
                    ' the reply holds one recordset per result set.
                    Case enumMethodType.efuncGetAddressBook
                        clsResult.SerializeMultipleRecordsetParam(GetAddressBook(iEntityID, _
                                                                                CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(5).DeSerializeParamData(False), Integer), _
                                                                                CType(.Params(6).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetComment
                        clsResult.SerializeRecordsetParam(GetComment(iEntityID, _
                                                                     CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                     CType(.Params(4).DeSerializeParamData(False), String)))
                    ' SaveComment returns True or throws, so the serialized boolean is True on
                    ' every reply that arrives.
                    Case enumMethodType.efuncSaveComment
                        clsResult.SerializeBooleanParam(SaveComment(iEntityID, _
                                                                     CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                     CType(.Params(4).DeSerializeParamData(False), String), _
                                                                     CType(.Params(5).DeSerializeParamData(False), String), _
                                                                     CType(.Params(6).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetProfileData
                        clsResult.SerializeRecordsetParam(GetProfileData(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncSaveUniqueData
                        ' This method number goes to SaveUniqueData_old, which returns the
                        ' recordset the save procedure produces, not to the SaveUniqueData called
                        ' from SaveAddressBook.
                        clsResult.SerializeRecordsetParam(SaveUniqueData_old(iEntityID, _
                                                                        CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                        CType(.Params(4).DeSerializeParamData(False), String)))
                    Case enumMethodType.efuncGetUniqueData
                        clsResult.SerializeRecordsetParam(GetUniqueData(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncHasAttachedProfile
                        ' The reply is 1 when the attached-profile procedure returns a row and 0
                        ' when it returns none.
                        clsResult.SerializeIntegerParam(hasAttachedProfile(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncConvertIndividuals
                        clsResult.SerializeIntegerParam(ConvertIndividuals(iEntityID, _
                                                                         CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                         CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                         CType(.Params(5).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetSharedAddressList
                        clsResult.SerializeRecordsetParam(GetSharedAddressList(iEntityID, _
                                                                         CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetSharedPhoneList
                        clsResult.SerializeRecordsetParam(GetSharedPhoneList(iEntityID, _
                                                                         CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetClientSetttings
                        clsResult.SerializeRecordsetParam(GetClientSettings(iEntityID, _
                                                                         CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncSaveClientSetttings
                        ' Parameter 4 is the tilde-delimited settings string parsed by
                        ' SaveClientSettings; a flag other than U yields Nothing.
                        clsResult.SerializeRecordsetParam(SaveClientSettings(iEntityID, _
                                                                            CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                            CType(.Params(4).DeSerializeParamData(False), String), miEmployeeID))
                    Case enumMethodType.efuncGetSharedList
                        ' Parameter 5 is the parent profile; parameter 4 picks the list kind from
                        ' enumSharedListType.
                        clsResult.SerializeRecordsetParam(GetSharedList(iEntityID, _
                                                                        CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                        CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                        CType(.Params(5).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncCanDeleteProfile
                        clsResult.SerializeIntegerParam(CanDeleteProfile(iEntityID, _
                                                                    CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(4).DeSerializeParamData(False), Boolean)))
                    Case enumMethodType.efuncUnLinkProfile
                        ' CInt of a Visual Basic Boolean gives -1 for True and 0 for False, so a
                        ' successful unlink replies -1; the same conversion applies to the link,
                        ' existence and delete cases.
                        clsResult.SerializeIntegerParam(CInt(UnLinkProfile(CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(5).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(6).DeSerializeParamData(False), Integer))))
                    Case enumMethodType.efuncIsProfileIDExists
                        ' A found profile replies -1 and a missing one 0; parameter 5 is cast
                        ' straight to enumProfileClassType without a range check.
                        clsResult.SerializeIntegerParam(CInt(IsProfileIDExists(CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(4).DeSerializeParamData(False), String), _
                                                                    CType(.Params(5).DeSerializeParamData(False), enumProfileClassType))))
                    Case enumMethodType.efuncLinkProfile
                        clsResult.SerializeIntegerParam(CInt(LinkProfile(CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(4).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(5).DeSerializeParamData(False), Integer), _
                                                                    CType(.Params(6).DeSerializeParamData(False), Integer))))
                    Case enumMethodType.efuncCreateProfileID
                        ' The new identifier is whatever the create procedure returns as its first
                        ' value, sent back as a string.
                        clsResult.SerializeStringParam(CreateProfileID(CType(.Params(3).DeSerializeParamData(False), enumProfileClassType)))
                    Case enumMethodType.efuncGetEmployeeSetttings
                        clsResult.SerializeRecordsetParam(GetEmployeeSettings(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncSaveEmployeeSetttings
                        clsResult.SerializeRecordsetParam(SaveEmployeeSettings(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer), _
                                                                                        CType(.Params(4).DeSerializeParamData(False), String), miEmployeeID))
                    Case enumMethodType.efuncDeleteProfile
                        ' DeleteProfile returns True or throws, so a reply always carries -1.
                        clsResult.SerializeIntegerParam(CInt(DeleteProfile(iEntityID, CType(.Params(3).DeSerializeParamData(False), Integer), miEmployeeID)))
                    Case enumMethodType.efuncGetProfileCode
                        clsResult.SerializeStringParam(GetProfileCode(CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetProfileName
                        clsResult.SerializeRecordsetParam(GetProfileName(CType(.Params(3).DeSerializeParamData(False), Integer)))
                    Case enumMethodType.efuncGetSubContact
                        ' Parameter 4 is the class type as a string and parameter 5 the owner as a
                        ' Long.
                        clsResult.SerializeRecordsetParam(GetSubContact(iEntityID,
                                                                        CType(.Params(3).DeSerializeParamData(False), Integer),
                                                                        CType(.Params(4).DeSerializeParamData(False), String),
                                                                        CType(.Params(5).DeSerializeParamData(False), Long)))
                    Case Else
                        ' The reported reference combines object and method numbers; for example
                        ' ObjType 7 with MethodType 30 gives 7000 + 30 = 7030.
                        Throw New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
                End Select
                ' Runs only after a successful dispatch, so the caller's state value comes back in
                ' parameter 1 on success; on failure the exception leaves first.
                .Params(1).SerializeStringParam(msState)
                Return clsResult
            End With

        Catch ex As Exception
            ' Only the message of the inner exception is carried into the new one, prefixed with
            ' the class name.
            Throw New Exception("CProfile: " & ex.Message)
        End Try
    End Function

    'utility function to add sql parameter to the command
    Private WriteOnly Property AddParam(ByVal cmObj As SqlClient.SqlCommand, _
                                ByVal sName As String, _
                                Optional ByVal eType As SqlDbType = SqlDbType.Int, _
                                Optional ByVal eDirection As ParameterDirection = ParameterDirection.Input, _
                                Optional ByVal lSize As Long = 4) As Object
        Set(ByVal Value As Object)
            Dim param As New SqlClient.SqlParameter
            param.Direction = eDirection
            param.ParameterName = sName
            ' The Long size is narrowed with CInt, so a size outside the Integer range raises an
            ' overflow here.
            param.Size = CInt(lSize)
            param.SqlDbType = eType
            param.Value = Value
            cmObj.Parameters.Add(param)
        End Set
    End Property

    ''' <summary>
    ''' Validate Password (both Login and Sig)
    ''' </summary>
    ''' <returns>1 = Valid Password, 0 = Invalid</returns>
    Public Function ValidatePassword(ByVal iEntityID As Integer, _
                                  ByVal iProfileID As Integer, _
                                  ByVal sData As String, _
                                  ByVal ePassType As Integer) As Integer

        ' Holds the EXEC text that is executed as a single SQL string.
        Dim sSQL As String = ""
        Dim sPassHash As String
        ' Stays -1 when the password text is empty, so callers see -1 for nothing to check, 1 for
        ' a match and 0 for no match.
        Dim iValid As Integer = -1

        Try

            ' Reading Length on a Nothing string throws, which the Catch below rewraps.
            If sData.Length = 0 Then
                'exit, nothing to save 
                Exit Try
            End If

            'simple encrypt the password
            Dim clsEncode As New PhxLibS.CEncoding
            ' Salt is a fixed literal followed by the agency ID, so the same password yields a
            ' different hash in each agency; a stored hash matches only if it was built with the
            ' same salt.
            Dim sSalt As String = "sockbaby" & mclsAgency.License.AgencyID

            'create the hash password
            sPassHash = clsEncode.MD5HashString(sData & sSalt)

            'build sql statement
            sSQL = "EXEC dbo.sCLN_ValidatePassword " & iEntityID & "," & iProfileID & ", '" & sPassHash & "', " & ePassType

            ' Any returned row counts as valid; the row's contents are never read.
            Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                If dr.Read Then
                    iValid = 1
                Else
                    iValid = 0
                End If
            End Using

        Catch ex As Exception
            ' Wraps with the full ToString of the inner exception, stack trace included.
            Throw New Exception("CProfile.ValidatePassword" & ControlChars.NewLine & ex.ToString)
        End Try

        Return iValid

    End Function

    Public Function GetAddressBook(ByVal iEntityID As Integer, _
                                   ByVal iProfileID As Integer, _
                                    ByVal eClassType As Integer, _
                                    ByVal iReturnMask As Integer, _
                                   Optional ByVal iParentProfileID As Integer = 0 _
                                    ) As Collection

        ' Records the current stage so the error log says whether building, executing or
        ' converting failed.
        Dim sState As String = ""
        ' The command carries no connection here; it is handed to DatabaseProxy.ExecuteReader to
        ' run.
        Dim objCommand As New SqlClient.SqlCommand
        Dim colRecordsets As New Collection

        Try

            With objCommand
                sState = "Building command object"
                .CommandText = SP_ADDRESS_BOOK_GET
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                ' Parameters.Count - 1 addresses the parameter just added, so each Add must be
                ' immediately followed by its value line.
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add(PARAM_PROFILE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileID
                ' Sent as TinyInt, so the class type must fall within 0 to 255; every
                ' enumProfileClassType value fits.
                .Parameters.Add(PARAM_CLASS_TYPE, SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = eClassType
                .Parameters.Add("@Getflag", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iReturnMask
                ' Defaults to 0 when the caller gives no parent profile.
                .Parameters.Add("@Parent_ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iParentProfileID
            End With

            sState = "Executing SQL"
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objCommand)
                Dim rsDataToReturn As ADODB.Recordset

                sState = "Converting to ADO classic recordset"
                ' The loop converts before calling NextResult, so at least one recordset is added
                ' even when the first result is empty; a procedure returning three result sets
                ' yields three items, reached as 1 to 3 in the Collection.
                Do
                    rsDataToReturn = CADOConverter.DataReaderToRecordset(dr)
                    colRecordsets.Add(rsDataToReturn)
                Loop While dr.NextResult
            End Using

        Catch ex As Exception
            ' Logs the stage and profile before rethrowing, so the failure is recorded even if the
            ' caller discards the exception.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for Key {1}. Client State is {2}", _
                    sState, iProfileID, sState), _
                ex)

            Throw New Exception("CProfile.GetAddressBook" & ControlChars.NewLine & ex.ToString)
        End Try

        Return colRecordsets

    End Function

    ''' <summary>
    ''' Saves profile, address, phone, email and unique data in that order, then re-reads the
    ''' address book so the caller gets the saved state; each part is saved only when its string is
    ''' non-empty.
    ''' </summary>
    Public Function SaveAddressBook(ByVal iEntityID As Integer, _
                                   ByVal iEnterpriseID As Integer, _
                                   ByVal iProfileID As Integer, _
                                    ByVal eClassType As Integer, _
                                    ByVal sProfileData As String, _
                                    ByVal sAddressData As String, _
                                    ByVal sPhoneData As String, _
                                    ByVal sEmailData As String, _
                                    ByVal sUniqueData As String, _
                                    ByVal iReturnMask As Integer, _
                                    ByVal iEmployeeID As Integer, _
                                    ByVal bLinkFlag As Boolean, _
                                   Optional ByVal iParentProfileID As Integer = 0 _
                                    ) As Collection

        Try
            'the class type determines if we need to send a zero for employeeID
            Dim iEmpIDforProfiles As Integer
            ' The employee is forwarded only for person-like classes; for example class 9
            ' (pctClientIndividual) sends iEmployeeID, while class 4 (pctVendor) or 12
            ' (pctEnterprise) sends 0.
            Select Case eClassType
                Case 1, 2, 3, 8, 9, 14 'client, contact, intidividual, contactindividual, clientindividual, subcontact
                    iEmpIDforProfiles = iEmployeeID
                Case Else
                    iEmpIDforProfiles = 0
            End Select

            'save the data
            Dim iProfID As Integer
            ' With empty profile data no profile is saved and iProfID stays 0.
            If sProfileData.Length > 0 Then
                iProfID = CInt(SaveProfile(iEntityID, iEnterpriseID, sProfileData, iEmpIDforProfiles, bLinkFlag))
            End If
            ' A caller creating a profile passes 0 and the ID returned by SaveProfile is used for
            ' every later save; for example 0 in and 512 returned makes the address, phone, email
            ' and unique data saves target 512, while a non-zero ID keeps its own value.
            If iProfileID = 0 Then
                iProfileID = iProfID
            End If
            ' Each flag turns True only when its save reports success and the class is
            ' pctEnterprise (12), so for every other class all three stay False.
            Dim bPhoneUpdate As Boolean
            Dim bEmailUpdate As Boolean
            Dim bAddressUpdate As Boolean
            If sAddressData.Length > 0 Then
                If SaveAddress(iEntityID, iProfileID, sAddressData, iEmpIDforProfiles) Then
                    If eClassType = enumProfileClassType.pctEnterprise Then
                        'only for the enterprise class, update shared info
                        bAddressUpdate = True
                    End If
                End If
            End If
            If sPhoneData.Length > 0 Then
                ' Phone and email both go through SaveRollodexMethod; each string carries its own
                ' data and they are saved by separate calls.
                If SaveRollodexMethod(iEntityID, iProfileID, sPhoneData, iEmpIDforProfiles) Then
                    If eClassType = enumProfileClassType.pctEnterprise Then
                        'only for the enterprise class, update shared info
                        bPhoneUpdate = True
                    End If
                End If
            End If
            If sEmailData.Length > 0 Then
                If SaveRollodexMethod(iEntityID, iProfileID, sEmailData, iEmpIDforProfiles) Then
                    If eClassType = enumProfileClassType.pctEnterprise Then
                        'only for the enterprise class, update shared info
                        bEmailUpdate = True
                    End If
                End If
            End If

            ' Called on every save, with all three flags False unless an enterprise save
            ' succeeded.
            UpdateLinkedEntityBranch(bAddressUpdate, bPhoneUpdate, bEmailUpdate)

            If sUniqueData.Length > 0 Then
                ' The unique-data result is not checked; a failure there surfaces only as an
                ' exception.
                SaveUniqueData(iEntityID, iProfileID, sUniqueData, iEmpIDforProfiles)
            End If

            ' Reads back using the possibly newly assigned profile ID, so a new profile's data is
            ' returned under its real ID.
            Return GetAddressBook(iEntityID, iProfileID, eClassType, iReturnMask, iParentProfileID)

        Catch ex As Exception
            ' Only the inner message is kept, under a fixed prefix.
            Throw New Exception("Unable to Save Address Book." & ControlChars.NewLine & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when the attached-profile procedure yields any row and 0 when it yields none; the
    ''' -1 start value is always replaced unless the call throws.
    ''' </summary>
    Public Function hasAttachedProfile(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As Integer

        Dim sSQL As String = ""
        Dim iAttached As Integer = -1

        Try

            'build sql statement
            sSQL = "EXEC sCLN_GetProfileAttached " & iEntityID & "," & iProfileID

            Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                If dr.Read Then
                    iAttached = 1
                Else
                    iAttached = 0
                End If
            End Using

        Catch ex As Exception
            Throw New Exception("CProfile.hasAttachedProfile" & ControlChars.NewLine & ex.ToString)
        End Try

        Return iAttached

    End Function

    ''' <summary>
    ''' Returns a single ADO classic recordset of comments for one item, with the item type sent as
    ''' a VarChar of length 2.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetComment(ByVal intEntityID As Integer, _
                                   ByVal intItemID As Integer, _
                                   ByVal strItemType As String) As ADODB.Recordset

        Dim sState As String = ""
        Dim objCommand As New SqlClient.SqlCommand


        Try


            With objCommand
                sState = "Building command object"
                .CommandText = SP_GET_COMMENT
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                .Parameters.Add("@ItemID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intItemID
                .Parameters.Add("@ItemType", SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = strItemType
            End With

            sState = "Executing SQL"
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objCommand)
                Dim rsDataToReturn As ADODB.Recordset

                ' Conversion must finish inside the Using block, because the reader is closed once
                ' the block exits.
                rsDataToReturn = CADOConverter.DataReaderToRecordset(dr)
                Return rsDataToReturn
            End Using
        Catch ex As Exception
            ' The message carries the stage reached, so a failure can be placed at building or
            ' executing.
            Throw New Exception("CProfile.GetComment: Unable to get Get Comment:" & ControlChars.NewLine & sState & ControlChars.NewLine & ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Saves one item comment through sCLN_ModComment, not the SP_SAVE_COMMENT name, and stamps it
    ''' with the handler's employee rather than a passed one.
    ''' </summary>
    Public Function SaveComment(ByVal intEntityID As Integer, _
                                    ByVal intItemID As Integer, _
                                    ByVal strItemType As String, _
                                    ByVal strComment As String, _
                                    ByVal intAutoOpen As Integer) As Boolean

        Const cstrStoredProcedure As String = "sCLN_ModComment"

        Dim sState As String = ""
        Dim objCommand As New SqlClient.SqlCommand


        Try


            With objCommand
                sState = "Building command object"
                .CommandText = cstrStoredProcedure
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                .Parameters.Add("@ItemID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intItemID
                ' Item type is Char(2) here but VarChar(2) in GetComment, so a one-character type
                ' is padded with a space in this call.
                .Parameters.Add("@ItemType", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = strItemType
                ' Comment text is declared as VarChar with size 4000.
                .Parameters.Add("@Comment", SqlDbType.VarChar, 4000)
                .Parameters(.Parameters.Count - 1).Value = strComment
                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@AutoOpen", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intAutoOpen
            End With

            sState = "Executing SQL"
            ' Whatever the procedure returns is discarded; the method returns True unless this
            ' throws, so it never returns False.
            mclsAgency.DatabaseProxy.ExecuteScalar(objCommand)

            Return True
        Catch ex As Exception
            Throw New Exception("CProfile.SaveComment: Unable to get Save Comment:" & ControlChars.NewLine & sState & ControlChars.NewLine & ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Runs the unique-data procedure as EXEC text with both integer IDs concatenated and returns
    ''' one ADO recordset.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetUniqueData(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As ADODB.Recordset

        Dim sSQLSelect As String = ""
        sSQLSelect = "exec sCLN_GetUniqueData " & iEntityID & "," & iProfileID
        Try

            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQLSelect, False)
        Catch ex As Exception
            Throw New Exception("CProfile.GetUniqueData" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Passes the handler's miEmployeeID as the third procedure argument, whatever value arrives in
    ''' iEmployeeId, and returns every result set as a collection.
    ''' </summary>
    Public Function GetProfileData(ByVal iEntityID As Integer, ByVal iProfileID As Integer, Optional ByVal iEmployeeId As Integer = 0) As Collection

        Dim sSQLSelect As String = "exec sCLN_GetClient " & iEntityID & "," & iProfileID & "," & miEmployeeID

        Try

            Return mclsAgency.DatabaseProxy.OpenMultipleADORecordset(sSQLSelect, False)
        Catch ex As Exception
            Throw New Exception("CProfile.GetProfile" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Code column of the first matching Profile row, converted with CStr.
    ''' </summary>
    Public Function GetProfileCode(ByVal intProfileID As Integer) As String
        Dim strSQLSelect As String = "SELECT Code FROM Profile WHERE ProfileID = " & intProfileID

        Try
            Return CStr(mclsAgency.DatabaseProxy.ExecuteScalar(strSQLSelect))
        Catch ex As Exception
            Throw New Exception("CProfile.GetProfileCode" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Long IDs are concatenated into the EXEC text, so values beyond the Integer range reach the
    ''' server unchanged in the text.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetSharedAddress(ByVal lEntityID As Long, ByVal lProfileID As Long) As ADODB.Recordset
        Dim sSQLSelect As String = "EXEC sCLN_GetSharedAddressList " & lEntityID & "," & lProfileID
        Try
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQLSelect, False)
        Catch ex As Exception
            Throw New Exception("CProfile.GetSharedAddress" & ControlChars.NewLine & ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Runs the link procedure with parameters given as parallel name and value arrays; Dim(3)
    ''' makes four slots, and the names must line up with the placeholders in the query string.
    ''' </summary>
    Public Function LinkProfile(ByVal iProfileID As Integer, _
                                    ByVal iLinkClassID As Integer, _
                                    ByVal iParentProfileID As Integer, _
                                    ByVal iEmployeeID As Integer) As Boolean


        Const cstrStoredProcedure As String = "sCLN_ProfLink"
        Const cstrPrepQueryString As String = "EXEC " & cstrStoredProcedure & " @ProfileID, @LinkClassID, @Parent_ProfileID, @EmployeeID"

        Dim sParamNames(3) As String
        Dim oValues(3) As Object
        With Me
            Try
                sParamNames(0) = PARAM_PROFILE_ID
                oValues(0) = iProfileID
                sParamNames(1) = "@LinkClassID"
                oValues(1) = iLinkClassID
                sParamNames(2) = "@Parent_ProfileID"
                oValues(2) = iParentProfileID
                sParamNames(3) = PARAM_EMPLOYEE_ID
                oValues(3) = iEmployeeID
                ' Returns True below only when this call does not throw, so success is never
                ' reported as False.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cstrPrepQueryString, sParamNames, oValues)
            Catch ex As Exception
                Throw New Exception("Unable to link this Profile" & ControlChars.NewLine & ex.Message)
            End Try
            Return True

        End With

    End Function

    ''' <summary>
    ''' Same shape as LinkProfile, with the unlink procedure; returns True unless the call throws.
    ''' </summary>
    Public Function UnLinkProfile(ByVal iProfileID As Integer, _
                                    ByVal iLinkClassID As Integer, _
                                    ByVal iParentProfileID As Integer, _
                                    ByVal iEmployeeID As Integer) As Boolean

        Const cstrStoredProcedure As String = "sCLN_ProfUnLink"
        Const cstrPrepQueryString As String = "EXEC " & cstrStoredProcedure & " @ProfileID, @LinkClassID, @Parent_ProfileID, @EmployeeID"

        Dim sParamNames(3) As String
        Dim oValues(3) As Object
        With Me
            Try
                sParamNames(0) = PARAM_PROFILE_ID
                oValues(0) = iProfileID
                sParamNames(1) = "@LinkClassID"
                oValues(1) = iLinkClassID
                sParamNames(2) = "@Parent_ProfileID"
                oValues(2) = iParentProfileID
                sParamNames(3) = PARAM_EMPLOYEE_ID
                oValues(3) = iEmployeeID
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cstrPrepQueryString, sParamNames, oValues)
            Catch ex As Exception
                Throw New Exception("Unable to un link this Profile" & ControlChars.NewLine & ex.Message)
            End Try
            Return True

        End With

    End Function

    ''' <summary>
    ''' Treats any row from the validation procedure as the code existing; the row's contents are
    ''' never read.
    ''' </summary>
    Public Function IsProfileIDExists(ByVal iProfileID As Integer, _
                                      ByVal sCode As String, _
                                      ByVal eProfileClassID As enumProfileClassType) As Boolean


        Const cstrStoredProcedure As String = "sCLN_ValidateProfileID"
        Const cstrPrepQueryString As String = "EXEC " & cstrStoredProcedure & " @ProfileID, @Code, @ClassType"

        Dim sParamNames(2) As String
        Dim oValues(2) As Object
        With Me
            Try
                sParamNames(0) = PARAM_PROFILE_ID
                oValues(0) = iProfileID
                sParamNames(1) = "@Code"
                oValues(1) = sCode
                sParamNames(2) = PARAM_CLASS_TYPE
                ' The enum value is put in the array as is; CreateProfileID and GetProfileType
                ' convert theirs with CInt first.
                oValues(2) = eProfileClassID
                Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cstrPrepQueryString, sParamNames, oValues)
                    If dr.Read() Then
                        Return True
                    End If
                    Return False
                End Using
            Catch ex As Exception
                Throw New Exception("Unable to check the existence of the given ProfileID" & ControlChars.NewLine & ex.Message)
            End Try

        End With

    End Function
    ''' <summary>
    ''' Asks the create procedure for a new identifier for the class and returns its first value as
    ''' a string.
    ''' </summary>
    Public Function CreateProfileID(ByVal eProfileClassID As enumProfileClassType) As String

        Dim strQueryString As String = "EXEC sCLN_CreateCompanyID @ClassType"
        Dim sParamNames(0) As String
        Dim oValues(0) As Object

        Try
            sParamNames(0) = PARAM_CLASS_TYPE
            oValues(0) = CInt(eProfileClassID)
            Return CStr(mclsAgency.DatabaseProxy.ExecuteScalar(strQueryString, sParamNames, oValues))
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Runs the delete procedure with entity, profile and employee; returns True unless the call
    ''' throws.
    ''' </summary>
    Public Function DeleteProfile(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal iEmployeeID As Integer) As Boolean


        Const cstrStoredProcedure As String = "sCLN_ProfProfileDelete"
        Const cstrPrepQueryString As String = "EXEC " & cstrStoredProcedure & " @EntityID, @ProfileID, @EmployeeID"

        Dim sParamNames(2) As String
        Dim oValues(2) As Object
        With Me
            Try
                sParamNames(0) = PARAM_ENTITY_ID
                oValues(0) = iEntityID
                sParamNames(1) = PARAM_PROFILE_ID
                oValues(1) = iProfileID
                sParamNames(2) = PARAM_EMPLOYEE_ID
                oValues(2) = iEmployeeID
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cstrPrepQueryString, sParamNames, oValues)
            Catch ex As Exception
                Throw New Exception("Unable to Delete this Profile" & ControlChars.NewLine & ex.Message)
            End Try
            Return True

        End With

    End Function

    ''' <summary>
    ''' Returns one recordset holding the name data for a profile; the Long ID is sent as an Int
    ''' parameter, so values beyond the Integer range fail when the command runs.
    ''' </summary>
    Private Function GetProfileName(ByVal lngProfileID As Long) As ADODB.Recordset
        Const cstrPROCEDURE As String = "sCLN_GetProfileName"

        Dim objCommand As New SqlClient.SqlCommand
        Dim objBag As New CRPCBag

        Dim sState As String = String.Empty

        Try
            With objCommand
                sState = "building command object"
                .CommandText = cstrPROCEDURE
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
            End With

            sState = "executing SQL"
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objCommand)

                sState = "converting to ADO classic recordset"
                ' Returning from inside the Using still closes the reader, after the conversion
                ' has read it.
                Return CADOConverter.DataReaderToRecordset(dr)

            End Using

        Catch ex As Exception

            Dim strMessage As String
            strMessage = String.Format("Exception raised while {0}, getting profile name.", sState)

            mclsLog.LogError(strMessage, ex)

            Throw New Exception("CProfile.GetProfileName: " & strMessage & Environment.NewLine & ex.ToString())

        End Try

    End Function
    ''' <summary>
    ''' Returns one recordset of sub-contacts for a profile and owner; the class type goes as a
    ''' two-character string here, unlike the TinyInt class type in GetAddressBook.
    ''' </summary>
    Private Function GetSubContact(ByVal iEntityID As Integer, ByVal lngProfileID As Long, ByVal strClassType As String, ByVal lngOwnerID As Long) As ADODB.Recordset
        Const cstrPROCEDURE As String = "sCLN_GetSubContact"

        Dim objCommand As New SqlClient.SqlCommand
        Dim objBag As New CRPCBag

        Dim sState As String = String.Empty

        Try
            With objCommand
                sState = "building command object"
                .CommandText = cstrPROCEDURE
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
                .Parameters.Add("ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
                .Parameters.Add("ClassType", SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = strClassType
                ' The Long owner ID is sent as Int, so it must lie within the Integer range.
                .Parameters.Add("OwnerID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngOwnerID
            End With

            sState = "executing SQL"
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(objCommand)

                sState = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)

            End Using

        Catch ex As Exception

            Dim strMessage As String
            strMessage = String.Format("Exception raised while {0}, getting sub contact information.", sState)

            mclsLog.LogError(strMessage, ex)

            Throw New Exception("CProfile.GetProfileName: " & strMessage & Environment.NewLine & ex.ToString())

        End Try

    End Function
    ''' <summary>
    ''' Picks the shared address or shared phone procedure from the list kind and runs it with
    ''' entity, profile and parent profile as ADO parameters.
    ''' </summary>
    Private Function GetSharedList(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal eListType As Integer, ByVal iParentProfileID As Integer) As ADODB.Recordset

        Dim sSProcName As String = ""
        Dim aoParams(2) As ADODB.Parameter

        Try
            aoParams(0) = CreateADOParameter(PARAM_ENTITY_ID, ADODB.DataTypeEnum.adInteger, 4, iEntityID)
            aoParams(1) = CreateADOParameter(PARAM_PROFILE_ID, ADODB.DataTypeEnum.adInteger, 4, iProfileID)
            aoParams(2) = CreateADOParameter(PARAM_PARENT_PROFILE_ID, ADODB.DataTypeEnum.adInteger, 4, iParentProfileID)
            ' Only 1 and 2 set a name; any other list kind leaves sSProcName empty and it is still
            ' passed to OpenADOSproc.
            Select Case eListType
                Case enumSharedListType.elstAddress
                    sSProcName = SP_PROF_SHARED_ADDRESSLIST_GET
                Case enumSharedListType.elstPhone
                    sSProcName = SP_PROF_SHARED_PHONELIST_GET
            End Select

            Return mclsAgency.DatabaseProxy.OpenADOSproc(sSProcName, aoParams, True)

        Catch ex As Exception
            Throw New Exception("CProfile.GetSharedList" & ControlChars.NewLine & ex.ToString)
        End Try


    End Function


    ''' <summary>
    ''' Loads client settings through an ADO command with entity and profile inputs; integer
    ''' parameters are fixed-size, so 0 is given for their size.
    ''' </summary>
    Private Function GetClientSettings(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As ADODB.Recordset

        Dim objCommand As New ADODB.Command
        Dim rsResults As ADODB.Recordset

        Try
            With objCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sCLN_ProfClientGet"
                .Parameters.Append(.CreateParameter(PARAM_ENTITY_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iEntityID))
                .Parameters.Append(.CreateParameter(PARAM_PROFILE_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iProfileID))
            End With

            'open the recordset
            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(objCommand, False)

        Catch ex As Exception
            Throw New Exception("CProfile.GetClientSettings" & ControlChars.NewLine & ex.ToString)
        Finally
            ' Runs whether or not the call succeeded; the recordset is returned after the Try, so
            ' only a completed call reaches the Return.
            objCommand = Nothing
        End Try

        Return rsResults

    End Function

    ''' <summary>
    ''' Parses a tilde-delimited settings string and, for an update flag, saves it and returns the
    ''' fresh settings; any other flag returns Nothing.
    ''' </summary>
    Private Function SaveClientSettings(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sClientSettings As String, ByVal iEmployeeID As Integer) As ADODB.Recordset

        Const mcstrRecordSeparator As String = COLUMN_SEPERATOR
        'build the data values into a data row array for each record
        Dim aDataRows() As String = sClientSettings.Split(CChar(mcstrRecordSeparator))

        Dim objCommand As SqlClient.SqlCommand
        Try
            objCommand = New SqlClient.SqlCommand
            Dim iUseGLAcct As Integer
            ' Field 0 is the action flag, compared case-insensitively; field 1 is not read.
            Select Case aDataRows(0).ToUpper
                Case UPDATE_FLAG

                    ' An empty field 4 becomes 0; otherwise it must parse as an integer or CInt
                    ' throws.
                    If aDataRows(4).Length = 0 Or aDataRows(4) Is DBNull.Value Then
                        iUseGLAcct = 0 'null/empty
                    Else
                        iUseGLAcct = CInt(aDataRows(4))
                    End If


                    ' Example: "U~x~5~ABC~~1~0" passes 5, "ABC", use-GL 0, then 1 and 0 from
                    ' fields 5 and 6; a string with fewer than seven fields throws an index error,
                    ' which the Catch rewraps.
                    UpdateClientSettings(iProfileID, _
                                    CInt(aDataRows(2)), _
                                    Nothing, _
                                    Nothing, _
                                    aDataRows(3), _
                                    iUseGLAcct, _
                                    CInt(aDataRows(5)), _
                                    CInt(aDataRows(6)), _
                                    0, _
                                    0, _
                                    0, _
                                    iEmployeeID, _
                                    True)

                    ' Re-reads after saving so the caller receives the stored settings rather than
                    ' its own input.
                    Return GetClientSettings(iEntityID, iProfileID)

            End Select


        Catch ex As Exception
            Throw New Exception("Unable to Save Client Settings." & ControlChars.NewLine & ex.Message)
        Finally
            objCommand = Nothing
        End Try
        ' Reached for every flag other than U, including the add and delete flags.
        Return Nothing

    End Function

    ''' <summary>
    ''' Runs the shared address procedure with entity and profile only; GetSharedList calls the same
    ''' procedure with a parent profile as well.
    ''' </summary>
    Private Function GetSharedAddressList(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As ADODB.Recordset

        Dim objCommand As New ADODB.Command
        Dim rsResults As ADODB.Recordset

        Try
            With objCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = SP_PROF_SHARED_ADDRESSLIST_GET
                .Parameters.Append(.CreateParameter(PARAM_ENTITY_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iEntityID))
                .Parameters.Append(.CreateParameter(PARAM_PROFILE_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iProfileID))
            End With

            'open the recordset
            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(objCommand, False)

        Catch ex As Exception
            Throw New Exception("CProfile.GetSharedAddressList" & ControlChars.NewLine & ex.ToString)
        Finally
            objCommand = Nothing
        End Try

        Return rsResults

    End Function

    ''' <summary>
    ''' Runs the shared phone procedure with entity and profile only; GetSharedList calls the same
    ''' procedure with a parent profile as well.
    ''' </summary>
    Private Function GetSharedPhoneList(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As ADODB.Recordset

        Dim objCommand As New ADODB.Command
        Dim rsResults As ADODB.Recordset

        Try
            With objCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = SP_PROF_SHARED_PHONELIST_GET
                .Parameters.Append(.CreateParameter(PARAM_ENTITY_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iEntityID))
                .Parameters.Append(.CreateParameter(PARAM_PROFILE_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iProfileID))
            End With

            'open the recordset
            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(objCommand, False)

        Catch ex As Exception
            Throw New Exception("CProfile.GetSharedPhoneList" & ControlChars.NewLine & ex.ToString)
        Finally
            objCommand = Nothing
        End Try

        Return rsResults

    End Function


    ''' <summary>
    ''' Saves unique data through EXEC text, doubling each single quote so the value stays inside
    ''' its string literal; for example O'Brien is sent as 'O''Brien'.
    ''' </summary>
    Private Function SaveUniqueData_old(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sData As String) As ADODB.Recordset

        Dim sSQL As String = ""
        Dim rsResults As ADODB.Recordset = Nothing


        Try

            ' Empty data skips the save and returns Nothing instead of a recordset.
            If sData.Length = 0 Then
                'exit, nothing to save 
                Exit Try
            End If

            'build sql statement
            sSQL = "exec dbo.sCLN_SaveUniqueData " & iEntityID & "," & iProfileID & ",'" & sData.Replace("'", "''") & "'"

            rsResults = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

        Catch ex As Exception
            Throw New Exception("CProfile.saveUniqueData: Unable to save UniqueData:" & ControlChars.NewLine & ex.ToString())
        End Try
        Return rsResults

    End Function

    ''' <summary>
    ''' Runs the address procedure as EXEC text with both Long IDs concatenated and returns one
    ''' recordset.
    ''' </summary>
    Private Function GetAddress(ByVal lEntityID As Long, ByVal lProfileID As Long) As ADODB.Recordset

        Dim sSQLSelect As String = "exec sCLN_GetAddress "
        Try
            sSQLSelect &= lEntityID & "," & lProfileID
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQLSelect, False)
        Catch ex As Exception
            Throw New Exception("CProfile.GetAddress: Unable to get get address:" & ControlChars.NewLine & ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Builds one ADO parameter, always input direction, with the given name, type, size and value.
    ''' </summary>
    Private Function CreateADOParameter(ByVal sName As String, _
                                        ByVal eType As ADODB.DataTypeEnum, _
                                        ByVal iSize As Integer, _
                                        ByVal oValue As Object) As ADODB.Parameter

        Dim objParameter As New ADODB.Parameter
        With objParameter
            .Name = sName
            .Type = eType
            .Size = iSize
            .Direction = ADODB.ParameterDirectionEnum.adParamInput
            .Value = oValue
        End With
        Return objParameter

    End Function

    ''' <summary>
    ''' Looks up a profile type number from a description and class; the placeholders are appended
    ''' to the EXEC text and must follow the same order as the name array.
    ''' </summary>
    Private Function GetProfileType(ByVal sDescription As String, ByVal eProfileClassID As enumProfileClassType) As Integer

        Dim sSql As String = "EXEC sCLN_ProfGetProfileType "
        Dim sParamNames(1) As String
        Dim oValues(1) As Object

        Try
            sParamNames(0) = PARAM_DESCRIPTION
            oValues(0) = sDescription
            sParamNames(1) = "@ProfileClassID"
            oValues(1) = CInt(eProfileClassID)
            sSql &= "@Description, @ProfileClassID"
            ' The first value returned is converted with CInt, so a non-numeric result throws
            ' here.
            Return CInt(mclsAgency.DatabaseProxy.ExecuteScalar(sSql, sParamNames, oValues))
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Loads employee settings through an ADO command with entity and profile inputs, returning one
    ''' recordset.
    ''' </summary>
    Private Function GetEmployeeSettings(ByVal iEntityID As Integer, ByVal iProfileID As Integer) As ADODB.Recordset

        Dim objCommand As New ADODB.Command
        Dim rsResults As ADODB.Recordset

        Try
            With objCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sCLN_ProfGetEmployeeSettings"
                .Parameters.Append(.CreateParameter(PARAM_ENTITY_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iEntityID))
                .Parameters.Append(.CreateParameter(PARAM_PROFILE_ID, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, _
                                                    0, iProfileID))
            End With

            'open the recordset
            rsResults = mclsAgency.DatabaseProxy.OpenADOCommand(objCommand, False)

        Catch ex As Exception
            Throw New Exception("CProfile.GetEmployeeSettings" & ControlChars.NewLine & ex.ToString)
        Finally
            objCommand = Nothing
        End Try

        Return rsResults

    End Function

End Class
