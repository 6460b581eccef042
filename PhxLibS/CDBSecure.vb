Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports MelviVan

''' <summary>
''' All members are shared. Credentials are RSA-encrypted with the key pair in the machine-level
''' container msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME and stored as
''' "&lt;server&gt;.&lt;catalog&gt;.cred" files in CServerSettings.DatabaseCredentialsFolder.
''' </summary>
Public Class CDBSecure

    ''' <summary>
    ''' Regenerating the key pair makes every existing .cred file undecryptable, because
    ''' DecryptCredential always uses the current container key.
    ''' </summary>
    Public Shared Sub GenerateEnvironmentKeyPair()
        Dim objProvider As RSACryptoServiceProvider

        ' delete the current key, if it exists
        ' first, ensure that PersistKeyInCsp returns False - should be the same as calling "Clear",
        ' but just in case, proceed with a call to "Clear"
        Try
            ' UseExistingKey makes the constructor throw if the container does not exist, so the
            ' Catch covers the first-run case.
            objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                    CspProviderFlags.UseMachineKeyStore Or _
                                                    CspProviderFlags.UseExistingKey, _
                                                    Nothing)
            objProvider.PersistKeyInCsp = False
            objProvider.Clear()
        Catch
            ' ignore the exception
        End Try

        ' set security allowing current Administrator to modify
        Dim objSecurity = New CryptoKeySecurity
        ' This only edits the in-memory security object; it is applied when the provider below is
        ' constructed with it.
        SetPermissionsOnKeyContainer(objSecurity, _
                                     "BUILTIN\Administrators", _
                                     CryptoKeyRights.FullControl, _
                                     AccessControlType.Allow)

        ' then, generate a new key with full privileges for the current user.
        ' (There will be no default access rules.)
        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                CspProviderFlags.UseMachineKeyStore Or _
                                                CspProviderFlags.UseArchivableKey, _
                                                objSecurity)
        ' PersistKeyInCsp = True followed by Clear keeps the new key in the container and only
        ' releases this handle.
        objProvider.PersistKeyInCsp = True
        objProvider.Clear()

    End Sub

    Public Shared Sub RemoveEnvironmentKeyPair()

        Dim objProvider As RSACryptoServiceProvider

        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                CspProviderFlags.UseMachineKeyStore Or _
                                                CspProviderFlags.UseExistingKey, _
                                                Nothing)
        ' With PersistKeyInCsp = False, Clear deletes the container. This throws if there is no
        ' key, because no Try is used here.
        objProvider.PersistKeyInCsp = False
        objProvider.Clear()

    End Sub

    Public Shared Sub SetEnvironmentKeyPairAccess(ByVal sPrincipal As String, _
                                                  ByVal eRights As CryptoKeyRights, _
                                                  ByVal eAccessControl As AccessControlType)
        Dim objProvider As RSACryptoServiceProvider
        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                CspProviderFlags.UseMachineKeyStore Or _
                                                CspProviderFlags.UseExistingKey, _
                                                Nothing)

        ' Starts from the container's current ACL, so existing rules are kept and the new rule is
        ' added to them.
        Dim objSecurity As CryptoKeySecurity = objProvider.CspKeyContainerInfo.CryptoKeySecurity
        SetPermissionsOnKeyContainer(objSecurity, sPrincipal, eRights, eAccessControl)

        ' Opening the existing container with objSecurity set writes the changed ACL to it. The
        ' returned provider is not otherwise used.
        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                CspProviderFlags.UseMachineKeyStore Or _
                                                CspProviderFlags.UseExistingKey, _
                                                objSecurity)

    End Sub

    Public Shared Function CheckEnvironmentKeyPair(ByRef sMessage As String) As Boolean
        Dim objProvider As RSACryptoServiceProvider
        Try
            ' Succeeds only if the container exists and this process can open it; the exception
            ' text is passed back through sMessage.
            objProvider = GetEnvironmentDecrypter()
        Catch exc As Exception
            sMessage = "Trouble reported with encryption key: " & exc.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The file holds the private key as a CSP blob. Importing it on another machine lets that
    ''' machine decrypt the same .cred files.
    ''' </summary>
    Public Shared Sub ExportEnvironmentKeyPairToFile(ByVal sPath As String)
        Dim bytaKey() As Byte = ExportEnvironmentKeyPair()
        System.IO.File.WriteAllBytes(sPath, bytaKey)
    End Sub

    Public Shared Sub ImportEnvironmentKeyPairFromFile(ByVal sPath As String)
        Dim bytaKey() As Byte = System.IO.File.ReadAllBytes(sPath)
        ApplyEnvironmentKeyPair(bytaKey)
    End Sub

    ' Attempts to remove user from database, if already present,
    '   then generates a random user name and password for the database and an SQL login with that
    ' info.  It gives the user DB_owner permission in the database, exports the credentials
    ' to a key file, and writes the key file to an appropriate location.
    Public Shared Sub GenerateDatabaseUser(ByVal sServer As String, ByVal sCatalog As String)
        Try
            ' Removal needs the existing .cred file. If it is missing, RemoveDatabaseUser throws
            ' before dropping anything, and a login from an earlier run stays on the server.
            RemoveDatabaseUser(sServer, sCatalog)
        Catch exc As Exception
            ' do nothing, if we get an exception here, there was probably no user to remove
        End Try

        Dim objCredential As CDBCredential = GenerateRandomCredential()
        Dim dbToSever As CDatabase = New CDatabase("Integrated Security=SSPI;Persist Security Info=False;" & _
                                                   "Data Source=" & sServer & ";Initial Catalog=" & sCatalog)

        Dim cmdNew As SqlClient.SqlCommand
        Dim prmNew As SqlClient.SqlParameter

        ' give the new login appropriate persmissions on the target database
        cmdNew = New SqlClient.SqlCommand("EXEC sp_addlogin @login, @password, @database")
        prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
        cmdNew.Parameters.Add(prmNew)
        prmNew = New SqlClient.SqlParameter("@password", objCredential.Password)
        cmdNew.Parameters.Add(prmNew)
        prmNew = New SqlClient.SqlParameter("@database", sCatalog)
        cmdNew.Parameters.Add(prmNew)
        dbToSever.ExecuteNonQuery(cmdNew)
        cmdNew = New SqlClient.SqlCommand("EXEC sp_grantdbaccess @login")
        prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
        cmdNew.Parameters.Add(prmNew)
        dbToSever.ExecuteNonQuery(cmdNew)
        cmdNew = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner', @login")
        prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
        cmdNew.Parameters.Add(prmNew)
        dbToSever.ExecuteNonQuery(cmdNew)

        ' Compared ignoring case; when the target is the system database itself, the grants above
        ' already cover it.
        If sCatalog.ToLowerInvariant() <> "phxsys" Then
            ' also need access to phxsys
            Dim sPHXSYSServer As String = CServerSettings.DatabaseServer
            ' Server names are compared as text ignoring case only.
            If sPHXSYSServer.ToLowerInvariant() <> sServer.ToLowerInvariant() Then
                ' connect to the destination server and grant access to the PHXSYS database (an alias)
                dbToSever = New CDatabase("Integrated Security=SSPI;Persist Security Info=False;" & _
                           "Data Source=" & sServer & ";Initial Catalog=PHXSYS")
                cmdNew = New SqlClient.SqlCommand("EXEC sp_grantdbaccess @login")
                prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
                cmdNew.Parameters.Add(prmNew)
                dbToSever.ExecuteNonQuery(cmdNew)
                cmdNew = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner', @login")
                prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
                cmdNew.Parameters.Add(prmNew)
                dbToSever.ExecuteNonQuery(cmdNew)
            End If

            ' connect to PHXSYS database on the server where it really resides
            dbToSever = New CDatabase("Integrated Security=SSPI;Persist Security Info=False;" &
                                      "Data Source=" & sPHXSYSServer & ";Initial Catalog=PHXSYS")

            ' make sure the login is also defined on the server where PHXSYS resides (if present)
            If sPHXSYSServer.ToLowerInvariant() <> sServer.ToLowerInvariant() Then
                ' Same name and password as on the target server, so the one stored credential
                ' works on both.
                cmdNew = New SqlClient.SqlCommand("EXEC sp_addlogin @login, @password, @database")
                prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
                cmdNew.Parameters.Add(prmNew)
                prmNew = New SqlClient.SqlParameter("@password", objCredential.Password)
                cmdNew.Parameters.Add(prmNew)
                prmNew = New SqlClient.SqlParameter("@database", "PHXSYS")
                cmdNew.Parameters.Add(prmNew)
                dbToSever.ExecuteNonQuery(cmdNew)
            End If

            ' claim db_owner role on that instance of the PHXSYS database
            cmdNew = New SqlClient.SqlCommand("EXEC sp_grantdbaccess @login")
            prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
            cmdNew.Parameters.Add(prmNew)
            dbToSever.ExecuteNonQuery(cmdNew)
            cmdNew = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner', @login")
            prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
            cmdNew.Parameters.Add(prmNew)
            dbToSever.ExecuteNonQuery(cmdNew)
        End If

        ' ensure the key file folder is present, then export the creds to disk
        Dim sPath As String = CServerSettings.DatabaseCredentialsFolder
        If Not System.IO.Directory.Exists(sPath) Then
            System.IO.Directory.CreateDirectory(sPath)
        End If

        ' Example: server "SRV1" and catalog "Sales" give "SRV1.Sales.cred".
        ' GetSecureDatabaseCredential and RemoveSecuredDatabaseCredential build the same name, so
        ' all three must stay in step.
        sPath = System.IO.Path.Combine(sPath, sServer & "." & sCatalog & ".cred")
        ExportCredentialToFile(objCredential, sPath)

    End Sub

    ' removes user from database and SQL server login,
    ' removes associated credential file from disk.
    Public Shared Sub RemoveDatabaseUser(ByVal sServer As String, ByVal sCatalog As String)

        ' get current credential
        Dim objCredential As CDBCredential = GetSecureDatabaseCredential(sServer, sCatalog)

        ' try to also revoke permissions from the server where PHXSYS resides
        Try
            ' Only the system database on CServerSettings.DatabaseServer is revoked here.
            If sCatalog.ToLowerInvariant() <> "phxsys" Then
                Dim dbToSever As New CDatabase("Integrated Security=SSPI;Persist Security Info=False;" & _
                                               "Data Source=" & CServerSettings.DatabaseServer & ";Initial Catalog=PHXSYS")
                Dim cmdNew = New SqlClient.SqlCommand("EXEC sp_revokedbaccess @login")
                Dim prmNew = New SqlClient.SqlParameter("@login", objCredential.UserName)
                cmdNew.Parameters.Add(prmNew)
                dbToSever.ExecuteNonQuery(cmdNew)
            End If
        Catch exc As Exception
            ' will get an exception if the user or the database is not available
            ' just do nothing
        End Try

        ' revoke access to the target database, 
        '   remove login, 
        '   remove key file
        Dim dbToRemove As New CDatabase("Integrated Security=SSPI;Persist Security Info=False;" & _
                                        "Data Source=" & sServer & ";Initial Catalog=" & sCatalog)
        Dim cmdRemove As SqlClient.SqlCommand
        Dim prmRemove As SqlClient.SqlParameter
        Try
            ' Revoke comes before the drop, because sp_droplogin refuses a login still mapped to a
            ' database user.
            cmdRemove = New SqlClient.SqlCommand("EXEC sp_revokedbaccess @login")
            prmRemove = New SqlClient.SqlParameter("@login", objCredential.UserName)
            cmdRemove.Parameters.Add(prmRemove)
            dbToRemove.ExecuteNonQuery(cmdRemove)
        Catch exc As Exception
            ' will get an exception if the user or the database is not available
            ' just do nothing
        End Try

        ' kill all connections to that database, in case any are still open.
        ' this probably isn't practical in environments where there
        '   may be open pooled connections that mis-behave and/or
        '   there are possibly different applications connecting to the same database.
        '   At any rate, we haven't yet objectively verified that pooling prevents us
        '   from reliably dropping the login.
        Try
            ' Sessions are killed before the drop, because a login cannot be dropped while it is
            ' logged in.
            KillUserConnections(dbToRemove, objCredential.UserName)
        Catch exc As Exception
            ' just do nothing
        End Try

        ' drop the login from the server hosting the target database
        Try
            cmdRemove = New SqlClient.SqlCommand("EXEC sp_droplogin @login")
            prmRemove = New SqlClient.SqlParameter("@login", objCredential.UserName)
            cmdRemove.Parameters.Add(prmRemove)
            dbToRemove.ExecuteNonQuery(cmdRemove)
        Catch exc As SqlClient.SqlException When exc.Number = 15007 OrElse exc.Number = 15151
            ' the login is not on the server (any more)
        Catch exc As Exception
            ' will get an exception if the database is not available or the login is still in use
            ' keep the .cred file so the login can still be removed later
            Throw
        End Try

        ' Runs only once the login is gone from the server; the revoke steps above may still have
        ' failed.
        RemoveSecuredDatabaseCredential(sServer, sCatalog)

    End Sub

#Region " External Interface "

    <CLSCompliant(False)> _
    Public Shared Function GetSecuredDatabase(ByVal sServer As String, ByVal sCatalog As String) As CDatabase

        Dim objCredential As CDBCredential = GetSecureDatabaseCredential(sServer, sCatalog)
        ' Throws ApplicationException if no .cred file exists for this server and catalog.
        Dim objDatabase As New CDatabase(objCredential.UserName, objCredential.Password, sServer, sCatalog)
        Return objDatabase

    End Function

#End Region

#Region " Environment Key Pair Handling "

    Private Const msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME As String = "GARRATIXServerDBKey_Private"

    Private Shared Function GetCryptoServiceProvider(ByVal sContainerName As String, _
                                                     ByVal eFlags As CspProviderFlags, _
                                                     ByVal clsSecurity As CryptoKeySecurity) As RSACryptoServiceProvider

        Dim clsParams As New CspParameters()
        clsParams.Flags = eFlags
        clsParams.KeyContainerName = sContainerName
        clsParams.CryptoKeySecurity = clsSecurity
        ' The 2048-bit size applies only when a new key is generated; with UseExistingKey the
        ' stored key is loaded. With PKCS#1 v1.5 padding, a 2048-bit key can encrypt at most 256 -
        ' 11 = 245 bytes, and an older 512-bit key at most 64 - 11 = 53 bytes.
        Dim objProvider As New RSACryptoServiceProvider(2048, clsParams)
        Return objProvider

    End Function

    Private Shared Sub SetPermissionsOnKeyContainer(ByVal clsSecurity As CryptoKeySecurity, _
                                                    ByVal sUserName As String, _
                                                    ByVal clsRights As CryptoKeyRights, _
                                                    ByVal clsAclType As AccessControlType)

        ' get all access rules currently applied to the key container
        Dim clsRules As AuthorizationRuleCollection
        clsRules = clsSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))

        ' show them all
        For Each ruleExisting As AuthorizationRule In clsRules
            ' Console output only; it does not affect the rules.
            Console.WriteLine(ruleExisting.IdentityReference.Value)
        Next

        ' create the rule for the specified user and access level
        Dim objAccount As New System.Security.Principal.NTAccount(sUserName)
        Dim objAccessRule As New CryptoKeyAccessRule(objAccount, clsRights, clsAclType)

        ' apply the specified rule to the container
        clsSecurity.AddAccessRule(objAccessRule)
        clsRules = clsSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))

        ' show the newly-applied rule
        For Each ruleExisting As AuthorizationRule In clsRules
            Console.WriteLine(ruleExisting.IdentityReference.Value)
        Next

    End Sub

    Private Shared Function ExportEnvironmentKeyPair() As Byte()

        Dim objProvider As RSACryptoServiceProvider = GetEnvironmentDecrypter()
        ' True includes the private parameters in the blob.
        Dim bytKey() As Byte = objProvider.ExportCspBlob(True)
        Return bytKey

    End Function

    Private Shared Sub ApplyEnvironmentKeyPair(ByVal bytaKey() As Byte)

        Dim objProvider As RSACryptoServiceProvider
        Try
            ' Deletes any existing container first; the Catch covers the case where none exists.
            objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                   CspProviderFlags.UseMachineKeyStore Or _
                                                   CspProviderFlags.UseExistingKey, _
                                                   Nothing)
            objProvider.PersistKeyInCsp = False
            objProvider.Clear()
        Catch exc As Exception
            ' ignore
        End Try

        ' UseExistingKey is omitted so the container is created for the import.
        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                                CspProviderFlags.UseMachineKeyStore, _
                                                Nothing)
        ' The blob must contain the private key for DecryptCredential to work afterwards.
        objProvider.ImportCspBlob(bytaKey)
        objProvider.PersistKeyInCsp = True
        objProvider.Clear()

    End Sub

    Private Shared Function GetEnvironmentDecrypter() As RSACryptoServiceProvider
        Dim objProvider As RSACryptoServiceProvider
        objProvider = GetCryptoServiceProvider(msENVIRONMENT_KEY_PAIR_KEY_CONTAINER_NAME, _
                                               CspProviderFlags.UseMachineKeyStore Or _
                                                CspProviderFlags.UseExistingKey, _
                                               Nothing)
        Return objProvider

    End Function

#End Region

#Region " Encryption Functions "

    Private Class CDBCredential
        Public Sub New(ByVal sUserName As String, ByVal sPassword As String)
            msUserName = sUserName
            msPassword = sPassword
        End Sub
        Private msUserName As String
        Private msPassword As String
        Public Property UserName() As String
            Get
                Return msUserName
            End Get
            Set(ByVal Value As String)
                msUserName = Value
            End Set
        End Property
        Public Property Password() As String
            Get
                Return msPassword
            End Get
            Set(ByVal Value As String)
                msPassword = Value
            End Set
        End Property
    End Class

    Private Const MIN_CRED_LENGTH As Integer = 8
    Private Const MAX_CRED_LENGTH As Integer = 13
    Private Const MIN_PWRD_LENGTH As Integer = 12
    Private Const MAX_PWRD_LENGTH As Integer = 18

    ' creates a random database login username and password.
    Private Shared Function GenerateRandomCredential() As CDBCredential
        ' Gives 11 to 16 characters in total: "ZZZ" plus 8 to 13 random characters.
        Dim sUserName As String = msNUMERIC_PREFIX & CreateRandomString(MIN_CRED_LENGTH, MAX_CRED_LENGTH)
        Dim sPassword As String = CreateRandomString(MIN_PWRD_LENGTH, MAX_PWRD_LENGTH)
        Dim clsCredential As New CDBCredential(sUserName, sPassword)
        Return clsCredential
    End Function

#Region " Random String Generation "

    Private Const msNUMERIC_PREFIX As String = "ZZZ"

    Private Shared Function CreateRandomString(ByVal iMinLength As Integer, ByVal iMaxLength As Integer) As String

        ' 73 characters: lowercase and uppercase letters without 'l' and 'I', ten digits, and 13
        ' symbols. '|' is absent, which DecryptCredential's Split relies on.
        Const sVALID_CHARACTERS As String = "abcdefghijkmnopqrstuvwxyzABCDEFGHJKLMNOPQRSTUVWXYZ0123456789!@#$%^&*()_+-"

        ' use a cryptographically strong random number to determine
        ' the length of the generated string (between the specified
        ' min and max lengths, inclusive)
        Dim newGen As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim bytes(3) As Byte
        newGen.GetBytes(bytes)
        Dim iLength As Integer = BitConverter.ToInt32(bytes, 0)
        iLength = System.Math.Abs(iLength)
        ' Maps the random value into [min, max]. Example: 12..18 gives 7 choices, so 40 Mod 7 = 5
        ' and the length is 17.
        iLength = iLength Mod (iMaxLength - iMinLength + 1)
        iLength += iMinLength
        ' Buffers are sized once; the Do loop redraws only the characters, never the length.
        Dim buf(iLength - 1) As Byte
        Dim result(iLength - 1) As Char

        Dim bHasCapitalLetter As Boolean
        Dim bHasLowerCaseLetter As Boolean
        Dim bHasDigit As Boolean
        Dim bHasSpecialChar As Boolean

        Dim iChar As Integer
        Dim c As Char
        Dim bIsUpper As Boolean
        Dim bIsLower As Boolean
        Dim bIsDigit As Boolean

        ' Every redraw replaces the whole string, not just the missing character class.
        Do
            ' loop until we have one of each type of character
            bHasCapitalLetter = False
            bHasLowerCaseLetter = False
            bHasDigit = False
            bHasSpecialChar = False

            ' generate random bytes to determine characters
            newGen.GetBytes(buf)

            For iChar = 0 To iLength - 1
                ' pick each character out of the valid characters,
                ' depending on the random number gathered from before, used as an index
                c = sVALID_CHARACTERS.Chars(buf(iChar) Mod sVALID_CHARACTERS.Length)

                bIsUpper = Char.IsUpper(c)
                bIsLower = Char.IsLower(c)
                bIsDigit = Char.IsDigit(c)

                bHasCapitalLetter = bHasCapitalLetter Or bIsUpper
                bHasLowerCaseLetter = bHasLowerCaseLetter Or bIsLower
                bHasDigit = bHasDigit Or bIsDigit
                ' Anything that is not a letter or digit counts as special, which here means the
                ' symbols in sVALID_CHARACTERS.
                bHasSpecialChar = bHasSpecialChar Or Not (bIsUpper Or bIsLower Or bIsDigit)

                result(iChar) = c
            Next
        Loop Until bHasCapitalLetter And bHasLowerCaseLetter And bHasDigit And bHasSpecialChar

        Return New String(result)

    End Function

#End Region

    Private Shared Function EncryptCredential(ByVal clsCredential As CDBCredential) As Byte()

        ' ASCII encoding is used, which works because all generated characters are ASCII. The
        ' longest value is 16 + 1 + 18 = 35 bytes, within the 53-byte limit.
        Dim bytaCredential() As Byte = System.Text.Encoding.ASCII.GetBytes(clsCredential.UserName & "|" & clsCredential.Password)
        Dim provider As RSACryptoServiceProvider = GetEnvironmentDecrypter()
        ' False selects PKCS#1 v1.5 padding; DecryptCredential must use the same setting.
        Dim bytaEncrypted() As Byte = provider.Encrypt(bytaCredential, False)
        Return bytaEncrypted

    End Function

    Private Shared Function DecryptCredential(ByVal bytaEncrypted() As Byte) As CDBCredential

        Dim provider As RSACryptoServiceProvider = GetEnvironmentDecrypter()
        ' Throws if the file was encrypted with a different key pair, for example before
        ' GenerateEnvironmentKeyPair or an import.
        Dim bytaDecrypted() As Byte = provider.Decrypt(bytaEncrypted, False)
        Dim sCredentials As String = System.Text.Encoding.ASCII.GetString(bytaDecrypted)
        ' '|' cannot occur in generated names or passwords, so there are exactly two parts.
        Dim saCredentials() As String = sCredentials.Split("|"c)
        Dim clsCredential As New CDBCredential(saCredentials(0), saCredentials(1))
        Return clsCredential

    End Function

    Private Shared Sub ExportCredentialToFile(ByVal clsCredential As CDBCredential, ByVal sPath As String)
        Dim bytaEncrypted() As Byte = EncryptCredential(clsCredential)
        System.IO.File.WriteAllBytes(sPath, bytaEncrypted)
    End Sub

    Private Shared Function ImportCredentialFromFile(ByVal sPath As String) As CDBCredential
        Dim bytaEncrypted() As Byte = System.IO.File.ReadAllBytes(sPath)
        Dim clsCredential As CDBCredential = DecryptCredential(bytaEncrypted)
        Return clsCredential
    End Function

    ' used when we have to connect to the database using stored credentials.
    Private Shared Function GetSecureDatabaseCredential(ByVal sServer As String, ByVal sCatalog As String) As CDBCredential

        Dim sPath As String
        sPath = CServerSettings.DatabaseCredentialsFolder
        sPath = System.IO.Path.Combine(sPath, sServer & "." & sCatalog & ".cred")
        ' This explicit check gives a message containing the path instead of a file-not-found
        ' error from ReadAllBytes.
        If Not System.IO.File.Exists(sPath) Then
            Throw New System.ApplicationException("Key file for database credentials '" & sPath & "' does not exist.")
        End If

        Return ImportCredentialFromFile(sPath)

    End Function

    Private Shared Sub RemoveSecuredDatabaseCredential(ByVal sServer As String, ByVal sCatalog As String)
        Dim sPath As String
        sPath = CServerSettings.DatabaseCredentialsFolder
        sPath = System.IO.Path.Combine(sPath, sServer & "." & sCatalog & ".cred")
        If System.IO.File.Exists(sPath) Then
            System.IO.File.Delete(sPath)
        End If
    End Sub

#End Region

#Region " Misc Functions "

    Private Shared Sub KillUserConnections(ByVal clsDatabase As CDatabase, ByVal sUserName As String)

        ' sp_who lists sessions server-wide, not only those in clsDatabase's catalog.
        Dim cmd As New SqlClient.SqlCommand("sp_who")
        Dim rdr As IDataReader = Nothing, oCmd As SqlClient.SqlCommand
        Dim iUserNameOrdinal As Integer, iSPIDOrdinal As Integer, iSPID As Integer
        rdr = clsDatabase.ExecuteReader(cmd)
        Try
            iUserNameOrdinal = rdr.GetOrdinal("loginame")
            iSPIDOrdinal = rdr.GetOrdinal("spid")
            Do While rdr.Read()
                ' An exact, case-sensitive match against the login name.
                If rdr.GetString(iUserNameOrdinal) = sUserName Then
                    ' sp_who returns spid as smallint, hence GetInt16.
                    iSPID = rdr.GetInt16(iSPIDOrdinal)
                    ' KILL takes no parameter, so the numeric SPID is concatenated into the
                    ' command.
                    oCmd = New SqlClient.SqlCommand("KILL " & CStr(iSPID))
                    clsDatabase.ExecuteNonQuery(oCmd)
                End If
            Loop
        Finally
            If rdr IsNot Nothing Then rdr.Dispose()
        End Try

    End Sub

#End Region

End Class
