Imports MelviVan

''' <summary>
''' The saving half of CProfile: passwords, profiles, addresses, phone and e-mail (Rollodex)
''' rows, unique data, client and employee settings, and the checks HandleCall and
''' SaveAddressBook call. Row data arrives as rows split by ROW_SEPERATOR, each split into columns
''' by COLUMN_SEPERATOR with the action flag (ADD_FLAG, UPDATE_FLAG, DELETE_FLAG) first.
''' </summary>
Partial Public Class CProfile

    ''' <summary>
    ''' How the callers want the profile data returned; rmDisplay keeps the optional arguments at
    ''' their defaults.
    ''' </summary>
    Public Enum enumResultsMode
        rmDisplay = 0
    End Enum

    ''' <summary>
    ''' Save Password (both Login and Sig), hashed with the same salt ValidatePassword checks with.
    ''' </summary>
    ''' <returns>1 = saved, 0 = nothing saved, -1 = no password given</returns>
    Public Function SavePassword(ByVal iEntityID As Integer, _
                                 ByVal iProfileID As Integer, _
                                 ByVal sData As String, _
                                 ByVal ePassType As Integer) As Integer

        Dim iSaved As Integer = -1

        Try

            If sData.Length = 0 Then
                'exit, nothing to save 
                Exit Try
            End If

            Dim clsEncode As New PhxLibS.CEncoding
            Dim sSalt As String = "sockbaby" & mclsAgency.License.AgencyID

            If mclsAgency.DatabaseProxy.ExecuteNonQuery("EXEC dbo." & SP_SAVE_PASSWORD & " @EntityID, @ProfileID, @Password, @PassType", _
                    New String() {PARAM_ENTITY_ID, PARAM_PROFILE_ID, "@Password", "@PassType"}, _
                    New Object() {iEntityID, iProfileID, clsEncode.MD5HashString(sData & sSalt), ePassType}) > 0 Then
                iSaved = 1
            Else
                iSaved = 0
            End If

        Catch ex As Exception
            Throw New Exception("CProfile.SavePassword" & ControlChars.NewLine & ex.ToString)
        End Try

        Return iSaved

    End Function

    ''' <summary>
    ''' Converts the individuals of a profile from one class type to another (for example contact
    ''' individuals to client individuals); returns the number of rows converted.
    ''' </summary>
    Public Function ConvertIndividuals(ByVal iEntityID As Integer, _
                                       ByVal iProfileID As Integer, _
                                       ByVal eFromClassType As Integer, _
                                       ByVal eToClassType As Integer) As Integer

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.CommandText = SP_PROF_CONVERT_INDIVIDUALS
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
            AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
            AddParam(objCommand, "@FromClassType", SqlDbType.TinyInt, , 1) = eFromClassType
            AddParam(objCommand, "@ToClassType", SqlDbType.TinyInt, , 1) = eToClassType
            AddParam(objCommand, PARAM_EMPLOYEE_ID) = miEmployeeID

            Return mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)
        Catch ex As Exception
            Throw New Exception("CProfile.ConvertIndividuals" & ControlChars.NewLine & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Asks the database whether the profile may be deleted (1) or not (0); bLinkOnly asks only
    ''' about removing its link.
    ''' </summary>
    Public Function CanDeleteProfile(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal bLinkOnly As Boolean) As Integer

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.CommandText = "sCLN_ProfCanDelete"
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
            AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
            AddParam(objCommand, PARAM_LINKIND, SqlDbType.Bit, , 1) = bLinkOnly

            Return CInt(mclsAgency.DatabaseProxy.ExecuteScalar(objCommand))
        Catch ex As Exception
            Throw New Exception("CProfile.CanDeleteProfile" & ControlChars.NewLine & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Saves the employee settings string of a profile and returns the settings as now stored.
    ''' </summary>
    Private Function SaveEmployeeSettings(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sEmployeeSettings As String, ByVal iEmployeeID As Integer) As ADODB.Recordset

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.CommandText = "sCLN_ProfSaveEmployeeSettings"
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
            AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
            AddParam(objCommand, "@Settings", SqlDbType.VarChar, , -1) = sEmployeeSettings
            AddParam(objCommand, PARAM_EMPLOYEE_ID) = iEmployeeID
            mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)

        Catch ex As Exception
            Throw New Exception("Unable to Save Employee Settings." & ControlChars.NewLine & ex.Message)
        End Try

        Return GetEmployeeSettings(iEntityID, iProfileID)

    End Function

    ''' <summary>
    ''' Inserts (bUpdate False) or updates the client settings of a profile, in the order the
    ''' client settings row holds them.
    ''' </summary>
    Private Function UpdateClientSettings(ByVal iProfileID As Integer, _
                                          ByVal iClientTypeID As Integer, _
                                          ByVal vOpenDt As Object, _
                                          ByVal vCloseDt As Object, _
                                          ByVal sAccountNo As String, _
                                          ByVal iUseGLAcct As Integer, _
                                          ByVal iActPayTermsListID As Integer, _
                                          ByVal iActInvMessageListID As Integer, _
                                          ByVal iProd_EmployeeID As Integer, _
                                          ByVal iCSR_EmployeeID As Integer, _
                                          ByVal iBranchID As Integer, _
                                          ByVal iEmployeeID As Integer, _
                                          ByVal bUpdate As Boolean) As Boolean

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.CommandText = If(bUpdate, SP_PROF_CLIENT_UPDATE, SP_PROF_CLIENT_INSERT)
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
            AddParam(objCommand, "@ClientTypeID") = iClientTypeID
            AddParam(objCommand, "@OpenDt", SqlDbType.DateTime, , 8) = If(vOpenDt, DBNull.Value)
            AddParam(objCommand, "@CloseDt", SqlDbType.DateTime, , 8) = If(vCloseDt, DBNull.Value)
            AddParam(objCommand, "@AccountNo", SqlDbType.VarChar, , 50) = sAccountNo
            AddParam(objCommand, PARAM_USEGLACCT) = iUseGLAcct
            AddParam(objCommand, "@ActPayTermsListID") = iActPayTermsListID
            AddParam(objCommand, "@ActInvMessageListID") = iActInvMessageListID
            AddParam(objCommand, "@Prod_EmployeeID") = iProd_EmployeeID
            AddParam(objCommand, "@CSR_EmployeeID") = iCSR_EmployeeID
            AddParam(objCommand, "@BranchID") = iBranchID
            AddParam(objCommand, PARAM_EMPLOYEE_ID) = iEmployeeID
            mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)

        Catch ex As Exception
            Throw New Exception("CProfile.UpdateClientSettings" & ControlChars.NewLine & ex.ToString)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Adds or updates the profile row and returns its ProfileID.
    ''' </summary>
    Private Function SaveProfile(ByVal iEntityID As Integer, ByVal iEnterpriseID As Integer, ByVal sProfileData As String, _
                                 ByVal iEmployeeID As Integer, ByVal bLinkFlag As Boolean) As Integer

        Dim objCommand As New SqlClient.SqlCommand

        Try
            objCommand.CommandText = SP_PROF_PROFILE_MODIFY
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
            AddParam(objCommand, PARAM_ENTERPRISE_ID) = iEnterpriseID
            AddParam(objCommand, "@ProfileData", SqlDbType.VarChar, , -1) = sProfileData
            AddParam(objCommand, PARAM_EMPLOYEE_ID) = iEmployeeID
            AddParam(objCommand, PARAM_LINKIND, SqlDbType.Bit, , 1) = bLinkFlag

            Return CInt(mclsAgency.DatabaseProxy.ExecuteScalar(objCommand))
        Catch ex As Exception
            Throw New Exception("CProfile.SaveProfile" & ControlChars.NewLine & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Saves the address rows of a profile: flag, AddressID, AddressTypeID, Addr1, Addr2, City,
    ''' State, Zipcode, County, Description. Returns True when a row was saved.
    ''' </summary>
    Private Function SaveAddress(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sAddressData As String, ByVal iEmployeeID As Integer) As Boolean

        Dim bSaved As Boolean = False

        Try
            For Each sRow As String In sAddressData.Split(New String() {ROW_SEPERATOR}, StringSplitOptions.RemoveEmptyEntries)
                Dim aCols() As String = sRow.Split(CChar(COLUMN_SEPERATOR))
                Dim objCommand As New SqlClient.SqlCommand("sCLN_ProfAddressModify")
                objCommand.CommandType = CommandType.StoredProcedure
                AddParam(objCommand, "@Action", SqlDbType.Char, , 1) = aCols(0).ToUpper
                AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
                AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
                AddParam(objCommand, PARAM_ADDRESSID) = CInt(Val(aCols(1)))
                AddParam(objCommand, PARAM_ADDRESSTYPEID) = CInt(Val(aCols(2)))
                AddParam(objCommand, PARAM_ADDR1, SqlDbType.VarChar, , 100) = aCols(3)
                AddParam(objCommand, PARAM_ADDR2, SqlDbType.VarChar, , 100) = aCols(4)
                AddParam(objCommand, PARAM_CITY, SqlDbType.VarChar, , 50) = aCols(5)
                AddParam(objCommand, PARAM_STATE, SqlDbType.VarChar, , 2) = aCols(6)
                AddParam(objCommand, PARAM_ZIPCODE, SqlDbType.VarChar, , 10) = aCols(7)
                AddParam(objCommand, PARAM_COUNTY, SqlDbType.VarChar, , 50) = aCols(8)
                AddParam(objCommand, PARAM_DESCRIPTION, SqlDbType.VarChar, , 255) = aCols(9)
                AddParam(objCommand, PARAM_EMPLOYEE_ID) = iEmployeeID
                mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)
                bSaved = True
            Next
        Catch ex As Exception
            Throw New Exception("CProfile.SaveAddress" & ControlChars.NewLine & ex.ToString)
        End Try

        Return bSaved

    End Function

    ''' <summary>
    ''' Saves the phone or e-mail (Rollodex) rows of a profile: flag, RollodexID, Type, Value, Ext,
    ''' Description. Returns True when a row was saved.
    ''' </summary>
    Private Function SaveRollodexMethod(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sData As String, ByVal iEmployeeID As Integer) As Boolean

        Dim bSaved As Boolean = False

        Try
            For Each sRow As String In sData.Split(New String() {ROW_SEPERATOR}, StringSplitOptions.RemoveEmptyEntries)
                Dim aCols() As String = sRow.Split(CChar(COLUMN_SEPERATOR))
                Dim objCommand As New SqlClient.SqlCommand("sCLN_ProfRollodexModify")
                objCommand.CommandType = CommandType.StoredProcedure
                AddParam(objCommand, "@Action", SqlDbType.Char, , 1) = aCols(0).ToUpper
                AddParam(objCommand, PARAM_ENTITY_ID) = iEntityID
                AddParam(objCommand, PARAM_PROFILE_ID) = iProfileID
                AddParam(objCommand, "@RollodexID") = CInt(Val(aCols(1)))
                AddParam(objCommand, "@Type", SqlDbType.VarChar, , 50) = aCols(2)
                AddParam(objCommand, "@Value", SqlDbType.VarChar, , 255) = aCols(3)
                AddParam(objCommand, "@Ext", SqlDbType.VarChar, , 10) = aCols(4)
                AddParam(objCommand, PARAM_DESCRIPTION, SqlDbType.VarChar, , 255) = aCols(5)
                AddParam(objCommand, PARAM_EMPLOYEE_ID) = iEmployeeID
                mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)
                bSaved = True
            Next
        Catch ex As Exception
            Throw New Exception("CProfile.SaveRollodexMethod" & ControlChars.NewLine & ex.ToString)
        End Try

        Return bSaved

    End Function

    ''' <summary>
    ''' After the enterprise's address, phones or e-mails changed, copies them to the entities and
    ''' branches linked to it. Nothing changed, nothing to do.
    ''' </summary>
    Private Sub UpdateLinkedEntityBranch(ByVal bAddressUpdate As Boolean, ByVal bPhoneUpdate As Boolean, ByVal bEmailUpdate As Boolean)

        If Not (bAddressUpdate Or bPhoneUpdate Or bEmailUpdate) Then Exit Sub

        Dim objCommand As New SqlClient.SqlCommand("sCLN_ProfUpdateLinkedEntityBranch")

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            AddParam(objCommand, "@AddressInd", SqlDbType.Bit, , 1) = bAddressUpdate
            AddParam(objCommand, "@PhoneInd", SqlDbType.Bit, , 1) = bPhoneUpdate
            AddParam(objCommand, "@EmailInd", SqlDbType.Bit, , 1) = bEmailUpdate
            AddParam(objCommand, PARAM_EMPLOYEE_ID) = miEmployeeID
            mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)
        Catch ex As Exception
            Throw New Exception("CProfile.UpdateLinkedEntityBranch" & ControlChars.NewLine & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the unique data string of a profile through sCLN_SaveUniqueData, with the employee
    ''' after the three values SaveUniqueData_old sends.
    ''' </summary>
    Private Function SaveUniqueData(ByVal iEntityID As Integer, ByVal iProfileID As Integer, ByVal sData As String, ByVal iEmployeeID As Integer) As Boolean

        Try
            mclsAgency.DatabaseProxy.ExecuteNonQuery("EXEC dbo." & SP_SAVE_UNIQUE_DATA & " @EntityID, @ProfileID, @UniqueData, @EmployeeID", _
                New String() {PARAM_ENTITY_ID, PARAM_PROFILE_ID, "@UniqueData", PARAM_EMPLOYEE_ID}, _
                New Object() {iEntityID, iProfileID, sData, iEmployeeID})
        Catch ex As Exception
            Throw New Exception("CProfile.SaveUniqueData: Unable to save UniqueData:" & ControlChars.NewLine & ex.ToString())
        End Try

        Return True

    End Function

End Class
