' Provides the database helpers that import and conversion code calls on CPolicy to find or create
' client profiles, look up entity, branch, division and department IDs, resolve NAIC companies and
' producers, pick an import processor, and replace or lock policies. Each method builds a
' SqlCommand, an ADODB command or an exec string, runs it through the shared mclsAgencyDB object,
' and reads at most the first row or a single scalar. Lookups report "not found" in different ways
' (-1, 0, an empty string, False or cleared ByRef arguments), so each caller has to test the value
' that its method uses. Several methods return results through ByRef arguments instead of their
' return value.
Option Explicit On

Imports System.Data.SqlClient
Imports MelviVan
Imports PhxLibS
Imports ZENNEZO

Partial Public Class CPolicy

#Region "Write methods called by import modules, ivans services, data converters etc"

#Region "Creating, updating and retrieving clients"

  ''' <summary>
  ''' Inserts a client through sPOL_CreateNewClient and returns the profile ID that the procedure
  ''' hands back as its scalar result. The client code, the match flag and the Act branch, division
  ''' and department IDs go in with the name and contact fields, and unsupplied optional fields are
  ''' sent as empty strings rather than left out.
  ''' </summary>
  Friend Function CreateNewClientProfile(ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                         ByVal bClientMatch As Boolean, ByVal sClientID As String,
                                         ByVal sFullName As String, ByVal iActBranchID As Integer, ByVal iActDivisionID As Integer, ByVal iActDepartmentID As Integer,
                                         Optional ByVal sSortName As String = "",
                                         Optional ByVal sAddress1 As String = "",
                                         Optional ByVal sAddress2 As String = "",
                                         Optional ByVal sCity As String = "",
                                         Optional ByVal sState As String = "",
                                         Optional ByVal sZipCode As String = "",
                                         Optional ByVal sCounty As String = "",
                                         Optional ByVal sPhone1 As String = "",
                                         Optional ByVal sPhone1Ext As String = "",
                                         Optional ByVal sPhone2 As String = "",
                                         Optional ByVal sPhone2Ext As String = "",
                                         Optional ByVal sEmail As String = "",
                                         Optional ByVal sFax As String = "",
                                         Optional ByVal sFaxExt As String = "",
                                         Optional ByVal sWebAddress As String = "") As Integer
    Dim iProfileID As Integer
    Dim sFullNameParts() As String
    Dim cmd As New SqlCommand("sPOL_CreateNewClient")
    With cmd
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@EntityId", iEntityID))
      .Parameters.Add(New SqlParameter("@Code", sClientID))
      .Parameters.Add(New SqlParameter("@EnableClientMatch", bClientMatch))
      .Parameters.Add(New SqlParameter("@FName", sFullName))
      .Parameters.Add(New SqlParameter("@ActBranchID", iActBranchID))
      .Parameters.Add(New SqlParameter("@ActDivisionID", iActDivisionID))
      .Parameters.Add(New SqlParameter("@ActDepartmentID", iActDepartmentID))
      ' A sort name from the caller is passed through as given. Only an empty one is built from
      ' the full name, so that @SortName always receives a value.
      If sSortName.Length = 0 Then
        'Create the default sort name (I am ASSUMING some mortal created the ultimate in all confusing business rules)
        'DEFAULT SORT NAME RULE
        '   1. LastName, FirstInitial
        sFullNameParts = sFullName.Split(" "c)
        If sFullNameParts.Length = 0 Then
          'Don't think this situation could exist, just playing it safe
          sSortName = sFullNameParts(0)
        Else
          ' Default sort name is the last space-separated word, a space, then the first letter of
          ' the first word. For example, "John Q Smith" becomes "Smith J". A full name that is
          ' empty or starts with a space gives an empty first part, which adds no initial.
          sSortName = sFullNameParts(sFullNameParts.Length - 1) & " " & Strings.Left(sFullNameParts(0), 1)
        End If
      End If
      ' @SortName is added only after the default has been worked out, so it carries the derived
      ' value. With StoredProcedure commands, SqlClient matches parameters by name, so the order
      ' they are added in does not matter.
      .Parameters.Add(New SqlParameter("@SortName", sSortName))
      .Parameters.Add(New SqlParameter("@Addr1", sAddress1))
      .Parameters.Add(New SqlParameter("@Addr2", sAddress2))
      .Parameters.Add(New SqlParameter("@City", sCity))
      .Parameters.Add(New SqlParameter("@State", sState))
      .Parameters.Add(New SqlParameter("@Zipcode", sZipCode))
      .Parameters.Add(New SqlParameter("@County", sCounty))
      .Parameters.Add(New SqlParameter("@Phone1", sPhone1))
      .Parameters.Add(New SqlParameter("@Phone1Ext", sPhone1Ext))
      .Parameters.Add(New SqlParameter("@Phone2", sPhone2))
      .Parameters.Add(New SqlParameter("@Phone2Ext", sPhone2Ext))
      .Parameters.Add(New SqlParameter("@EmployeeId", iEmployeeID))
      .Parameters.Add(New SqlParameter("@Email", sEmail))
      .Parameters.Add(New SqlParameter("@Fax", sFax))
      .Parameters.Add(New SqlParameter("@FaxExt", sFaxExt))
      .Parameters.Add(New SqlParameter("@WebAddress", sWebAddress))
    End With
    ' The first value that the procedure returns is converted with CInt and taken as the new
    ' profile's ID. When that value is Nothing, CInt gives 0.
    iProfileID = CInt(mclsAgencyDB.ExecuteScalar(cmd))
    Return iProfileID
  End Function

  'call need to create a new profile record
  Friend Function ClientProfileCheck(ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                     ByVal bClientMatch As Boolean, ByVal sClientID As String,
                                     ByVal sFullName As String, Optional ByVal sSortName As String = "",
                                     Optional ByVal sAddress1 As String = "",
                                     Optional ByVal sAddress2 As String = "",
                                     Optional ByVal sCity As String = "",
                                     Optional ByVal sState As String = "",
                                     Optional ByVal sZipCode As String = "",
                                     Optional ByVal sCounty As String = "",
                                     Optional ByVal sPhone1 As String = "",
                                     Optional ByVal sPhone1Ext As String = "",
                                     Optional ByVal sPhone2 As String = "",
                                     Optional ByVal sPhone2Ext As String = "",
                                     Optional ByVal sEmail As String = "",
                                     Optional ByVal sFax As String = "",
                                     Optional ByVal sFaxExt As String = "",
                                     Optional ByVal sWebAddress As String = "",
                                     Optional ByVal iGroupProfileID As Integer = 0,
                                     Optional ByVal sCompanyGroupCd As String = "",
                                     Optional ByVal sContractNo As String = "",
                                     Optional ByVal sInsuredName As String = "",
                                     Optional ByVal sTransactionType As String = "",
                                     Optional ByVal sPolicyNumber As String = "",
                                     Optional ByVal sFilename As String = "",
                                     Optional ByVal sEffDt As String = "",
                                     Optional ByVal sExpDt As String = "",
                                     Optional ByVal sErrorFile As String = "",
                                     Optional ByVal sLOBCode As String = "",
                                     Optional ByVal sPolicyID As Integer = 0) As Integer
    Dim iProfileID As Integer
    Dim sFullNameParts() As String
    ' Sends sPOL_FindClient the same client fields as CreateNewClientProfile plus the import
    ' context (group profile, company group code, contract, policy number, file names, dates, LOB
    ' code and policy ID). Its scalar result is returned as the matched or resulting profile ID.
    Dim cmd As New SqlCommand("sPOL_FindClient")
    With cmd
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@EntityId", iEntityID))
      .Parameters.Add(New SqlParameter("@Code", sClientID))
      .Parameters.Add(New SqlParameter("@EnableClientMatch", bClientMatch))
      .Parameters.Add(New SqlParameter("@FName", sFullName))
      ' Same rule as in CreateNewClientProfile: only an empty sort name is derived, and a caller's
      ' value is passed through unchanged.
      If sSortName.Length = 0 Then
        'Create the default sort name (I am ASSUMING some mortal created the ultimate in all confusing business rules)
        'DEFAULT SORT NAME RULE
        '   1. LastName, FirstInitial
        sFullNameParts = sFullName.Split(" "c)
        If sFullNameParts.Length = 0 Then
          'Don't think this situation could exist, just playing it safe
          sSortName = sFullNameParts(0)
        Else
          ' Same default sort name rule as in CreateNewClientProfile. For example, "Mary Ann Lee"
          ' becomes "Lee M". A full name that is empty or starts with a space adds no initial.
          sSortName = sFullNameParts(sFullNameParts.Length - 1) & " " & Strings.Left(sFullNameParts(0), 1)
        End If
      End If
      .Parameters.Add(New SqlParameter("@SortName", sSortName))
      .Parameters.Add(New SqlParameter("@Addr1", sAddress1))
      .Parameters.Add(New SqlParameter("@Addr2", sAddress2))
      .Parameters.Add(New SqlParameter("@City", sCity))
      .Parameters.Add(New SqlParameter("@State", sState))
      .Parameters.Add(New SqlParameter("@Zipcode", sZipCode))
      .Parameters.Add(New SqlParameter("@County", sCounty))
      .Parameters.Add(New SqlParameter("@Phone1", sPhone1))
      .Parameters.Add(New SqlParameter("@Phone1Ext", sPhone1Ext))
      .Parameters.Add(New SqlParameter("@Phone2", sPhone2))
      .Parameters.Add(New SqlParameter("@Phone2Ext", sPhone2Ext))
      .Parameters.Add(New SqlParameter("@EmployeeId", iEmployeeID))
      .Parameters.Add(New SqlParameter("@Email", sEmail))
      .Parameters.Add(New SqlParameter("@Fax", sFax))
      .Parameters.Add(New SqlParameter("@FaxExt", sFaxExt))
      .Parameters.Add(New SqlParameter("@WebAddress", sWebAddress))
      ' From this parameter on, values describe the record that is being imported rather than the
      ' client. They are strings and integers that the caller passes straight through, so the
      ' procedure receives dates as text, exactly as supplied.
      .Parameters.Add(New SqlParameter("@Group_ProfileID", iGroupProfileID))
      .Parameters.Add(New SqlParameter("@CompanyGroupCode", sCompanyGroupCd))
      .Parameters.Add(New SqlParameter("@ContractNumber", sContractNo))
      .Parameters.Add(New SqlParameter("@InsuredName", sInsuredName))
      .Parameters.Add(New SqlParameter("@TransactionType", sTransactionType))
      .Parameters.Add(New SqlParameter("@PolicyNumber", sPolicyNumber))
      .Parameters.Add(New SqlParameter("@FileName", sFilename))
      .Parameters.Add(New SqlParameter("@EffDt", sEffDt))
      .Parameters.Add(New SqlParameter("@ExpDt", sExpDt))
      .Parameters.Add(New SqlParameter("@ErrorFile", sErrorFile))
      .Parameters.Add(New SqlParameter("@LOBCode", sLOBCode))
      .Parameters.Add(New SqlParameter("@PolicyID", sPolicyID))
    End With
    iProfileID = CInt(mclsAgencyDB.ExecuteScalar(cmd))
    Return iProfileID
  End Function

  ''' <summary>
  ''' Returns the PolActivityStatus of the first row for the given tracking ID, or an empty string
  ''' when the procedure returns no rows.
  ''' </summary>
  Friend Function GetPolTrackingActivityStatus(ByVal nPolTrackingID As Integer) As String
    Dim sRetVal As String = ""
    Dim sSQL As String

    ' The ID is an Integer, so joining it into the exec text yields only digits. For example, 42
    ' gives "exec dbo.sPOL_GetPolTrackingDetails 42".
    sSQL = "exec dbo.sPOL_GetPolTrackingDetails " & nPolTrackingID.ToString
    Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(sSQL)
      If dr.Read() Then
        sRetVal = CData.GetString(dr, "PolActivityStatus")
      End If
    End Using
    Return sRetVal
  End Function

  Friend Function GetClientProfileId(ByVal sCode As String) As Integer
    Dim iProfileID As Integer
    ' Runs as a text command that names @Code, so the value is still sent as a parameter and not
    ' joined into the SQL.
    Dim cmd As New SqlCommand("exec dbo.sPOL_GetClientID @Code")
    cmd.CommandType = CommandType.Text
    ' A SqlParameter whose Value is Nothing is not sent at all. Wrapping sCode with If(...,
    ' DBNull.Value) turns a Nothing code into an explicit SQL NULL, while an empty string is still
    ' sent as an empty string.
    cmd.Parameters.Add(New SqlParameter("@Code", If(CObj(sCode), DBNull.Value)))
    iProfileID = CInt(mclsAgencyDB.ExecuteScalar(cmd))
    Return iProfileID
  End Function

  ''' <summary>
  ''' Returns the BranchID from the first row of sPOL_GetAgencyBranchID for the employee and
  ''' contract, or -1 when there is no row. The contract defaults to 0 when it is not supplied.
  ''' </summary>
  Friend Function GetBranchID(ByVal iEmployeeID As Integer, Optional ByVal lContractID As Long = 0) As Integer
    Using cmd As New SqlCommand("sPOL_GetAgencyBranchID")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
      cmd.Parameters.Add(New SqlParameter("@ContractID", lContractID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          ' BranchID is read as a Short and widened to Integer on return. GetDefaultBranch reads
          ' its column with GetInteger instead.
          Return CData.GetShort(dr, "BranchID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Same lookup as GetBranchID, except that it takes a contract number string instead of a
  ''' contract ID, and it likewise returns -1 when no row comes back.
  ''' </summary>
  Friend Function GetBranchIDWithContractNo(ByVal iEmployeeID As Integer, Optional ByVal sContractNo As String = "") As Integer
    Using cmd As New SqlCommand("sPOL_GetAgencyBranchIDWithContractNo")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
      ' Only two parameters are sent here, while GetEntityIDWithContractNo calls the same
      ' procedure with @CurrentCompanyGroupID as well.
      cmd.Parameters.Add(New SqlParameter("@ContractNo", sContractNo))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetShort(dr, "BranchID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function


  ''' <summary>
  ''' Returns the BranchID from the first row of sPOL_GetDefaultBranchForEntity, or -1 when the
  ''' entity yields no row.
  ''' </summary>
  Friend Function GetDefaultBranchForEntity(ByVal iEntityID As Integer) As Integer
    Using cmd As New SqlCommand("sPOL_GetDefaultBranchForEntity")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetShort(dr, "BranchID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Reads ActBranchID for an entity and client profile from sSYS_GetDefaultBranch. The result has
  ''' the same shape as the branch value that CreateNewClientProfile takes, and -1 means no row.
  ''' </summary>
  Friend Function GetDefaultBranch(ByVal iEntityID As Integer, ByVal iClient_ProfileID As Integer) As Integer
    Using cmd As New SqlCommand("sSYS_GetDefaultBranch")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      cmd.Parameters.Add(New SqlParameter("@Client_ProfileID", iClient_ProfileID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetInteger(dr, "ActBranchID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Counterpart of GetDefaultBranch for the division. It reads ActDivisionID and returns -1 when
  ''' there is no row.
  ''' </summary>
  Friend Function GetDefaultDivision(ByVal iEntityID As Integer, ByVal iClient_ProfileID As Integer) As Integer
    Using cmd As New SqlCommand("sSYS_GetDefaultDivision")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      cmd.Parameters.Add(New SqlParameter("@Client_ProfileID", iClient_ProfileID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetInteger(dr, "ActDivisionID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Counterpart of GetDefaultBranch for the department. It reads ActDepartmentID and returns -1
  ''' when there is no row.
  ''' </summary>
  Friend Function GetDefaultDepartment(ByVal iEntityID As Integer, ByVal iClient_ProfileID As Integer) As Integer
    Using cmd As New SqlCommand("sSYS_GetDefaultDepartment")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      cmd.Parameters.Add(New SqlParameter("@Client_ProfileID", iClient_ProfileID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetInteger(dr, "ActDepartmentID")
        Else
          Return -1
        End If
      End Using
    End Using

  End Function

  ''' <summary>
  ''' Picks the IImportLogic implementation from the policy's ProcessorType. Commission and
  ''' company-message processors get only this CPolicy, the agency, the employee, the company group
  ''' and the activity. The policy processor also receives the file name, the activities collection
  ''' and the activity status.
  ''' </summary>
  Friend Function GetPolicyProcessor(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, ByVal nCompanyGroupId As Integer, _
                                      ByVal clsActivities As PhxLibS.CActivities, ByVal nActivityId As Integer, _
                                      Optional ByVal sFileName As String = "", _
                                      Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport) _
                                        As IImportLogic


    ' Each processor is built with Me, so it shares this instance's mclsAgency and miEmployeeId.
    Select Case (clsPolicy.ProcessorType)
      Case ZENNEZO.CAL3PolicyInfo.enumPolicyProcessorTypes.Commission

        Return New CCommissionImportLogic(Me, mclsAgency, miEmployeeId, nCompanyGroupId, nActivityId)

      Case ZENNEZO.CAL3PolicyInfo.enumPolicyProcessorTypes.CompanyMessages

        Return New CCompanyMessageImportLogic(Me, mclsAgency, miEmployeeId, nCompanyGroupId, nActivityId)

      Case ZENNEZO.CAL3PolicyInfo.enumPolicyProcessorTypes.Policy

        Return New CPolicyImportLogic(sFileName, Me, mclsAgency, miEmployeeId, nCompanyGroupId, clsActivities, nActivityId, Nothing, _
                                      eActivityStatus)

      Case Else

        ' Any other processor type gives Nothing, so a caller has to check for Nothing before
        ' using the result.
        Return Nothing

    End Select

  End Function


  ''' <summary>
  ''' Calls the same procedure as GetBranchID with the same arguments but reads the EntityID column,
  ''' returning -1 when there is no row.
  ''' </summary>
  Friend Function GetEntityID(ByVal iEmployeeID As Integer, Optional ByVal lContractID As Long = 0) As Integer
    Using cmd As New SqlCommand("sPOL_GetAgencyBranchID")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
      cmd.Parameters.Add(New SqlParameter("@ContractID", lContractID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetShort(dr, "EntityID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function


  ''' <summary>
  ''' Looks up entity, branch and company group for an employee and contract number, writing them
  ''' into the three ByRef arguments. When no row comes back, it returns -1 and leaves those
  ''' arguments unchanged.
  ''' </summary>
  Friend Function GetEntityIDWithContractNo(iEmployeeID As Integer, iCurrentCompanyGroupID As Integer, _
                                            Optional ByVal sContractNo As String = "", _
                                            Optional ByRef iActualEntityID As Integer = 0, _
                                            Optional ByRef iActualBranchID As Integer = 0, _
                                            Optional ByRef iActualCompanyGroupID As Integer = 0) As Integer

    Using cmd As New SqlCommand("sPOL_GetAgencyBranchIDWithContractNo")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
      cmd.Parameters.Add(New SqlParameter("@CurrentCompanyGroupID", iCurrentCompanyGroupID))
      cmd.Parameters.Add(New SqlParameter("@ContractNo", sContractNo))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          iActualEntityID = CData.GetShort(dr, "EntityID")
          iActualBranchID = CData.GetShort(dr, "BranchID")
          ' CompanyGroupID is read with GetInteger, while EntityID and BranchID from the same row
          ' are read as Short.
          iActualCompanyGroupID = CData.GetInteger(dr, "CompanyGroupID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Resolves entity, branch and company group from a policy number and group code into the ByRef
  ''' arguments. When no row comes back, it returns -1 and leaves the arguments as the caller passed
  ''' them.
  ''' </summary>
  Friend Function GetEntityIDWithPolicyNo(sPolicyNo As String, sGroupCode As String, _
                                            Optional ByRef iActualEntityID As Integer = 0, _
                                            Optional ByRef iActualBranchID As Integer = 0, _
                                            Optional ByRef iActualCompanyGroupID As Integer = 0) As Integer
    Using cmd As New SqlCommand("sPOL_GetEntityIDWithPolicyNo")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@PolicyNo", sPolicyNo))
      cmd.Parameters.Add(New SqlParameter("@GroupCode", sGroupCode))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          iActualEntityID = CData.GetShort(dr, "EntityID")
          iActualBranchID = CData.GetShort(dr, "BranchID")
          iActualCompanyGroupID = CData.GetInteger(dr, "CompanyGroupID")
        Else
          Return -1
        End If
      End Using
    End Using

  End Function

  ''' <summary>
  ''' Returns the BranchId of the first row of Branch for the entity, or -1 when the entity has no
  ''' branch. The query has no ORDER BY, so which branch comes first is up to the server.
  ''' </summary>
  Private Function GetBranchIDHack(ByVal iEntityID As Integer) As Integer
    ' The entity ID is passed as a parameter rather than joined into the query text.
    Using cmd As New SqlCommand("SELECT TOP 1 BranchId FROM Branch B WHERE B.EntityID = @EntityID")
      cmd.CommandType = CommandType.Text
      cmd.Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          Return CData.GetShort(dr, "BranchID")
        Else
          Return -1
        End If
      End Using
    End Using
  End Function

#End Region

#Region "Creating, updating and retrieving companies"



  ''' <summary>
  ''' Runs sPOL_NAICCompany_DownloadInfo and copies ProfileID, GroupProfileID, CompanyName and
  ''' CompanyNAICID from the first row into the ByRef arguments, returning True. When there is no
  ''' row, it returns False and does not touch the ByRef arguments.
  ''' </summary>
  Friend Function sPOL_NAICCompany_DownloadInfo(ByVal EntityID As Integer, ByVal NAICCode As String, ByVal GroupProfileID As Integer, ByVal lContractID As Long, _
                                       ByRef ProfileID As Integer, ByRef NewGroupProfileID As Integer, ByRef CompanyName As String, ByRef CompanyNAICID As Integer, _
                                       Optional ByVal IsImport As Boolean = False) As Boolean


    Using cmd As New SqlCommand("sPOL_NAICCompany_DownloadInfo")
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.Add(New SqlParameter("@EntityID", EntityID))
      cmd.Parameters.Add(New SqlParameter("@NAICCode", NAICCode))
      cmd.Parameters.Add(New SqlParameter("@GroupProfileID", GroupProfileID))
      cmd.Parameters.Add(New SqlParameter("@ContractID", lContractID))
      ' IsImport defaults to False, so callers outside an import have to pass True explicitly to
      ' get import behaviour from the procedure.
      cmd.Parameters.Add(New SqlParameter("@IsImport", IsImport))
      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(cmd)
        If (dr.Read()) Then
          ProfileID = CData.GetInteger(dr, "ProfileID")
          NewGroupProfileID = CData.GetInteger(dr, "GroupProfileID")
          CompanyName = CData.GetString(dr, "CompanyName")
          CompanyNAICID = CData.GetInteger(dr, "CompanyNAICID")
          Return True
        Else
          Return False
        End If
      End Using
    End Using
  End Function


  '18.03 - This may be a useless call. It makes another NAIC Call
  Friend Sub GetCompanyNAICID(ByVal iEntityID As Integer, ByVal iGroupProfileID As Integer, ByVal sNAICCode As String,
                              ByRef iActualGroupProfileId As Integer, ByRef iCompanyNAICID As Integer,
                              ByRef sCompanyName As String)

    ' Sends the current value of iCompanyNAICID as input to sPOL_NAICCompanyExists, then
    ' overwrites it with the value from the first row.
    Dim CMD As New SqlCommand("sPOL_NAICCompanyExists")
    With CMD
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@EntityID", iEntityID))
      .Parameters.Add(New SqlParameter("@NAICCode", sNAICCode))
      .Parameters.Add(New SqlParameter("@GroupProfileID", iGroupProfileID))
      .Parameters.Add(New SqlParameter("@CompanyNAICID", iCompanyNAICID))

      Using dr As SqlDataReader = mclsAgencyDB.ExecuteReader(CMD)
        If dr.Read() Then
          iActualGroupProfileId = CData.GetInteger(dr, "GroupProfileId")
          iCompanyNAICID = CData.GetInteger(dr, "CompanyNAICId")
          sCompanyName = CData.GetString(dr, "CompanyName")
        Else
          ' When no row comes back, all three outputs are reset to 0, 0 and an empty string, so
          ' values from an earlier call are not carried over.
          iActualGroupProfileId = 0
          iCompanyNAICID = 0
          sCompanyName = ""
        End If
      End Using
    End With
  End Sub

  ''' <summary>
  ''' Returns the producing employee's ID from the scalar result of sPOL_GetProdEmployeeID as a
  ''' Short.
  ''' </summary>
  Friend Function GetProdEmployeeID(ByVal iGroupProfileID As Integer, ByVal lContractID As Long, ByVal sProdSubCode As String, Optional ByVal PolicyID As Integer = 0) As Short
    Dim CMD As New SqlCommand("sPOL_GetProdEmployeeID")
    Dim returnObject As Object
    Dim nEmployeeID As Short

    With CMD
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@GroupProfileID", iGroupProfileID))
      .Parameters.Add(New SqlParameter("@ContractID", lContractID))
      .Parameters.Add(New SqlParameter("@ProdSubCode", sProdSubCode))
      ' @PolicyID is sent only for a positive ID. For 0 or a negative value the parameter is left
      ' out entirely instead of being sent as 0.
      If PolicyID > 0 Then .Parameters.Add(New SqlParameter("@PolicyID", PolicyID))
    End With
    returnObject = Me.mclsAgencyDB.ExecuteScalar(CMD)
    ' A DBNull result is mapped to 0. A Nothing result (no rows) fails IsDBNull, but
    ' CShort(Nothing) also gives 0, so both cases return 0.
    If IsDBNull(returnObject) Then
      nEmployeeID = 0
    Else
      nEmployeeID = CShort(returnObject)
    End If
    Return nEmployeeID
  End Function

  ''' <summary>
  ''' Creates a NAIC company record and returns the CompanyNAICId from the first row that
  ''' sPOL_CreateNewNAICCompany returns. It returns 0 when there is no row, because the local is
  ''' never assigned.
  ''' </summary>
  Friend Function CreateNewNAICCompanyProfile(ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, ByVal iGroupProfileID As Integer, ByVal sNAICCode As String) As Integer
    Dim CMD As New SqlCommand("sPOL_CreateNewNAICCompany")
    Dim iCompanyNAICID As Integer

    With CMD
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@EntityId", iEntityID))
      .Parameters.Add(New SqlParameter("@NAICCode", sNAICCode))
      .Parameters.Add(New SqlParameter("@GroupProfileID", iGroupProfileID))
      .Parameters.Add(New SqlParameter("@EmployeeId", iEmployeeID))

      Using DR As SqlDataReader = Me.mclsAgencyDB.ExecuteReader(CMD)
        If (DR.Read()) Then
          iCompanyNAICID = CData.GetInteger(DR, "CompanyNAICId")
        End If
      End Using

    End With

    Return iCompanyNAICID
  End Function

  ''' <summary>
  ''' Runs sPOL_RollbackCreateNewClient for the profile ID. It returns True whenever ExecuteNonQuery
  ''' does not throw, and any exception goes straight to the caller.
  ''' </summary>
  Friend Function RollbackClientInsert(ByVal iProfileId As Integer) As Boolean
    Dim sSQL As String

    sSQL = "exec dbo.sPOL_RollbackCreateNewClient " & iProfileId.ToString
    Me.mclsAgencyDB.ExecuteNonQuery(sSQL)
    Return True
  End Function


#End Region

#Region "Creating, updating and retrieving policies"

  ''' <summary>
  ''' Moves attachments from the old policy to the new one, then deletes the old policy and records
  ''' a history entry for it. The move must come first, because the deletion would otherwise take
  ''' the attachments with it.
  ''' </summary>
  Friend Function ReplacePolicy(ByVal iOldPolicyID As Integer, ByVal iNewPolicyID As Integer, ByVal iEmployeeID As Integer) As Boolean
    Dim sSQL As String
    Dim bCommit As Boolean

    Try
      bCommit = True
      Try
        '2009-03-03 - The first policy must keep the first activity
        sSQL = "exec dbo.sPOL_MovePolicyAttachments " & iOldPolicyID.ToString & "," & iNewPolicyID.ToString & "," & iEmployeeID.ToString
        Me.mclsAgencyDB.ExecuteNonQuery(sSQL)
      Catch ex As Exception
        ' An attachment failure is wrapped here and then wrapped again by the outer Catch, so the
        ' caller sees "Could not fully process policy delete." with "Error trying to move
        ' attachments." as its inner exception.
        Throw New Exception("Error trying to move attachments.", ex)
      End Try

      If bCommit Then
        ' If the delete or the history call fails, the attachments have already been moved to the
        ' new policy, and the outer Catch reports the error without reversing that move.
        sSQL = "exec dbo.sPOL_DeletePolicy " & iOldPolicyID.ToString & "," & iEmployeeID.ToString
        Me.mclsAgencyDB.ExecuteNonQuery(sSQL)

        ' The history entry is recorded against the old policy ID after the delete.
        sSQL = "exec dbo.sPOL_RecordHistory " & iOldPolicyID.ToString & ", 16, 0, 0, " & iEmployeeID.ToString
        Me.mclsAgencyDB.ExecuteNonQuery(sSQL)
      End If
      Return True

    Catch ex As Exception
      Throw New Exception("Could not fully process policy delete.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Asks sPOL_PolicyLock to lock the policy for the employee. It returns the lock outcome and
  ''' fills strResult with the procedure's message and nWIPId with its WIP ID.
  ''' </summary>
  Friend Function LockPolicy(ByVal nPolicyID As Integer, ByVal nEmployeeId As Integer, ByRef strResult As String, ByRef nWIPId As Integer) As Boolean

    '
    ' Now lock the main policy for the process
    '
    Dim sSql As String = "exec dbo.sPOL_PolicyLock " & nPolicyID.ToString & "," & nEmployeeId.ToString & ",0"

    Using dr As SqlDataReader = Me.mclsAgencyDB.ExecuteReader(sSql)
      If (dr.Read()) Then
        strResult = CData.GetString(dr, "LockResult")
        nWIPId = CData.GetInteger(dr, "WIPID")
        ' LockFlag is read as a Short and converted to Boolean, so any nonzero value means the
        ' lock was granted. For example, 1 gives True and 0 gives False.
        Return (CType(CData.GetShort(dr, "LockFlag"), Boolean))
      Else
        ' When there is no row, it reports a fixed message, sets the WIP ID to 0 and returns
        ' False, so callers treat this the same as a refused lock.
        strResult = "No data returned from stored procedure"
        nWIPId = 0
        Return (False)
      End If
    End Using

  End Function

  ''' <summary>
  ''' Escapes &amp;, &lt;, &gt; and commas as character entities. The ampersand is replaced first,
  ''' so the &amp; in entities added later is not escaped again. For example, "a&lt;b,c" becomes
  ''' "a&amp;lt;b&amp;#44;c".
  ''' </summary>
  Private Shared Function EncodeValue(ByVal sValue As String) As String
    Dim sb As New System.Text.StringBuilder(sValue)
    sb.Replace("&", "&amp;")
    sb.Replace("<", "&lt;")
    sb.Replace(">", "&gt;")
    sb.Replace(",", "&#44;")
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Returns the ADODB recordset of sPOL_GetEntityData for one entity, opened through the shared
  ''' mclsAgencyDB with the same False flag that the other ADODB helpers here pass.
  ''' </summary>
  Private Function GetEntityData(ByVal iEntityID As Integer) As ADODB.Recordset
    Dim objCommand As New ADODB.Command
    objCommand.CommandText = "sPOL_GetEntityData"
    objCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
    objCommand.Parameters.Append(objCommand.CreateParameter("@EntityID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iEntityID))
    Return Me.mclsAgencyDB.OpenADOCommand(objCommand, False)
  End Function
  ''' <summary>
  ''' Returns the IVANS settings recordset for an entity, passing an empty string as the
  ''' 500-character filter parameter.
  ''' </summary>
  Private Function GetIvansSettings(ByVal iEntityID As Integer) As ADODB.Recordset
    Dim objCommand As New ADODB.Command
    With objCommand
      .CommandText = "sADM_IVANSSettings_GET"
      .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
      .Parameters.Append(objCommand.CreateParameter("@EntityID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iEntityID))
      .Parameters.Append(objCommand.CreateParameter("@sFilter", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 500, ""))
    End With
    Return Me.mclsAgencyDB.OpenADOCommand(objCommand, False)
  End Function

  ''' <summary>
  ''' Opens the policy header for a branch and company group, checks the current row, and returns an
  ''' updatable copy made by CDatabase.GetUpdatableRecordSet.
  ''' </summary>
  Private Function GetPolicyHeaderForCompanyGroup(ByVal iBranchID As Integer, ByVal iGroupProfileID As Integer) As ADODB.Recordset
    Dim objCommand As New ADODB.Command
    Dim rs As ADODB.Recordset
    With objCommand
      .CommandText = "sPOL_HeaderForCompanyGroup"
      .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
      .Parameters.Append(objCommand.CreateParameter("@BranchID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iBranchID))
      .Parameters.Append(objCommand.CreateParameter("@Group_ProfileID", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, iGroupProfileID))
    End With
    rs = Me.mclsAgencyDB.OpenADOCommand(objCommand, False)
    ' Only the row that the recordset is on after opening is checked, and a null Entity_AgencyID
    ' stops the method with an exception before any copy is made.
    If IsDBNull(rs.Fields("Entity_AgencyID").Value) Then
      Throw New Exception("Unable to get policy header: Entity_AgencyID is null!")
    End If
    Return CDatabase.GetUpdatableRecordSet(rs, True)
  End Function

#End Region

#End Region

End Class
