Imports PhxLibS

''' <summary>
''' Wrappers that run stored procedures through the agency's database proxy and return ADO
''' recordsets.
''' </summary>
<CLSCompliant(False)> _
Public Class CXForm

#Region " Local Constants "
  Private Const CLASS_NAME As String = "CXform"
#End Region

#Region " Class Variables "
  Private mclsAgency As CAgency
#End Region

#Region " Constructors "
  Public Sub New(ByVal clsAgency As CAgency)
    mclsAgency = clsAgency
  End Sub
#End Region

  ''**********************************************************************
  '' Class:       CXform
  '' Function:    GetClientAddresses()
  ''
  '' Description: Fetches all addresses of a given client.
  ''
  '' Parameters:  iClientID - Client ID to use as search criteria for procedure.
  ''
  '' Returns:     ADO Recordset of addresses for the given client.
  Public Function GetClientAddresses(ByVal iClientID As Integer) As ADODB.Recordset
    Dim adoParms(0) As ADODB.Parameter

    ' The size argument is 4 bytes for integers and the column width for varchar.
    adoParms(0) = CPolicyUtility.CreateADOParameter("ClientID", ADODB.DataTypeEnum.adInteger, 4, iClientID)

    Try
      GetClientAddresses = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_ClientAddresslList", adoParms, True)
    Catch ex As Exception
      ' Rethrows with the client ID and the full inner text, keeping the original exception as
      ' the inner one.
      Throw New Exception(CLASS_NAME & ".GetClientAddresses: Unable to get client addresses for client ID '" & _
          iClientID & "'" + vbNewLine + ex.ToString, ex)
    End Try
  End Function

  ''**********************************************************************
  '' Class:       CXform
  '' Function:    GetContactList()
  ''
  '' Description: Fetches "Contact List" for a given search name.
  ''
  '' Parameters:  sSearchName - Name to use as search criteria for procedure.
  ''
  '' Returns:     ADO Recordset of Contacts for the given search name.
  Public Function GetContactList(ByVal sSearchName As String) As ADODB.Recordset
    Dim adoParms(0) As ADODB.Parameter

    ' SearchName is declared as varchar of 60 characters.
    adoParms(0) = CPolicyUtility.CreateADOParameter("SearchName", ADODB.DataTypeEnum.adVarChar, 60, sSearchName)

    Try
      GetContactList = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_ContactList", adoParms, True)
    Catch ex As Exception
      Throw New Exception(CLASS_NAME & ".GetContactList: Unable to get contact list for '" & sSearchName & "':" _
          + vbNewLine + ex.ToString, ex)
    End Try
  End Function

  ''' <summary>
  ''' Default coverages for a line of business, state and usage type. LOBCd is varchar(5),
  ''' StateProvCd varchar(2), UsageType a 4-byte integer.
  ''' </summary>
  Public Function GetDefaultCoverages(ByVal sLOBCd As String, ByVal sStateProvCd As String, ByVal iUsageType As Integer) As ADODB.Recordset
    Dim adoParms(2) As ADODB.Parameter

    adoParms(0) = CPolicyUtility.CreateADOParameter("LOBCd", ADODB.DataTypeEnum.adVarChar, 5, sLOBCd)
    adoParms(1) = CPolicyUtility.CreateADOParameter("StateProvCd", ADODB.DataTypeEnum.adVarChar, 2, sStateProvCd)
    adoParms(2) = CPolicyUtility.CreateADOParameter("UsageType", ADODB.DataTypeEnum.adInteger, 4, iUsageType)

    Try
      GetDefaultCoverages = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_CoverageDefault", adoParms, True)
    Catch ex As Exception
      Throw New Exception(CLASS_NAME & ".GetIndividualList: Unable to get individual list for LOB '" & sLOBCd & "'" + vbNewLine + ex.ToString, ex)
    End Try
  End Function

  ''**********************************************************************
  '' Class:       CXform
  '' Function:    GetIndividualList()
  ''
  '' Description: Fetches "Individual List" for a given Profile Id.
  ''
  '' Parameters:  iProfileID - ProfileId to use as search criteria for procedure.
  ''
  '' Returns:     ADO Recordset of Individuals for the given profile id.
  Public Function GetIndividualList(ByVal iProfileID As Integer) As ADODB.Recordset
    Dim adoParms(0) As ADODB.Parameter

    adoParms(0) = CPolicyUtility.CreateADOParameter("ProfileID", ADODB.DataTypeEnum.adInteger, 4, iProfileID)

    Try
      GetIndividualList = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_IndividualList", adoParms, True)
    Catch ex As Exception
      Throw New Exception(CLASS_NAME & ".GetIndividualList: Unable to get individual list for profile id '" & iProfileID & "'" + vbNewLine + ex.ToString, ex)
    End Try
  End Function

  ''*********************************************************************************
  '' Class:       CXform
  '' Function:    GetSupplementalForms()  
  ''
  '' Description: Fetches a list of supplemental forms
  ''
  '' Parameters:  sLOBCd - Line of business code
  ''              sStateProvCd - State code
  ''
  '' Returns:     ADO Recordset containing the list of supplemental forms
  Public Function GetSupplementalForms(ByVal sLOBCd As String, ByVal sStateProvCd As String) As ADODB.Recordset
    Dim adoParms(1) As ADODB.Parameter
    Dim rsRecordset As ADODB.Recordset
    Dim sCSETName As String = Nothing

    ' Same parameter widths as GetDefaultCoverages: five characters for LOBCd, two for
    ' StateProvCd.
    adoParms(0) = CPolicyUtility.CreateADOParameter("LOBCd", ADODB.DataTypeEnum.adVarChar, 5, sLOBCd)
    adoParms(1) = CPolicyUtility.CreateADOParameter("StateProvCd", ADODB.DataTypeEnum.adVarChar, 2, sStateProvCd)

    Try
      rsRecordset = mclsAgency.DatabaseProxy.OpenADOSproc("sPOL_SupplimentalForm", adoParms, True)
    Catch ex As Exception
      Throw New Exception(CLASS_NAME & ".GetIndividualList: Unable to get individual list for CSET Name '" & sCSETName & "'" + vbNewLine + ex.ToString, ex)
    End Try

    GetSupplementalForms = rsRecordset
  End Function

  ''**********************************************************************
  '' Class:       CXform
  '' Function:    GetTmpPolicies()
  ''
  '' Description: Fetches all records from the Temporary Policies table.
  ''
  '' Parameters:  none
  ''
  '' Returns:     ADO Recordset.
  Public Function GetTmpPolicies() As ADODB.Recordset
    Try
      ' Runs the procedure as a plain text command with no parameters.
      GetTmpPolicies = mclsAgency.DatabaseProxy.OpenADORecordset("exec sPOL_SELECTTMPPOLICIES", True)
    Catch ex As Exception
      Throw New Exception(CLASS_NAME & ".GetStateCodes: Unable to get state codes" + vbNewLine + ex.ToString, ex)
    End Try
  End Function

  ''*********************************************************************************
  '' Class:       CXform
  '' Function:    GetXFormConfig()  
  ''
  '' Description: Fetches XFORM.TFL Configuration file and returns it in a recordset
  ''
  '' Parameters:  sFileNames: comma separated list of form files 
  ''
  '' Returns:     Collection containing recordset containing the documents
  Public Function GetXFormConfig(ByVal sFileNames As String) As Collection
    ' Returns a Collection whose item 1 is a recordset of document names and whose later items
    ' hold the file bytes in request order. For "A,B", item 1 has two name rows, item 2 holds A
    ' and item 3 holds B.
    Dim rsADO As ADODB.Recordset
    Dim sfiles() As String
    Dim bytBits() As Byte
    Dim sdbf As CSISDBFile
    Dim sdbdDoc As CSISDBFile.BRADATECDocument
    Dim intCounter, intCount As Integer
    Dim colDocuments As Collection

    rsADO = New ADODB.Recordset()
    colDocuments = New Collection
    sdbf = New CSISDBFile(mclsAgency)

    With rsADO
      .Fields.Append("RecordsetName", ADODB.DataTypeEnum.adVarChar, 100)
      .Open()
    End With

    ' The names recordset is added before any document so it always sits at position 1.
    colDocuments.Add(rsADO)

    Try
      ' If the form file cannot be opened, no document is read.
      sdbf.Open("Global\Data\XFORM.TFL")
    Catch ex As Exception
      Throw New Exception("CXform.GetXFormConfig: Unable to open the XFORM TFILE:" + vbNewLine + ex.ToString, ex)
    End Try

    ' Names are split on commas without trimming, so spaces stay part of a name. An empty
    ' sFileNames gives one empty name, not zero.
    sfiles = Split(sFileNames, ",")
    intCount = UBound(sfiles)
    For intCounter = 0 To intCount
      ' One name row per requested file, kept in step with the document added below.
      rsADO.AddNew()
      ' Errors from GetDocument are not wrapped, unlike the open above.
      sdbdDoc = sdbf.GetDocument((sfiles(intCounter)))
      rsADO.Fields("RecordsetName").Value = sdbdDoc.FileName
      bytBits = sdbdDoc.Data()
      colDocuments.Add(CPolicyUtility.PackBytesInRecordset(bytBits, ""))
    Next
    Return colDocuments
  End Function

End Class
