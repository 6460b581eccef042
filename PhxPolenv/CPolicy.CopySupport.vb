' Helpers for copying a policy: building the copy activity text, reading notes, profile names and
' tax IDs through mclsAgencyDB stored procedures, moving XSet data between package and target
' LOBs, converting a policy to a package, and deriving a status from its term dates.
' CopyFromPackage depends on GetXsetSplitStructure and the shared mclsPolConfig to build its
' execution plan. CopyToPackage reads its inputs from a copy-parameter recordset whose field names
' are the constants declared below. Database failures are rethrown as new exceptions naming the
' method and the ID involved.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan.CDatabase
Imports TalleVo
Imports JaltaVo

Partial Public Class CPolicy
    ''' <summary>
    ''' Field names CopyToPackage reads from the copy-parameter recordset; the recordset passed in
    ''' must contain these columns as well as "PolicyID".
    ''' </summary>
    Private Const RS_COPYPOLICY_NEWCOMPANYNAICID As String = "NewCompanyNAICID"
    Private Const RS_COPYPOLICY_NEWPOLICYNO As String = "NewPolicyNo"
    Private Const RS_COPYPOLICY_NEWEFFDT As String = "NewEffDt"
    Private Const RS_COPYPOLICY_NEWEXPDT As String = "NewExpDt"
    Private Const RS_COPYPOLICY_NEWCURTERMAMT As String = "NewCurTermAmt"

