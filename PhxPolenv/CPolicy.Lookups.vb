' Wraps the stored-procedure calls CPolicy uses to copy policy data between tracking IDs, look up
' IDs and settings, and fill template placeholders. Each method builds its own SqlCommand or
' ADODB.Command and hands it to the shared mclsAgencyDB object, except the NAIC setting read,
' which goes through mclsAgency.DatabaseProxy. No state is kept between calls beyond those
' objects. The single-row ID lookups return -1 when no row comes back and wrap any failure in a
' new exception, while GetCompanyCSETID and GetDisableNAICMatchSetting swallow errors and return
' defaults. Option Strict Off lets reader columns and integers be returned where another type is
' declared, with conversion done at run time.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports JaltaVo.CXSETData
Imports MelnoZa.CCodeList

Partial Public Class CPolicy

    ''' <summary>
    ''' Copies internal remarks from one policy tracking ID to another in a single stored-procedure
    ''' call; what forceCopy changes is decided inside sPOL_CopyInternalRemarks.
    ''' </summary>
    Public Sub CopyInternalRemarks(ByVal oldPolTrackingID As Integer, ByVal newPolTrackingID As Integer, ByVal forceCopy As Boolean)

        Dim cmdCopyInternalRemarks As New SqlCommand

        With cmdCopyInternalRemarks
            .CommandType = CommandType.StoredProcedure
            .CommandText = "sPOL_CopyInternalRemarks"

            .Parameters.Add("@Old_PolTrackingID", SqlDbType.Int)
            .Parameters("@Old_PolTrackingID").Value = oldPolTrackingID
            .Parameters("@Old_PolTrackingID").Direction = ParameterDirection.Input

            .Parameters.Add("@New_PolTrackingID", SqlDbType.Int)
            .Parameters("@New_PolTrackingID").Value = newPolTrackingID
            .Parameters("@New_PolTrackingID").Direction = ParameterDirection.Input

            .Parameters.Add("@ForceCopy", SqlDbType.Bit)
            ' The Boolean is sent as an explicit 1 or 0 to match the SqlDbType.Bit parameter.
            .Parameters("@ForceCopy").Value = If(forceCopy, 1, 0)
            .Parameters("@ForceCopy").Direction = ParameterDirection.Input
        End With

        mclsAgencyDB.ExecuteNonQuery(cmdCopyInternalRemarks)
        cmdCopyInternalRemarks.Dispose()
        cmdCopyInternalRemarks = Nothing
    End Sub

    ''' <summary>
    ''' Only the target tracking ID is passed, so the source of the inception date is chosen by
    ''' sPOL_CopyInceptionDt itself.
    ''' </summary>
    Public Sub CopyInceptionDt(ByVal newPolTrackingID As Integer)
        Dim cmdCopyInceptionDt As New SqlCommand

        With cmdCopyInceptionDt
            .CommandType = CommandType.StoredProcedure
            .CommandText = "sPOL_CopyInceptionDt"

            .Parameters.Add("@PolTrackingID", SqlDbType.Int)
            .Parameters("@PolTrackingID").Value = newPolTrackingID
            .Parameters("@PolTrackingID").Direction = ParameterDirection.Input

        End With

        mclsAgencyDB.ExecuteNonQuery(cmdCopyInceptionDt)
        cmdCopyInceptionDt.Dispose()
        cmdCopyInceptionDt = Nothing
    End Sub
    ''' <summary>
    ''' Returns the open recordset from OpenADOCommand; callers must check EOF/BOF before reading,
    ''' since an unknown profile can yield no rows.
    ''' </summary>
    Private Function GetProfileData(ByVal iProfileID As Integer) As ADODB.Recordset

        Dim cmdGetProfile As New ADODB.Command

        With cmdGetProfile
            .CommandText = "sPOL_GetProfileData"
            .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
            ' The size 4 matches the four-byte adInteger type given to CreateParameter.
            .Parameters.Append(.CreateParameter("@ProfileID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iProfileID))
        End With

        Return mclsAgencyDB.OpenADOCommand(cmdGetProfile, False)
    End Function

    ''' <summary>
    ''' Resolves one template key to its text. Most A-prefixed keys read the agency entity
    ''' recordset, C-prefixed keys the client recordset, and P-prefixed keys plus AID and CID the
    ''' policy header. IE keys read rsIvansSettings, and the date and USR keys need no recordset.
    ''' </summary>
    Private Function GetReplacementValue(ByVal sKey As String, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer, _
                                         ByVal rsHeader As ADODB.Recordset, ByVal rsEntityData As ADODB.Recordset, _
                                         ByVal rsClientData As ADODB.Recordset, ByVal rsIvansSettings As ADODB.Recordset) As String

        Dim sLineOfBusiness As String

        ' Trimming and upper-casing first means " pol " and "POL" both select the policy number.
        Select Case sKey.Trim.ToUpper
            Case "DT" : Return Format(Date.Now, "M/d/yyyy")
            Case "MDT" : Return Format(Date.Now, "MMMM d, yyyy")
            Case "LDT" : Return Date.Now.ToLongDateString()
            Case "USR" : Return GetEmployeeName(iEmployeeID)
            ' Each recordset-backed key returns "" unless the recordset sits on a row, so an empty
            ' result never throws here. The integer from GetInteger becomes a String at run time
            ' under Option Strict Off.
            Case "AID" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetInteger(rsHeader, "Entity_AgencyID") Else Return ""
            Case "ANME" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "FullName") Else Return ""
            Case "AADR1" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "Addr1") Else Return ""
            Case "AADR2" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "Addr2") Else Return ""
            Case "ACITY" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "City") Else Return ""
            Case "AST" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "State") Else Return ""
            Case "AZIP" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "ZipCode") Else Return ""
            Case "APH" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "PrimaryPhone") Else Return ""
            Case "AFAX" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "Fax") Else Return ""
            Case "AEMAIL" : If Not rsEntityData.EOF And Not rsEntityData.BOF Then Return CData.GetString(rsEntityData, "Email") Else Return ""
            Case "IEUSERID" : If Not rsIvansSettings.EOF And Not rsIvansSettings.BOF Then Return CData.GetString(rsIvansSettings, "UserID") Else Return ""
            Case "IEACCT" : If Not rsIvansSettings.EOF And Not rsIvansSettings.BOF Then Return CData.GetString(rsIvansSettings, "Account") Else Return ""

            Case "CID" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetInteger(rsHeader, "Client_ProfileID") Else Return ""
            Case "CNME" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "FullName") Else Return ""
            Case "CADR1" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "Addr1") Else Return ""
            Case "CADR2" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "Addr2") Else Return ""
            Case "CCITY" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "City") Else Return ""
            Case "CST" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "State") Else Return ""
            Case "CZIP" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "ZipCode") Else Return ""
            Case "CPH" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "PrimaryPhone") Else Return ""
            Case "CFAX" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "Fax") Else Return ""
            Case "CEMAIL" : If Not rsClientData.EOF And Not rsClientData.BOF Then Return CData.GetString(rsClientData, "Email") Else Return ""

            Case "POL" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetString(rsHeader, "PolicyNo") Else Return ""
            ' M/d/yyyy gives month and day without leading zeros.
            Case "PEDT" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetDate(rsHeader, "EffDt").ToString("M/d/yyyy") Else Return ""
            Case "PXDT" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetDate(rsHeader, "ExpDt").ToString("M/d/yyyy") Else Return ""
            ' PolLOBID is passed through GetLOBCode, so the result is the line-of-business code
            ' rather than the stored ID.
            Case "PLOB" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return GetLOBCode(CData.GetString(rsHeader, "PolLOBID")) Else Return ""
            Case "PST" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetString(rsHeader, "PolState") Else Return ""
            Case "CNTRNUM" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetString(rsHeader, "ContractNo") Else Return ""
            Case "CARRIER" : If Not rsHeader.EOF And Not rsHeader.BOF Then Return CData.GetString(rsHeader, "CompanyName") Else Return ""

            ' Both keys yield the same clsAgency.Version, and no other key uses clsAgency.
            Case "SYSVER", "PTNVER" : Return clsAgency.Version
            ' GetLOBCode's result is upper-cased before matching: "autop" becomes "AUTOP" and maps
            ' to "PersAutoPolicyAddRq". An unmapped code, including "", throws below, while an
            ' empty header still returns "".
            Case "XMLRQCD"
                If Not rsHeader.EOF And Not rsHeader.BOF Then
                    sLineOfBusiness = GetLOBCode(CData.GetString(rsHeader, "PolLOBID"))

                    Select Case UCase(sLineOfBusiness)
                        Case "HOME" : Return "HomePolicyAddRq"
                        Case "AUTOP" : Return "PersAutoPolicyAddRq"
                        Case "PPKGE" : Return "PersPkgPolicyAddRq"
                        Case "DFIRE", "DWELL" : Return "DwellFirePolicyAddRq"
                        Case "INMRP" : Return "PersInlandMarinePolicyAddRq"
                        Case "PUMBR" : Return "PersUmbrellaPolicyAddRq"
                        Case "BOAT" : Return "WatercraftPolicyAddRq"
                        Case "BOP" : Return "BOPPolicyAddRq"
                        Case "AUTOB" : Return "CommlAutoPolicyAddRq"
                        Case "WORK" : Return "WorkCompPolicyAddRq"
                        Case "CGL" : Return "GeneralLiabilityPolicyAddRq"
                        Case "PROP" : Return "CommlPropertyPolicyAddRq"
                        Case "CPKGE" : Return "CommlPkgPolicyAddRq"
                        Case "CUMBR" : Return "CommlUmbrellaPolicyAddRq"
                        Case "CRIM" : Return "CrimePolicyAddRq"
                        Case "BMSBP" : Return "BoilerMachineryPolicyAddRq"
                        Case Else : Throw New Exception("Line of business code (" & sLineOfBusiness & ") was not recognized.")
                    End Select
                Else
                    Return ""
                End If

            ' Unknown keys throw instead of returning "", so a misspelled template key fails the
            ' whole fill. The message shows the key as passed, untrimmed.
            Case Else : Throw New Exception(sKey & " is not an acceptable key value.")
        End Select

    End Function

    ''' <summary>
    ''' Runs sPOL_GetMultipleEntityDownload with no parameters and returns its open recordset
    ''' unchanged.
    ''' </summary>
    Public Function GetMultipleEntityPolicies() As ADODB.Recordset

        Dim rsMultipleEntityPolicies As ADODB.Recordset
        Dim cmdGetMultipleEntityPolicies As New ADODB.Command

        With cmdGetMultipleEntityPolicies
            .CommandText = "sPOL_GetMultipleEntityDownload"
            .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
        End With

        rsMultipleEntityPolicies = mclsAgencyDB.OpenADOCommand(cmdGetMultipleEntityPolicies, False)

        Return rsMultipleEntityPolicies

    End Function

    ''' <summary>
    ''' Moves a download file into an ImportAL3 folder, dropping any ".error" suffix, then removes
    ''' the file's entry through sPOL_RemoveMultipleEntityDownload.
    ''' </summary>
    Public Function MoveDownloadErrorFile(ByVal sFileName As String) As Boolean

        Dim cmdRemoveMultipleEntityDownload As SqlCommand
        Dim sPath As String = Path.GetDirectoryName(sFileName)
        Dim sTargetPath As String
        Dim sFile As String = Path.GetFileName(sFileName)

        ' The search is case-sensitive, and ImportAL3 is tried before Download. Example:
        ' D:\Data\Download\Batch becomes D:\Data\ plus ImportAL3\, which is D:\Data\ImportAL3\.
        If InStr(sPath, "ImportAL3", vbBinaryCompare) > 0 Then
            sTargetPath = Left(sPath, InStr(sPath, "ImportAL3", vbBinaryCompare) - 1) & "ImportAL3\"
        ElseIf InStr(sPath, "Download", vbBinaryCompare) > 0 Then
            sTargetPath = Left(sPath, InStr(sPath, "Download", vbBinaryCompare) - 1) & "ImportAL3\"
        Else
            ' With neither folder name in the path, the file stays in its own directory.
            sTargetPath = sPath
        End If

        'activities performed if the file's path is not an empty string
        If sPath <> "" Then
            ' Creating the folder first keeps File.Copy from failing on a missing ImportAL3
            ' directory.
            If Not Directory.Exists(sTargetPath) Then Directory.CreateDirectory(sTargetPath)

            ' Everything from the first ".error" onward is cut off: "a.al3.error" becomes "a.al3",
            ' and "a.al3.error.2" also becomes "a.al3".
            If InStr(sFile, ".error", vbBinaryCompare) > 0 Then
                ' Skipping when the computed target equals the source avoids copying a file onto
                ' itself and then deleting the only copy.
                If sFileName <> Path.Combine(sTargetPath, Left(sFile, InStr(sFile, ".error", vbBinaryCompare) - 1)) Then
                    ' Copy with overwrite followed by Delete acts as a move that replaces any file
                    ' already at the target.
                    File.Copy(sFileName, Path.Combine(sTargetPath, Left(sFile, InStr(sFile, ".error", vbBinaryCompare) - 1)), True)
                    File.Delete(sFileName)
                End If

            Else
                If sFileName <> Path.Combine(sTargetPath, sFile) Then
                    File.Copy(sFileName, Path.Combine(sTargetPath, sFile), True)
                    File.Delete(sFileName)
                End If
            End If
        End If

        cmdRemoveMultipleEntityDownload = New SqlCommand

        With cmdRemoveMultipleEntityDownload
            .CommandType = CommandType.StoredProcedure
            .CommandText = "sPOL_RemoveMultipleEntityDownload"

            .Parameters.Add("@FileName", SqlDbType.VarChar, 255)
            ' The procedure receives the name as passed in, not the new location after the move.
            .Parameters("@FileName").Value = sFileName
            .Parameters("@FileName").Direction = ParameterDirection.Input
        End With

        mclsAgencyDB.ExecuteNonQuery(cmdRemoveMultipleEntityDownload)
        cmdRemoveMultipleEntityDownload.Dispose()
        cmdRemoveMultipleEntityDownload = Nothing

        ' Always returns True; failures surface only as exceptions from the file or database
        ' calls.
        Return True

    End Function

    ''' <summary>
    ''' Returns the group ID from the first row, or -1 when the procedure returns no rows.
    ''' </summary>
    Public Function GetCompanyGroupID(ByVal iSelectedEntityID As Integer, ByVal sCompanyGroupCode As String) As Integer

        Dim sParamNames(1) As String
        Dim aParamValues(1) As Object

        sParamNames(0) = "@SelectedEntityID"
        aParamValues(0) = iSelectedEntityID
        sParamNames(1) = "@CompanyGroupCode"
        aParamValues(1) = sCompanyGroupCode

        Try
            Using drResults = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetCompanyGroupID @SelectedEntityID, @CompanyGroupCode", sParamNames, aParamValues)
                If drResults.Read Then
                    ' The column is converted to Integer at run time. A null or non-numeric value
                    ' fails that conversion and is rethrown by the Catch below.
                    Return drResults("CompanyGroupID")
                Else
                    Return -1
                End If
            End Using
        Catch myException As Exception
            ' The original exception is kept as InnerException, and its full text is also appended
            ' to the message.
            Throw New Exception("CPolicy.GetCompanyGroupID: Unable to find the CompanyGroupID for Entity " & iSelectedEntityID & "' and CompanyGroupCode '" & sCompanyGroupCode & "'" & vbNewLine & myException.ToString(), myException)
        End Try

    End Function

    ''' <summary>
    ''' Finds the CSET name and NAIC code of the company row whose Group_ProfileID equals
    ''' lProfileID. The CSET name is returned upper-cased, and the NAIC code is handed back through
    ''' sCompanyNAICCode.
    ''' </summary>
    Friend Function GetCompanyCSETID(ByVal lProfileID As Long, ByVal iEntityID As Integer, ByRef sCompanyNAICCode As String) As String
        'sCompanyNAICCode is a return value we fill in in this subroutine
        Dim cmdGetCompanyCSETID As SqlCommand
        Dim sCompanyCSETID As String = ""

        ' Any failure, even partway through the rows, returns whatever had matched so far. The
        ' ByRef NAIC code may therefore already be set.
        Try
            cmdGetCompanyCSETID = New SqlCommand

            With cmdGetCompanyCSETID
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_GetCompanyNAIC"

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters("@EntityID").Value = iEntityID
                .Parameters("@EntityID").Direction = ParameterDirection.Input
            End With

            Using drResults = mclsAgencyDB.ExecuteReader(cmdGetCompanyCSETID)
                While drResults.Read()
                    ' Every row is checked and later matches overwrite earlier ones, so the last
                    ' matching row wins. With no match the result is "" and sCompanyNAICCode keeps
                    ' the caller's value.
                    If lProfileID = drResults("Group_ProfileID") Then
                        ' Appending "" turns a null column into an empty string before UCase.
                        sCompanyCSETID = UCase(drResults("CSETName") & "")
                        sCompanyNAICCode = drResults("NAICCode") & ""
                    End If
                End While
            End Using

            cmdGetCompanyCSETID.Dispose()
            cmdGetCompanyCSETID = Nothing

            Return sCompanyCSETID

        Catch myException As Exception
            ' If the sProc fails to execute for any reason, the match results are all default values
            Return sCompanyCSETID
        End Try
    End Function

    ''' <summary>
    ''' Returns the XSet header ID from the first row for the tracking ID, or -1 when there is none.
    ''' Errors are wrapped the same way as in GetCompanyGroupID.
    ''' </summary>
    Public Function GetPolicyXSetHeaderID(ByVal iPolTrackingID As Integer) As Integer
        Dim sParamNames(0) As String
        Dim aParamValues(0) As Object

        sParamNames(0) = "@PolTrackingID"
        aParamValues(0) = iPolTrackingID

        Try
            Using drResults = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetPolicyXSetHeaderID @PolTrackingID", sParamNames, aParamValues)
                If drResults.Read Then
                    Return drResults("XSetHeaderID")
                Else
                    Return -1
                End If
            End Using
        Catch myException As Exception
            Throw New Exception("CPolicy.GetPolicyXSetHeaderID: Unable to find XSetHeaderID for policy tracking ID '" & iPolTrackingID & "'" & vbNewLine & myException.ToString(), myException)
        End Try

    End Function

    ''' <summary>
    ''' Returns the producer employee ID for the client profile, or -1 when no row exists.
    ''' </summary>
    Public Function GetClientProducerEmployeeID(ByVal Client_ProfileID As Integer) As Integer

        Dim sParamNames(0) As String
        Dim aParamValues(0) As Object

        sParamNames(0) = "@Client_ProfileID"
        aParamValues(0) = Client_ProfileID
        Try
            Using drResults = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetClientProducerEmployeeID @Client_ProfileID", sParamNames, aParamValues)
                If drResults.Read Then
                    Return drResults("Prod_EmployeeID")
                Else
                    Return -1
                End If
            End Using
        Catch myException As Exception
            Throw New Exception("CPolicy.GetClientProducerEmployeeID: Unable to find Producer for Client_ProfileID '" & Client_ProfileID & "'" & vbNewLine & myException.ToString(), myException)
        End Try

    End Function

    ''' <summary>
    ''' Returns the CSR employee ID for the client profile, or -1 when no row exists. Lookup and
    ''' error wrapping match the producer lookup.
    ''' </summary>
    Public Function GetClientCSREmployeeID(ByVal Client_ProfileID As Integer) As Integer

        Dim sParamNames(0) As String
        Dim aParamValues(0) As Object

        sParamNames(0) = "@Client_ProfileID"
        aParamValues(0) = Client_ProfileID
        Try
            Using drResults = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetClientCSREmployeeID @Client_ProfileID", sParamNames, aParamValues)
                If drResults.Read Then
                    Return drResults("CSR_EmployeeID")
                Else
                    Return -1
                End If
            End Using
        Catch myException As Exception
            Throw New Exception("CPolicy.GetClientCSREmployeeID: Unable to find CSR for Client_ProfileID '" & Client_ProfileID & "'" & vbNewLine & myException.ToString(), myException)
        End Try

    End Function

    ''' <summary>
    ''' Reads the Download\DisableNAICMatch setting through sXE_GetSetting and reports it as a
    ''' Boolean, with False on no rows or on any error.
    ''' </summary>
    Friend Function GetDisableNAICMatchSetting() As Boolean
        Dim bValue As Boolean
        Dim cmdGetDisableNAICMatchSetting As SqlCommand

        Try
            cmdGetDisableNAICMatchSetting = New SqlCommand

            With cmdGetDisableNAICMatchSetting
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sXE_GetSetting"

                .Parameters.Add("@ContextLevel", SqlDbType.Int)
                ' The context level and key are fixed values passed unchanged to sXE_GetSetting
                ' alongside the setting path.
                .Parameters("@ContextLevel").Value = 4
                .Parameters("@ContextLevel").Direction = ParameterDirection.Input

                .Parameters.Add("@ContextKey", SqlDbType.Int)
                .Parameters("@ContextKey").Value = 1
                .Parameters("@ContextKey").Direction = ParameterDirection.Input

                .Parameters.Add("@Path", SqlDbType.VarChar, 255)
                .Parameters("@Path").Value = "Download\DisableNAICMatch"
                .Parameters("@Path").Direction = ParameterDirection.Input
            End With

            ' This read goes through mclsAgency.DatabaseProxy rather than the mclsAgencyDB object
            ' used by the other methods.
            Using drResults = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetDisableNAICMatchSetting)
                While drResults.Read
                    ' The value text is parsed as Int16 and then as Boolean, so "0" gives False
                    ' and "1" or any other nonzero number gives True. Non-numeric text throws into
                    ' the Catch, and with several rows the last one wins.
                    bValue = Convert.ToBoolean(Convert.ToInt16(drResults("Value").ToString()))
                End While
            End Using
            cmdGetDisableNAICMatchSetting.Dispose()

            cmdGetDisableNAICMatchSetting = Nothing

            Return bValue

        Catch e As Exception
            ' After the Catch the function ends without a Return, so the caller gets the Boolean
            ' default, False.
            bValue = False
        End Try

    End Function


End Class
