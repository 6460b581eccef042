Option Strict On
Option Explicit On
Imports System.Xml
Imports MelviVan

''' <summary>
''' Entry point for the server's session-management requests. It handles admin console commands,
''' agency registration, roaming-slot queries, user login and client-ID validation. Each request
''' method returns a single serialized string, and failures are prefixed with a numeric code rather
''' than thrown back to the caller.
''' </summary>
Public Class CPHXValidation
    Private Const OBJECT_NAME As String = "CPHXValidation"
    ''' <summary>
    ''' Created at construction so that the ServerDirectory and StaMode setters can forward their
    ''' values before Open runs; Open replaces this instance with a fresh one.
    ''' </summary>
    Private mclsAgencies As New CAgencies
    ''' <summary>
    ''' Left unset until Open fetches the shared session manager, so Command, Login and Validate all
    ''' depend on Open having been called first.
    ''' </summary>
    Private mclsSessionManager As CSessionManager

    Private msServerDirectory As String = ""
    Private msServerName As String = ""
    Private msGUID As String = ""
    Private mclsLog As MelviVan.CLog
    ''' <summary>
    ''' Defaults to True and is copied into each agencies collection that Open creates.
    ''' </summary>
    Private mbStaMode As Boolean = True

    Public Sub New()
        ' The second argument is passed straight to the logger constructor, which receives this
        ' class's runtime type as the first.
        mclsLog = New CLog(Me.GetType(), "ENTERPRISE")
    End Sub

    Public ReadOnly Property GUIDID() As String
        Get
            ' The identifier is generated lazily on first read and then cached, so every later
            ' read on the same instance returns the same value.
            If Len(msGUID) = 0 Then
                msGUID = System.Guid.NewGuid.ToString()
            End If

            GUIDID = msGUID
        End Get
    End Property
    Public ReadOnly Property ServerName() As String
        Get
            ServerName = msServerName
        End Get
    End Property
    Public Property ServerDirectory() As String
        Get
            ServerDirectory = msServerDirectory
        End Get
        Set(ByVal Value As String)
            msServerDirectory = Value
            ' The value is pushed into the current agencies collection immediately, and Open also
            ' reapplies it to the collection it creates.
            mclsAgencies.ServerDirectory = Value
        End Set
    End Property

    Public Property StaMode() As Boolean
        Get
            StaMode = mbStaMode
        End Get
        Set(ByVal Value As Boolean)
            mbStaMode = Value
            ' This guard lets the setter run even if the agencies collection has not been created.
            If Not mclsAgencies Is Nothing Then
                mclsAgencies.StaMode = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The server name is stored, and a new agencies collection is loaded for it. The process-wide
    ''' session manager is then initialized from that collection's system database proxy. Set
    ''' ServerDirectory and StaMode before calling this, because the new collection takes their
    ''' values here. The sessions parameter is not read in this method.
    ''' </summary>
    Public Function Open(Optional ByVal sServername As String = "localhost", Optional ByVal iSessions As Short = 16) As Boolean
        msServerName = sServername

        ' Any previously loaded agencies collection is replaced, so agencies seen before a second
        ' Open are no longer reachable through this object.
        mclsAgencies = New CAgencies
        mclsAgencies.ServerDirectory = msServerDirectory
        mclsAgencies.StaMode = mbStaMode

        'Load the agencies first
        If mclsAgencies Is Nothing Then
            Dim sFatalError As String
            sFatalError = "CPHXValidation.Open: Unable to load Agencies - mclsAgencies is nothing" & vbCrLf
            mclsLog.LogFatal(sFatalError)
            Throw New Exception(sFatalError)
        End If
        Try
            ' A load failure is logged as fatal and rethrown wrapped with the original exception.
            ' Open therefore either returns True or throws; it never returns False.
            mclsAgencies.Load(sServername)
        Catch ex As Exception
            Dim sFatalError As String
            sFatalError = "CPHXValidation.Open: Unable to load Agencies - no sessions cached" & vbCrLf & ex.ToString()
            mclsLog.LogFatal(sFatalError, ex)
            Throw New Exception(sFatalError, ex)

        End Try

        ' The session manager is a shared instance built from the agencies collection, and the
        ' next line keeps a reference to it for the session lookups in Command, Login and
        ' Validate.
        Global.PhxLibS.CSessionManager.InitializeSessionManager(mclsAgencies.SysDatabaseProxy, Me.mclsAgencies)
        Me.mclsSessionManager = Global.PhxLibS.CSessionManager.GetSessionManager

        Open = True
    End Function

    ''' <summary>
    ''' Reads an XML payload from the method's first parameter and takes the text of CMD/Request. It
    ''' matches that text case-insensitively against the console commands and returns a single
    ''' string describing the result. Only the logging and statistics commands change state, and
    ''' they do so on the dispatcher passed in.
    ''' </summary>
    Public Function Command(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsDispatcher As CPhxDispatcher) As CPhxParam

        'Creates the return class
        Dim clsReturnData As New CPhxParam

        'Holds what was requested
        Dim strSQL As String = ""
        Dim clsXML As New XmlDocument
        Dim objNode As XmlNode
        Dim strCmd As String
        Dim strAction As String
        Dim strProgress As String
        Dim objSession As CSession

        'Send the passed data into the XML parser from the request byte array
        strProgress = "Parsing data"
        ' This is the reply for any command text that matches none of the Case labels, because the
        ' Select has no Case Else.
        strAction = "Invalid Request"
        Try
            ' If the parameter cannot be deserialized, the method replies with the plain "Invalid
            ' Request" text and nothing is logged.
            strSQL = CStr(clsMethod.Params(1).DeSerializeParamData(False))
        Catch ex As Exception
            'Invalid User Data.
            clsReturnData.SerializeStringParam(strAction)
            Return clsReturnData
        End Try
        Try

            'Begin by checking it for the against the db
            strProgress = "Invalid XML Stream format"
            ' strProgress is set before each step so that the catch block can report which stage
            ' failed. For example, a payload that is not well-formed XML yields "Invalid Request
            ' State: Invalid XML Stream format".
            clsXML.LoadXml(strSQL)

            'Check the request
            strProgress = "Invalid request"
            ' A missing node leaves objNode as Nothing. Reading InnerXml on it then throws, and
            ' the catch block turns that into the "Invalid request" state reply.
            objNode = clsXML.SelectSingleNode("CMD/Request")
            strCmd = objNode.InnerXml

            ' Commands are upper-cased before matching, so "logging on" and "Logging On" select
            ' the same branch.
            Select Case UCase(strCmd)
                Case "HELP"
                    strAction = "Help                 - This Help " & vbCrLf & _
                                "Active Sessions      - " & vbCrLf & _
                                "Drop Session #       - " & vbCrLf & _
                                "Add Sessions         - " & vbCrLf & _
                                "Logging On           - " & vbCrLf & _
                                "Logging Off          - " & vbCrLf & _
                                "Statistics On        - " & vbCrLf & _
                                "Statistics Off       - " & vbCrLf & _
                                "ProcMgr Logging On   - Tell the Process Manager to write out debugging information." & vbCrLf & _
                                "ProcMgr Logging Off  - Disable Process Manager logging."
                Case "ACTIVE SESSIONS"
                    'Return all active sessions
                    Dim sessions As IList(Of CSession) = mclsSessionManager.GetActiveSessions()
                    ' The session fields are concatenated as they are, with no escaping, into an
                    ' RTN/Sessions wrapper that carries the session count. Two sessions produce
                    ' Active=2 followed by two Session elements.
                    strAction = "<RTN><Sessions Active=" & CStr(sessions.Count) & ">"
                    For Each objSession In sessions
                        strAction &= "<Session>" & _
                                            "<Agency>" & objSession.Agency.AgencyName & "</Agency>" & _
                                            "<StationCode>" & objSession.StationCode & "</StationCode>" & _
                                            "<StationName>" & objSession.StationName & "</StationName>" & _
                                            "<UserName>" & objSession.UserName & "</UserName>" & _
                                            "<Issued>" & objSession.Assigned.ToString & "</Issued>" & _
                                            "<LastUsed>" & objSession.LastUsed.ToString & "</LastUsed>" & _
                                     "</Session>"
                    Next objSession
                    strAction &= "</Sessions></RTN>"
                Case "DROP SESSION"
                    strAction = "Session NOT Dropped."
                Case "ADD SESSIONS"
                    strAction = "Deprecated command."
                Case "LOGGING ON"
                    ' The log path is built from the server directory. A directory of C:\Srv gives
                    ' C:\Srv\debuglogs\, and an unset directory gives \debuglogs\.
                    clsDispatcher.LogPath = msServerDirectory & "\debuglogs\"
                    clsDispatcher.EnableLogging = True
                    strAction = "Dispatch logging enabled logs will be saved in " & clsDispatcher.LogPath & "."
                Case "LOGGING OFF"
                    clsDispatcher.EnableLogging = False
                    strAction = "Dispatch logging disabled."
                Case "STATISTICS ON"
                    clsDispatcher.EnableNetworkStatistics = True
                    strAction = "Network statistics is turned on."
                Case "STATISTICS OFF"
                    clsDispatcher.EnableNetworkStatistics = False
                    strAction = "Network statistics is turned off."
                Case "PROCMGR LOGGING ON"
                    strAction = "PROCMGR LOGGING ON - Depricated command."
                Case "PROCMGR LOGGING OFF"
                    strAction = "PROCMGR LOGGING OFF - Depricated command."
            End Select
        Catch ex As Exception
            strAction = "Invalid Request State: " & strProgress
            mclsLog.LogError(strAction, ex)
        End Try
        clsReturnData.SerializeStringParam(strAction)
        Command = clsReturnData

    End Function

    ''' <summary>
    ''' Registers a machine against an agency. The request must carry all four of AgencyName,
    ''' InstallPWD, MachineName and StationCode. The install password is checked against the
    ''' agency's Enterprise rows, and on success a newly generated license key is returned. Replies
    ''' start with "0:" on failure, or with the key's slot number on success.
    ''' </summary>
    Public Function Registration(ByVal bytaRequest() As Byte, ByVal clsMethod As CPhxMethod) As CPhxParam

        Dim strSQL As String = ""
        Dim bValidated As Boolean
        Dim objAgency As CAgency
        Dim clsKey As CKeyCode
        Dim clsReturnData As New CPhxParam

        'Holds what was requested
        Dim clsXML As New XmlDocument
        Dim strProgress As String = ""
        Dim objNode As XmlNode
        Dim strMsg As String

        Dim strAgencyName As String
        Dim strUserPass As String
        Dim strCStationCode As String
        Dim strInstallPass As String
        Dim strMachineName As String
        Dim strCDKey As String
        Dim strStationCode As String

        strProgress = ""
        strAgencyName = ""
        strUserPass = ""
        strCStationCode = ""
        strMachineName = ""
        strCDKey = ""
        strStationCode = ""
        strInstallPass = ""
        objAgency = Nothing

        'Send the passed data into the XML parser from the request byte array
        Try
            ' If deserialization fails, the full exception text is embedded in the "0:" reply.
            strSQL = CStr(clsMethod.Params(1).DeSerializeParamData(False))
        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Invalid registration format - corrupt data validation stream: '" & ex.ToString() & "'")
            Return clsReturnData
        End Try
        Try
            strProgress = "Invalid XML Stream format: [" & strSQL & "]"
            clsXML.LoadXml(strSQL)

            strProgress = "Missing <AgencyName>"
            ' Each missing element makes InnerText throw on Nothing. The catch block then names
            ' that element through strProgress, so an absent InstallPWD is reported as "Missing
            ' <InstallPWD>".
            objNode = clsXML.SelectSingleNode("REQ/AgencyName")
            strAgencyName = objNode.InnerText()

            strProgress = "Missing <InstallPWD>"
            objNode = clsXML.SelectSingleNode("REQ/InstallPWD")
            strInstallPass = objNode.InnerText()

            strProgress = "Missing <MachineName>"
            objNode = clsXML.SelectSingleNode("REQ/MachineName")
            strMachineName = objNode.InnerText()

            strProgress = "Missing <StationCode>"
            objNode = clsXML.SelectSingleNode("REQ/StationCode")
            strStationCode = objNode.InnerText()

        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Invalid registration format - corrupt data validation stream: '" & strProgress & "'")
            Return clsReturnData
        End Try


        Try
            bValidated = False

            'Find the agency object
            strProgress = "Searching for Agency: " & strAgencyName
            ' The agency is looked up by name through the collection; an unknown name gets its own
            ' "0:" reply in the Else branch.
            objAgency = mclsAgencies.ItemByName(strAgencyName)
            If Not objAgency Is Nothing Then
                ' Column order matters for the ordinal reads below: 0 is AdminPWD, 1 is
                ' InstallPWD, 2 is CDKey and 3 is LicenseKey. AdminPWD is selected but never
                ' compared.
                strSQL = "SELECT AdminPWD, InstallPWD, CDKey, LicenseKey " & _
                        "FROM Enterprise"
                strProgress = "Validating Agency password: " & strAgencyName
                Using reader As SqlClient.SqlDataReader = objAgency.DatabaseProxy.ExecuteReader(strSQL)
                    While reader.Read

                        ' The InstallPWD comparison is case-sensitive. The LicenseKey and CDKey
                        ' comparisons that follow ignore case. A match on any of the three
                        ' columns, in any row, validates the request.
                        If Not (reader.IsDBNull(1)) Then
                            strCDKey = reader.GetString(1)
                            If strInstallPass = strCDKey Then
                                bValidated = True
                            End If
                        End If
                        If Not (reader.IsDBNull(3)) Then
                            strCDKey = reader.GetString(3)
                            If UCase(strInstallPass) = UCase(strCDKey) Then
                                bValidated = True
                            End If
                        End If
                        If Not (reader.IsDBNull(2)) Then
                            strCDKey = reader.GetString(2)
                            If UCase(strInstallPass) = UCase(strCDKey) Then
                                bValidated = True
                            End If
                        End If
                    End While
                End Using
            Else
                clsReturnData.SerializeStringParam("0:Agency Name not found within defined databases.")
                Return clsReturnData
            End If

            ' A known agency with no matching password gets a different "0:" message from an
            ' unknown agency.
            If Not bValidated Then
                clsReturnData.SerializeStringParam("0:Agency Name not found within defined databases the given password.")
                Return clsReturnData
            End If

            ' A key is generated only after validation succeeds, so rejected requests never
            ' consume one.
            clsKey = objAgency.License.GenerateLicKey()

            ' The reply takes the form slot:keycode|database|server. For example, slot 4 with key
            ' code K1 on database D and server S produces "4:K1|D|S".
            strMsg = clsKey.SlotNumber.ToString() & ":" & clsKey.KeyCode & "|" & objAgency.Database & "|" & objAgency.Server
            clsReturnData.SerializeStringParam(strMsg)
            Return clsReturnData
        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Registration Rejected: '" & strProgress & "'" & vbCrLf & ex.ToString())
            Return clsReturnData
        End Try

    End Function

    'Roamer - Request slots
    Public Function RequestRoamingSlots(ByVal bytaRequest() As Byte, ByVal clsMethod As CPhxMethod) As CPhxParam
        ' Validates an agency and install password in the same way as Registration, but finds the
        ' agency by scanning the collection with a case-insensitive name match. It then returns
        ' the slots already bound to non-roaming stations as "slot:machine;" pairs. StationCode is
        ' not read from the request here.
        Dim strSQL As String = ""
        Dim bValidated As Boolean
        Dim objAgency As CAgency
        Dim clsReturnData As New CPhxParam

        'Holds what was requested
        Dim clsXML As New XmlDocument
        Dim strProgress As String = ""
        Dim objNode As XmlNode
        Dim strRslt As String = ""
        Dim readerA As SqlClient.SqlDataReader
        Dim readerB As SqlClient.SqlDataReader

        Dim strAgencyName As String
        Dim strInstallPass As String
        Dim strMachineName As String
        Dim strCDKey As String
        Dim strStationCode As String
        Dim sngSlot As Short

        strProgress = ""
        strAgencyName = ""
        strMachineName = ""
        strStationCode = ""
        strInstallPass = ""
        objAgency = Nothing

        'Send the passed data into the XML parser from the request byte array
        Try
            strSQL = CStr(clsMethod.Params(1).DeSerializeParamData(False))
        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Invalid registration format - corrupt data validation stream: '" & ex.ToString() & "'")
            Return clsReturnData
        End Try
        Try
            strProgress = "Invalid XML Stream format: [" & strSQL & "]"
            clsXML.LoadXml(strSQL)

            strProgress = "Missing <AgencyName>"
            objNode = clsXML.SelectSingleNode("REQ/AgencyName")
            strAgencyName = objNode.InnerText()

            strProgress = "Missing <InstallPWD>"
            objNode = clsXML.SelectSingleNode("REQ/InstallPWD")
            strInstallPass = objNode.InnerText()

            strProgress = "Missing <MachineName>"
            objNode = clsXML.SelectSingleNode("REQ/MachineName")
            strMachineName = objNode.InnerText()

        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Invalid registration format - corrupt data validation stream: '" & strProgress & "'")
            Return clsReturnData
        End Try


        Try
            bValidated = False

            'Find the agency object
            strProgress = "Searching for Agency: " & strAgencyName
            ' The loop stops at the first agency whose name matches and whose password validates,
            ' so objAgency still refers to that agency after Exit For and is used for the slot
            ' query below.
            For Each objAgency In mclsAgencies
                ' Unlike ItemByName in Registration, this comparison upper-cases both names, so
                ' "acme" matches "ACME".
                If objAgency.AgencyName.ToUpper = strAgencyName.ToUpper Then
                    strSQL = "SELECT AdminPWD, InstallPWD, CDKey, LicenseKey " & _
                             "FROM Enterprise"
                    strProgress = "Validating Agency password: " & strAgencyName
                    readerA = objAgency.DatabaseProxy.ExecuteReader(strSQL)
                    Try
                        While readerA.Read

                            If Not (readerA.IsDBNull(1)) Then
                                strCDKey = readerA.GetString(1)
                                If strInstallPass = strCDKey Then
                                    bValidated = True
                                End If
                            End If
                            If Not (readerA.IsDBNull(3)) Then
                                strCDKey = readerA.GetString(3)
                                If UCase(strInstallPass) = UCase(strCDKey) Then
                                    bValidated = True
                                End If
                            End If
                            If Not (readerA.IsDBNull(2)) Then
                                strCDKey = readerA.GetString(2)
                                If UCase(strInstallPass) = UCase(strCDKey) Then
                                    bValidated = True
                                End If
                            End If
                        End While
                    Finally
                        ' The reader is disposed in Finally so the connection's reader is released
                        ' even when a GetString call throws partway through the rows.
                        If Not readerA Is Nothing Then
                            CType(readerA, IDisposable).Dispose()
                        End If
                    End Try

                    ' If a name matches but the password does not, the loop keeps going in case a
                    ' later agency has the same name.
                    If bValidated = True Then
                        Exit For
                    End If
                End If
            Next objAgency

            If Not bValidated Then
                clsReturnData.SerializeStringParam("0:Agency Name not found within defined databases for the given password.")
                Return clsReturnData
            End If

            strProgress = "Sending Registration to DB"

            'Send Registration data back to the thin client for logging into the database
            bValidated = False
            ' Only rows that have a station code, no roaming station code and a positive slot
            ' number are returned, so unassigned and roaming slots are excluded.
            strSQL = "SELECT SlotNo, MachineName FROM LICKEY WHERE (StationCode IS NOT NULL) AND (RoamingStationCode IS NULL) AND (SlotNo>0)"
            readerB = objAgency.DatabaseProxy.ExecuteReader(strSQL)
            Try
                While readerB.Read
                    ' Rows with a null slot number or a null machine name are skipped without any
                    ' error.
                    If Not (readerB.IsDBNull(1)) And Not (readerB.IsDBNull(0)) Then
                        strMachineName = readerB.GetString(1)
                        sngSlot = readerB.GetInt16(0)
                        ' Each qualifying row appends "slot:machine;". Slots 2 on PC1 and 5 on PC2
                        ' give "2:PC1;5:PC2;", and no rows gives an empty string.
                        strRslt = strRslt & sngSlot & ":" & strMachineName & ";"
                    End If
                End While
            Finally
                If Not readerB Is Nothing Then
                    CType(readerB, IDisposable).Dispose()
                End If
            End Try

            clsReturnData.SerializeStringParam(strRslt)
            Return clsReturnData

        Catch ex As Exception
            clsReturnData.SerializeStringParam("0:Registration Rejected: '" & strProgress & "'" & vbCrLf & ex.ToString())
            Return clsReturnData
        End Try

    End Function

    ''' <summary>
    ''' Authenticates a user for an agency and returns a session reply. The steps run in order:
    ''' parse the PHX request, check the license key type, machine name and client version, find the
    ''' agency, verify the password, and then reuse, drop or refuse any session already on the
    ''' station before assigning a new one. Reply prefixes are "0:" for rejection, "-1:" for a
    ''' version mismatch and "-2:" for a station in use; a success reply begins with the client ID.
    ''' </summary>
    Public Function Login(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal sRemoteIP As String) As CPhxParam

        Dim bSwitchSession As Boolean
        Dim objSession As CSession
        Dim iUserID As Integer
        Dim bValidated As Boolean
        Dim oKey As CKeyCode

        'Holds what was requested
        Dim clsXML As New XmlDocument
        Dim strProgress As String = ""
        Dim strSQL As String = ""
        Dim objNode As XmlNode
        Dim strMsg As String
        Dim strAgencyName As String
        Dim strStationCode As String = ""
        Dim strCommCode As String
        Dim strClientVersion As String
        Dim strUserName As String
        Dim strUserPass As String
        Dim strMachineName As String
        Dim strLICKEY As String
        Dim objAgency As CAgency
        Dim reader As SqlClient.SqlDataReader
        Dim strSpecialRole As String
        Dim strUserSQL As String

        ' Session switching is off unless the request carries SwitchSession with the text TRUE,
        ' compared without regard to case.
        bSwitchSession = False
        Login = New CPhxParam

        oKey = New CKeyCode
        Try
            strSQL = CStr(clsMethod.Params(1).DeSerializeParamData(False))
        Catch ex As Exception
            Login.SerializeStringParam("0:Invalid credential format - corrupt data validation stream: '" & ex.ToString() & "'")
            Return Login
        End Try

        Try
            strProgress = "Invalid XML Stream format: [" & strSQL & "]"
            clsXML.LoadXml(strSQL)

            strProgress = "Missing <AgencyName>"
            objNode = clsXML.SelectSingleNode("PHX/AgencyName")
            strAgencyName = objNode.InnerText()
            strProgress = "Missing <UserName>"
            objNode = clsXML.SelectSingleNode("PHX/UserName")
            strUserName = objNode.InnerText()
            strProgress = "Missing <UserPWD>"
            objNode = clsXML.SelectSingleNode("PHX/UserPWD")
            strUserPass = objNode.InnerText()

            strProgress = "Missing <MachineName>"
            objNode = clsXML.SelectSingleNode("PHX/MachineName")
            strMachineName = objNode.InnerText()

            strProgress = "Missing <LICKEY>"
            objNode = clsXML.SelectSingleNode("PHX/LICKEY")
            strLICKEY = objNode.InnerText()
            ' Setting KeyCode on the key object lets its KeyType be checked after parsing, and
            ' only the LICKEY type is accepted.
            oKey.KeyCode = strLICKEY

            strProgress = "Missing <StationCode>"
            objNode = clsXML.SelectSingleNode("PHX/StationCode")
            strStationCode = objNode.InnerText()

            strProgress = "Missing <CommCode>"
            objNode = clsXML.SelectSingleNode("PHX/CommCode")
            strCommCode = objNode.InnerText()

            strProgress = "Missing <ClientVersion>"
            objNode = clsXML.SelectSingleNode("PHX/ClientVersion")
            strClientVersion = objNode.InnerText()

            Dim SwitchNode As XmlNode
            Dim Switch As String
            ' SwitchSession is optional. Its absence throws inside this inner Try and is treated
            ' as False, without failing the outer parse.
            Try
                strProgress = "Checking for Switch Session Control Approval"
                SwitchNode = clsXML.SelectSingleNode("PHX/SwitchSession")
                Switch = SwitchNode.InnerText()
                If UCase(Switch) = "TRUE" Then
                    bSwitchSession = True
                End If
            Catch ex As Exception

                bSwitchSession = False
            End Try

        Catch ex As Exception
            Login.SerializeStringParam("0:Invalid credential format - corrupt data validation stream: '" & strProgress & "'")
            Return Login
        End Try

        ' SpecialRole is optional. If it is absent, strSpecialRole stays Nothing and is passed to
        ' the session manager as Nothing.
        Try
            Dim spr As XmlNode
            spr = clsXML.SelectSingleNode("PHX/SpecialRole")
            If Not spr Is Nothing Then
                strSpecialRole = spr.InnerText
            End If
        Catch ex As Exception
            ' ignore errors
        End Try

        ' Explicit check for LICKEY
        If oKey.KeyType <> CKeyCode.enumKeyCodeTypes.kycdLICKEY Then
            ' The key type is checked before the agency lookup, so a wrong key type is rejected
            ' without touching any agency.
            Login.SerializeStringParam("0:Invalid License 'LICKEY'")
            Return Login
        End If

        ' Verify the machine name value
        If Len(Trim(strMachineName)) = 0 Then
            ' A machine name made only of spaces counts as blank.
            Login.SerializeStringParam("0:Invalid Machine Name '<blank>'")
            Return Login
        End If

        ' Check client/server version compatibility, unless client is GARRATIXMonitor
        If Not strClientVersion.Equals( _
                 "GARRATIXMonitor") Then
            ' The version check is skipped entirely when the client version string equals that
            ' fixed monitor name.
            Dim myFileVersionInfo As FileVersionInfo
            Dim mine() As String
            Dim theirs() As String
            Dim major As Boolean
            Dim minor As Boolean
            Dim os As String
            myFileVersionInfo = FileVersionInfo.GetVersionInfo(Me.GetType.Assembly.Location)
            ' When this registry value reads "true" in any case, the version check is skipped. A
            ' missing value leaves the check in force.
            os = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VELTEVIK\PartnerXEServer\Install\", "OverrideVersionCheck", ""))
            If os Is Nothing OrElse Not os.ToLower.Equals("true") Then
                mine = Split(myFileVersionInfo.FileVersion, ".")
                theirs = Split(strClientVersion, ".")
                major = (mine(0) = theirs(0))
                minor = (theirs.Length > 1 AndAlso mine(1) = theirs(1))
                If major = False Or minor = False Then
                    Login.SerializeStringParam( _
                         String.Format( _
                        "-1:Client Version ({0}) does not match Server Version ({1})", _
                         strClientVersion, _
                         myFileVersionInfo.FileVersion) _
                         )
                    Return Login
                End If
            End If
        End If

        'Find the agency object
        objAgency = mclsAgencies.ItemByName(strAgencyName)
        ' The agency is looked up only after the cheap request checks have passed.
        If objAgency Is Nothing Then
            Login.SerializeStringParam("0:Agency Name not found within defined databases")
            Return Login
        End If

        'Start the validation process
        If objAgency.Enabled = False Then
            Login.SerializeStringParam("0:Agency is currently disabled")
            Return Login
        End If

        'Password is encrypted on the client the same way it is encrypted in the db
        'This means we need no clear text across the internet
        'Checks to see if the user in the user table (if the agency database supports users)

        Dim bCSRLogin As Boolean
        Dim clsEncoding As CEncoding
        Dim dtNow As Date
        Dim dtYesterday As Date
        Dim dtTomorrow As Date

        'Begin to validate the user login
        Try
            ' Both the client and the database hold the password in the same encoded form, so
            ' every comparison below is between hashes built with the license key string.
            clsEncoding = New CEncoding
            Select Case UCase(strUserName)
                Case "SISCSR"
                    dtNow = Now
                    ' For this user name, the expected password is MD5(MD5(date as MM/dd/yyyy) &
                    ' LICKEY). Today's server date is tried first, then yesterday, then tomorrow,
                    ' which gives a three-day window.
                    strMsg = clsEncoding.MD5HashString(clsEncoding.MD5HashString(Format(dtNow, "MM/dd/yyyy")) & strLICKEY)
                    'Minus 1 day
                    If strUserPass = strMsg Then
                    Else
                        ' The empty Then branches mean a match falls through to the flag below,
                        ' while a mismatch moves on to the next date.
                        dtYesterday = dtNow.Subtract(New TimeSpan(1, 0, 0, 0))
                        strMsg = clsEncoding.MD5HashString(clsEncoding.MD5HashString(Format(dtYesterday, "MM/dd/yyyy")) & strLICKEY)
                        If strUserPass = strMsg Then
                        Else
                            dtTomorrow = dtNow.Add(New TimeSpan(1, 0, 0, 0))
                            strMsg = clsEncoding.MD5HashString(clsEncoding.MD5HashString(Format(dtTomorrow, "MM/dd/yyyy")) & strLICKEY)
                            If strUserPass = strMsg Then
                            Else
                                Login.SerializeStringParam("0:Invalid User ID")
                                Return Login
                            End If
                        End If
                    End If
                    ' This path never checks the license expiry or calls the login procedure, and
                    ' it leads to the agency admin session rather than a per-user session.
                    bCSRLogin = True
                Case Else
                    ' Logins are refused once the license expiry is in the past. The one exception
                    ' is an expiry equal to the fixed literal date, which never expires.
                    If objAgency.License.ExpireDate < Now And Not objAgency.License.ExpireDate.Equals(#1/1/2001#) Then
                        Login.SerializeStringParam("0:Server Agency License Key has expired - this server will no longer allow logins.")
                        Return Login
                    End If
                    ' Single quotes are removed from the user name before it is placed in the
                    ' procedure call text, so O'Neil is looked up as ONeil.
                    strUserSQL = "exec sSYS_Login '" & Replace(strUserName, "'", "") & "'"
                    reader = objAgency.DatabaseProxy.ExecuteReader(strUserSQL)
                    Try
                        While reader.Read
                            ' Column 0 is read as the user ID and column 1 as the stored password
                            ' value. The value is hashed with LICKEY and compared to the client's
                            ' password, and any matching row validates the login.
                            If Not reader.IsDBNull(0) AndAlso Not reader.IsDBNull(1) Then
                                strMsg = clsEncoding.MD5HashString(reader.GetString(1) & strLICKEY)
                                If strMsg = strUserPass Then
                                    bValidated = True
                                    iUserID = reader.GetInt16(0)
                                    ' A validated ADMIN user is also routed to the agency admin
                                    ' session instead of a per-user session.
                                    If UCase(strUserName) = "ADMIN" Then
                                        bCSRLogin = True
                                    End If
                                End If
                            End If
                        End While
                    Finally
                        If Not reader Is Nothing Then
                            CType(reader, IDisposable).Dispose()
                        End If

                    End Try

                    ' A user with no matching row and a user with the wrong password get the same
                    ' reply.
                    If bValidated = False Then
                        Login.SerializeStringParam("0:Invalid User ID: " & strUserName)
                        Return Login
                    End If
            End Select
        Catch ex As Exception
            Login.SerializeStringParam("0:Unable to validate UserID - " & ex.ToString())
            Return Login
        End Try

        ' Existing-session handling applies only to ordinary users; the CSR and ADMIN paths go
        ' straight to the admin session.
        If Not bCSRLogin Then
            'Don't assign a new session if the user is being switched
            Dim bIgnoreSwitch As Boolean
            bIgnoreSwitch = False
            ' The station code is passed in two argument positions. The result is the session
            ' currently held for this station, if there is one.
            objSession = mclsSessionManager.GetAndUseSession(objAgency.ID, oKey.KeyCode, strStationCode, strStationCode, strUserName, strSpecialRole)
            'Default Action
            If Not (objSession Is Nothing) Then
                ' If the held session belongs to the same machine (compared without regard to
                ' case), it is either reused or dropped. If it belongs to a different machine, it
                ' is either taken over or reported as in use.
                If objSession.StationName.ToUpper = strMachineName.ToUpper Then
                    ' A session is reused only when both the user name and the employee ID match.
                    ' Otherwise it is dropped as stale and a new session is assigned below.
                    If objSession.UserName = strUserName And objSession.EmployeeID = iUserID Then
                        ' The reused reply packs the number as SessionID * 65536 + CommCode.
                        ' Session 3 with comm code 5 gives 196613, which is followed by the expiry
                        ' date, the session key and the time zone.
                        Login.SerializeStringParam((objSession.SessionID * CInt(&H10000)) + objSession.CommCode & ";" & objAgency.License.ExpireDate.ToString("MM/dd/yyyy") & ":Validated (reused):" & objSession.SessionKey & "~" & objAgency.TimeZone)
                        Return Login
                    Else
                        'This is a ghost session (typically if the browser crashed without dropping the session)
                        mclsSessionManager.DropSession(objSession.ClientID)
                    End If
                Else
                    ' Another machine's session on this station is dropped only when the client
                    ' asked to switch sessions; otherwise the login is refused with "-2:".
                    If bSwitchSession Then
                        'Drop the session used
                        mclsSessionManager.DropSession(objSession.ClientID)
                    Else
                        Login.SerializeStringParam("-2:Station seat inuse by '" & objSession.StationName & "'")
                        Return Login
                    End If

                End If
            End If
        End If
        'Prepare a session object for this user
        Try
            ' The admin session is per agency, while ordinary users get a new session bound to the
            ' user, machine, station, comm code, license key and remote IP.
            If bCSRLogin Then
                objSession = mclsSessionManager.GetAgencyAdminSession(objAgency.ID)
            Else
                ' CommCode must parse as an integer that fits in Short. Otherwise the conversion
                ' throws and the catch block replies with "0:Unable to obtain session".
                objSession = mclsSessionManager.AssignNewSession(iUserID, strUserName, strMachineName, strStationCode, CShort(CInt(strCommCode)), strLICKEY, objAgency.ID, sRemoteIP, strSpecialRole)
            End If
            ' A Nothing result from the session manager is reported as every session for the
            ' agency being in use.
            If objSession Is Nothing Then
                Login.SerializeStringParam("0:All sessions for this agency are in use.")
                Return Login
            End If

            Dim sWarning As String
            sWarning = String.Empty
            ' If the user count has been exceeded, the login still succeeds, but the session key
            ' is followed by ":warning".
            If objSession.UserCountExceeded Then
                sWarning = ":warning"
            End If
            ' The success reply is clientID;expiry:Validated [userid=N]:sessionKey, then an
            ' optional :warning, then ~timezone.
            Login.SerializeStringParam(objSession.ClientID & ";" & objAgency.License.ExpireDate.ToString("MM/dd/yyyy") & ":Validated [userid=" & objSession.EmployeeID & "]:" & objSession.SessionKey & sWarning & "~" & objAgency.TimeZone)
            Return Login
        Catch ex As Exception
            Login.SerializeStringParam("0:Unable to obtain session - " & ex.ToString)
        End Try

        Return Login
    End Function

    ''' <summary>
    ''' Resolves a client ID to its session through the session manager and marks it as used. Any
    ''' exception, including one raised when Open has not been called, becomes Nothing.
    ''' </summary>
    Friend Function Validate(ByVal lClientID As Integer) As CSession

        Try
            Dim objSession As CSession
            objSession = mclsSessionManager.GetAndUseSession(lClientID)
            Return (objSession)
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    Public ReadOnly Property Agencies() As CAgencies
        Get
            Agencies = mclsAgencies
        End Get
    End Property

    ''' <summary>
    ''' Returns True once the agencies collection has shut down. On an exception the error is logged
    ''' and the function falls through with its default False.
    ''' </summary>
    Public Function Shutdown() As Boolean
        Try


            ' This is the only step here; the session manager is not touched.
            mclsAgencies.Shutdown()
            Shutdown = True

        Catch ex As Exception
            Dim msg As String
            msg = DateTime.Now.ToString("[MM/dd/yy,HH:mm:ss] ") + "CPHXValidation.Shutdown: Error occured during shutdown : " + ex.Message
            mclsLog.LogError(msg, ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the agencies collection to refresh itself. Any exception is logged with a timestamp and
    ''' is not rethrown to the caller.
    ''' </summary>
    Public Function RefreshAgencies() As Integer

        Try

            mclsAgencies.RefreshAgencies()

        Catch ex As Exception
            Dim msg As String
            msg = DateTime.Now.ToString("[MM/dd/yy,HH:mm:ss] ") + "CPHXValidation.RefreshAgencies: Error occured during shutdown : " + ex.Message
            mclsLog.LogError(msg, ex)

        End Try
    End Function
End Class
