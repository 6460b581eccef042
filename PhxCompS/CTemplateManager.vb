Imports System.Text
Imports PhxLibS
Imports System.Data.SqlClient
Imports ADODB
Imports MelviVan

Public Class CTemplateManager
    Implements IPhxHandler

    Private Const OBJTYPE As Long = 6000
    Private Const CLASS_NAME As String = "CTemplateManager"
    Private Const TEMPLATE_EXTENSION As String = ".let"

    ''' <summary>
    ''' Column names read from each row in ImportUniqueCovCodes; the incoming recordset must carry
    ''' all five, or the import throws.
    ''' </summary>
    Private Const RSF_LOBCD As String = "LOBCd"
    Private Const RSF_COVCD As String = "CovCd"
    Private Const RSF_DESCRIPTION As String = "CovDesc"
    Private Const RSF_COMPANY_PROFILE_ID As String = "CompanyProfileID"
    Private Const RSF_STATECD As String = "StateCd"


    ''' <summary>
    ''' Written to only when LETemplateUpdates cannot create an entity's template folder.
    ''' </summary>
    Private mclsLog As New CLog(Me.GetType(), "ENTERPRISE")

    ''' <summary>
    ''' The agency, employee and entity fields are overwritten by every HandleCall, so the worker
    ''' methods always see the values of the current request.
    ''' </summary>
    Private mclsAgency As CAgency
    Private miEmployeeId As Integer
    Private msState As String
    Private miEntityID As Integer
    Private mrsTemplates As ADODB.Recordset


    Private Property State() As String
        Get
            Return Me.msState
        End Get

        Set(ByVal Value As String)
            Me.msState = Value
        End Set
    End Property

    ''' <summary>
    ''' Values start at 1 and rise by one, so efuncToggleLock is 2 and efuncLECheckPermission is 16.
    ''' Callers send these numbers as MethodType, so inserting or reordering members changes which
    ''' operation a request runs.
    ''' </summary>
    Private Enum enumMethodType
        efuncGetList = 1
        efuncToggleLock
        efuncModify
        efuncDelete
        efuncAddCategory
        efuncLETemplateUpdates
        efuncUniqueCovCdImport
        efuncGetUniqueCovCd
        efuncDeleteUniqueCovCd
        efuncSaveUniqueCovCd
        efuncUpdateUniqueCovCd
        efuncGetUniqueCdByLOB
        efuncGetUniqueCdByLOBID
        efuncLookupCovDesc
        efuncLETemplateExists
        efuncLECheckPermission
    End Enum

    ''' <summary>
    ''' Reads arguments from the bag in a fixed order for each case and replaces the bag with one
    ''' holding only the result. The caller must write values in exactly the order each case reads
    ''' them, after the leading entity id.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
        Dim clsPhxParam As New CPhxParam
        Dim ret As CRPCBag
        Dim blnActiveFilter As Boolean
        Dim iDocID As Integer
        Dim blnLock As Boolean
        Dim iCategoryID As Integer
        Dim sFileName As String
        Dim blnActive As Boolean
        Dim sCategory As String
        Dim rs As ADODB.Recordset
        Dim lCovCdID As Integer
        Dim lPolLOBID As Long
        Dim sStateCd As String
        Dim sLOBCd As String
        Dim lCompanyID As Long
        Dim iCompanyID As Integer
        Dim lUniqueCovCdID As Long
        Dim sCovCd As String
        Dim sCovDesc As String
        Dim sTemplateName As String
        Dim clsAgy As CAgency
        Dim sFilePath As String
        Dim sPermission As String
        Dim sEntityID As String

        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId

        Try
            With clsMethod
                ' The arguments come from the third parameter (index 2) as a byte array, which is
                ' wrapped in a bag read sequentially.
                ret = New CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
                ' The entity id is read before dispatch, so every request starts with it,
                ' including requests whose method never uses it.
                miEntityID = ret.GetLong

                Select Case .MethodType
                    Case enumMethodType.efuncGetList
                        iCategoryID = ret.GetLong
                        blnActiveFilter = ret.GetBoolean
                        rs = GetList(iCategoryID, blnActiveFilter)
                        ' The input bag is no longer needed, so the variable is reused for a fresh
                        ' bag holding just the result.
                        ret = New CRPCBag
                        ret.AddRecordSet(rs)
                    Case enumMethodType.efuncToggleLock
                        iDocID = ret.GetLong
                        blnLock = ret.GetBoolean
                        ret = New CRPCBag
                        ret.AddBoolean(ToggleLock(iDocID, blnLock))
                    Case enumMethodType.efuncModify
                        iDocID = ret.GetLong
                        iCategoryID = ret.GetLong
                        sFileName = ret.GetString
                        blnActive = ret.GetBoolean
                        iDocID = Modify(iDocID, iCategoryID, sFileName, blnActive)
                        ret = New CRPCBag
                        ret.AddLong(iDocID)
                    Case enumMethodType.efuncDelete
                        iDocID = ret.GetLong
                        ret = New CRPCBag
                        ret.AddBoolean(Delete(iDocID))
                    Case enumMethodType.efuncAddCategory
                        sCategory = ret.GetString
                        ret = New CRPCBag
                        ret.AddLong(AddCategory(sCategory))
                    Case enumMethodType.efuncLETemplateUpdates
                        ret = New CRPCBag
                        ' Always runs the migration with entity 1 and empty path, name and
                        ' extension, whatever else the request carries.
                        ret.AddBoolean(LETemplateUpdates(clsAgency, 1, "", "", ""))
                    Case enumMethodType.efuncUniqueCovCdImport
                        rs = ret.GetRecordSet()
                        ret = New CRPCBag
                        ret.AddBoolean(ImportUniqueCovCodes(rs))
                    Case enumMethodType.efuncGetUniqueCovCd
                        sStateCd = ret.GetString
                        lPolLOBID = ret.GetLong
                        lCompanyID = ret.GetLong
                        ret = New CRPCBag
                        ' The Long ids are passed to Integer parameters, so a value outside the
                        ' Integer range fails conversion and surfaces through the outer Catch.
                        ret.AddRecordSet(GetUniqueCoverages(sStateCd, lPolLOBID, lCompanyID))
                    Case enumMethodType.efuncGetUniqueCdByLOB
                        sLOBCd = ret.GetString
                        sStateCd = ret.GetString
                        lCompanyID = ret.GetLong
                        ret = New CRPCBag
                        ret.AddRecordSet(GetUniqueCovByLOB(sLOBCd, sStateCd, lCompanyID))
                    Case enumMethodType.efuncGetUniqueCdByLOBID
                        lPolLOBID = ret.GetLong
                        sStateCd = ret.GetString
                        lCompanyID = ret.GetLong
                        ret = New CRPCBag
                        ret.AddRecordSet(GetUniqueCovByLOBID(lPolLOBID, sStateCd, lCompanyID))
                    Case enumMethodType.efuncDeleteUniqueCovCd
                        lUniqueCovCdID = ret.GetLong
                        ret = New CRPCBag
                        ret.AddBoolean(DeleteUniqueCovCode(lUniqueCovCdID))
                    Case enumMethodType.efuncSaveUniqueCovCd
                        sLOBCd = ret.GetString
                        sCovCd = ret.GetString
                        sCovDesc = ret.GetString
                        iCompanyID = ret.GetLong
                        sStateCd = ret.GetString
                        ret = New CRPCBag
                        ret.AddLong(SaveUniqueCovCd(sLOBCd, sCovCd, sCovDesc, iCompanyID, sStateCd))
                    Case enumMethodType.efuncUpdateUniqueCovCd
                        lCovCdID = ret.GetLong
                        sCovCd = ret.GetString
                        sCovDesc = ret.GetString
                        ret = New CRPCBag
                        ret.AddBoolean(UpdateUniqueCovCd(lCovCdID, sCovCd, sCovDesc))
                    Case enumMethodType.efuncLookupCovDesc
                        sCovCd = ret.GetString
                        ret = New CRPCBag
                        ret.AddString(LookupCovDesc(sCovCd))
                    Case enumMethodType.efuncLETemplateExists
                        sTemplateName = ret.GetString()
                        ret = New CRPCBag
                        ret.AddBoolean(TemplateNameExists(sTemplateName))
                    Case enumMethodType.efuncLECheckPermission
                        ' The entity id arrives as a string and the permission code and employee
                        ' id as integers. All three are held in string variables and converted
                        ' back with CInt; the third value becomes the employeeID argument.
                        sEntityID = ret.GetString()
                        sPermission = CInt(ret.GetInteger())
                        sFilePath = CInt(ret.GetInteger())
                        clsAgy = mclsAgency
                        ret = New CRPCBag
                        ret.AddBoolean(CheckLetterEditorPermission(CInt(sPermission), CInt(sEntityID), CInt(sFilePath), clsAgy))
                    Case Else
                        ' The reported code combines object and method, e.g. ObjType 6 with
                        ' MethodType 20 gives "Not implemented MethodRef: 6020".
                        Throw New Exception("Not implemented MethodRef: " & ((.ObjType * 1000) + .MethodType))
                End Select

                clsPhxParam.SerializeRPCBag(ret)

                Return clsPhxParam

            End With

        Catch exp As Exception
            ' Only the message is carried over, prefixed with the class name, so callers see which
            ' handler failed.
            Throw New Exception("CTemplateManager: " & exp.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves every row through SaveUniqueCovCd and returns True when the loop finishes. There is no
    ''' surrounding transaction here, so rows saved before a failing row stay saved. The failure is
    ''' rethrown with the full exception text.
    ''' </summary>
    Private Function ImportUniqueCovCodes(ByVal rsUniqueCovCds As ADODB.Recordset) As Boolean
        Try
            With rsUniqueCovCds
                If Not .EOF Or .BOF Then
                    ' The walk starts from the first record, so rows the caller has already passed
                    ' are still imported.
                    .MoveFirst()
                    While Not (.EOF Or .BOF)
                        ' A null field cannot be cast to String or Integer, so such a row throws
                        ' and stops the import.
                        SaveUniqueCovCd(CType(.Fields(RSF_LOBCD).Value, String), CType(.Fields(RSF_COVCD).Value, String), CType(.Fields(RSF_DESCRIPTION).Value, String), CInt(.Fields(RSF_COMPANY_PROFILE_ID).Value), CType(.Fields(RSF_STATECD).Value, String))
                        .MoveNext()
                    End While
                End If
            End With
        Catch exp As Exception
            Throw New Exception("CTemplateManager.ImportUniqueCovCodes: Unable to import coverage codes:" & vbNewLine & exp.ToString)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns False instead of raising when the delete fails; the id is numeric, so it is appended
    ''' to the EXEC text without quoting.
    ''' </summary>
    Private Function DeleteUniqueCovCode(ByVal lUniqueCovCdID As Long) As Boolean
        Try
            mclsAgency.DatabaseProxy.OpenADORecordset("EXEC sPOL_DeleteUniqueCovCd " & lUniqueCovCdID, False)
        Catch exp As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Single quotes in the state are doubled so the value stays inside its literal; e.g. "TX", 12,
    ''' 3 becomes EXEC sPOL_GetUniqueCovCd 'TX', 12, 3.
    ''' </summary>
    Private Function GetUniqueCoverages(ByVal sStateCd As String, ByVal iPolLOBID As Integer, ByVal iCompanyID As Integer) As ADODB.Recordset
        Dim sQuery As String

        sQuery = "EXEC sPOL_GetUniqueCovCd '{0}', {1}, {2}"
        Return mclsAgency.DatabaseProxy.OpenADORecordset(String.Format(sQuery, Replace(sStateCd, "'", "''"), iPolLOBID, iCompanyID), False)
    End Function

    ''' <summary>
    ''' Both text values get the same quote doubling; e.g. "AUTO", "TX", 3 gives EXEC
    ''' sPOL_UniqueCodesByLOB 'AUTO', 'TX', 3.
    ''' </summary>
    Private Function GetUniqueCovByLOB(ByVal sLOBCd As String, ByVal sStateCd As String, ByVal lCompanyID As Long) As ADODB.Recordset
        Dim sQuery As String

        sQuery = "EXEC sPOL_UniqueCodesByLOB '{0}', '{1}', {2}"
        Return mclsAgency.DatabaseProxy.OpenADORecordset(String.Format(sQuery, Replace(sLOBCd, "'", "''"), Replace(sStateCd, "'", "''"), lCompanyID), False)
    End Function

    ''' <summary>
    ''' The LOB id is placed inside quotes too, so 45, "TX", 3 produces EXEC sPOL_UniqueCodesByLOBID
    ''' '45', 'TX', 3.
    ''' </summary>
    Private Function GetUniqueCovByLOBID(ByVal lPolLOBID As Long, ByVal sStateCd As String, ByVal lCompanyID As Long) As ADODB.Recordset
        Dim sQuery As String

        sQuery = "EXEC sPOL_UniqueCodesByLOBID '{0}', '{1}', {2}"
        Return mclsAgency.DatabaseProxy.OpenADORecordset(String.Format(sQuery, lPolLOBID, Replace(sStateCd, "'", "''"), lCompanyID), False)
    End Function

    ''' <summary>
    ''' Runs the update through ExecuteReader and disposes the reader unread. Any exception turns
    ''' into a False result rather than an error.
    ''' </summary>
    Private Function UpdateUniqueCovCd(ByVal lCovCdID As Integer, ByVal sCovCd As String, ByVal sCovDesc As String) As Boolean
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sPOL_UpdateUniqueCovCd"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@UniqueCovCdID", SqlDbType.Int)
            .Parameters("@UniqueCovCdID").Value = lCovCdID
            .Parameters.Add("@CovCd", SqlDbType.VarChar)
            .Parameters("@CovCd").Value = sCovCd
            .Parameters.Add("@CovDesc", SqlDbType.VarChar)
            .Parameters("@CovDesc").Value = sCovDesc
        End With


        Try
            ' The Using block only ensures the reader is closed; nothing is read from it.
            Using drLastID As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            End Using

        Catch exp As Exception

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the id from the UniqueCovCdID column of the first row the procedure returns, or 0
    ''' when it returns no row. Unlike the update and delete methods, database errors propagate to
    ''' the caller, which is how ImportUniqueCovCodes stops on a bad row.
    ''' </summary>
    Private Function SaveUniqueCovCd(ByVal LOBCd As String, ByVal CovCd As String, ByVal CovDesc As String, ByVal CompanyProfileID As Integer, ByVal stateCd As String) As Integer
        Dim iReturn As Integer = 0
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sPOL_SaveUniqueCovCd"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@LOBCd", SqlDbType.VarChar)
            .Parameters("@LOBCd").Value = LOBCd
            .Parameters.Add("@CovCd", SqlDbType.VarChar)
            .Parameters("@CovCd").Value = CovCd
            .Parameters.Add("@CovDesc", SqlDbType.VarChar)
            .Parameters("@CovDesc").Value = CovDesc
            .Parameters.Add("@CompanyProfileID", SqlDbType.Int)
            .Parameters("@CompanyProfileID").Value = CompanyProfileID
            .Parameters.Add("@stateCd", SqlDbType.VarChar)
            .Parameters("@stateCd").Value = stateCd
        End With

        Using drLastID As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            If drLastID.Read Then
                iReturn = Convert.ToInt32(drLastID("UniqueCovCdID"))
            End If
        End Using

        Return iReturn

    End Function

    ''' <summary>
    ''' Falls back to the code itself when no row comes back, so looking up "BI" with no match
    ''' returns "BI".
    ''' </summary>
    Private Function LookupCovDesc(ByVal sCovCd As String) As String
        Dim sCovDesc As String
        sCovDesc = sCovCd

        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sPOL_LookupCovDesc"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@CovCd", SqlDbType.VarChar)
            .Parameters("@CovCd").Value = sCovCd
        End With

        Using drResults As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            If drResults.Read Then
                sCovDesc = drResults("Description").ToString
            End If
        End Using

        Return sCovDesc
    End Function

    ''' <summary>
    ''' The check runs within the current request's entity, so the same file name under another
    ''' entity does not count. If no row comes back, the flag stays False.
    ''' </summary>
    Private Function TemplateNameExists(ByVal sTemplateName As String) As String
        Dim bTemplateExists As Boolean = False
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sTM_DuplicateTemplateCheck"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters("@EntityID").Value = miEntityID
            .Parameters.Add("@FileName", SqlDbType.VarChar)
            .Parameters("@FileName").Value = sTemplateName
        End With

        Using drResult As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            If drResult.Read Then
                bTemplateExists = CBool(drResult("TemplateExists").ToString)
            End If
        End Using

        If bTemplateExists = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' HandleCall passes the category id read from the request as iDocID. The filter becomes 1 or
    ''' 0, e.g. entity 4, category 7, active only gives "EXEC sLE_GetTemplate 4, 7, 1".
    ''' </summary>
    Private Function GetList(ByVal iDocID As Integer, ByVal bActiveOnly As Boolean) As ADODB.Recordset
        Dim strSQL As String = "EXEC sLE_GetTemplate {0}, {1}, {2}"
        Try
            Return mclsAgency.DatabaseProxy.OpenADORecordset(String.Format(strSQL, miEntityID, iDocID, IIf(bActiveOnly, 1, 0)), False)
        Catch exp As Exception
            Throw New Exception("CTemplateManager.GetList: Unable to get GetList:" & vbNewLine & exp.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Locks or unlocks a template for the current employee within the current entity. A return of
    ''' -1 from the proxy is reported as failure; any other count, including 0, counts as success.
    ''' </summary>
    Public Function ToggleLock(ByVal iDocID As Integer, ByVal bLock As Boolean) As Boolean
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sTM_ToggleTemplateLock"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            ' Count - 1 addresses the parameter just added, so each value lands on the right
            ' parameter without repeating its name.
            .Parameters(.Parameters.Count - 1).Value = miEntityID
            .Parameters.Add("@EmployeeID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEmployeeId
            .Parameters.Add("@DocID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iDocID
            .Parameters.Add("@Lock", SqlDbType.Bit)
            .Parameters(.Parameters.Count - 1).Value = bLock
        End With

        Dim iReturn As Integer = mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)


        If iReturn = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function Modify(ByVal iDocID As Integer, ByVal iCategoryID As Integer, ByVal sFileName As String, ByVal bActive As Boolean) As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim iReturn As Integer = -1
        With cmd
            .CommandText = "sTM_ModifyTemplate"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEntityID
            .Parameters.Add("@EmployeeID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEmployeeId
            .Parameters.Add("@CategoryID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iCategoryID
            .Parameters.Add("@FileName", SqlDbType.VarChar, 255)
            .Parameters(.Parameters.Count - 1).Value = sFileName
            .Parameters.Add("@ActiveInd", SqlDbType.Bit)
            .Parameters(.Parameters.Count - 1).Value = bActive
            .Parameters.Add("@DocID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iDocID
            .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.InputOutput
        End With

        Try
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
            ' The output arrives as an Object and is converted on assignment; if the conversion
            ' fails, iReturn keeps -1.
            iReturn = cmd.Parameters("@DocID").Value
        Catch exp As Exception
        End Try
        Return iReturn
    End Function


    ''' <summary>
    ''' Always returns True when the call completes; a database error is not caught here and reaches
    ''' HandleCall's Catch.
    ''' </summary>
    Public Function Delete(ByVal iDocID As Integer) As Boolean
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sTM_DeleteTemplate"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEntityID
            .Parameters.Add("@DocID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iDocID
        End With

        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
        Return True
    End Function

    ''' <summary>
    ''' The category is sent as a VarChar of size 20. The first value of the procedure's result is
    ''' converted to Integer and sent back to the caller as a Long.
    ''' </summary>
    Public Function AddCategory(ByVal sCatagory As String) As Integer
        Dim iReturn As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand

        With cmd
            .CommandText = "sTM_AddCategory"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEntityID
            .Parameters.Add("@Category", SqlDbType.VarChar, 20)
            .Parameters(.Parameters.Count - 1).Value = sCatagory
        End With

        iReturn = mclsAgency.DatabaseProxy.ExecuteScalar(cmd)
        Return iReturn
    End Function

    ''' <summary>
    ''' The XESetting row acts as a run flag: "0" means not yet done, "-1" means claimed by a
    ''' running pass, "1" means finished, and a failed pass resets it to "0". Returns True only when
    ''' a pass runs to the end. Otherwise it returns the default False, including when the flag is
    ''' anything other than "0".
    ''' </summary>
    Public Function LETemplateUpdates(ByVal clsAgency As CAgency, ByVal entityID As Integer, ByVal filePath As String, _
    ByVal fileName As String, ByVal fileExtension As String) As Boolean

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim sLookupSQL As String
        Dim sNewFileLocation As String
        Dim bGo As Boolean
        Dim clsActivities As CActivities
        Dim sNewFilePath As String
        Dim sOldFilePath As String
        Dim sTempEntityFilePath As String
        Dim sTempFilePath As String
        Dim iEntityID As Integer

        ' Replaces the shared agency field, so later calls on this instance use this agency.
        mclsAgency = clsAgency
        bGo = False

        Dim sResult As String
        sLookupSQL = "SELECT Value FROM dbo.XESetting WHERE Path = 'MultiEntity\LE\MoveAgencyTemplates'"
        Using drResults As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sLookupSQL)
            While drResults.Read
                sResult = drResults.GetString(drResults.GetOrdinal("Value"))
                ' Claiming the flag as "-1" before the work starts keeps a second caller from also
                ' seeing "0" and starting another pass.
                If sResult = "0" Then
                    bGo = True
                    sLookupSQL = "UPDATE XESetting SET Value = '-1' where Path = 'MultiEntity\LE\MoveAgencyTemplates'"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(sLookupSQL)
                End If
            End While
        End Using

        If bGo Then
            Try
                sLookupSQL = "SELECT * FROM Entity"
                Using Entitydr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sLookupSQL)
                    While Entitydr.Read

                        ' A fresh activity logger is made per entity and released at the end of
                        ' that entity's pass.
                        clsActivities = New CActivities(mclsAgency)

                        iEntityID = Entitydr.GetInt32(Entitydr.GetOrdinal("EntityID"))
                        sOldFilePath = mclsAgency.ResolvePath("Templates\")


                        ' The entity id is padded to three digits, so entity 7 resolves
                        ' "Templates\007\".
                        sNewFilePath = mclsAgency.ResolvePath("Templates\" & iEntityID.ToString("000") & "\")
                        ' A failure to create the folder is logged and the entity is still
                        ' processed. Any move into the missing folder then fails and is recorded
                        ' as a Failed activity.
                        Try
                            If System.IO.Directory.Exists(sNewFilePath) = False Then
                                System.IO.Directory.CreateDirectory(sNewFilePath)
                            End If
                        Catch exp As Exception
                            mclsLog.LogError("System cannot create directory '" & sNewFilePath & "' while adding new entity due to the following error: ", exp)
                        End Try

                        ' One pass runs per template row of the entity. Each row reuses the same
                        ' source path, so once the file has moved, File.Exists is false and later
                        ' rows do nothing.
                        sLookupSQL = "SELECT EntityID, [Description] FROM LETemplate WHERE EntityID = " & iEntityID.ToString
                        Using tempdr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sLookupSQL)
                            While tempdr.Read
                                sTempFilePath = filePath
                                Try
                                    If System.IO.File.Exists(sTempFilePath) Then
                                        sNewFileLocation = sNewFilePath & fileName & fileExtension

                                        sTempEntityFilePath = System.Environment.GetEnvironmentVariable("TEMP")

                                        ' An existing target is replaced, with the old copy saved
                                        ' under TEMP; otherwise the file is moved. Either outcome
                                        ' is recorded as a Store activity by the current employee.
                                        If System.IO.File.Exists(sNewFileLocation) Then

                                            System.IO.File.Replace(sTempFilePath, sNewFileLocation, sTempEntityFilePath & fileName & "BACKUP")
                                            With clsActivities
                                                .InsertActivity(0, CActivities.enumActivityTypes.Store, Date.Now, _
                                                    Date.Now, miEmployeeId, CActivities.enumActivityStatus.Ready, _
                                                    "Replaced " & sTempFilePath & " from " & sOldFilePath & " to " & sNewFilePath & _
                                                    ".", CActivities.enumModuleTypes.LetterEditor, _
                                                    CActivities.enumApplicationTypes.BatchApplication, 0, enumObjectTypes.FilePath, "")
                                            End With
                                        Else
                                            System.IO.File.Move(sTempFilePath, sNewFileLocation)
                                            With clsActivities
                                                .InsertActivity(0, CActivities.enumActivityTypes.Store, Date.Now, _
                                                    Date.Now, miEmployeeId, CActivities.enumActivityStatus.Ready, "Moved " & _
                                                    sTempFilePath & " from " & sOldFilePath & " to " & sNewFilePath & _
                                                    ".", CActivities.enumModuleTypes.LetterEditor, _
                                                    CActivities.enumApplicationTypes.BatchApplication, 0, enumObjectTypes.FilePath, "")
                                            End With
                                        End If
                                    End If
                                Catch exp As Exception
                                    With clsActivities
                                        .InsertActivity(0, CActivities.enumActivityTypes.Store, Date.Now, _
                                            Date.Now, miEmployeeId, CActivities.enumActivityStatus.Failed, "Failed to Move " & _
                                            sTempFilePath & " from " & sOldFilePath & " to " & sNewFilePath & _
                                            ".", CActivities.enumModuleTypes.LetterEditor, _
                                            CActivities.enumApplicationTypes.BatchApplication, 0, enumObjectTypes.LetterTemplate, "")
                                    End With
                                End Try
                            End While
                        End Using


                        clsActivities = Nothing
                    End While
                End Using

                ' Reached only when every entity is processed without an uncaught error, marking
                ' the migration done so later calls skip it.
                sLookupSQL = "UPDATE XESetting SET Value = '1' where Path = 'MultiEntity\LE\MoveAgencyTemplates'"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sLookupSQL)

                Return True

            Catch exp As Exception
                ' An error outside the per-file handling resets the flag so the next call retries,
                ' and the function then returns False.
                sLookupSQL = "UPDATE XESetting SET Value = '0' where Path = 'MultiEntity\LE\MoveAgencyTemplates'"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sLookupSQL)

            Finally

            End Try
        End If
    End Function

    ''' <summary>
    ''' Loads the employee's roles and access list for the entity, decodes the list, and checks for
    ''' BU_LET when permissionCheck equals PERM_WRITE_CHECK, otherwise for BU_LET_READ. Any error,
    ''' including a missing record or a decode failure, yields False rather than an exception.
    ''' </summary>
    Public Function CheckLetterEditorPermission(ByVal permissionCheck As Integer, ByVal entityID As Integer, _
    ByVal employeeID As Integer, ByVal agency As CAgency) As Boolean

        Try
            Dim highestACL As CPermission.ACLEnum
            Dim canDo As Boolean
            Dim strACList As String
            Dim lngRolelist As Integer
            Dim perm As CPermission = New CPermission
            Dim rsRoleandACL As ADODB.Recordset
            Dim encrypt As CEncryption = New CEncryption()

            rsRoleandACL = perm.GetACLs(entityID, employeeID, agency)

            ' Only the current (first) record of the returned recordset is read.
            strACList = rsRoleandACL.Fields("ACList").Value
            lngRolelist = rsRoleandACL.Fields("RoleList").Value
            ' The stored access list is encoded and must be decoded before CPermission.Load can
            ' use it together with the role list.
            strACList = encrypt.Decode(CEncryption.enumDecodeMethod.dcry_SelfKeyDecode, strACList, -1)
            perm.Load(strACList, lngRolelist)

            If permissionCheck = CPermission.PERM_WRITE_CHECK Then
                highestACL = CPermission.ACLEnum.BU_LET
                canDo = perm.HasPermissionTo(CPermission.ePermissionCheckType.eContinueIfFail, highestACL)
            Else
                highestACL = CPermission.ACLEnum.BU_LET_READ
                canDo = perm.HasPermissionTo(CPermission.ePermissionCheckType.eContinueIfFail, highestACL)
            End If

            Return canDo
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
