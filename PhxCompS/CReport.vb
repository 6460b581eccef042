#If Not ENABLE_COMPLUS Then
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ADODB
Imports MelviVan.CADOConverter

Public Class CReport
    Implements PhxLibS.IPhxHandler

    Private Const OBJTYPE As Integer = 37000

    Private Const CLASS_NAME As String = "CReport"

    ' A value of a filter list or change condition: a quoted text ('' a quote) or a number
    Private Const NUMBER_VALUE As String = "[-+]?(?:\d+(?:\.\d*)?|\.\d+)"
    Private Const LIST_VALUE As String = "'(?:[^']|'')*'|" & NUMBER_VALUE

    Private mclsLog As New MelviVan.CLog(Me.GetType())


    Private mclsAgency As PhxLibS.CAgency
    Private msState As String

    Private miEntityID As Integer
    Private miEmployeeID As Integer

    Private Property State() As String
        Get
            State = msState
        End Get

        Set(ByVal value As String)
            msState = value
        End Set
    End Property

    ' ======================================================================================
    '   CREPORT OBJECT
    ' ======================================================================================

    ' handles the incoming DB method call
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, _
              ByVal clsMethod As PhxLibS.CPhxMethod, _
              ByVal clsAgency As PhxLibS.CAgency, _
              ByVal iEmployeeID As Integer) _
              As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall

        ' Starts from an empty reply so the catch block below has an object to write an error
        ' into; each Case then replaces it with the reply its handler builds.
        HandleCall = New PhxLibS.CPhxParam
        ' These values are kept in fields, not passed on, because every handler reads the agency,
        ' employee and entity from instance state. They are overwritten on each call, so a handler
        ' always sees the values of the call in progress.
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID

        Try
            With clsMethod
                ' Only the third parameter of the method record carries the request. Its bytes are
                ' unpacked into an RPC bag, which is then read strictly in sequence.
                Dim pbytaReq As Byte() = .Params(2).DeSerializeParamData(True)
                Dim pclsParam As New MelviVan.CRPCBag(pbytaReq)

                ' The entity ID is the first value in the bag for every method type. The values
                ' after it are method-specific, and each Case must read them in the exact order,
                ' and with the same Get call, that the request used to write them; otherwise every
                ' later read returns shifted data.
                miEntityID = pclsParam.GetLong()

                ' invoke the incoming object method specified in the PHX method record
                Select Case .MethodType
                    Case enumMethodType.eGetReportPrintSettings
                        ' Print settings take a report list ID and then a report name.
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        Dim sRptName As String = pclsParam.GetString()
                        HandleCall = GetReportPrintSettings(iRptReportListID, sRptName)

                    Case enumMethodType.eGetStatementOfAccount
                        ' Two dates come first, then the client, the open-item flag and the
                        ' branch. GetStatementOfAccount sends the flag to the database as a bit.
                        Dim dtFromDate As DateTime = pclsParam.GetDate()
                        Dim dtToDate As DateTime = pclsParam.GetDate()
                        Dim iClientID As Integer = pclsParam.GetLong()
                        Dim bOpenItem As Boolean = pclsParam.GetBoolean()
                        Dim iActBranchID As Integer = pclsParam.GetLong()
                        HandleCall = GetStatementOfAccount(dtFromDate, dtToDate, iClientID, bOpenItem, iActBranchID)

                    Case enumMethodType.eGetCriteriaFieldList
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        HandleCall = GetCriteriaFieldList(iRptReportListID)

                    Case enumMethodType.eGetReportCriteria
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        HandleCall = GetReportCriteria(iRptReportListID)

                    ' Eleven values follow the report list ID. All five value strings are read
                    ' every time, so the request must contain them even when they are blank;
                    ' SaveReportCriteria turns blank ones into database NULL.
                    Case enumMethodType.eSaveReportCriteria
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        Dim sReportCriteria As String = pclsParam.GetString()
                        Dim sReportName As String = pclsParam.GetString()
                        Dim sDefaultOrderByClause As String = pclsParam.GetString()
                        ' The indicator is read with GetInteger while the IDs use GetLong. Each
                        ' read must use the same type the writer used, or the rest of the bag is
                        ' misread.
                        Dim iAllOrAnyInd As Integer = pclsParam.GetInteger()
                        Dim iRptReportFilterID As Integer = pclsParam.GetLong()
                        Dim iRptOperatorListID As Integer = pclsParam.GetLong()
                        Dim sValue1 As String = pclsParam.GetString()
                        Dim sValue2 As String = pclsParam.GetString()
                        Dim sValue3 As String = pclsParam.GetString()
                        Dim sValue4 As String = pclsParam.GetString()
                        Dim sValue5 As String = pclsParam.GetString()

                        HandleCall = SaveReportCriteria(iRptReportListID, sReportCriteria, sReportName, _
                                                        sDefaultOrderByClause, iAllOrAnyInd, iRptReportFilterID, _
                                                        iRptOperatorListID, sValue1, sValue2, sValue3, _
                                                        sValue4, sValue5)

                    Case enumMethodType.eDeleteReportCriteria
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        HandleCall = DeleteReportCriteria(iRptReportListID)

                    Case enumMethodType.eGetCachedListForReports
                        ' The list name is passed straight through to sRPT_LoadCachedList.
                        Dim sListName As String = pclsParam.GetString()
                        HandleCall = GetCachedListForReports(sListName)

                    Case enumMethodType.eResolveDateText
                        ' The text is resolved by the database, not here; this Case only moves it
                        ' across.
                        Dim sDateText As String = pclsParam.GetString()
                        HandleCall = ResolveDateText(sDateText)

                    Case enumMethodType.eGetScreenSettings
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        HandleCall = GetScreenSettings(iRptReportListID)

                    Case enumMethodType.eGetReportSettings
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        HandleCall = GetReportSettings(iRptReportListID)

                    Case enumMethodType.eGetProducerReconciliation
                        ' The post group is read before the transaction date, in that order.
                        Dim iPostGroup As Integer = pclsParam.GetLong()
                        Dim dtTrnDt As DateTime = pclsParam.GetDate()
                        HandleCall = GetProducerReconciliation(iPostGroup, dtTrnDt)

                    Case enumMethodType.eGetReportSettingsByName
                        Dim sRPXName As String = pclsParam.GetString()
                        HandleCall = GetReportSettingsByName(sRPXName)

                    Case enumMethodType.eGetReportCategories
                        ' This call reads nothing from the request beyond the entity ID.
                        HandleCall = GetReportCategories()

                    Case enumMethodType.eGetReportListForCategory
                        Dim iRptCategoryID As Integer = pclsParam.GetLong()
                        HandleCall = GetReportListForCategory(iRptCategoryID)

                    Case enumMethodType.eGetCompanyListForReports
                        HandleCall = GetCompanyListForReports()

                    Case enumMethodType.eGetPolicyStatusListForReports
                        HandleCall = GetPolicyStatusListForReports()

                    Case enumMethodType.eUpdateMonthEndInd
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        ' The three indicator updates share one request shape: a report list ID
                        ' followed by the new value as text.
                        Dim sNewValue As String = pclsParam.GetString()
                        HandleCall = UpdateMonthEndInd(iRptReportListID, sNewValue)

                    Case enumMethodType.eUpdateHideDetailsInd
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        Dim sNewValue As String = pclsParam.GetString()
                        HandleCall = UpdateHideDetailsInd(iRptReportListID, sNewValue)

                    Case enumMethodType.eUpdateIncludeYEEntriesInd
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        Dim sNewValue As String = pclsParam.GetString()
                        HandleCall = UpdateIncludeYEEntriesInd(iRptReportListID, sNewValue)

                    Case enumMethodType.eGetMailingLabelAddressInfo
                        Dim sProfileIDList As String = pclsParam.GetString()
                        ' The three preference integers follow the profile ID list and are read
                        ' with GetInteger.
                        Dim iUserPref1 As Integer = pclsParam.GetInteger()
                        Dim iUserPref2 As Integer = pclsParam.GetInteger()
                        Dim iUserPref3 As Integer = pclsParam.GetInteger()
                        HandleCall = GetMailingLabelAddressInfo(sProfileIDList, iUserPref1, iUserPref2, iUserPref3)

                    Case enumMethodType.eGetMailingInfo
                        Dim sMailingType As String = pclsParam.GetString()
                        HandleCall = GetMailingInfo(sMailingType)

                    ' This is the largest request, with 28 values after the entity ID. Unset dates
                    ' are expected as DateTime.MinValue, which both PrepareSQLForReport and
                    ' BuildSQL treat as "no bound".
                    Case enumMethodType.eBuildAndRunReport
                        Dim iRptReportListID As Integer = pclsParam.GetLong()
                        Dim sAddedWhereClause As String = pclsParam.GetString()
                        Dim sAddedOrderBy As String = pclsParam.GetString()
                        Dim sCompanyIDList As String = pclsParam.GetString()
                        Dim sPolStatusList As String = pclsParam.GetString()
                        Dim dtFromEffDt As DateTime = pclsParam.GetDate()
                        Dim dtToEffDt As DateTime = pclsParam.GetDate()
                        Dim dtFromExpDt As DateTime = pclsParam.GetDate()
                        Dim dtToExpDt As DateTime = pclsParam.GetDate()
                        Dim dtFiscalStartDt As DateTime = pclsParam.GetDate()
                        ' The producer and CSR IDs go only to BuildSQL. The general, fiscal and
                        ' account values go only to PrepareSQLForReport. The effective and expiry
                        ' dates go to both.
                        Dim iProdEmployeeID As Integer = pclsParam.GetLong()
                        Dim iCSREmployeeID As Integer = pclsParam.GetLong()
                        Dim dtFromDt As DateTime = pclsParam.GetDate()
                        Dim dtToDt As DateTime = pclsParam.GetDate()
                        Dim iIncludeYEEntriesInd As Integer = pclsParam.GetInteger()
                        Dim iProfileID As Integer = pclsParam.GetLong()
                        Dim iActAROpenID As Integer = pclsParam.GetLong()
                        Dim iActChartOfAcctID As Integer = pclsParam.GetLong()
                        Dim bIsSubReport As Boolean = pclsParam.GetBoolean()
                        Dim sTransactionList As String = pclsParam.GetString()
                        Dim sLOBList As String = pclsParam.GetString()
                        Dim sDollarChange As String = pclsParam.GetString()
                        Dim sPercentChange As String = pclsParam.GetString()
                        Dim iActBranchID As Integer = pclsParam.GetLong()
                        Dim iActDivisionID As Integer = pclsParam.GetLong()
                        Dim iActDepartmentID As Integer = pclsParam.GetLong()
                        Dim iActAPPaymentID As Integer = pclsParam.GetLong()
                        Dim sChkTypeRef As String = pclsParam.GetString()

                        ' This is the first of three steps: the stored procedure supplies this
                        ' report's SELECT text and its default order-by. Unlike the other
                        ' handlers, PrepareSQLForReport rethrows on failure, so a failure here
                        ' skips BuildSQL and RunReport and is answered by the catch block of this
                        ' method.
                        Dim rsSQLForReport As Recordset = PrepareSQLForReport(iRptReportListID, iIncludeYEEntriesInd, _
                                                                              dtFromDt, dtToDt, dtFromEffDt, dtToEffDt, _
                                                                              dtFromExpDt, dtToExpDt, dtFiscalStartDt, _
                                                                              iProfileID, iActAROpenID, iActChartOfAcctID, _
                                                                              iActBranchID, iActDivisionID, _
                                                                              iActDepartmentID, iActAPPaymentID, _
                                                                              sChkTypeRef)

                        ' A NULL in either column makes CStr throw; the catch below turns that
                        ' into an error reply.
                        Dim sDefaultSelectStatement As String = CStr(rsSQLForReport.Fields("DefaultSelectStatement").Value)
                        Dim sDefaultOrderByClause As String = CStr(rsSQLForReport.Fields("DefaultOrderByClause").Value)
                        ' One list collects every SqlParameter that BuildSQL creates. Parameter
                        ' names are numbered from its count, so it must start empty and reach
                        ' RunReport unchanged, where exactly these parameters are bound to the
                        ' generated text.
                        Dim clsSQLParams As New List(Of SqlParameter)
                        Dim sSQLStatement As String = BuildSQL(sAddedWhereClause, sAddedOrderBy, sCompanyIDList, _
                                                               sPolStatusList, sTransactionList, sLOBList, sDollarChange, _
                                                               sPercentChange, _
                                                               dtFromEffDt, dtToEffDt, dtFromExpDt, dtToExpDt, _
                                                               iProdEmployeeID, iCSREmployeeID, sDefaultSelectStatement, _
                                                               sDefaultOrderByClause, bIsSubReport, clsSQLParams)

                        ' This is the third step: it runs the composed text with the collected
                        ' parameters and returns every result set it produces.
                        HandleCall = RunReport(sSQLStatement, clsSQLParams)

                    Case enumMethodType.eGetLOBListForReports
                        HandleCall = GetLOBListForReports()


                    Case enumMethodType.eGetBranchListForReports
                        ' The value is read with GetLong, although GetBranchListForReports binds
                        ' it as a bit.
                        Dim iRemoveAllInd As Integer = pclsParam.GetLong()
                        HandleCall = GetBranchListForReports(iRemoveAllInd)

                    Case enumMethodType.eGetDivisionListForReports
                        HandleCall = GetDivisionListForReports()

                    Case enumMethodType.eGetDepartmentListForReports
                        HandleCall = GetDepartmentListForReports()

                    Case Else
                        ' The method reference in the message combines both numbers as ObjType *
                        ' 1000 + MethodType; for example, object type 5 with method 27 gives 5027.
                        Dim sMessage As String = String.Format("Not implemented MethodRef: {0}", (.ObjType * 1000 + .MethodType).ToString)

                        mclsLog.LogError(sMessage)
                        ' An unknown method number is logged and returned as an error reply; no
                        ' exception is raised for it.
                        HandleCall.SerializeErrorParam(sMessage)
                End Select

            End With
        Catch ex As Exception
            ' Log the error on the model server...
            Dim sMessage As String = String.Format("{0}: {1}", CLASS_NAME, ex.Message)

            ' This catch handles failures outside the handlers' own catch blocks: an unreadable
            ' request bag, a failed Get, or an exception from the BuildAndRunReport chain, such as
            ' an ArgumentException or OverflowException from the parameter builders. In those
            ' cases the client receives the class name and the exception message.
            mclsLog.LogError(sMessage)
            HandleCall.SerializeErrorParam(sMessage)
        End Try

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportPrintSettings
    '--------------------------------------------------------------------------
    Private Function GetReportPrintSettings(ByVal iRptReportListID As Integer, _
                                            ByVal sRptName As String) As PhxLibS.CPhxParam
        ' Runs sRPT_LoadReportPrintSettings for the current entity and employee plus the given
        ' report list ID and name. The reader is converted once with DataReaderToRecordset and
        ' returned inside the reply bag. Most handlers below repeat this pattern: build the
        ' command, execute it through the agency's DatabaseProxy, convert, and serialize. Any
        ' failure is logged with the stage reached and answered with a fixed error text instead of
        ' an exception.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        ' No connection is assigned to the command in this method; the command is handed to
        ' mclsAgency.DatabaseProxy, which executes it.
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                ' sProcName records the stage reached (building, executing or converting), so the
                ' log message says where a failure happened.
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadReportPrintSettings"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' Each value is set through index Count - 1, which is always the parameter added
                ' on the line before.
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                .Parameters.Add("@RptName", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = sRptName
            End With

            sProcName = "Executing SQL"

            ' The Using block disposes the reader when the block ends, including when conversion
            ' throws, before control reaches the catch.
            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                ' The bag is serialized into the reply only after the recordset has been added, so
                ' a failure at any earlier stage reaches the catch before anything is serialized.
                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using
        Catch ex As Exception
            ' The details (stage, report name, client state and the exception) go only to the
            ' server log.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptName {1}. " & _
                              "Client State is {2}", sProcName, sRptName, State), ex)
            ' The caller receives this fixed text, which does not contain the exception message.
            pclsPhxParam.SerializeErrorParam("Failed to Retrieve the Report Print Settings.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        ' The result is either the serialized bag or the error reply; errors are reported in the
        ' returned object, not thrown.
        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetStatementOfAccount
    '--------------------------------------------------------------------------
    Private Function GetStatementOfAccount(ByVal dtFromDate As DateTime, _
                                           ByVal dtToDate As DateTime, _
                                           ByVal iClientID As Integer, _
                                           ByVal bOpenItem As Boolean, _
                                           ByVal iActBranchID As Integer) As PhxLibS.CPhxParam
        ' Runs sRPT_StatementOfAccount for one client, a date range and a branch, under the
        ' current entity and employee. The reply has the same single-recordset shape as
        ' GetReportPrintSettings.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_StatementOfAccount"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@FromDate", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtFromDate
                .Parameters.Add("@ToDate", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtToDate
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID
                .Parameters.Add("@OpenItem", SqlDbType.Bit)
                ' IIf gives 1 for True and 0 for False as an Object, matching the bit parameter.
                .Parameters(.Parameters.Count - 1).Value = IIf(bOpenItem, 1, 0)
                .Parameters.Add("@ActBranchID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActBranchID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            ' The client ID is what identifies the failing request in the log.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for ClientID {1}. " & _
                              "Client State is {2}", sProcName, iClientID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Retrieve the Statement Of Account.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetCriteriaFieldList
    '--------------------------------------------------------------------------
    Private Function GetCriteriaFieldList(ByVal iRptReportListID As Integer) As PhxLibS.CPhxParam
        ' Loads the criteria field list of one report through sRPT_LoadCriteriaFieldList. Only the
        ' entity and the report list ID are sent; no employee.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadCriteriaFieldList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using


        Catch ex As Exception
            ' The report list ID is logged so a failure can be tied to one report.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Retrieve the Criteria Field List.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportCriteria
    '--------------------------------------------------------------------------
    Private Function GetReportCriteria(ByVal iRptReportListID As Integer) As PhxLibS.CPhxParam
        ' Reads the saved criteria of one report through sRPT_ReportCriteria_Get.
        ' SaveReportCriteria and DeleteReportCriteria write and remove the criteria under the same
        ' entity and report list ID.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_ReportCriteria_Get"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Retrieve the Report Criteria.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: SaveReportCriteria
    '--------------------------------------------------------------------------
    Private Function SaveReportCriteria(ByVal iRptReportListID As Integer, _
                                        ByVal sReportCriteria As String, _
                                        Optional ByVal sReportName As String = "", _
                                        Optional ByVal sDefaultOrderByClause As String = "", _
                                        Optional ByVal iAllOrAnyInd As Integer = 0, _
                                        Optional ByVal iRptReportFilterID As Integer = 0, _
                                        Optional ByVal iRptOperatorListID As Integer = 0, _
                                        Optional ByVal sValue1 As String = "", _
                                        Optional ByVal sValue2 As String = "", _
                                        Optional ByVal sValue3 As String = "", _
                                        Optional ByVal sValue4 As String = "", _
                                        Optional ByVal sValue5 As String = "") _
                                        As PhxLibS.CPhxParam
        ' Writes one criteria record through sRPT_ReportCriteria_Save and returns whatever rows
        ' the procedure selects back. The procedure receives NULL, never an empty string, for a
        ' missing name, order-by or value. The integer options are sent as given, including their
        ' default of 0.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_ReportCriteria_Save"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                ' The criteria text is the only string sent as given even when empty; every later
                ' text switches to DBNull.Value on an empty string.
                .Parameters.Add("@ReportCriteria", SqlDbType.VarChar, 200)
                .Parameters(.Parameters.Count - 1).Value = sReportCriteria
                .Parameters.Add("@ReportName", SqlDbType.VarChar, 255)
                ' IIf evaluates both branches and returns an Object, so DBNull.Value and a string
                ' can share one expression. A Nothing argument also equals "" in a VB string
                ' comparison, so it is sent as NULL too.
                .Parameters(.Parameters.Count - 1).Value = IIf(sReportName = "", DBNull.Value, sReportName)
                .Parameters.Add("@DefaultOrderByClause", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sDefaultOrderByClause = "", DBNull.Value, sDefaultOrderByClause)
                .Parameters.Add("@AllOrAnyInd", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iAllOrAnyInd
                .Parameters.Add("@RptReportFilterID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportFilterID
                .Parameters.Add("@RptOperatorListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptOperatorListID
                ' All five values take the same shape: VarChar of size 300, and NULL when empty.
                .Parameters.Add("@Value1", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sValue1 = "", DBNull.Value, sValue1)
                .Parameters.Add("@Value2", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sValue2 = "", DBNull.Value, sValue2)
                .Parameters.Add("@Value3", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sValue3 = "", DBNull.Value, sValue3)
                .Parameters.Add("@Value4", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sValue4 = "", DBNull.Value, sValue4)
                .Parameters.Add("@Value5", SqlDbType.VarChar, 300)
                .Parameters(.Parameters.Count - 1).Value = IIf(sValue5 = "", DBNull.Value, sValue5)
            End With

            sProcName = "Executing SQL"

            ' Save reads a result set back instead of calling ExecuteNonQuery, so the reply
            ' carries the procedure's output rows.
            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            ' The error text names the save so the client can tell it apart from a failed read.
            pclsPhxParam.SerializeErrorParam("Failed to Save the Report Criteria.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: DeleteReportCriteria
    '--------------------------------------------------------------------------
    Private Function DeleteReportCriteria(ByVal iRptReportListID As Integer) As PhxLibS.CPhxParam
        ' Removes the saved criteria of one report through sRPT_ReportCriteria_Delete and replies
        ' with a single True.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_ReportCriteria_Delete"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
            End With

            sProcName = "Executing SQL"

            ' The return value of ExecuteNonQuery is not examined, so the reply is True whenever
            ' no exception occurred, even if no row matched.
            mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsCmd)

            ' The True is the entire reply body; on failure the catch writes an error reply
            ' instead.
            oRPCBag.AddBoolean(True)

            pclsPhxParam.SerializeRPCBag(oRPCBag)

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Delete the Report Criteria.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetCachedListForReports
    '--------------------------------------------------------------------------
    Private Function GetCachedListForReports(ByVal sListName As String) As PhxLibS.CPhxParam
        ' Fetches a named list through sRPT_LoadCachedList. The list name is bound as VarChar with
        ' size 30.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadCachedList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ListName", SqlDbType.VarChar, 30)
                .Parameters(.Parameters.Count - 1).Value = sListName
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            ' The list name is logged because it alone identifies which list failed.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for ListName {1}. " & _
                              "Client State is {2}", sProcName, sListName, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Retrieve the Cached List For Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: ResolveDateText
    '--------------------------------------------------------------------------
    Private Function ResolveDateText(ByVal sDateText As String) As PhxLibS.CPhxParam
        ' Passes a date text to sRPT_ResolveDateText and returns the procedure's rows. All
        ' resolution happens in the database; this method only carries the text there and the
        ' result back.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_ResolveDateText"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@DateText", SqlDbType.VarChar, 30)
                .Parameters(.Parameters.Count - 1).Value = sDateText
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for Date Text {1}. " & _
                              "Client State is {2}", sProcName, sDateText, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Resolve the Date Text.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetScreenSettings
    '--------------------------------------------------------------------------
    Private Function GetScreenSettings(ByVal iRptReportListID As Integer) As PhxLibS.CPhxParam
        ' Loads the screen settings of one report through sRPT_LoadScreenSettings, keyed by entity
        ' and report list ID.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadScreenSettings"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Screen Settings.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportSettings
    '--------------------------------------------------------------------------
    Private Function GetReportSettings(ByVal iRptReportListID As Integer) As PhxLibS.CPhxParam
        ' Loads the settings of one report by list ID through sRPT_LoadReportSettings.
        ' GetReportSettingsByName does the same lookup by RPX name.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadReportSettings"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Report Settings.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetProducerReconciliation
    '--------------------------------------------------------------------------
    Private Function GetProducerReconciliation(ByVal iPostGroup As Integer, _
                                               ByVal dtTrnDt As DateTime) As PhxLibS.CPhxParam
        ' Runs sRPT_ProducerReconciliation for a post group and a transaction date under the
        ' current entity.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_ProducerReconciliation"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@PostGroup", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iPostGroup

                '---------------------------------------------------------------------------
                ' NOTE: miss match of param name & actual param in sp due to legacy code.
                '---------------------------------------------------------------------------
                .Parameters.Add("TrnDt", SqlDbType.DateTime)
                ' The date is passed unchanged; unlike PrepareSQLForReport, DateTime.MinValue gets
                ' no substitute here.
                .Parameters(.Parameters.Count - 1).Value = dtTrnDt
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for PostGroup {1}. " & _
                              "Client State is {2}", sProcName, iPostGroup, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Producer Reconciliation.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportSettingsByName
    '--------------------------------------------------------------------------
    Private Function GetReportSettingsByName(ByVal sRPXName As String) As PhxLibS.CPhxParam
        ' Looks up report settings by RPX name instead of list ID; the name is bound as VarChar
        ' with size 60.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadReportSettingsByName"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RPXName", SqlDbType.VarChar, 60)
                .Parameters(.Parameters.Count - 1).Value = sRPXName
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RPXName {1}. " & _
                              "Client State is {2}", sProcName, sRPXName, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Report Settings by Name.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportCategories
    '--------------------------------------------------------------------------
    Private Function GetReportCategories() As PhxLibS.CPhxParam
        ' Lists the report categories of the current entity. The entity ID is the only input, so
        ' the log message names the entity.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadReportCategories"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Report Categories.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetReportListForCategory
    '--------------------------------------------------------------------------
    Private Function GetReportListForCategory(ByVal iRptCategoryID As Integer) As PhxLibS.CPhxParam
        ' Lists the reports of one category through sRPT_LoadReportListForCategory.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadReportListForCategory"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptCategoryID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptCategoryID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptCategoryID {1}. " & _
                              "Client State is {2}", sProcName, iRptCategoryID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Report List for Category.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetCompanyListForReports
    '--------------------------------------------------------------------------
    Private Function GetCompanyListForReports() As PhxLibS.CPhxParam
        ' Returns the company list through sRPT_LoadCompanyList, with the entity ID as the only
        ' input.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadCompanyList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Company List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetPolicyStatusListForReports
    '--------------------------------------------------------------------------
    Private Function GetPolicyStatusListForReports() As PhxLibS.CPhxParam
        ' Returns the policy status list through sRPT_LoadPolicyStatusList, with the entity ID as
        ' the only input.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadPolicyStatusList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Policy Status List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetLOBListForReports
    '--------------------------------------------------------------------------
    Private Function GetLOBListForReports() As PhxLibS.CPhxParam
        ' Returns the LOB list through sRPT_LoadLOBList, with the entity ID as the only input.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadLOBList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the LOB List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function


    '--------------------------------------------------------------------------
    ' Name: GetBranchListForReports
    '--------------------------------------------------------------------------
    Private Function GetBranchListForReports(ByVal iRemoveAllInd As Integer) As PhxLibS.CPhxParam
        ' Returns the branch list through sRPT_LoadBranchList. This is the only list method that
        ' takes an option besides the entity.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadBranchList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RemoveAllInd", SqlDbType.Bit)
                ' The integer indicator from the request is bound to a Bit parameter.
                .Parameters(.Parameters.Count - 1).Value = iRemoveAllInd
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Branch List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function


    '--------------------------------------------------------------------------
    ' Name: GetDivisionListForReports
    '--------------------------------------------------------------------------
    Private Function GetDivisionListForReports() As PhxLibS.CPhxParam
        ' Returns the division list through sRPT_LoadDivisionList for the current entity.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadDivisionList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Division List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetDepartmentListForReports
    '--------------------------------------------------------------------------
    Private Function GetDepartmentListForReports() As PhxLibS.CPhxParam
        ' Returns the department list through sRPT_LoadDepartmentList for the current entity.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_LoadDepartmentList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for EntityID {1}. " & _
                              "Client State is {2}", sProcName, miEntityID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Department List for Reports.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: UpdateMonthEndInd
    '--------------------------------------------------------------------------
    Private Function UpdateMonthEndInd(ByVal iRptReportListID As Integer, _
                                       ByVal sNewValue As String) As PhxLibS.CPhxParam
        ' Sends a new month-end indicator for one report to sRPT_UpdateMonthEndInd. The value
        ' travels as VarChar with size 5, and the reply is a single True when no exception occurs,
        ' as in DeleteReportCriteria.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_UpdateMonthEndInd"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                .Parameters.Add("@NewValue", SqlDbType.VarChar, 5)
                .Parameters(.Parameters.Count - 1).Value = sNewValue
            End With

            sProcName = "Executing SQL"

            ' No rows are read back; success is judged only by the absence of an exception.
            mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsCmd)

            oRPCBag.AddBoolean(True)

            pclsPhxParam.SerializeRPCBag(oRPCBag)

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Update the Month End Indicator.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: UpdateHideDetailsInd
    '--------------------------------------------------------------------------
    Private Function UpdateHideDetailsInd(ByVal iRptReportListID As Integer, _
                                          ByVal sNewValue As String) As PhxLibS.CPhxParam
        ' Sends a new hide-details indicator for one report to sRPT_UpdateHideDetailsInd, with the
        ' same VarChar(5) value and True reply as UpdateMonthEndInd.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_UpdateHideDetailsInd"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                .Parameters.Add("@NewValue", SqlDbType.VarChar, 5)
                .Parameters(.Parameters.Count - 1).Value = sNewValue
            End With

            sProcName = "Executing SQL"

            mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsCmd)

            oRPCBag.AddBoolean(True)

            pclsPhxParam.SerializeRPCBag(oRPCBag)

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Update the Hide Details Indicator.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: UpdateIncludeYEEntriesInd
    '--------------------------------------------------------------------------
    Private Function UpdateIncludeYEEntriesInd(ByVal iRptReportListID As Integer, _
                                               ByVal sNewValue As String) As PhxLibS.CPhxParam
        ' Sends a new year-end-entries indicator for one report to sRPT_UpdateIncludeYEEntriesInd,
        ' with the same value shape and True reply as the other indicator updates.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_UpdateIncludeYEEntriesInd"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                .Parameters.Add("@NewValue", SqlDbType.VarChar, 5)
                .Parameters(.Parameters.Count - 1).Value = sNewValue
            End With

            sProcName = "Executing SQL"

            mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsCmd)

            oRPCBag.AddBoolean(True)

            pclsPhxParam.SerializeRPCBag(oRPCBag)

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Update the Include Year End Entries Indicator.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetMailingLabelAddressInfo
    '--------------------------------------------------------------------------
    Private Function GetMailingLabelAddressInfo(ByVal sProfileIDList As String, _
                                                ByVal iUserPref1 As Integer, _
                                                ByVal iUserPref2 As Integer, _
                                                ByVal iUserPref3 As Integer) As PhxLibS.CPhxParam
        ' Selects address data for a list of profile IDs through sSYS_SelMailingLabelAddressInfo.
        ' The list is one string whose format the procedure interprets, and the three preference
        ' integers are passed unchanged.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sSYS_SelMailingLabelAddressInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                ' SqlDbType.Text is given no size here, unlike the VarChar parameters, so the
                ' whole ID list is bound as one text value.
                .Parameters.Add("@ProfileIDList", SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = sProfileIDList
                .Parameters.Add("@UserPref1", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref1
                .Parameters.Add("@UserPref2", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref2
                .Parameters.Add("@UserPref3", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref3
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            ' The full profile ID list is written to the log, so a long list makes a long log
            ' entry.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for sProfileIDList {1}. " & _
                              "Client State is {2}", sProcName, sProfileIDList, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Mailing Label Address Info.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: GetMailingInfo
    '--------------------------------------------------------------------------
    Private Function GetMailingInfo(ByVal sMailingType As String) As PhxLibS.CPhxParam
        ' Fetches mailing information for one mailing type through sSYS_SelMailingInfo; the type
        ' is bound as VarChar with size 10.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sSYS_SelMailingInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@MailingType", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = sMailingType
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for sMailingType {1}. " & _
                              "Client State is {2}", sProcName, sMailingType, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Get the Mailing Info.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function

    '--------------------------------------------------------------------------
    ' Name: RunReport
    '--------------------------------------------------------------------------
    Private Function RunReport(ByVal sSQLStatement As String, _
                               ByVal clsSQLParams As List(Of SqlParameter)) As PhxLibS.CPhxParam
        ' Executes the SQL text composed by BuildSQL with the parameters BuildSQL created. Every
        ' result set, not only the first, is returned as a collection in the reply bag.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()
        ' This is a 1-based VB Collection holding one recordset per result set, in the order the
        ' statement returns them.
        Dim rsCollection As New Collection
        Dim rs As Recordset

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = sSQLStatement
                ' This is plain text, not a procedure name; every value from a list or change
                ' filter must already be replaced by an @ValueN name that matches one parameter in
                ' clsSQLParams.
                .CommandType = CommandType.Text
                ' The SqlParameter objects join this command's collection. A SqlParameter can
                ' belong to only one parameter collection at a time, and that holds here because
                ' each request builds a fresh list.
                .Parameters.AddRange(clsSQLParams.ToArray())
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                ' Do ... Loop While converts the current result set before asking for the next
                ' one. A statement with a single result set therefore still yields one recordset,
                ' and an empty result set is still passed to the converter rather than skipped.
                Do
                    rs = DataReaderToRecordset(drd)
                    rsCollection.Add(rs)
                Loop While drd.NextResult

            End Using

            ' The collection is added only after all result sets have been read, so a failure
            ' part-way leaves no partial collection in the bag.
            oRPCBag.AddRsCollection(rsCollection)

            pclsPhxParam.SerializeRPCBag(oRPCBag)

        Catch ex As Exception
            ' The full SQL text goes into the log, which shows what BuildSQL produced for a
            ' failing report; parameter values are not logged.
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for SQLStatement {1}. " & _
                              "Client State is {2}", sProcName, sSQLStatement, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Run the Report.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
        End Try

        Return pclsPhxParam

    End Function


    '--------------------------------------------------------------------------
    ' Name: BuildSQL
    '--------------------------------------------------------------------------
    Private Function BuildSQL(ByVal sAddedWhereClause As String, _
                              ByVal sAddedOrderBy As String, _
                              ByVal sCompanyIDList As String, _
                              ByVal sPolStatusList As String, _
                              ByVal sTransactionList As String, _
                              ByVal sLOBList As String, _
                              ByVal sDollarChange As String, _
                              ByVal sPercentChange As String, _
                              ByVal dtFromEffDt As DateTime, _
                              ByVal dtToEffDt As DateTime, _
                              ByVal dtFromExpDt As DateTime, _
                              ByVal dtToExpDt As DateTime, _
                              ByVal iProd_EmployeeID As Integer, _
                              ByVal iCSR_EmployeeID As Integer, _
                              ByVal sDefaultSelectStatement As String, _
                              ByVal sDefaultOrderByClause As String, _
                              ByVal bIsSubReport As Boolean, _
                              ByVal clsSQLParams As List(Of SqlParameter)) As String
        'Used By == BuildAndRunReport

        ' Variables
        Dim sWhereClause As String
        ' Composes the final statement from the default SELECT, an optional WHERE and an order-by
        ' part. List filters and change conditions become named parameters added to clsSQLParams.
        ' Date bounds and employee IDs are written into the text as literals, and the caller's
        ' extra WHERE text is appended as given. Conditions are joined by AND in a fixed order:
        ' company, status, transaction, LOB, dollar change, percent change, effective dates,
        ' expiry dates, producer, CSR, then the added clause.
        Dim sOrderBy As String

        ' Both start empty, so the final Trim(Trim(select & " " & where) & " " & orderBy) drops
        ' any unused part; for example, a sub-report whose select text is S comes back as exactly
        ' S, with no trailing spaces.
        sWhereClause = String.Empty
        sOrderBy = String.Empty

        ' InStr returns 0 when the marker is absent, and CompareMethod.Text ignores case. So
        ' filters and ordering apply only to main reports whose default SELECT lacks
        ' [MainReportData]; any other statement is returned as supplied.
        If Not bIsSubReport And InStr(sDefaultSelectStatement, "[MainReportData]", CompareMethod.Text) = 0 Then

            '<Begin>-------------- Main report --------------

            If sCompanyIDList.Length > 0 Then
                ' The company list is the first condition and needs no AND. For example, "(12,
                ' 40)" with an empty parameter list gives "Group_ProfileID IN (@Value0, @Value1)".
                sWhereClause = "Group_ProfileID IN " & ListParameters(sCompanyIDList, clsSQLParams)
            End If

            If sPolStatusList.Length > 0 Then
                ' Each later condition adds " AND " only when something comes before it, so the
                ' clause never starts with AND.
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                ' If the company list already used @Value0 and @Value1, a status list "('A')"
                ' becomes "StatusCode IN (@Value2)".
                sWhereClause = sWhereClause & "StatusCode IN " & ListParameters(sPolStatusList, clsSQLParams)
            End If

            If sTransactionList.Length > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                ' A quoted list such as "('New', 'Renew')" becomes two string parameters; the
                ' quotes never reach the SQL text.
                sWhereClause = sWhereClause & "Description IN " & ListParameters(sTransactionList, clsSQLParams)
            End If

            If sLOBList.Length > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                ' LOB codes follow the same list rules: one parameter per value, numbered after
                ' those already collected.
                sWhereClause = sWhereClause & "LOBCode IN " & ListParameters(sLOBList, clsSQLParams)
            End If

            If sDollarChange.Length > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                ' The $$ placeholder becomes DollarChange and each number becomes a parameter; for
                ' example, "$$ >= 100" with two parameters already present gives "DollarChange >=
                ' @Value2".
                sDollarChange = ChangeParameters(sDollarChange, "DollarChange", clsSQLParams)

                ' The extra space leaves a double space after AND, which SQL ignores.
                sWhereClause = sWhereClause & " " & sDollarChange
            End If

            If sPercentChange.Length > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                ' The same rules apply, with PercentChangeNetPrem substituted for $$.
                sPercentChange = ChangeParameters(sPercentChange, "PercentChangeNetPrem", clsSQLParams)

                sWhereClause = sWhereClause & " " & sPercentChange
            End If

            ' Inclusive dates (>=, <=)
            ' NOTE: fixed as MS Access code gave exclusive dates (>, <)
            If Not dtFromEffDt = Date.MinValue Or Not dtToEffDt = Date.MinValue Then
                ' DateTime.MinValue stands for an unset date. The AND is added once for the whole
                ' effective-date part, whether one bound or both are set.
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

            End If

            ' With both bounds set, a From value at midnight of day D gives EffDt > midnight of D
            ' - 1, and a To value at midnight of day E gives EffDt < midnight of E + 1. This is
            ' the widened window the existing note calls inclusive; the dates are embedded as
            ' literals, not parameters.
            If Not dtFromEffDt = Date.MinValue And Not dtToEffDt = Date.MinValue Then
                ' Formatting as yyyyMMdd HH:mm:ss with the invariant culture gives the same text
                ' on any server culture, and SQL Server reads the unseparated yyyyMMdd form
                ' regardless of its language or DATEFORMAT setting.
                sWhereClause = sWhereClause & _
                    "EffDt > DATEADD(DAY, -1, '" & dtFromEffDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "') " & _
                    "AND EffDt < DATEADD(DAY, 1, '" & dtToEffDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"

            ElseIf dtFromEffDt <> Date.MinValue Then
                ' With only a From bound, there is a lower limit alone, shifted back one day as
                ' above.
                sWhereClause = sWhereClause & _
                    "EffDt > DATEADD(DAY, -1, '" & dtFromEffDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"

            ElseIf dtToEffDt <> Date.MinValue Then
                ' With only a To bound, there is an upper limit alone, shifted forward one day.
                sWhereClause = sWhereClause & _
                    "EffDt < DATEADD(DAY, 1, '" & dtToEffDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"

            End If

            ' Expiry dates follow the same rules as effective dates, applied to ExpDt.
            If Not dtFromExpDt = Date.MinValue Or Not dtToExpDt = Date.MinValue Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If
            End If

            ' The window is the same one-day widening as for EffDt: later than the day before From
            ' and earlier than the day after To.
            If Not dtFromExpDt = Date.MinValue And Not dtToExpDt = Date.MinValue Then
                sWhereClause = sWhereClause & _
                    "ExpDt > DATEADD(DAY, -1, '" & dtFromExpDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "') " & _
                    "AND ExpDt < DATEADD(DAY, 1, '" & dtToExpDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"


            ElseIf dtFromExpDt <> Date.MinValue Then
                sWhereClause = sWhereClause & _
                    "ExpDt > DATEADD(DAY, -1, '" & dtFromExpDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"

            ElseIf dtToExpDt <> Date.MinValue Then
                sWhereClause = sWhereClause & _
                    "ExpDt < DATEADD(DAY, 1, '" & dtToExpDt.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "')"

            End If

            ' Only positive IDs filter; 0 or a negative value means no producer filter. The
            ' integer is written as its decimal digits, so 57 gives "Prod_EmployeeID = 57".
            If iProd_EmployeeID > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                sWhereClause = sWhereClause & "Prod_EmployeeID = " & iProd_EmployeeID
            End If

            ' The CSR filter uses the same rule: applied only for an ID above 0 and written as a
            ' literal integer.
            If iCSR_EmployeeID > 0 Then
                If sWhereClause.Length > 0 Then
                    sWhereClause = sWhereClause & " AND "
                End If

                sWhereClause = sWhereClause & "CSR_EmployeeID = " & iCSR_EmployeeID
            End If

            ' The keyword is added once, and only when at least one condition was built.
            If sWhereClause.Length > 0 Then
                sWhereClause = "WHERE " & sWhereClause
            End If

            If sAddedWhereClause.Length > 0 Then
                ' At this point sWhereClause is either empty or starts with "WHERE ", so this test
                ' just asks whether any condition was built.
                If InStr(1, sWhereClause, "WHERE", CompareMethod.Text) > 0 Then
                    ' The caller's clause is joined by a plain AND and without brackets, so its
                    ' own operators combine with the built conditions under SQL's usual AND/OR
                    ' precedence.
                    sWhereClause = sWhereClause & " AND " & sAddedWhereClause

                Else
                    ' With no built conditions, the added clause becomes the whole WHERE.
                    sWhereClause = "WHERE " & sAddedWhereClause
                End If
            End If

            ' The caller's order-by replaces the report default entirely rather than extending it.
            ' Both are placed into the statement exactly as given, with nothing put in front.
            If sAddedOrderBy.Length > 0 Then
                sOrderBy = sAddedOrderBy
            Else
                If sDefaultOrderByClause.Length > 0 Then
                    sOrderBy = sDefaultOrderByClause
                End If
            End If

            '<End>---------------- Main report --------------
        End If


        ' Don't need a final where, all clients will pick a report and one criteria minimum.
        BuildSQL = Trim(Trim(sDefaultSelectStatement & Space(1) & sWhereClause) & Space(1) & sOrderBy)

    End Function

    '--------------------------------------------------------------------------
    ' Name: ListParameters
    '--------------------------------------------------------------------------
    Private Function ListParameters(ByVal sList As String, _
                                    ByVal clsSQLParams As List(Of SqlParameter)) As String
        'Used By == BuildSQL: a list such as (1, 2) or ('A', 'B') as (@Value0, @Value1)

        Dim clsList As Match = Regex.Match(sList, "^\s*\(\s*(?<v>" & LIST_VALUE & ")(?:\s*,\s*(?<v>" & LIST_VALUE & "))*\s*\)\s*$")
        ' The pattern accepts only a bracketed, comma-separated list of one or more values, with
        ' optional spaces between tokens. Each value becomes one capture of group v, because a
        ' repeated named group in .NET keeps every capture, not only the last.
        Dim sNames As New List(Of String)

        ' Anything else, such as "()", an unquoted word or a trailing comma, is rejected with an
        ' ArgumentException. BuildSQL does not catch it, so it ends in HandleCall's catch.
        If Not clsList.Success Then
            Throw New ArgumentException("Not a list of values: " & sList)
        End If

        ' Captures arrive in text order, so parameter numbers follow the list; "('A', 'O''Neil')"
        ' with an empty list yields @Value0 = A and @Value1 = O'Neil.
        For Each clsValue As Capture In clsList.Groups("v").Captures
            sNames.Add(AddValueParameter(clsValue.Value, clsSQLParams))
        Next

        ' Returns the names in brackets, such as "(@Value0, @Value1)", ready to follow IN.
        Return "(" & String.Join(", ", sNames) & ")"

    End Function

    '--------------------------------------------------------------------------
    ' Name: ChangeParameters
    '--------------------------------------------------------------------------
    Private Function ChangeParameters(ByVal sChange As String, _
                                      ByVal sColumn As String, _
                                      ByVal clsSQLParams As List(Of SqlParameter)) As String
        'Used By == BuildSQL: a change condition such as $$ >= 100, $$ standing for the column

        If Not Regex.IsMatch(sChange, "^(?:\s*(?>\$\$|" & NUMBER_VALUE & "|[<>=!]+|[()]|\b(?:AND|OR|NOT|BETWEEN)\b))*\s*$", _
                             RegexOptions.IgnoreCase) Then
            ' The check above accepts only a run of tokens: $$, numbers, runs of <, >, = and !,
            ' brackets, and the words AND, OR, NOT and BETWEEN in any case; the atomic group stops
            ' backtracking inside a token. Any other character fails the check, so "$$ >= 100 AND
            ' $$ < 500" passes while "$$ > x" is rejected.
            Throw New ArgumentException("Not a change condition: " & sChange)
        End If

        ' Replacement scans left to right: $$ becomes the column name and each number becomes a
        ' new parameter. So "$$ BETWEEN 10 AND 20" for DollarChange, with one parameter already
        ' present, yields "DollarChange BETWEEN @Value1 AND @Value2"; operators and words stay in
        ' the text.
        Return Regex.Replace(sChange, "\$\$|" & NUMBER_VALUE, _
                             Function(clsMatch As Match) If(clsMatch.Value = "$$", sColumn, AddValueParameter(clsMatch.Value, clsSQLParams)))

    End Function

    '--------------------------------------------------------------------------
    ' Name: AddValueParameter
    '--------------------------------------------------------------------------
    Private Function AddValueParameter(ByVal sValue As String, _
                                       ByVal clsSQLParams As List(Of SqlParameter)) As String
        'Used By == ListParameters, ChangeParameters: a quoted text or a number as a parameter; returns its name

        Dim sName As String = "@Value" & clsSQLParams.Count

        ' The name comes from the list's count before the value is added, so names run @Value0,
        ' @Value1 and on across every call that shares one list, and never repeat. A leading quote
        ' marks text.
        If sValue.StartsWith("'") Then
            ' The outer quotes are removed and each doubled quote becomes one, so "'O''Neil'" is
            ' stored as O'Neil. SqlParameter(name, value) infers the SQL type from the .NET value,
            ' a String here.
            clsSQLParams.Add(New SqlParameter(sName, sValue.Substring(1, sValue.Length - 2).Replace("''", "'")))
        Else
            ' Any other value already matched NUMBER_VALUE, which Decimal.Parse accepts with
            ' NumberStyles.Float and the invariant culture, for example -3.5, +.25 or 7. The value
            ' is sent as a Decimal; a number beyond Decimal's range throws OverflowException.
            clsSQLParams.Add(New SqlParameter(sName, Decimal.Parse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture)))
        End If

        ' The returned name takes the place of the literal in the SQL text.
        Return sName

    End Function

    '--------------------------------------------------------------------------
    ' Name: PrepareSQLForReport
    '--------------------------------------------------------------------------
    Private Function PrepareSQLForReport(ByVal iRptReportListID As Integer, _
                                         ByVal iIncludeYEEntriesInd As Integer, _
                                         ByVal dtFromDt As DateTime, _
                                         ByVal dtToDt As DateTime, _
                                         ByVal dtFromEffDt As DateTime, _
                                         ByVal dtToEffDt As DateTime, _
                                         ByVal dtFromExpDt As DateTime, _
                                         ByVal dtToExpDt As DateTime, _
                                         ByVal dtFiscalStartDt As DateTime, _
                                         ByVal iProfileID As Integer, _
                                         ByVal iActAROpenID As Integer, _
                                         ByVal iActChartOfAcctID As Integer, _
                                         ByVal iActBranchID As Integer, _
                                         ByVal iActDivisionID As Integer, _
                                         ByVal iActDepartmentID As Integer, _
                                         ByVal iActAPPaymentID As Integer, _
                                         ByVal sChkTypeRef As String) As Recordset
        ' Runs sRPT_PrepareSQLForReport with the report, the current entity and employee, the date
        ' ranges and the account filters, and returns the recordset placed in the bag. HandleCall
        ' reads DefaultSelectStatement and DefaultOrderByClause from it. Unlike the other query
        ' methods, it returns a Recordset instead of a reply and rethrows on failure.
        Dim pclsPhxParam As New PhxLibS.CPhxParam
        Dim pclsCmd As New SqlCommand
        Dim sProcName As String
        Dim oRPCBag As New MelviVan.CRPCBag()

        ' Initialize the proc name here in case an error occurs when
        '  constructing the Command object.
        sProcName = String.Empty

        Try
            With pclsCmd
                sProcName = "Building command object"
                .CommandText = "sRPT_PrepareSQLForReport"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID
                .Parameters.Add("@RptReportListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iRptReportListID
                ' The TinyInt type means the indicator must fit in 0 to 255.
                .Parameters.Add("@IncludeYEEntriesInd", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = iIncludeYEEntriesInd
                .Parameters.Add("@FromDt", SqlDbType.DateTime)
                ' DateTime.MinValue from the request means "no bound", and it lies below the range
                ' of SQL datetime, which starts in 1753. So an unset lower bound is sent as the
                ' early literal and an unset upper bound as the late literal, keeping that side of
                ' the range open.
                .Parameters(.Parameters.Count - 1).Value = IIf(dtFromDt = Date.MinValue, #1/1/1800#, dtFromDt)
                .Parameters.Add("@ToDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(dtToDt = Date.MinValue, #12/30/9999#, dtToDt)
                .Parameters.Add("@FromEffDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(dtFromEffDt = Date.MinValue, #1/1/1800#, dtFromEffDt)
                .Parameters.Add("@ToEffDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(dtToEffDt = Date.MinValue, #12/30/9999#, dtToEffDt)
                .Parameters.Add("@FromExpDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(dtFromExpDt = Date.MinValue, #1/1/1800#, dtFromExpDt)
                .Parameters.Add("@ToExpDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = IIf(dtToExpDt = Date.MinValue, #12/30/9999#, dtToExpDt)
                .Parameters.Add("@FiscalStartDt", SqlDbType.DateTime)
                ' The fiscal start date has only a lower-bound substitute.
                .Parameters(.Parameters.Count - 1).Value = IIf(dtFiscalStartDt = Date.MinValue, #1/1/1800#, dtFiscalStartDt)
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileID
                .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAROpenID
                .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
                .Parameters.Add("@ActBranchID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActBranchID
                .Parameters.Add("@ActDivisionID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActDivisionID
                .Parameters.Add("@ActDepartmentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActDepartmentID
                .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID
                ' Char with size 2 binds a fixed-width two-character code.
                .Parameters.Add("@ChkTypeRef", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sChkTypeRef
            End With

            sProcName = "Executing SQL"

            Using drd As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(pclsCmd)

                sProcName = "Converting to ADO classic recordset"

                oRPCBag.AddRecordSet(DataReaderToRecordset(drd))

                pclsPhxParam.SerializeRPCBag(oRPCBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format("Exception raised while {0} for RptReportListID {1}. " & _
                              "Client State is {2}", sProcName, iRptReportListID, State), ex)
            pclsPhxParam.SerializeErrorParam("Failed to Prepare the SQL for the Report.  " & _
                                             "This error has been logged on the server, please " & _
                                             "Contact Support.")
            ' Throw with no argument rethrows the same exception with its stack trace.
            ' BuildAndRunReport stops here, and HandleCall's catch replies with the class name and
            ' the exception message.
            Throw
        End Try

        ' This is reached only when the procedure and the conversion both succeeded.
        Return CType(oRPCBag.GetRecordSet(), Recordset)

    End Function

    ''' <summary>
    ''' The method numbers carried in the MethodType of the method record. HandleCall has one Case
    ''' for each, and any other number reaches Case Else. These numbers identify methods in
    ''' requests, so existing values must keep their numbers.
    ''' </summary>
    Private Enum enumMethodType As Integer
        eGetReportPrintSettings = 1
        eGetStatementOfAccount = 2
        eGetCriteriaFieldList = 3
        eGetReportCriteria = 4
        eSaveReportCriteria = 5
        eDeleteReportCriteria = 6
        eGetCachedListForReports = 7
        eResolveDateText = 8
        eGetScreenSettings = 9
        eGetReportSettings = 10
        eGetProducerReconciliation = 11
        eGetReportSettingsByName = 12
        eGetReportCategories = 13
        eGetReportListForCategory = 14
        eGetCompanyListForReports = 15
        eGetPolicyStatusListForReports = 16
        eUpdateMonthEndInd = 17
        eUpdateHideDetailsInd = 18
        eUpdateIncludeYEEntriesInd = 19
        eGetMailingLabelAddressInfo = 20
        eGetMailingInfo = 21
        ''' <summary>
        ''' This is the one method number that chains several steps: PrepareSQLForReport, then
        ''' BuildSQL, then RunReport.
        ''' </summary>
        eBuildAndRunReport = 22
        eGetLOBListForReports = 23
        eGetBranchListForReports = 24
        eGetDivisionListForReports = 25
        eGetDepartmentListForReports = 26
    End Enum

End Class
#End If
