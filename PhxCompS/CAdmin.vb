Option Strict On
Option Explicit On
Option Compare Binary

Imports PhxLibS
Imports System.Data.SqlClient
Imports MelviVan
Imports System.Text

''' <summary>
''' Dispatches numbered administration requests to private handlers that run stored procedures or
''' text commands through the agency's database proxy, and returns their results as serialized
''' recordsets, strings, integers or booleans. Each handler reads mclsAgency, which HandleCall
''' assigns on every call, so HandleCall must run before any of them, including the public
''' GetComboListData.
''' </summary>
Public Class CAdmin
    Implements IPhxHandler

    Private Const OBJTYPE As Integer = 20000
    Private Const CLASS_NAME As String = "CAdmin"
    ''' <summary>
    ''' The row separator contains the column separator, so SaveData must split rows before columns;
    ''' splitting on "~" first would turn every row separator into extra empty columns.
    ''' </summary>
    Private Const ROW_SEPARATOR As String = "~|~"
    Private Const COLUMN_SEPARATOR As String = "~"

    'members
    Private mclsLog As New CLog(Me.GetType())
    ''' <summary>
    ''' Assigned from the caller at the start of every HandleCall; it supplies the database proxies,
    ''' the agency ID and path resolution used throughout the handlers.
    ''' </summary>
    Private mclsAgency As CAgency
    ''' <summary>
    ''' Holds the caller's state string from Params(1) for one call; HandleCall writes it back into
    ''' the same parameter before returning, so a change made during the call would travel back to
    ''' the caller.
    ''' </summary>
    Private msState As String

    'Properties
    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    ''' <summary>
    ''' Values must equal the MethodType numbers the client sends. HandleCall casts MethodType
    ''' straight to this enum, so renumbering an entry reroutes requests, and a number with no entry
    ''' falls to the Case Else error.
    ''' </summary>
    Private Enum enumMethodType
        efunGetList = 1
        efunGetData = 2
        efunSaveData = 3
        efunValidateData = 4
        efunIsProgressive = 5
        efunGetSyncUsersXML = 6
        efunGetVendorCodeXML = 7
        efunGetEmployeeProfileID = 8
        efunAddCompanyGroup = 9
        efunAddWritingCompany = 10
        efunGetEntityAgencyLogo = 11
        efunGetSystemGroupInfo = 12
        efunGetAgencySessions = 13
        efunDropAgencySession = 14
        efunGetFeatureEnabled = 15
        efunGetLastAccessed = 16
        efunSetLastAccessed = 17
        efunCheckCRMUserCount = 18
        efunHasRole = 19
    End Enum

    ''' <summary>
    ''' Caller contract: Params(1) is a state string passed in and out, and request arguments start
    ''' at Params(2). Any exception from a handler is logged in full, then rethrown as a plain
    ''' Exception whose message is prefixed with "CAdmin: ".
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam _
            Implements PhxLibS.IPhxHandler.HandleCall
        Dim clsRetParams As CPhxParam = New PhxLibS.CPhxParam()
        mclsAgency = clsAgency

        Try
            With clsMethod
                ' State is read before dispatch and written back only after the handler succeeds;
                ' when a handler throws, Params(1) is left as it arrived.
                Me.State = CStr(.Params(1).DeSerializeParamData(False))
                ' The cast does not validate the number; an unknown MethodType reaches Case Else.
                Select Case CType(.MethodType, enumMethodType)
                    Case enumMethodType.efunGetList
                        clsRetParams.SerializeRecordsetParam(GetComboListData(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))
                    Case enumMethodType.efunGetData
                        clsRetParams.SerializeRecordsetParam(GetData(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))

                    Case enumMethodType.efunSaveData
                        clsRetParams.SerializeStringParam(SaveData(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False))))

                    Case enumMethodType.efunValidateData
                        clsRetParams.SerializeRecordsetParam(ValidateData(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CStr(.Params(4).DeSerializeParamData(False))))

                    ' Params(2) is skipped for this method and the ID is read from Params(3); the
                    ' Boolean result is sent as an integer through CInt.
                    Case enumMethodType.efunIsProgressive
                        'function requires policy ID and not profile ID
                        clsRetParams.SerializeIntegerParam(CInt(IsProgressive(CLng(.Params(3).DeSerializeParamData(False)))))

                    Case enumMethodType.efunGetSyncUsersXML
                        ' The value is converted to Long first and then narrowed with CInt, so a
                        ' number outside Integer range raises an overflow rather than being cut
                        ' down.
                        clsRetParams.SerializeStringParam(GetSyncUsersXML(CInt(CLng(.Params(2).DeSerializeParamData(False)))))

                    Case enumMethodType.efunGetVendorCodeXML
                        clsRetParams.SerializeStringParam(GetVendorCodesXML(CInt(CLng(.Params(2).DeSerializeParamData(False))), CStr(.Params(3).DeSerializeParamData(False))))

                    Case enumMethodType.efunGetEmployeeProfileID
                        ' Params(2) is skipped; Params(3) is the flag that decides whether
                        ' Params(4) is treated as an employee ID or a profile ID, and the Long
                        ' result is narrowed with CInt.
                        clsRetParams.SerializeIntegerParam(CInt(GetEmployeeProfileID(CBool(.Params(3).DeSerializeParamData(False)), CLng(.Params(4).DeSerializeParamData(False)))))

                    Case enumMethodType.efunAddCompanyGroup
                        clsRetParams.SerializeIntegerParam(CInt(AddCompanyGroup(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CLng(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False)))))

                    Case enumMethodType.efunAddWritingCompany
                        clsRetParams.SerializeIntegerParam(CInt(AddWritingCompany(CLng(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), CLng(.Params(4).DeSerializeParamData(False)), CLng(.Params(5).DeSerializeParamData(False)), CLng(.Params(6).DeSerializeParamData(False)))))

                    Case enumMethodType.efunGetEntityAgencyLogo
                        clsRetParams.SerializeRecordsetParam(GetEntityAgencyLogo(CLng(.Params(2).DeSerializeParamData(False))))

                    Case enumMethodType.efunGetSystemGroupInfo
                        clsRetParams.SerializeRecordsetParam(GetSystemGroupInfo(CLng(.Params(2).DeSerializeParamData(False))))

                    Case enumMethodType.efunGetAgencySessions
                        Dim adoRs As ADODB.Recordset
                        adoRs = GetAgencySessions()
                        clsRetParams.SerializeRecordsetParam(adoRs)

                    Case enumMethodType.efunDropAgencySession
                        DropAgencySession(CStr(.Params(2).DeSerializeParamData(False)))
                        ' True is sent whether or not any session row was actually deleted.
                        clsRetParams.SerializeBooleanParam(True)
                    Case enumMethodType.efunGetFeatureEnabled
                        ' The feature index comes from Params(3); Params(2) is skipped.
                        clsRetParams.SerializeIntegerParam(GetFeatureEnabled(CInt(.Params(3).DeSerializeParamData(False))))
                    Case enumMethodType.efunGetLastAccessed
                        Dim adoRs As ADODB.Recordset
                        adoRs = GetLastAccessed(CInt(.Params(2).DeSerializeParamData(False)))
                        clsRetParams.SerializeRecordsetParam(adoRs)

                    Case enumMethodType.efunSetLastAccessed
                        ' Seven arguments are passed by position: the employee ID, then the
                        ' client, policy, note, claim, contact and individual values, matching
                        ' SetLastAccessed's parameter order.
                        SetLastAccessed(CInt(.Params(2).DeSerializeParamData(False)), CStr(.Params(3).DeSerializeParamData(False)), _
                                        CStr(.Params(4).DeSerializeParamData(False)), CStr(.Params(5).DeSerializeParamData(False)), _
                                        CStr(.Params(6).DeSerializeParamData(False)), CStr(.Params(7).DeSerializeParamData(False)), _
                                        CStr(.Params(8).DeSerializeParamData(False)))
                        clsRetParams.SerializeBooleanParam(True)
                    Case enumMethodType.efunCheckCRMUserCount
                        ' Only the state parameter is read for this method; the agency comes from
                        ' mclsAgency.
                        Dim res As Boolean = UpdateCRMUserCont()
                        clsRetParams.SerializeBooleanParam(res)

                    Case enumMethodType.efunHasRole
                        Dim bHasRole As Boolean = HasRole(CInt(.Params(2).DeSerializeParamData(False)), CInt(.Params(3).DeSerializeParamData(False)), CInt(.Params(4).DeSerializeParamData(False)))
                        clsRetParams.SerializeBooleanParam(bHasRole)

                    Case Else
                        ' The reported reference combines object type and method number: ObjType
                        ' 20 with MethodType 25 gives 20 * 1000 + 25 = 20025.
                        Throw New Exception("Not implemented MethodRef: " & CStr((.ObjType * 1000) + .MethodType))
                End Select

                .Params(1).SerializeStringParam(Me.State)
                Return clsRetParams
            End With
        Catch loEx As Exception
            mclsLog.LogError("CAdmin.HandleCall failed", loEx)
            ' Only loEx.Message is carried into the new exception, so the stack trace and inner
            ' detail survive only in the log entry written above.
            Throw New Exception(CLASS_NAME & ": " & loEx.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the section's read procedure, whose name is built from the section, so section "Lobs"
    ''' runs "sADM_Lobs_GET" with the entity ID and a filter of up to 500 characters. The rows come
    ''' back as a classic ADO recordset.
    ''' </summary>
    Private Function GetData(ByVal lngEntityID As Long, ByVal strSectionName As String, ByVal strFilter As String) As ADODB.Recordset
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand = New SqlCommand
        ' strStep records the last stage reached, so the wrapped error message shows whether
        ' building, executing or converting failed.
        Dim strStep As String = String.Empty

        Try
            strStep = "Building command object"
            With lobjCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = String.Format("sADM_{0}_GET", strSectionName)

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID

                .Parameters.Add("@sFilter", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = strFilter
            End With

            strStep = "Executing SQL"
            mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

            Try
                strStep = "converting to ADO classic recordset"
                ' The Return value is computed before the Finally block runs, so the converter
                ' reads the whole reader first and the reader is disposed afterwards; disposing it
                ' earlier would hand the converter a closed reader.
                Return CADOConverter.DataReaderToRecordset(mobjReader)
            Finally
                If Not mobjReader Is Nothing Then
                    mobjReader.Dispose()
                End If
            End Try

        Catch loEx As Exception
            Throw New Exception("CAdmin.GetData: Unable to retrieve Information for '" & strSectionName & "':" & ControlChars.NewLine & strStep & ControlChars.NewLine & loEx.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Picks a save strategy from the upper-cased section name: row-by-row edits encoded in
    ''' strData, a bulk "_MOD" call that returns an ID, an image file setting, or a bulk "_MOD" call
    ''' with no result. Returns the collected new IDs, or an empty string when none are produced.
    ''' </summary>
    Private Function SaveData(ByVal lngEntityID As Long, ByVal strSectionName As String, ByVal strData As String, ByVal strMappedValues As String) As String
        Dim lbytRow() As String
        Dim strNewID As String = String.Empty
        Dim lstrStep As String = String.Empty
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand

        Try
            ' Matching uses ToUpper, but the procedure names below are built from strSectionName
            ' as passed, so the caller's casing is what reaches the database.
            Select Case strSectionName.ToUpper
                Case "IVANSSETTINGS",
                     "CLIENTTYPES",
                     "PROFILESTATUS",
                     "LOBS",
                     "LOBGROUPS",
                     "CAUSEOFLOSS",
                     "CATASTROPHECODES",
                     "STATUSCODES",
                     "UNIQUEDATA",
                     "COMPANYDOWNLOAD",
                     "FTPSETTINGS",
                     "OTHER",
                     "WEBLINK",
                     "CONTACTTYPES",
                     "TRANSFORMSTATION",
                     "XFORMPOLDESCRIPTION"

                    'strData is formated as rows containing columns - the first column is the action type (U)pdate, (D)elete, (A)dd and the rest of the columns are what need to be updated/deleted/added
                    Dim lbytRows() As String
                    Dim lintCount As Integer
                    Dim lstrRows As String

                    ' String.Split(Char) splits on a single character only, so the three-character
                    ' row separator is first replaced with Chr(1) and then split on that. Example:
                    ' "A~0~Red~|~D~9" becomes the rows "A~0~Red" and "D~9".
                    lbytRows = strData.Replace(ROW_SEPARATOR, Chr(1)).Split(Chr(1))
                    lstrRows = String.Empty

                    For lintCount = 0 To lbytRows.Length - 1
                        lstrRows = lbytRows(lintCount)

                        ' "A~0~Red" splits into A, 0 and Red; column 0 is the action letter,
                        ' compared without regard to case.
                        lbytRow = lstrRows.Split(CChar(COLUMN_SEPARATOR))
                        ' A row whose first column is not A, U or D is ignored without error, and
                        ' so is the empty row left by a trailing row separator.
                        Select Case lbytRow(0).ToUpper
                            Case "A"
                                ' IDs are appended with no separator, so two inserts returning
                                ' "12" and "13" give "1213".
                                strNewID &= InsertRow(lngEntityID, strSectionName, lbytRow)
                            Case "U"
                                UpdateRow(strSectionName, lbytRow)
                            Case "D"
                                DeleteRow(strSectionName, lbytRow)
                        End Select
                    Next

                ' These sections pass the whole strData and the mapped-value string to one "_MOD"
                ' procedure and take the first column of its first row as the returned ID.
                ' GetString requires that column to be text, and when no row comes back the result
                ' stays empty.
                Case "FORMS",
                     "FORMGROUP",
                     "NOTETITLES",
                     "NOTETODOSTEPS",
                     "XFORMLOBSTATE",
                     "XFORMSUPPLEMENTAL"
                    lobjCmd = New SqlCommand

                    With lobjCmd
                        lstrStep = "Building command object"
                        .CommandText = String.Format("sADM_{0}_MOD", strSectionName)
                        .CommandType = CommandType.StoredProcedure

                        .Parameters.Add("@EntityID", SqlDbType.Int)
                        .Parameters(.Parameters.Count - 1).Value = lngEntityID

                        .Parameters.Add("@sData", SqlDbType.VarChar, -1)
                        .Parameters(.Parameters.Count - 1).Value = strData

                        .Parameters.Add("@sMappedValues", SqlDbType.VarChar, 1000)
                        .Parameters(.Parameters.Count - 1).Value = strMappedValues

                        lstrStep = "Executing SQL"
                        mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

                        Try
                            If mobjReader.Read Then
                                strNewID = mobjReader.GetString(0)
                            End If
                        Finally
                            If Not mobjReader Is Nothing Then
                                mobjReader.Dispose()
                            End If
                        End Try
                    End With

                Case "ENTITYAGENCYLOGO",
                     "COMPANYGROUPICON"
                    ' lngEntityID is narrowed to Integer and used as the profile ID; strData
                    ' carries the image file name.
                    SaveImageSetting(strSectionName, CInt(lngEntityID), strData)

                ' Any other section sends strData to its "_MOD" procedure; the scalar result is
                ' discarded, so the returned ID stays empty.
                Case Else
                    lobjCmd = New SqlCommand

                    With lobjCmd
                        lstrStep = "Building command object"
                        .CommandText = String.Format("sADM_{0}_MOD", strSectionName)
                        .CommandType = CommandType.StoredProcedure

                        .Parameters.Add("@EntityID", SqlDbType.Int)
                        .Parameters(.Parameters.Count - 1).Value = lngEntityID

                        .Parameters.Add("@sData", SqlDbType.VarChar, -1)
                        .Parameters(.Parameters.Count - 1).Value = strData

                        lstrStep = "Executing SQL"
                        mclsAgency.DatabaseProxy.ExecuteScalar(lobjCmd)
                    End With

            End Select

        Catch loEx As Exception
            Throw New Exception("CAdmin.SaveData: Unable to Save:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString)
        End Try

        Return strNewID
    End Function

    Private Function InsertRow(ByVal lngEntityID As Long, ByVal strSectionName As String, ByVal astrColumns() As String) As String
        Dim lintCount, lintColumnsToIgnore As Integer
        Dim lstrColumn As String
        Dim lstrNewID As String
        Dim lstrSQL As String
        Dim lstrValues As New StringBuilder
        Dim lobjCmd As New SqlCommand

        ' lintCount starts at 1 and grows with each skipped column, so a limit of 2 skips the
        ' first two columns and a limit of 3 skips the first three.
        lintCount = 1
        lintColumnsToIgnore = 2

        If strSectionName.ToUpper = "IVANSSETTINGS" Then
            ' For this section the entity ID is not passed; the key from column 1 takes its place
            ' as the first argument.
            lstrSQL = String.Format("EXEC sADM_{0}_INSERT @EntityKey ", strSectionName)
            lobjCmd.Parameters.AddWithValue("@EntityKey", astrColumns(1))
            lintColumnsToIgnore = 3
        Else
            ' The Long entity ID is written straight into the text, so entity 5 with section
            ' "Lobs" gives "EXEC sADM_Lobs_INSERT 5 ".
            lstrSQL = String.Format("EXEC sADM_{0}_INSERT {1} ", strSectionName, lngEntityID)
        End If

        For Each lstrColumn In astrColumns
            If lintCount <= lintColumnsToIgnore Then
                lintCount += 1
            Else
                ' The name is taken from Parameters.Count before the Add on the next line, so the
                ' text and the parameter agree. For a regular section the values become @v0, @v1
                ' and so on; for IVANSSETTINGS @EntityKey already fills slot 0, so they start at
                ' @v1.
                lstrValues.Append("@v" & CStr(lobjCmd.Parameters.Count))
                lstrValues.Append(", ")
                lobjCmd.Parameters.AddWithValue("@v" & CStr(lobjCmd.Parameters.Count), lstrColumn)
            End If
        Next

        ' Removes the trailing ", " after the last value. Example: the row "A~0~Red~Big" for
        ' "Lobs" and entity 5 gives "EXEC sADM_Lobs_INSERT 5 , @v0, @v1" with @v0 = "Red" and @v1
        ' = "Big".
        lstrValues.Remove(lstrValues.Length - 2, 2)

        If lstrValues.Length > 0 Then
            lstrSQL &= ", " + lstrValues.ToString
        End If

        lobjCmd.CommandText = lstrSQL
        ' The first column of the first row the procedure returns is taken as the new ID.
        lstrNewID = CStr(mclsAgency.DatabaseProxy.ExecuteScalar(lobjCmd))
        lstrValues = New StringBuilder(String.Empty)
        Return lstrNewID
    End Function

    Private Sub UpdateRow(ByVal strSectionName As String, ByVal astrColumns() As String)
        Dim strSQL As String = String.Format("EXEC sADM_{0}_Update ", strSectionName)
        Dim lstrValues As New StringBuilder(strSQL)
        Dim lobjCmd As New SqlCommand
        Dim lintCount As Integer = 1
        Dim strColumn As String

        For Each strColumn In astrColumns
            If lintCount < 2 Then
                lintCount += 1
            Else
                lstrValues.Append("@v" & CStr(lobjCmd.Parameters.Count))
                lstrValues.Append(", ")
                lobjCmd.Parameters.AddWithValue("@v" & CStr(lobjCmd.Parameters.Count), strColumn)
            End If
        Next

        ' Trims the final ", "; no comma comes before the first argument because the procedure
        ' name is followed only by a space.
        lstrValues.Remove(lstrValues.Length - 2, 2)

        strSQL = lstrValues.ToString
        lobjCmd.CommandText = strSQL

        mclsAgency.DatabaseProxy.ExecuteNonQuery(lobjCmd)
    End Sub

    ''' <summary>
    ''' Passes a single key to the section's "_DELETE" procedure: column 1 normally, and column 2
    ''' for IVANSSETTINGS, whose rows carry the entity key in column 1 as InsertRow reads it.
    ''' </summary>
    Private Sub DeleteRow(ByVal strSectionName As String, ByVal astrColumns() As String)
        Dim strSQL As String
        Dim SectionToDelete As String
        Dim lobjCmd As New SqlCommand

        ' Upper-casing makes the IVANSSETTINGS check case-insensitive, matching SaveData's
        ' dispatch.
        SectionToDelete = strSectionName.ToUpper()

        strSQL = String.Format("EXEC sADM_{0}_DELETE @Key", strSectionName)
        If SectionToDelete = "IVANSSETTINGS" Then
            lobjCmd.Parameters.AddWithValue("@Key", astrColumns(2))
        Else
            lobjCmd.Parameters.AddWithValue("@Key", astrColumns(1))
        End If

        lobjCmd.CommandText = strSQL
        mclsAgency.DatabaseProxy.ExecuteNonQuery(lobjCmd)
    End Sub

    Private Function ValidateData(ByVal lngEntityID As Long, ByVal strName As String, ByVal strFilter As String) As ADODB.Recordset
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand = New SqlCommand
        Dim lstrStep As String = String.Empty

        Try
            lstrStep = "Building command object"
            With lobjCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sADM_ValidateData"

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID

                .Parameters.Add("@sTabValue", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = strName


                .Parameters.Add("@sFilter", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = strFilter
            End With

            lstrStep = "Executing SQL"
            mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

            Try
                lstrStep = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(mobjReader)
            Finally
                If Not mobjReader Is Nothing Then
                    mobjReader.Dispose()
                End If
            End Try

        Catch loEx As Exception
            Throw New Exception("CAdmin.ValidateData: Unable to Validate data for '" & strName & "':" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the procedure's scalar result is positive and False for zero or a negative
    ''' value. The wrapped exception keeps loEx as its inner exception.
    ''' </summary>
    Private Function IsProgressive(ByVal CompanyProfileID As Long) As Boolean
        Dim lintResult As Long
        Dim lstrStep As String = String.Empty
        Dim lSQLCmd As SqlCommand
        Try
            lSQLCmd = New SqlCommand
            With lSQLCmd
                lstrStep = "Building command object"
                .CommandText = "sADM_IsProgressive"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CompanyProfileID

                lstrStep = "Executing SQL"
                lintResult = CLng(mclsAgency.DatabaseProxy.ExecuteScalar(lSQLCmd))
            End With

            Return lintResult > 0

        Catch loEx As Exception
            Throw New Exception("CAdmin.IsProgressive: Unable to determine if a policy is Progressive:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ReturnXML column of every row, in reader order, inside one &lt;SyncUsers&gt;
    ''' element. Each fragment is appended as text without being parsed, and no rows gives
    ''' "&lt;SyncUsers&gt;&lt;/SyncUsers&gt;".
    ''' </summary>
    Private Function GetSyncUsersXML(ByVal intEntityID As Integer) As String
        Dim lstrStep As String = String.Empty
        Dim lSQLCmd As SqlCommand
        Try
            lSQLCmd = New SqlCommand
            With lSQLCmd
                lstrStep = "Building command object"
                .CommandText = "sADM_GetSyncUserXML"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID

                lstrStep = "Executing SQL"
                Dim xmlStr As New StringBuilder("<SyncUsers>")
                Using reader As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(lSQLCmd)
                    While reader.Read()
                        xmlStr.Append(reader.GetString(reader.GetOrdinal("ReturnXML")))
                    End While
                End Using
                xmlStr.Append("</SyncUsers>")

                Return xmlStr.ToString()
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.GetSyncUsersXML: Unable to retrieve the User Information:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try

    End Function

    ''' <summary>
    ''' Builds one Product element for each name in the "|"-separated list, then fills each
    ''' product's VDC element with its vendor codes from sADM_GetTSProducts, joined with ";".
    ''' </summary>
    Private Function GetVendorCodesXML(ByVal intEntityID As Integer, ByVal strProductList As String) As String
        Const CONDELIM As String = "|"
        Dim lstrStep As String = String.Empty
        Dim tmpProductID As String = String.Empty
        Dim CurrentProduct As String = String.Empty
        Dim CodeList As String = String.Empty
        Dim lSQLCmd As SqlCommand
        Try
            lSQLCmd = New SqlCommand
            With lSQLCmd
                lstrStep = "Building command object"
                .CommandText = "sADM_GetTSProducts"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID

                lstrStep = "Executing SQL"
                Dim AllProducts As String = String.Empty
                Dim xmlStr As New StringBuilder("<Products>")
                ' Each entry becomes
                ' <Product><ProductID>id</ProductID><Product></Product><VDC></VDC></Product>. The
                ' empty nested Product sits between ProductID and VDC, which is why the lookups
                ' below step over two siblings. An empty list still yields one Product with an
                ' empty ProductID, because splitting "" returns one empty string.
                For Each prod As String In strProductList.Split(CChar(CONDELIM))
                    AllProducts = prod
                    xmlStr.Append("<Product><ProductID>")
                    xmlStr.Append(AllProducts)
                    xmlStr.Append("</ProductID><Product>")
                    xmlStr.Append("</Product><VDC></VDC></Product>")
                Next
                xmlStr.Append("</Products>")
                Dim xmlDoc As New Xml.XmlDocument
                ' The skeleton is parsed before the query runs, so a product name containing
                ' markup characters throws here while lstrStep already reads "Executing SQL".
                xmlDoc.LoadXml(xmlStr.ToString())

                ' Codes are grouped by runs of equal TSProductID, and a group is written out when
                ' the ID changes. Example: rows (P1,A), (P1,B), (P2,C) give P1 the value "A;B" and
                ' P2 the value "C", with the last group written after the loop.
                Using reader As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(lSQLCmd)
                    While reader.Read()
                        tmpProductID = reader.GetString(reader.GetOrdinal("TSProductID"))
                        If tmpProductID <> CurrentProduct Then
                            If CurrentProduct.Length > 0 Then
                                If CodeList.Substring(CodeList.Length - 1) = ";" Then
                                    CodeList = CodeList.Substring(0, CodeList.Length - 1)
                                End If
                                ' A returned product ID that is not in the requested list finds no
                                ' node, so its codes are dropped. A product that appears in two
                                ' separate runs has its earlier codes overwritten by the later
                                ' run.
                                Dim ProductNode As Xml.XmlNode = xmlDoc.SelectSingleNode("//Products/Product/ProductID[. ='" & CurrentProduct & "']")
                                If Not ProductNode Is Nothing Then
                                    ProductNode = ProductNode.NextSibling
                                    ProductNode = ProductNode.NextSibling()
                                    If Not ProductNode Is Nothing Then
                                        ' InnerXml parses the code list as markup and replaces
                                        ' whatever VDC held before.
                                        ProductNode.InnerXml = CodeList
                                    End If
                                End If
                                CodeList = String.Empty
                            End If
                        End If
                        CurrentProduct = tmpProductID
                        CodeList += reader.GetString(reader.GetOrdinal("Code")) & ";"
                    End While
                End Using
                ' Writes out the final group; inside the loop a group is only written when a later
                ' row has a different ID, so the last group needs this step.
                If CurrentProduct.Length > 0 AndAlso CodeList.Length > 0 Then
                    If CodeList.Substring(CodeList.Length - 1) = ";" Then
                        CodeList = CodeList.Substring(0, CodeList.Length - 1)
                    End If
                    Dim ProductNode As Xml.XmlNode = xmlDoc.SelectSingleNode("//Products/Product/ProductID[. ='" & CurrentProduct & "']")
                    If Not ProductNode Is Nothing Then
                        ProductNode = ProductNode.NextSibling
                        ProductNode = ProductNode.NextSibling()
                        If Not ProductNode Is Nothing Then
                            ProductNode.InnerXml = CodeList
                        End If
                    End If
                End If
                Return xmlDoc.OuterXml
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.GetVendorCodesXML: Unable to retrieve the TS Product Information:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try

    End Function

    ''' <summary>
    ''' Calls the scalar SQL function with type "Employee" when the flag is set and "Profile"
    ''' otherwise; a missing or null result becomes 0.
    ''' </summary>
    Private Function GetEmployeeProfileID(ByVal IsEmployeeID As Boolean, ByVal ID As Long) As Long
        Dim lstrStep As String = String.Empty

        Try
            Dim sSql As String = "SELECT dbo.fSYS_GetEmployeeProfileID(@sType, @ID)"
            Dim lobjCmd As SqlCommand = New SqlCommand

            With lobjCmd
                lstrStep = "Building command object"

                .CommandText = sSql
                .CommandType = CommandType.Text

                .Parameters.Add("@sType", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = IIf(IsEmployeeID, "Employee", "Profile")

                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID

                lstrStep = "Executing SQL"
                Dim oId As Object = mclsAgency.DatabaseProxy.ExecuteScalar(lobjCmd)
                If oId Is Nothing OrElse IsDBNull(oId) Then
                    Return 0
                End If
                Return CLng(oId)
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.GetEmployeeProfileID: Unable to get employee ProfileID:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try

    End Function

    ''' <summary>
    ''' Public, but still depends on mclsAgency being set by HandleCall. The procedure name is
    ''' derived in three ways: "sqlNoteType" loses its "sql" prefix and runs "sADM_NoteType_SELECT"
    ''' with a filter; the two contract-number sources share one procedure keyed by a group profile
    ''' ID; any other source is used whole, so "States" runs "sADM_States_SELECT" with only the
    ''' entity ID.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetComboListData(ByVal lngEntityID As Long, ByVal strComboSource As String, ByVal strFilter As String) As ADODB.Recordset
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand = New SqlCommand
        Dim lstrStep As String = String.Empty

        Try
            lstrStep = "Building command object"
            With lobjCmd
                'refresh lists / combos from web from the database

                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngEntityID


                Select Case strComboSource.ToLower
                    Case "sqlnotetype", "sqlcompanycontracts"
                        ' Substring(3) works on the original text, not the lower-cased copy, so
                        ' the caller's casing after the prefix reaches the procedure name.
                        .CommandText = String.Format("sADM_{0}_SELECT", strComboSource.Substring(3))

                        .Parameters.Add("@sFilter", SqlDbType.VarChar, 500)
                        .Parameters(.Parameters.Count - 1).Value = strFilter
                    Case "sqlcompanycontractnoid", "sqlcompanycontractnoid2"
                        .CommandText = "sADM_CompanyContractNoID_SELECT"

                        .Parameters.Add("@Group_ProfileID", SqlDbType.Int)
                        ' An empty filter gives 0; otherwise the text is converted with CLng, so
                        ' "42" gives 42 and non-numeric text raises a conversion error that the
                        ' Catch reports.
                        .Parameters(.Parameters.Count - 1).Value = CLng(IIf(strFilter.Length = 0, 0, strFilter))

                    Case Else
                        .CommandText = String.Format("sADM_{0}_SELECT", strComboSource)
                End Select
            End With

            lstrStep = "Executing SQL"
            mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

            Try
                lstrStep = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(mobjReader)
            Finally
                If Not mobjReader Is Nothing Then
                    mobjReader.Dispose()
                End If
            End Try

        Catch loEx As Exception
            Throw New Exception("CAdmin.GetComboListData: Unable to retrieve Information for combo list (" & strComboSource & "):" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar result as a Long; GroupType is sent as a one-character
    ''' VarChar.
    ''' </summary>
    Private Function AddCompanyGroup(ByVal EntityID As Long, ByVal GroupType As String, ByVal ID As Long, ByVal EmployeeID As Long) As Long
        Dim lstrStep As String = String.Empty
        Try
            Dim SqlCmd As SqlCommand = New SqlCommand
            With SqlCmd
                lstrStep = "Building command object"
                .CommandText = "sADM_Company_CAction"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EntityID

                .Parameters.Add("@GroupType", SqlDbType.VarChar, 1)
                .Parameters(.Parameters.Count - 1).Value = GroupType

                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID

                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EmployeeID

                lstrStep = "Executing SQL"
                Return CLng(mclsAgency.DatabaseProxy.ExecuteScalar(SqlCmd))
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.AddCompanyGroup: Unable to add company group:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try

    End Function

    ''' <summary>
    ''' Reads the new company ID from the first column of the first row, which must be a 32-bit
    ''' integer for GetInt32; when no row comes back the result stays 0.
    ''' </summary>
    Private Function AddWritingCompany(ByVal EntityID As Long, ByVal CompanyType As String, ByVal NAIC_ProfileID As Long, ByVal CompanyGroup_ProfileID As Long, ByVal EmployeeID As Long) As Long
        Dim lstrStep As String = String.Empty
        Dim lintCompanyID As Long = 0
        Try
            Dim SqlCmd As SqlCommand = New SqlCommand
            With SqlCmd
                lstrStep = "Building command object"
                .CommandText = "sADM_WritingCompany_CAction"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EntityID

                .Parameters.Add("@CompanyType", SqlDbType.VarChar, 1)
                .Parameters(.Parameters.Count - 1).Value = CompanyType

                .Parameters.Add("@CompanyNAIC_ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = NAIC_ProfileID

                .Parameters.Add("@CompanyGroup_ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CompanyGroup_ProfileID

                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EmployeeID

                lstrStep = "Executing SQL"
                Dim reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(SqlCmd)
                Try
                    If reader.Read Then lintCompanyID = reader.GetInt32(0)
                Finally
                    If Not reader Is Nothing Then reader.Dispose()
                End Try

                Return lintCompanyID
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.AddWritingCompany: Unable to add writing company:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try

    End Function

    ''' <summary>
    ''' The single-parameter form of the GetData pattern, keyed by profile ID.
    ''' </summary>
    Private Function GetEntityAgencyLogo(ByVal lngProfileID As Long) As ADODB.Recordset
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand = New SqlCommand
        Dim lstrStep As String = String.Empty

        Try
            lstrStep = "Building command object"
            With lobjCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sADM_EntityAgencyLogo_GET"

                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
            End With

            lstrStep = "Executing SQL"
            mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

            Try
                lstrStep = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(mobjReader)
            Finally
                If Not mobjReader Is Nothing Then
                    mobjReader.Dispose()
                End If
            End Try

        Catch loEx As Exception
            Throw New Exception("CAdmin.GetEntityAgencyLogo: Unable to retrieve Agency Logo Information:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The same pattern for the system-group check; the recordset carries whatever columns the
    ''' procedure returns.
    ''' </summary>
    Private Function GetSystemGroupInfo(ByVal lngProfileID As Long) As ADODB.Recordset
        Dim mobjReader As IDataReader
        Dim lobjCmd As SqlCommand = New SqlCommand
        Dim lstrStep As String = String.Empty

        Try
            lstrStep = "Building command object"
            With lobjCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sADM_CompanyGroup_IsSystemGroup"

                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lngProfileID
            End With

            lstrStep = "Executing SQL"
            mobjReader = mclsAgency.DatabaseProxy.ExecuteReader(lobjCmd)

            Try
                lstrStep = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(mobjReader)
            Finally
                If Not mobjReader Is Nothing Then
                    mobjReader.Dispose()
                End If
            End Try

        Catch loEx As Exception
            Throw New Exception("CAdmin.GetSystemGroupInfo: Unable to retrieve company group system Information:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Finds the image in the agency's Logos or Icons folder, falling back to the Global copy. An
    ''' .ico image is converted to a 32x32 PNG stored next to the agency copy. The resulting file
    ''' name is then recorded through the section's "_MOD" procedure.
    ''' </summary>
    Private Sub SaveImageSetting(ByVal sSectionName As String, ByVal iProfileID As Integer, ByVal sFileName As String)
        Dim bFileFound As Boolean

        Dim sPath As String

        Dim oFavIcon As System.Drawing.Icon
        Dim oImage As System.Drawing.Image = Nothing

        Dim sPicName As String
        Dim oCmd As SqlCommand

        ' The comparison is case-sensitive under Option Compare Binary, so only the exact spelling
        ' "EntityAgencyLogo" selects Logos; every other section name, including other casings that
        ' SaveData accepted, selects Icons.
        If sSectionName = "EntityAgencyLogo" Then
            sPath = IO.Path.Combine("Logos", sFileName)
        Else
            sPath = IO.Path.Combine("Icons", sFileName)
        End If

        sPath = mclsAgency.ResolvePath(sPath)

        Try
            ' Any load failure, whether a missing file or an unreadable image, triggers the Global
            ' fallback, and the first exception is discarded.
            oImage = System.Drawing.Image.FromFile(sPath)
            bFileFound = True
        Catch ex As Exception
            bFileFound = False
        End Try

        If Not bFileFound Then
            If sSectionName = "EntityAgencyLogo" Then
                sPath = IO.Path.Combine("Global", IO.Path.Combine("Logos", sFileName))
            Else
                sPath = IO.Path.Combine("Global", IO.Path.Combine("Icons", sFileName))
            End If

            sPath = mclsAgency.ResolvePath(sPath)

            Try
                oImage = System.Drawing.Image.FromFile(sPath)
            Catch loEx As Exception
                ' The message names the file, but the underlying load error is not attached.
                Throw New ArgumentException("File '" & sFileName & "' does not appear to be a valid image file....")
            End Try
        End If

        ' Image.FromFile keeps the file locked until the image is disposed, so the image is
        ' released before the Icon constructor opens the same path.
        If oImage.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Icon) Then
            'handle icon file
            oImage.Dispose()
            ' Loads the 32x32 size from the icon at sPath, which may be the Global copy.
            oFavIcon = New System.Drawing.Icon(sPath, 32, 32)
            oImage = oFavIcon.ToBitmap
            oFavIcon.Dispose()
            ' Keeps any folder part of the supplied name and swaps the extension, so "sub\fav.ico"
            ' becomes "sub\fav.png".
            sPicName = IO.Path.Combine(IO.Path.GetDirectoryName(sFileName), IO.Path.GetFileNameWithoutExtension(sFileName) & ".png")

            If sSectionName = "EntityAgencyLogo" Then
                ' The PNG is always written under the agency's own folder, even when the icon was
                ' loaded from Global.
                sPath = IO.Path.Combine("Logos", sPicName)
            Else
                sPath = IO.Path.Combine("Icons", sPicName)
            End If

            sPath = mclsAgency.ResolvePath(sPath)

            Try
                oImage.Save(sPath, System.Drawing.Imaging.ImageFormat.Png)
            Finally
                oImage.Dispose()
            End Try
        Else
            oImage.Dispose()
            ' A non-icon image keeps the supplied relative name; nothing is copied or converted.
            sPicName = sFileName
        End If

        oCmd = New SqlCommand

        With oCmd
            .CommandText = String.Format("sADM_{0}_MOD", sSectionName)
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@ProfileID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iProfileID

            .Parameters.Add("@FileName", SqlDbType.VarChar, 100)
            ' An empty name is stored as NULL.
            If sPicName.Length > 0 Then
                .Parameters(.Parameters.Count - 1).Value = sPicName
            Else
                .Parameters(.Parameters.Count - 1).Value = DBNull.Value
            End If
        End With

        mclsAgency.DatabaseProxy.ExecuteScalar(oCmd)
    End Sub

    ''' <summary>
    ''' Builds a disconnected in-memory recordset with five columns and fills it from the session
    ''' manager's sessions for this agency; nothing here reads the database.
    ''' </summary>
    Private Function GetAgencySessions() As ADODB.Recordset
        Dim adoRs As ADODB.Recordset
        Dim oSession As CSession
        Try


            adoRs = New ADODB.Recordset()
            With adoRs
                .Fields.Append("SessionKey", ADODB.DataTypeEnum.adVarChar, 50, ADODB.FieldAttributeEnum.adFldIsNullable)
                .Fields.Append("UserName", ADODB.DataTypeEnum.adVarChar, 30, ADODB.FieldAttributeEnum.adFldIsNullable)
                .Fields.Append("StationName", ADODB.DataTypeEnum.adVarChar, 50, ADODB.FieldAttributeEnum.adFldIsNullable)
                .Fields.Append("AssignedTime", ADODB.DataTypeEnum.adDBTimeStamp, 0, ADODB.FieldAttributeEnum.adFldIsNullable)
                .Fields.Append("LastUsedTime", ADODB.DataTypeEnum.adDBTimeStamp, 0, ADODB.FieldAttributeEnum.adFldIsNullable)
                .Open()
            End With

            ' A session is listed only when all three checks pass: it belongs to this agency, its
            ' EmployeeID is above zero, and its user name is not "sisadmin" in any casing. And
            ' does not short-circuit, so every check is evaluated for each session.
            For Each oSession In CSessionManager.GetSessionManager.GetAgencySessions(mclsAgency.ID)
                'skipping system logons & sisadmin
                If oSession.Agency.ID = mclsAgency.ID And oSession.EmployeeID > 0 And Not oSession.UserName.ToLower.Equals("sisadmin") Then
                    'add SESSession record
                    adoRs.AddNew()
                    With oSession
                        adoRs.Fields("SessionKey").Value = .SessionKey
                        adoRs.Fields("Username").Value = .UserName
                        adoRs.Fields("StationName").Value = .StationName
                        adoRs.Fields("AssignedTime").Value = .Assigned
                        adoRs.Fields("LastUsedTime").Value = .LastUsed
                    End With
                    ' Update commits the row to the in-memory recordset only; no connection stands
                    ' behind it.
                    adoRs.Update()
                End If
            Next

            Return adoRs
        Catch loEx As Exception
            Throw New Exception("CAdmin.GetAgencySessions: Error: " & vbNewLine & loEx.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs against the system database through SysDatabaseProxy instead of the agency database.
    ''' The AgencyID condition limits deletion to this agency's sessions, so a key belonging to
    ''' another agency deletes nothing.
    ''' </summary>
    Private Sub DropAgencySession(ByVal sSessionKey As String)
        Dim oCmd As SqlCommand

        oCmd = New SqlCommand("DELETE FROM SESSession WHERE AgencyID = @AgencyID AND SessionKey = @SessionKey")
        oCmd.Parameters.AddWithValue("@AgencyID", mclsAgency.ID)
        oCmd.Parameters.AddWithValue("@SessionKey", sSessionKey)
        mclsAgency.SysDatabaseProxy.ExecuteNonQuery(oCmd)
    End Sub

    ''' <summary>
    ''' A missing or null result means the feature is off and gives 0; any other result is converted
    ''' with CInt and returned as it is, so values other than 0 and 1 also pass through.
    ''' </summary>
    Private Function GetFeatureEnabled(ByVal iFeatureIndex As Integer) As Integer
        Dim lstrStep As String = String.Empty
        Dim lSQLCmd As SqlCommand
        Dim iEnabled As Integer
        Try
            lSQLCmd = New SqlCommand
            With lSQLCmd
                lstrStep = "Building command object"
                .CommandText = "sSYS_Features_GET"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@FeatureIndex", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iFeatureIndex

                lstrStep = "Executing SQL"
                Dim oEnabled As Object = mclsAgency.DatabaseProxy.ExecuteScalar(lSQLCmd)
                If oEnabled Is Nothing OrElse IsDBNull(oEnabled) Then Return 0
                iEnabled = CInt(oEnabled)
                Return iEnabled
            End With
        Catch loEx As Exception
            Throw New Exception("CAdmin.GetFeatureEnabled: Unable to retrieve Feature from RegServers:" & ControlChars.NewLine & lstrStep & ControlChars.NewLine & loEx.ToString, loEx)
        End Try
    End Function

    ''' <summary>
    ''' Each SqlParameter takes its SQL type from the .NET value, so the employee ID is sent as an
    ''' integer and the other six values as strings, in the order listed.
    ''' </summary>
    Private Sub SetLastAccessed(ByVal EmployeeID As Integer, ByVal ClientAccessed As String, ByVal PolicyAccessed As String, ByVal NoteAccessed As String, ByVal ClaimAccessed As String, ByVal ContactAccessed As String, ByVal IndividualAccessed As String)
        Dim oCmd As SqlClient.SqlCommand

        oCmd = New SqlCommand
        oCmd.CommandText = "sADM_LastAccessed_UPDATE"
        oCmd.CommandType = CommandType.StoredProcedure

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", EmployeeID))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@ClientAccessed", ClientAccessed))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@PolicyAccessed", PolicyAccessed))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@NoteAccessed", NoteAccessed))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@ClaimAccessed", ClaimAccessed))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@ContactAccessed", ContactAccessed))
        oCmd.Parameters.Add(New SqlClient.SqlParameter("@IndividualAccessed", IndividualAccessed))

        mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
    End Sub

    ''' <summary>
    ''' Returns True when sSYS_CheckCRMUserCount gives a positive result for the current agency. It
    ''' has no Try block, so errors go straight to HandleCall's handler.
    ''' </summary>
    Private Function UpdateCRMUserCont() As Boolean
        Dim lSQLCmd As SqlClient.SqlCommand
        Dim result As Integer

        lSQLCmd = New SqlClient.SqlCommand

        With lSQLCmd
            .CommandText = "sSYS_CheckCRMUserCount"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@AgencyID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = Me.mclsAgency.ID
        End With

        result = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(lSQLCmd))

        If result > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True when sSYS_HasRole gives a positive result for the entity, employee and ordinal
    ''' position. Errors are not wrapped here.
    ''' </summary>
    Private Function HasRole(ByVal entityID As Integer, ByVal employeeID As Integer, ByVal ordinalPos As Integer) As Boolean
        Dim lSQLCmd As SqlClient.SqlCommand
        Dim result As Integer

        lSQLCmd = New SqlClient.SqlCommand

        With lSQLCmd
            .CommandText = "sSYS_HasRole"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = entityID

            .Parameters.Add("@EmployeeID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = employeeID

            .Parameters.Add("@OrdinalPos", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = ordinalPos
        End With

        result = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(lSQLCmd))

        If result > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the employee's stored last-accessed values as a recordset. Errors are not wrapped
    ''' and propagate to HandleCall; the reader is disposed after conversion, as in GetData.
    ''' </summary>
    Private Function GetLastAccessed(ByVal EmployeeID As Integer) As ADODB.Recordset
        Dim oCmd As SqlClient.SqlCommand
        Dim oReader As IDataReader

        oCmd = New SqlClient.SqlCommand
        oCmd.CommandText = "sADM_LastAccessed_GET"
        oCmd.CommandType = CommandType.StoredProcedure

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", EmployeeID))

        oReader = mclsAgency.DatabaseProxy.ExecuteReader(oCmd)

        Try
            Return CADOConverter.DataReaderToRecordset(oReader)
        Finally
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
        End Try
    End Function
End Class