#Region "POLICY MANAGEMENT SUBROUTINES AND FUNCTIONS"
    ''' <summary>
    ''' Placeholders map as {0} verb, {1} old LOB, {2} new LOB, {3} employee, {4} "Submission" or
    ''' "Policy". For example, Direct with verb "copied" and bIsSubmission False gives "Policy
    ''' copied by " followed by the employee name. Any other copy type keeps the default format,
    ''' which joins all five values with spaces.
    ''' </summary>
    Private Function CreateCopyActivityDesc(ByVal eCopyType As EnumCopyType, ByVal sActivityVerb As String, ByVal sOldLOB As String, ByVal sNewLOB As String, ByVal sEmployeeName As String, Optional ByVal bIsSubmission As Boolean = False) As String
        Const OBJECT_PLACEHOLDER As String = "{0} {1} {2} {3} {4}"
        Dim sDescriptionFormat As String = OBJECT_PLACEHOLDER
        Dim sPolicySubName As String

        If bIsSubmission Then
            sPolicySubName = "Submission"
        Else
            sPolicySubName = "Policy"
        End If


        Select Case eCopyType
            Case EnumCopyType.Direct
                sDescriptionFormat = "{4} {0} by {3}"
            Case EnumCopyType.ExtractMonoline
                sDescriptionFormat = "Copy {1} to {2} – {4} copied into package by {3}"
            Case EnumCopyType.CreatePackage
                sDescriptionFormat = "Copy {1} to {2} – {4} extracted from package by {3}"
        End Select

        CreateCopyActivityDesc = String.Format(sDescriptionFormat, sActivityVerb, sOldLOB, sNewLOB, sEmployeeName, sPolicySubName)
    End Function

    ''' <summary>
    ''' The reader is returned open and not disposed here, so the caller owns it and must close it.
    ''' Any failure is wrapped with the policy ID, keeping the original as the inner exception.
    ''' </summary>
    Private Function GetPolicyNotes(ByVal iPolicyID As Integer) As IDataReader
        Const FUNC_NAME As String = "GetPolicyNotes"

        Dim rdoPolNotes As IDataReader

        Dim sParamNames() As String = {"@PolicyID"}
        Dim oParamValues() As Object = {iPolicyID}

        Try
            rdoPolNotes = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetPolicyNotes @PolicyID", sParamNames, oParamValues)
        Catch Excep As Exception
            Throw New Exception("CPolicy.GetPolicyNotes: Unable to retrieve notes for Policy ID '" & iPolicyID & "'" & vbNewLine & Excep.ToString(), Excep)
        End Try

        Return rdoPolNotes
    End Function

    ''' <summary>
    ''' Only the first row is read; when the procedure returns no rows the result is Nothing rather
    ''' than an empty string.
    ''' </summary>
    Private Function GetProfileName(ByVal iProfileID As Integer) As String
        Const FUNC_NAME As String = "GetProfileName"

        Dim sParamNames() As String = {"@ProfileID"}
        Dim oParamValues() As Object = {iProfileID}

        Try
            Using drProfile As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetProfileName @ProfileID", sParamNames, oParamValues)
                If drProfile.Read() Then
                    Return CStr(drProfile("FNAME"))
                Else
                    Return Nothing
                End If
            End Using
        Catch Excep As Exception
            Throw New Exception("CPolicy.GetProfileName: Unable to find profile for profile ID '" & iProfileID & "'" & vbNewLine & Excep.ToString(), Excep)
        End Try
    End Function

    ''' <summary>
    ''' Shares the sPOL_GetProfileName procedure with GetProfileName but fills a TName. Each column
    ''' is copied only when it is not DBNull, so null columns leave that TName field at its default.
    ''' Nothing is returned when no row comes back.
    ''' </summary>
    Private Function GetProfileFullName(ByVal iProfileID As Integer) As TName
        Const FUNC_NAME As String = "GetProfileName"

        Dim sParamNames() As String = {"@ProfileID"}
        Dim oParamValues() As Object = {iProfileID}
        Dim tFName As New TName

        Try
            Using drProfile As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetProfileName @ProfileID", sParamNames, oParamValues)
                If drProfile.Read() Then
                    If drProfile("FNAME") IsNot DBNull.Value Then
                        tFName.FName = CStr(drProfile("FNAME"))
                    End If
                    If drProfile("MNAME") IsNot DBNull.Value Then
                        tFName.MName = CStr(drProfile("MNAME"))
                    End If
                    If drProfile("LNAME") IsNot DBNull.Value Then
                        tFName.LName = CStr(drProfile("LNAME"))
                    End If
                    If drProfile("PREFIX") IsNot DBNull.Value Then
                        tFName.Prefix = CStr(drProfile("PREFIX"))
                    End If
                    If drProfile("SORTNAME") IsNot DBNull.Value Then
                        tFName.SortName = CStr(drProfile("SORTNAME"))
                    End If
                    Return tFName

                Else
                    Return Nothing
                End If
            End Using
        Catch Excep As Exception
            Throw New Exception("CPolicy.GetProfileName: Unable to find profile for profile ID '" & iProfileID & "'" & vbNewLine & Excep.ToString(), Excep)
        End Try
    End Function

    ''' <summary>
    ''' Both a missing row and a null TaxID column yield Nothing, so callers cannot tell the two
    ''' cases apart.
    ''' </summary>
    Private Function GetTaxID(ByVal iProfileID As Integer) As String
        Const FUNC_NAME As String = "GetProfileName"

        Dim tFName As New TName

        Dim sParamNames() As String = {"@ProfileID"}
        Dim oParamValues() As Object = {iProfileID}

        Try
            Using drProfile As SqlDataReader = mclsAgencyDB.ExecuteReader("EXEC sPOL_GetTaxID @ProfileID", sParamNames, oParamValues)
                If drProfile.Read() Then
                    If drProfile("TaxID") IsNot DBNull.Value Then
                        Return CStr(drProfile("TaxID"))
                    Else
                        Return Nothing
                    End If

                Else
                    Return Nothing
                End If
            End Using
        Catch Excep As Exception
            Throw New Exception("CPolicy.GetTaxID: Unable to find profile for profile ID '" & iProfileID & "'" & vbNewLine & Excep.ToString(), Excep)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing company code becomes an empty string before the lookup. The LOB is swapped for its
    ''' base LOB code only when CLOBInfo finds the LOB and its BaseLOBCd is non-empty; otherwise the
    ''' given LOB is used as-is. The wrapped exception keeps only the message, not the inner
    ''' exception.
    ''' </summary>
    Public Function GetXsetSplitStructure(ByVal sLOB As String, ByVal sCompanycode As String, ByVal clsConfig As PHXPolicyCfg.CPolConfig) As ADODB.Recordset
        If sCompanycode Is Nothing Then sCompanycode = ""
        Dim clsLOBInfo As CLOBInfo
        clsLOBInfo = CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, sLOB)

        Dim sLOBCd As String = sLOB
        If clsLOBInfo IsNot Nothing Then
            If clsLOBInfo.BaseLOBCd.Length > 0 Then
                sLOBCd = clsLOBInfo.BaseLOBCd
            End If
        End If
        Try
            Return clsConfig.getSplitStruct("XSETSplit", sLOBCd, sCompanycode)
        Catch Excep As Exception
            Throw New Exception("PhxPolEnv.CPolicy:GetXsetSplitStructure -  " & Excep.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a target XSet for sTargetLOBCd from a package source. The source is filtered to the
    ''' target LOB and turned into an execution plan using the split structure. The LOB value found
    ''' in the package info table is then rewritten to a fixed slice ID before the plan runs on the
    ''' new XSet.
    ''' </summary>
    Private Function CopyFromPackage(ByVal clsSource As CXSet, ByVal sTargetLOBCd As String) As CXSet
        Dim clsTarget As CXSet
        Dim rsConfig As ADODB.Recordset
        Dim sPlan As String
        Dim sTmpVal As Object
        Dim sInfoTable As String
        Dim sSliceID As String
        Dim sLOB As String

        rsConfig = GetXsetSplitStructure(sTargetLOBCd, clsSource.CompanyID, mclsPolConfig)
        ' The filter must be set before CreateExecutionPlan so the plan covers only the target
        ' LOB's data.
        clsSource.LOBFilter = sTargetLOBCd
        sPlan = clsSource.CreateExecutionPlan(rsConfig)

        clsTarget = CreateNewXSet(sTargetLOBCd, Nothing)
        clsTarget.LOBFilter = sTargetLOBCd
        sInfoTable = "PackageInfo"
        sSliceID = "193000001"
        ' Commercial LOBs, where LOBType is "C", use the "CommlPackageInfo" table and a different
        ' slice ID from personal lines.
        If clsTarget.LOBType = "C" Then
            sInfoTable = "Comml" & sInfoTable
            sSliceID = "172000001"
        End If
        ' The array holds two elements; only the first carries the LOB condition.
        Dim sFilter(1) As String
        sFilter(0) = "LOBCd='" & sTargetLOBCd & "'"
        sTmpVal = sFilter
        ' Only the first value returned by Query is used, so the query is expected to return at
        ' least one element.
        sLOB = clsSource.Query(sInfoTable, sTmpVal)(0)


        ' An empty result skips every substitution, and the plan runs unchanged.
        If sLOB.Length > 0 Then
            sPlan = sPlan.Replace(sLOB, sSliceID)
            sPlan = sPlan.Replace("A" & sSliceID & "#               " & vbLf, "") 'if we add a row and dont replace we leave a line of # out of the file and cxset doesnt like that.
            sPlan = sPlan.Replace(sSliceID & "#", sSliceID & " ") 'if we padded the LOB as being replaced with extra spaces this could happen. trim them.
        End If

        clsTarget.Execute(sPlan)
        ' ControllingState is copied after Execute, so running the plan does not overwrite it.
        clsTarget.ControllingState = clsSource.ControllingState

        Return clsTarget
    End Function

    ''' <summary>
    ''' Calls sPOL_ConvertToPackage with the new policy number, term dates, premium, NAIC company
    ''' ID, current employee and target LOB. It returns the PolicyID from the first result row, or
    ''' -1 when the procedure returns no rows.
    ''' </summary>
    Private Function CopyToPackage(ByVal rsCopyPolicyParams As ADODB.Recordset, ByVal sTargetLOBCd As String) As Integer
        Dim Cmd As New SqlClient.SqlCommand
        Dim sStep As String

        With Cmd
            sStep = "Building command object"
            .CommandText = "sPOL_ConvertToPackage"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@PolicyID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = rsCopyPolicyParams.Fields("PolicyID").Value
            .Parameters.Add("@PolicyNo", SqlDbType.VarChar, 30)
            .Parameters(.Parameters.Count - 1).Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWPOLICYNO).Value
            .Parameters.Add("@EffDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWEFFDT).Value
            .Parameters.Add("@ExpDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWEXPDT).Value
            .Parameters.Add("@Premium", SqlDbType.Money)
            ' A null new term amount is sent as a premium of 0 instead of DBNull.
            .Parameters(.Parameters.Count - 1).Value = If(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCURTERMAMT).Value.Equals(System.DBNull.Value), 0, rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCURTERMAMT).Value)
            .Parameters.Add("@CompanyNAICID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCOMPANYNAICID).Value
            .Parameters.Add("@EmployeeID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEmployeeId
            .Parameters.Add("@LOB", SqlDbType.VarChar, 5)
            .Parameters(.Parameters.Count - 1).Value = sTargetLOBCd

        End With
        sStep = "Executing SQL"
        Try
            Using reader As SqlDataReader = mclsAgencyDB.ExecuteReader(Cmd)
                If reader.Read() Then
                    Return CInt(reader("PolicyID"))
                End If
                Return -1
            End Using

        Catch Excep As Exception
            Throw New Exception("CPolicy.CopyToPackage: Error encountered while attempting to copy monoline policy to package: " & Excep.Message, Excep)
        End Try
    End Function

    ''' <summary>
    ''' Expiration is checked first, so a term whose expiration date is today or earlier is "I" even
    ''' when the effective date is also past. Today on or after the effective date but before
    ''' expiration gives "A", and a term not yet started gives "F". For example, a policy expiring
    ''' today is "I", not "A", because the comparison uses &gt;=.
    ''' </summary>
    Private Function DeterminePolicyStatus(ByVal dtEffDt As Date, ByVal dtExpDt As Date) As String
        Dim sPolStatus As String
        Dim dtToday As Date

        sPolStatus = Nothing
        dtToday = Date.Today

        If dtToday >= dtExpDt Then
            sPolStatus = "I"
        ElseIf (dtToday >= dtEffDt) Then
            sPolStatus = "A"
        Else
            sPolStatus = "F"
        End If

        Return sPolStatus
    End Function
#End Region
End Class
