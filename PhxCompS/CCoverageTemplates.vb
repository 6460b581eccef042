Imports PhxLibS
Imports ADODB
Imports  Microsoft.VisualBasic.DateAndTime
Imports MelviVan
Imports ObvaNex
Imports JaltaVo
''' <summary>
''' Serves the coverage-template requests that arrive through the IPhxHandler interface. HandleCall
''' reads the method type and positional arguments from the request and stores the agency so the
''' private workers can reach its DatabaseProxy. It then hands off to one of six workers. The two
''' reads run ADO stored-procedure commands and return recordsets. The add, update and copy workers
''' run SqlClient stored procedures and return a template id, while delete returns nothing. Add and
''' update write the template row first and then walk the supplied coverage recordset, inserting one
''' row per record, so the header call must succeed before any coverage is written.
''' </summary>
Public Class CCoverageTemplates
    Implements IPhxHandler

    'Constants
    Private Const OBJTYPE As Integer = 18000   'For template rules 
    Private Const CLASS_NAME As String = "CCoverageTemplates"

    ''' <summary>
    ''' These are the numbers the client sends as MethodType, and HandleCall matches each value
    ''' against them. Changing a number here breaks any caller that still sends the old one.
    ''' </summary>
    Private Enum enumMethodType As Integer
        efunc_GetTemplate = 1
        efunc_GetTemplateCoverages = 2
        efunc_AddTemplate = 3
        efunc_UpdateTemplate = 4
        efunc_DeleteTemplate = 5
        efunc_CopyTemplate = 6
    End Enum

    'Member variables
    Private mclsAgency As CAgency


    ''' <summary>
    '''Description: Handles all remote calls.  Checks method type and calls appropriate sub.
    ''' </summary>
    Public Function HandleCall(ByVal bytPhxReq() As Byte, _
                               ByVal clsCommandInfo As CPhxMethod, _
                               ByVal clsAgency As CAgency, _
                               ByVal iEmployeeId As Integer _
                               ) As CPhxParam Implements IPhxHandler.HandleCall

        ' Built once per call and filled by exactly one Serialize call in the branch that matches.
        Dim clsPhxParam As New CPhxParam

        ' Kept on the instance because the private workers reach the database only through
        ' mclsAgency.DatabaseProxy. It must be assigned before any worker runs, and each call
        ' overwrites it.
        mclsAgency = clsAgency

        Try
            With clsCommandInfo
                ' Call sub to serve request and pass bytes that were returned to Phoenix object
                Select Case .MethodType
                    Case enumMethodType.efunc_GetTemplate
                        ' Arguments are read by position, starting at index 2, in a fixed order
                        ' for each method type. The client must pack them in the same order and
                        ' with matching types, or the deserialized values land in the wrong
                        ' variables.
                        Dim iPolLOBId As Integer = .Params(2).DeSerializeParamData(False)
                        Dim sStateProvCd As String = .Params(3).DeSerializeParamData(False)
                        Dim iCompanyProfileID As Integer = .Params(4).DeSerializeParamData(False)
                        ' Passed on as an integer flag; GetTemplate treats only the value 1 as
                        ' true.
                        Dim iIncludeAllCompanyTemplatesInd As Integer = .Params(5).DeSerializeParamData(False)
                        Dim eMode As Integer = .Params(6).DeSerializeParamData(False)
                        Dim coverVerifyRS As ADODB.Recordset
                        coverVerifyRS = GetTemplate(iPolLOBId, sStateProvCd, iCompanyProfileID, iIncludeAllCompanyTemplatesInd, eMode)
                        clsPhxParam.SerializeRecordsetParam(coverVerifyRS)
                    Case enumMethodType.efunc_GetTemplateCoverages
                        Dim iTemplateId As Integer = .Params(2).DeSerializeParamData(False)
                        Dim coverVerifyRS As ADODB.Recordset
                        coverVerifyRS = GetTemplateCoverages(iTemplateId)
                        clsPhxParam.SerializeRecordsetParam(coverVerifyRS)
                    Case enumMethodType.efunc_AddTemplate
                        Dim sName As String = .Params(2).DeSerializeParamData(False)
                        Dim iPolLOBID As Integer = .Params(3).DeSerializeParamData(False)
                        Dim sStateProvCd As String = .Params(4).DeSerializeParamData(False)
                        Dim iCompanyProfileID As Integer = .Params(5).DeSerializeParamData(False)
                        ' The coverages arrive as a serialized ADO recordset. AddTemplate reads it
                        ' forward from whatever position the cursor is at.
                        Dim rsTemplateCoverages As ADODB.Recordset = .Params(6).DeSerializeParamData(False)
                        Dim iTemplateID As Integer = AddTemplate(sName, iPolLOBID, sStateProvCd, iCompanyProfileID, rsTemplateCoverages)
                        clsPhxParam.SerializeIntegerParam(iTemplateID)
                    Case enumMethodType.efunc_UpdateTemplate
                        Dim iTemplateId As Integer = .Params(2).DeSerializeParamData(False)
                        Dim iCompanyProfileID As Integer = .Params(3).DeSerializeParamData(False)
                        Dim sName As String = .Params(4).DeSerializeParamData(False)
                        Dim rsTemplateCoverages As ADODB.Recordset = .Params(5).DeSerializeParamData(False)
                        ' The value returned is the id that was passed in, not one read back from
                        ' the database.
                        Dim iTemplateId_RetVal As Integer = UpdateTemplate(iTemplateId, iCompanyProfileID, sName, rsTemplateCoverages)
                        clsPhxParam.SerializeIntegerParam(iTemplateId_RetVal)
                    Case enumMethodType.efunc_DeleteTemplate
                        Dim iTemplateId As Integer = .Params(2).DeSerializeParamData(False)
                        DeleteTemplate(iTemplateId)
                        ' DeleteTemplate returns nothing, so reaching this line means the delete
                        ' did not throw, and the client receives 1 on every successful delete.
                        Dim iRetVal As Integer = 1
                        clsPhxParam.SerializeIntegerParam(iRetVal)
                    Case enumMethodType.efunc_CopyTemplate
                        Dim iTemplateId As Integer = .Params(2).DeSerializeParamData(False)
                        Dim sName As String = .Params(3).DeSerializeParamData(False)
                        Dim iCompanyProfileID As Integer = .Params(4).DeSerializeParamData(False)
                        Dim iTemplateId_RetVal As Integer = CopyTemplate(iTemplateId, sName, iCompanyProfileID)
                        clsPhxParam.SerializeIntegerParam(iTemplateId_RetVal)
                    Case Else
                        ' The reference is built as ObjType times 1000 plus MethodType. For
                        ' example, ObjType 18 with MethodType 9 gives "18009".
                        Throw (New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType)))
                End Select
            End With

            ' The caller receives the filled parameter object. The Finally below only clears the
            ' local variable after the return value has already been taken.
            Return clsPhxParam
        Catch exCall As Exception

            ' Only the inner message is kept, prefixed with the class name. The workers already
            ' put exCall.ToString into their own messages, so their stack text survives inside
            ' this message.
            Throw (New Exception("CCoverageTemplates: " & exCall.Message))
        Finally
            clsPhxParam = Nothing
        End Try

    End Function

    'Class private procedures
    Private Function GetTemplate(ByVal iPolLOBId As Integer, _
                                 ByVal sStateProvCd As String, _
                                 ByVal iCompanyProfileID As Integer, _
                                 ByVal iIncludeAllCompanyTemplatesInd As Integer, _
                                 ByVal eMode As Integer) As ADODB.Recordset
        Dim clsCommand As New ADODB.Command
        Dim rsTemplate As ADODB.Recordset
        Dim IncludeAllCompanyTemplates As Boolean

        Try
            ' Only exactly 1 maps to True; 0, 2 or -1 all give False. The result is sent as the
            ' adBoolean parameter.
            If iIncludeAllCompanyTemplatesInd = 1 Then
                IncludeAllCompanyTemplates = True
            Else
                IncludeAllCompanyTemplates = False
            End If

            With clsCommand
                ' Parameters are appended in the order the stored procedure declares them, because
                ' an ADO command binds stored-procedure parameters by position unless named
                ' binding is turned on.
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetCovTemplates"
                .Parameters.Append(.CreateParameter("@PolLOBId", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iPolLOBId))
                .Parameters.Append(.CreateParameter("@StateProvCd", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 2, sStateProvCd))
                .Parameters.Append(.CreateParameter("@CompanyProfileID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iCompanyProfileID))
                .Parameters.Append(.CreateParameter("@IncludeAllCompanyTemplatesInd", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 0, IncludeAllCompanyTemplates))
                .Parameters.Append(.CreateParameter("@eMode", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, eMode))
            End With
            ' The recordset opened through the agency's proxy is handed back unchanged, and
            ' HandleCall serializes it for the client.
            rsTemplate = mclsAgency.DatabaseProxy.OpenADOCommand(clsCommand, False)
            Return rsTemplate
        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.GetTemplate: Error retrieving coverage templates:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
            ' Clearing these locals does not affect the recordset already handed to Return.
            rsTemplate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the coverage rows of one template by id, using the same ADO command path as
    ''' GetTemplate.
    ''' </summary>
    Private Function GetTemplateCoverages(ByVal iTemplateId As Integer) As ADODB.Recordset
        Dim clsCommand As New ADODB.Command
        Dim rsTemplate As ADODB.Recordset

        Try
            With clsCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetCovTemplateCoverages"
                .Parameters.Append(.CreateParameter("@POLCovTemplateID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iTemplateId))
            End With
            rsTemplate = mclsAgency.DatabaseProxy.OpenADOCommand(clsCommand, False)
            Return rsTemplate
        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.GetTemplateCoverages: Error retrieving coverage template coverages:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
            rsTemplate = Nothing
        End Try
    End Function

    Private Function AddTemplate(ByVal sName As String, _
                                 ByVal iPolLOBID As Integer, _
                                 ByVal sStateProvCd As String, _
                                 ByVal iCompanyProfileID As Integer, _
                                 ByVal rsCoverages As ADODB.Recordset) As Integer
        ' Each stored-procedure call gets its own SqlCommand. This one is disposed and replaced
        ' before each coverage insert.
        Dim clsCommand As New SqlClient.SqlCommand

        Try
            With clsCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_AddCovTemplate"
                ' With a size of 150, SqlClient sends at most 150 characters of the name.
                .Parameters.Add("@Name", SqlDbType.VarChar, 150)
                .Parameters("@Name").Value = sName
                .Parameters("@Name").Direction = ParameterDirection.Input
                ' This is declared SmallInt although the argument is an Integer, so only values
                ' from -32768 to 32767 can be sent.
                .Parameters.Add("@PolLOBID", SqlDbType.SmallInt)
                .Parameters("@PolLOBID").Value = iPolLOBID
                .Parameters("@PolLOBID").Direction = ParameterDirection.Input
                .Parameters.Add("@StateProvCd", SqlDbType.VarChar, 2)
                .Parameters("@StateProvCd").Value = sStateProvCd
                .Parameters("@StateProvCd").Direction = ParameterDirection.Input
                .Parameters.Add("@CompanyProfileID", SqlDbType.Int)
                .Parameters("@CompanyProfileID").Value = iCompanyProfileID
                .Parameters("@CompanyProfileID").Direction = ParameterDirection.Input
                ' The procedure fills this output parameter with the new template's id; no value
                ' is set before execution.
                .Parameters.Add("@NewPOLCovTemplateID", SqlDbType.Int)
                .Parameters("@NewPOLCovTemplateID").Direction = ParameterDirection.Output
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
            Dim iNewTemplateID As Integer
            ' A NULL output becomes 0, and the coverage loop below still runs with 0 as the
            ' template id.
            If IsDBNull(clsCommand.Parameters("@NewPOLCovTemplateID").Value) Then
                iNewTemplateID = 0
            Else
                iNewTemplateID = clsCommand.Parameters("@NewPOLCovTemplateID").Value
            End If

            ' Disposed before the loop replaces the variable with a fresh command for each
            ' coverage row.
            clsCommand.Dispose()
            ' Loop through the recordset of coverages
            Do While Not rsCoverages.EOF
                clsCommand = New SqlClient.SqlCommand
                With clsCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sPOL_AddCovTemplateCoverage"
                    .Parameters.Add("@POLCovTemplateID", SqlDbType.Int)
                    .Parameters("@POLCovTemplateID").Value = iNewTemplateID
                    .Parameters("@POLCovTemplateID").Direction = ParameterDirection.Input
                    ' The coverage code is sent as a VarChar with size 5.
                    .Parameters.Add("@CovCd", SqlDbType.VarChar, 5)
                    .Parameters("@CovCd").Value = rsCoverages.Fields("CovCd").Value
                    .Parameters("@CovCd").Direction = ParameterDirection.Input
                    .Parameters.Add("@LimitAmt1", SqlDbType.Decimal)
                    .Parameters("@LimitAmt1").Value = rsCoverages.Fields("LimitAmt1").Value
                    .Parameters("@LimitAmt1").Direction = ParameterDirection.Input
                    .Parameters.Add("@LimitAmt2", SqlDbType.Decimal)
                    .Parameters("@LimitAmt2").Value = rsCoverages.Fields("LimitAmt2").Value
                    .Parameters("@LimitAmt2").Direction = ParameterDirection.Input
                    .Parameters.Add("@DeductibleAmt", SqlDbType.Decimal)
                    .Parameters("@DeductibleAmt").Value = rsCoverages.Fields("DeductibleAmt").Value
                    .Parameters("@DeductibleAmt").Direction = ParameterDirection.Input
                End With
                mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
                clsCommand.Dispose()
                ' Moves to the next record. Without this call EOF is never reached and the same
                ' record would be inserted again and again.
                rsCoverages.MoveNext()
            Loop

            ' Returns the id from the output parameter, or 0 when it came back NULL.
            Return iNewTemplateID
        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.AddTemplate: Error adding the coverage template:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renames the template and sets its company profile. It then passes every remaining record of
    ''' rsCoverages to the same add-coverage procedure that AddTemplate uses, keyed by the existing
    ''' id.
    ''' </summary>
    Private Function UpdateTemplate(ByVal iTemplateId As Integer, _
                                    ByVal iCompanyProfileID As Integer, _
                                    ByVal sName As String, _
                                    ByVal rsCoverages As ADODB.Recordset) As Integer
        Dim clsCommand As New SqlClient.SqlCommand

        Try
            With clsCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_UpdateCovTemplate"
                .Parameters.Add("@POLCovTemplateID", SqlDbType.Int)
                .Parameters("@POLCovTemplateID").Value = iTemplateId
                .Parameters("@POLCovTemplateID").Direction = ParameterDirection.Input
                .Parameters.Add("@Name", SqlDbType.VarChar, 150)
                .Parameters("@Name").Value = sName
                .Parameters("@Name").Direction = ParameterDirection.Input
                .Parameters.Add("@CompanyProfileID", SqlDbType.Int)
                .Parameters("@CompanyProfileID").Value = iCompanyProfileID
                .Parameters("@CompanyProfileID").Direction = ParameterDirection.Input
            End With
            ' The header update runs first; if it throws, no coverage record is processed.
            mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)

            clsCommand.Dispose()
            ' Loop through the recordset of coverages
            Do While Not rsCoverages.EOF
                clsCommand = New SqlClient.SqlCommand
                With clsCommand
                    .CommandType = CommandType.StoredProcedure
                    ' Uses the same add-coverage procedure as AddTemplate, so each record becomes
                    ' a coverage row for iTemplateId.
                    .CommandText = "sPOL_AddCovTemplateCoverage"
                    .Parameters.Add("@POLCovTemplateID", SqlDbType.Int)
                    .Parameters("@POLCovTemplateID").Value = iTemplateId
                    .Parameters("@POLCovTemplateID").Direction = ParameterDirection.Input
                    .Parameters.Add("@CovCd", SqlDbType.VarChar, 5)
                    .Parameters("@CovCd").Value = rsCoverages.Fields("CovCd").Value
                    .Parameters("@CovCd").Direction = ParameterDirection.Input
                    .Parameters.Add("@LimitAmt1", SqlDbType.Decimal)
                    .Parameters("@LimitAmt1").Value = rsCoverages.Fields("LimitAmt1").Value
                    .Parameters("@LimitAmt1").Direction = ParameterDirection.Input
                    .Parameters.Add("@LimitAmt2", SqlDbType.Decimal)
                    .Parameters("@LimitAmt2").Value = rsCoverages.Fields("LimitAmt2").Value
                    .Parameters("@LimitAmt2").Direction = ParameterDirection.Input
                    .Parameters.Add("@DeductibleAmt", SqlDbType.Decimal)
                    .Parameters("@DeductibleAmt").Value = rsCoverages.Fields("DeductibleAmt").Value
                    .Parameters("@DeductibleAmt").Direction = ParameterDirection.Input
                End With
                mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
                clsCommand.Dispose()
                rsCoverages.MoveNext()
            Loop

            ' Echoes the input id, so the caller cannot tell from it what the procedure changed.
            Return iTemplateId
        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.UpdateTemplate: Error upating the coverage template:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The template id is the only input; no coverage recordset is involved in the delete.
    ''' </summary>
    Private Sub DeleteTemplate(ByVal iTemplateId As Integer)
        Dim clsCommand As New SqlClient.SqlCommand
        Try
            With clsCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_DeleteCovTemplate"
                .Parameters.Add("@POLCovTemplateID", SqlDbType.Int)
                .Parameters("@POLCovTemplateID").Value = iTemplateId
                .Parameters("@POLCovTemplateID").Direction = ParameterDirection.Input
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
            clsCommand = Nothing

        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.DeleteTemplate: Error deleting the coverage template:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Asks the copy procedure to duplicate a template under a new name and company profile. No
    ''' coverage rows pass through this code, and the new id comes back in an output parameter.
    ''' </summary>
    Private Function CopyTemplate(ByVal iTemplateId As Integer, ByVal sName As String, ByVal iCompanyProfileID As Integer) As Integer
        Dim clsCommand As New SqlClient.SqlCommand
        Dim iNewTemplateID As Integer

        Try
            With clsCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_CopyCovTemplate"
                .Parameters.Add("@POLCovTemplateID", SqlDbType.Int)
                .Parameters("@POLCovTemplateID").Value = iTemplateId
                .Parameters("@POLCovTemplateID").Direction = ParameterDirection.Input
                .Parameters.Add("@Name", SqlDbType.VarChar, 150)
                .Parameters("@Name").Value = sName
                .Parameters("@Name").Direction = ParameterDirection.Input
                .Parameters.Add("@CompanyProfileID", SqlDbType.Int)
                .Parameters("@CompanyProfileID").Value = iCompanyProfileID
                .Parameters("@CompanyProfileID").Direction = ParameterDirection.Input
                .Parameters.Add("@NewPOLCovTemplateID", SqlDbType.Int)
                .Parameters("@NewPOLCovTemplateID").Direction = ParameterDirection.Output
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)

            ' A NULL output becomes 0, so a return of 0 tells the caller that no id was produced.
            If IsDBNull(clsCommand.Parameters("@NewPOLCovTemplateID").Value) Then
                iNewTemplateID = 0
            Else
                iNewTemplateID = clsCommand.Parameters("@NewPOLCovTemplateID").Value
            End If
            clsCommand = Nothing
            Return iNewTemplateID

        Catch exCall As Exception
            Throw (New Exception("CCoverageTemplates.CopyTemplate: Error copying the coverage template:" & ControlChars.CrLf & exCall.ToString))
        Finally
            clsCommand = Nothing
        End Try
    End Function
End Class
