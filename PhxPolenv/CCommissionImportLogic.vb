' Imports an AL3 direct-bill commission download into the agency database, one statement at a
' time. Process parses the message using the direct-bill structure definition and walks its group
' keys. It collects the latest 6DBC summary key and the 6DBD line item keys that follow it, and
' hands each batch to ImportCommissionStatement when a header or trailer group appears or the keys
' run out. ImportCommissionStatement opens one transaction, inserts the summary through
' ImportCommissionSummary, then inserts each line through ImportCommissionLineItem, which adds its
' amounts to the shared summary object's running totals. The statement commits only when all three
' running totals equal the declared totals; otherwise it rolls back and increments miExceptions,
' which Process turns into a processing-error result.
Imports System.Data.SqlClient
Imports ZENNEZO

<System.CLSCompliant(False)> Public Class CCommissionImportLogic
    Implements IImportLogic


#Region "DECLARATIONS"

    ''' <summary>
    ''' Structure name passed to GetAL3Struct; the returned definition bytes tell the parser how to
    ''' split the raw buffer into groups and elements.
    ''' </summary>
    Private Const AL3_DBILL_STRUCT As String = "AL3DBillStruct"

    ''' <summary>
    ''' Group codes compared against characters 3 to 6 of each group key. Any of these three closes
    ''' the statement collected so far.
    ''' </summary>
    Private Const MESSAGE_HEADER_GROUP As String = "1MHG"
    Private Const TRANSACTION_HEADER_GROUP As String = "2TRG"
    Private Const MESSAGE_TRAILER_GROUP As String = "3MTG"

    ''' <summary>
    ''' The summary and line item group codes; the same text prefixes their element names, such as
    ''' "6DBC04" and "6DBD09".
    ''' </summary>
    Private Const COMMISSION_SUMMARY_GROUP As String = "6DBC"
    Private Const COMMISSION_LINE_ITEM_GROUP As String = "6DBD"

    Private mclsAgency As PhxLibS.CAgency
    ''' <summary>
    ''' Employee passed to CreateNewNAICCompanyProfile when a company NAIC profile has to be
    ''' created.
    ''' </summary>
    Private miEmployeeID As Integer
    ''' <summary>
    ''' Can be replaced inside ImportCommissionLineItem when it is 0 and a company group profile is
    ''' found. Later line items, activities and statements then use the new value.
    ''' </summary>
    Private miGroupProfileID As Integer
    Private miActivityID As Integer
    Private mclsPolicy As CPolicy
    ''' <summary>
    ''' Incremented once for each statement that is rolled back. Any nonzero value when Process
    ''' finishes makes it return ipProcessingError.
    ''' </summary>
    Private miExceptions As Integer = 0

    Private msFileName As String
    Private msName As String
    Private mnCompanyGroupID As Integer


    ''' <summary>
    ''' Holds the declared totals read from a 6DBC group and the running totals that line items add
    ''' to. ImportCommissionStatement compares each pair before deciding to commit.
    ''' </summary>
    Private Class CCommissionSummaryDetails
        Public PolDBillSummaryID As Integer
        Public AgencyContractID As Long
        Public AgencyContractNumber As String
        Public NumberOfItems As Integer
        Public GrossAmountTotal As Decimal
        Public CommissionAmountTotal As Decimal
        Public AccountDate As Date
        Public CommissionAdjustmentTotal As Decimal
        Public GrossAmountRunningTotal As Decimal
        Public CommissionAmountRunningTotal As Decimal
        Public CommissionAdjustmentRunningTotal As Decimal
    End Class

    ''' <summary>
    ''' One parsed 6DBD line item, plus the policy, contract, entity and company NAIC IDs resolved
    ''' for it before it is inserted.
    ''' </summary>
    Private Class CCommissionLineItemDetails
        Public AL3Data As String
        Public Summary As CCommissionSummaryDetails
        Public ItemNumber As Integer
        Public InsuredShortName As String
        Public InsuredAgencyID As String
        Public ProducerSubcode As String
        Public EmployeeID As Short
        Public PolicyNumber As String
        Public NAICCode As String
        Public CompanyNAICID As Integer
        Public TransactionEffectiveDate As Date
        Public TransactionType As String
        Public GrossAmount As Decimal
        Public CommissionRatePercent As Decimal
        Public CommissionAmount As Decimal
        Public InstallmentNumber As Short
        Public PaymentCode As String
        Public LOBCode As String
        Public LOBSubcode As String
        Public CompanyProductCode As String
        Public PolicyEffectiveDate As Date
        Public PolicyExpirationDate As Date
        Public PolicyVersion As String
        Public BillingAccountNumber As String
        Public CommissionAdjustment As Decimal
        Public ProcessedIndicator As Byte

        'db14 Test fields
        Public PolicyID As Integer
        Public EntityID As Integer
        Public ContractID As Integer

        'This class stores a reference to the accumulators so they can be updated.
        Public Sub New(ByVal clsDetails As CCommissionSummaryDetails)
            ' Keeps the summary by reference, so the += updates in ImportCommissionLineItem
            ' accumulate in the single summary instance shared by every line of the statement.
            Summary = clsDetails
        End Sub

    End Class

    Private mclsActivities As PhxLibS.CActivities
    ''' <summary>
    ''' Compared case-insensitively against "HART" when choosing the NAIC match flag. Also used as
    ''' the company group for the policy-number entity lookup.
    ''' </summary>
    Private msCompanyGroupCode As String
#End Region 'DECLARATIONS

#Region "PROPERTIES/INTERFACES"

    ''' <summary>
    ''' Stores the import context. clsAgency must not be Nothing, because AgencyDirectory is read
    ''' immediately.
    ''' </summary>
    Public Sub New( _
        ByVal clsPolicy As CPolicy, _
        ByVal clsAgency As PhxLibS.CAgency, _
        ByVal iEmployeeID As Integer, _
        ByVal iGroupProfileID As Integer, _
        ByVal iActivityID As Integer)

        'Set the class level object variables.
        mclsPolicy = clsPolicy
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID
        miGroupProfileID = iGroupProfileID
        miActivityID = iActivityID

        'Retrieve the transaction file.
        msFileName = mclsAgency.AgencyDirectory
        ' Path.GetFileName keeps only the last segment of the agency directory path.
        msName = System.IO.Path.GetFileName(msFileName)

        'db14 Company profile creation
        If miGroupProfileID > 0 Then
            ' The company group code is looked up only for a positive profile ID; otherwise it
            ' stays empty, so the "HART" test cannot match.
            msCompanyGroupCode = mclsPolicy.GetCompanyGroupCSET(miGroupProfileID)
        Else
            msCompanyGroupCode = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Returns ipSuccess unless any statement was rolled back. Exceptions inside a statement are
    ''' caught there and logged, so they only show up here through miExceptions.
    ''' </summary>
    Public Function Process(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, Optional ByVal iEntityID As Integer = 0, Optional ByVal iBranchID As Integer = 0, Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults Implements IImportLogic.Process

        'Parse the message into it's individual transactions. Each transaction should represent a single commission statement.
        'Gather up the transactions until all have been parsed or a message trailer is found. The transaction file completes by sending
        'a 9TRL0001 transaction as the final transaction in the file.
        Dim eReturn As enumImportAL3PolicyResults = enumImportAL3PolicyResults.ipSuccess
        ' The data buffer and the definition bytes must both be set before ParseAL3String; the
        ' group keys read below come from that parse.
        Dim AL3Message As New ZENNEZO.AL3
        Dim clsPolConfig As PHXPolicyCfg.CPolConfig = mclsAgency.PolicyConfig.getPolConfig()
        Dim bDefinition() As Byte
        AL3Message.DataBuffer = clsPolicy.AL3Data()
        bDefinition = clsPolConfig.GetAL3Struct(AL3_DBILL_STRUCT, "", "")
        AL3Message.SetAL3DefinitionBytes(bDefinition)
        AL3Message.ParseAL3String()

        Dim sKey As String
        Dim sGroup As String
        Dim sSummaryKey As String = ""
        Dim colLineItemKeys As New Collection
        ' The loop ends on a zero-length key, so an empty or unparsable buffer imports nothing and
        ' returns success.
        sKey = AL3Message.GetNextGroupKey

        Do While sKey.Length > 0
            ' Skips the first two characters of the key and takes the next four as the group code.
            ' A key shorter than six characters would throw here.
            sGroup = sKey.Substring(2, 4)
            Select Case sGroup
                Case MESSAGE_HEADER_GROUP, TRANSACTION_HEADER_GROUP, MESSAGE_TRAILER_GROUP
                    ' A batch is flushed even when it has line items but no summary key;
                    ' ImportCommissionSummary is then called with an empty key.
                    If sSummaryKey.Length > 0 Or colLineItemKeys.Count > 0 Then
                        ImportCommissionStatement(AL3Message, sSummaryKey, colLineItemKeys, clsPolicy, iEntityID)
                        'Clear the counter values.
                        sSummaryKey = ""
                        colLineItemKeys.Clear()
                    End If
                Case COMMISSION_SUMMARY_GROUP
                    ' A second 6DBC before a boundary group replaces the earlier key. Line items
                    ' gathered so far are then imported under the later summary.
                    sSummaryKey = sKey
                Case COMMISSION_LINE_ITEM_GROUP
                    ' Group codes other than the five constants are skipped without affecting the
                    ' current batch.
                    colLineItemKeys.Add(sKey)
            End Select
            sKey = AL3Message.GetNextGroupKey
        Loop
        ' Flushes the final batch when the keys run out without a trailer group.
        If sSummaryKey.Length > 0 Or colLineItemKeys.Count > 0 Then
            ImportCommissionStatement(AL3Message, sSummaryKey, colLineItemKeys, clsPolicy, iEntityID)

        End If

        If miExceptions > 0 Then eReturn = enumImportAL3PolicyResults.ipProcessingError
        Process = eReturn
    End Function 'Process

    ''' <summary>
    ''' Reads one 6DBD group, resolves its policy, contract, producer employee, entity and company
    ''' NAIC IDs, and then inserts the row and logs one billing activity. Because iEntityId is
    ''' ByVal, a value resolved here is never carried over to the next line item; each line starts
    ''' from the caller's value.
    ''' </summary>
    Private Sub ImportCommissionLineItem( _
        ByVal clsAL3 As ZENNEZO.AL3, _
        ByVal sGroupKey As String, _
        ByVal clsSummaryDetails As CCommissionSummaryDetails, _
        ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo,
        ByVal iEntityId As Integer, _
        Optional ByVal clsTransaction As MelviVan.CDatabase = Nothing)


        Dim clsLineItemDetails As New CCommissionLineItemDetails(clsSummaryDetails)

        Try


            '---------------------------------------------------------------------------------------------------------------------
            'STEP 1: Populate line item accumulators and retrieve policy information.
            '---------------------------------------------------------------------------------------------------------------------

            'Get the accumulative line item information.
            clsLineItemDetails.AL3Data = clsAL3.Row(sGroupKey)
            ' GetLong results go into Integer here and into Short for InstallmentNumber. A value
            ' out of range throws, which rolls back the whole statement through the catch below.
            clsLineItemDetails.ItemNumber = clsAL3.GetLong(sGroupKey, "6DBD01")

            clsLineItemDetails.InsuredShortName = clsAL3.GetString(sGroupKey, "6DBD02")
            clsLineItemDetails.InsuredAgencyID = clsAL3.GetString(sGroupKey, "6DBD03")
            clsLineItemDetails.PolicyNumber = clsAL3.GetString(sGroupKey, "6DBD05")
            clsLineItemDetails.NAICCode = clsAL3.GetString(sGroupKey, "6DBD06")
            clsLineItemDetails.ProducerSubcode = clsAL3.GetString(sGroupKey, "6DBD04")
            clsLineItemDetails.TransactionEffectiveDate = clsAL3.GetDate(sGroupKey, "6DBD07")
            clsLineItemDetails.TransactionType = clsAL3.GetString(sGroupKey, "6DBD08")

            ' Each line adds its amount to the summary's running total. For example, lines of
            ' 100.00 and 50.25 bring GrossAmountRunningTotal to 150.25, and that must equal the
            ' 6DBC04 value for the statement to commit.
            clsLineItemDetails.GrossAmount = clsAL3.GetDouble(sGroupKey, "6DBD09")
            clsLineItemDetails.Summary.GrossAmountRunningTotal += clsLineItemDetails.GrossAmount

            clsLineItemDetails.CommissionRatePercent = clsAL3.GetDouble(sGroupKey, "6DBD10")
            clsLineItemDetails.CommissionAmount = clsAL3.GetDouble(sGroupKey, "6DBD12")
            clsLineItemDetails.Summary.CommissionAmountRunningTotal += clsLineItemDetails.CommissionAmount

            clsLineItemDetails.InstallmentNumber = clsAL3.GetLong(sGroupKey, "6DBD13")
            clsLineItemDetails.PaymentCode = clsAL3.GetString(sGroupKey, "6DBD14")
            clsLineItemDetails.LOBCode = clsAL3.GetString(sGroupKey, "6DBD15")
            clsLineItemDetails.LOBSubcode = clsAL3.GetString(sGroupKey, "6DBD16")
            clsLineItemDetails.CompanyProductCode = clsAL3.GetString(sGroupKey, "6DBD17")
            clsLineItemDetails.PolicyEffectiveDate = clsAL3.GetDate(sGroupKey, "6DBD18")
            clsLineItemDetails.PolicyExpirationDate = clsAL3.GetDate(sGroupKey, "6DBD19")
            clsLineItemDetails.PolicyVersion = clsAL3.GetString(sGroupKey, "6DBD21")
            clsLineItemDetails.BillingAccountNumber = clsAL3.GetString(sGroupKey, "6DBD22")
            ' The adjustment running total is checked last in ImportCommissionStatement, after the
            ' gross and commission totals.
            clsLineItemDetails.CommissionAdjustment = clsAL3.GetDouble(sGroupKey, "6DBD23")
            clsLineItemDetails.Summary.CommissionAdjustmentRunningTotal += clsLineItemDetails.CommissionAdjustment

            'Default the ProcessedIndicator to 0. It's processed status will be updated during post processing.
            clsLineItemDetails.ProcessedIndicator = 0

            '-------------------------------------------------------------------------------------------------------------
            'STEP 2: Try to validate the policy and obtain employee and policy information for linking the statement.
            '-------------------------------------------------------------------------------------------------------------

            'Try to match the combination of PolicyNo and AgencyProducerCode, Effective and Expiration dates provided in the
            'statement to one in the system.

            Dim bIgnoreNAIC As Integer
            ' These hold the outputs of GetCompanyNAICID. iCompNAICID starts at 0 and is also
            ' passed to PolicyExists.
            Dim iCoGroupProfileID As Integer = 0
            Dim iCompNAICID As Integer = 0
            Dim sCompGroup As String = ""

            ' The flag is 0 when the company group code is HART in any case or the disable setting
            ' is on, and 1 otherwise. With Or, GetDisableNAICMatchSetting is called for every line
            ' item.
            If msCompanyGroupCode.ToUpper() = "HART" Or mclsPolicy.GetDisableNAICMatchSetting() = True Then
                bIgnoreNAIC = 0
            Else
                bIgnoreNAIC = 1
            End If
            ' The NAIC code is trimmed for this lookup but inserted untrimmed below. A positive
            ' result is the matched policy ID.
            clsLineItemDetails.PolicyID = mclsPolicy.PolicyExists(clsLineItemDetails.PolicyNumber, clsLineItemDetails.NAICCode.Trim(), clsLineItemDetails.PolicyEffectiveDate, clsLineItemDetails.PolicyExpirationDate, bIgnoreNAIC, iCompNAICID, iEntityId)

            ' With no matched policy, ContractID stays 0. That 0 goes to GetProdEmployeeID and is
            ' written as NULL.
            If clsLineItemDetails.PolicyID > 0 Then clsLineItemDetails.ContractID = mclsPolicy.GetContractIDFromPolicyID(clsLineItemDetails.PolicyID)

            clsLineItemDetails.EmployeeID = mclsPolicy.GetProdEmployeeID(miGroupProfileID, clsLineItemDetails.ContractID, clsLineItemDetails.ProducerSubcode, clsLineItemDetails.PolicyID)

            If iEntityId = 0 Then
                ' An entity ID of 0 from the caller means none was supplied, so one is derived
                ' from the producer employee and contract.
                iEntityId = mclsPolicy.GetEntityID(clsLineItemDetails.EmployeeID, clsLineItemDetails.ContractID)
            End If

            'If coming from policy file it was NONE, try to find the entity id from the contract number in the dbill.
            'If coming from a policy file and policy number in DBill file by chance matches an EntityID of another Policy then
            'it creates trouble. So use the EntityID obtained from the Policy file.
            If iEntityId = -1 Then
                ' -1 triggers the fallbacks: first the contract number from the AL3 policy info,
                ' then, if iEntityId is still -1 after that call, the line's policy number
                ' together with the company group code.
                mclsPolicy.GetEntityIDWithContractNo(clsLineItemDetails.EmployeeID, miGroupProfileID, clsPolicy.ContractNo, iEntityId, 0, 0)
                If iEntityId = -1 Then
                    mclsPolicy.GetEntityIDWithPolicyNo(clsLineItemDetails.PolicyNumber, msCompanyGroupCode, iEntityId, 0, 0)
                End If
            End If
            clsLineItemDetails.EntityID = iEntityId

            ' Only a positive entity gets a company NAIC profile. Otherwise CompanyNAICID is 0,
            ' which is inserted as NULL with AssignedInd 0.
            If iEntityId > 0 Then
                'db16 Modify the code so that it creates a CompanyNAICID.
                'db14 Copied and adjusted from PolicyImportLogic.GetCompanyNAICID().
                'db16 Consolidated the code. 
                mclsPolicy.GetCompanyNAICID(iEntityId, miGroupProfileID, clsLineItemDetails.NAICCode, iCoGroupProfileID, iCompNAICID, sCompGroup)
                ' Adopts the company's group profile only when none was configured. This changes
                ' the field for the rest of this Process run.
                If iCoGroupProfileID > 0 AndAlso miGroupProfileID = 0 Then
                    miGroupProfileID = iCoGroupProfileID 'db16
                End If

                'db16 Consolidated the code. 
                If iCoGroupProfileID = 0 Or iCompNAICID = 0 Then
                    clsLineItemDetails.CompanyNAICID = mclsPolicy.CreateNewNAICCompanyProfile(miEmployeeID, iEntityId, miGroupProfileID, clsLineItemDetails.NAICCode)

                    ' Integer.Parse throws if MessageNumber or SequenceNumber is not numeric. That
                    ' rolls back the statement through the outer catch.
                    mclsAgency.Activities.InsertPolicyActivity(miActivityID, "", clsLineItemDetails.PolicyNumber, clsLineItemDetails.TransactionType, clsLineItemDetails.InsuredShortName, clsLineItemDetails.PolicyEffectiveDate, 0, clsLineItemDetails.TransactionEffectiveDate, clsLineItemDetails.CompanyNAICID, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), "Creating an unknown insurance company " & clsLineItemDetails.NAICCode & " and attaching to company group " & sCompGroup,
                                                                   PhxLibS.enumPolicyActivityType.paGeneral, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), clsLineItemDetails.PolicyExpirationDate, "", "")

                ElseIf iCoGroupProfileID <> miGroupProfileID Then

                    'Create a new company naic profile for the new naic code.
                    clsLineItemDetails.CompanyNAICID = mclsPolicy.CreateNewNAICCompanyProfile(miEmployeeID, iEntityId, miGroupProfileID, clsLineItemDetails.NAICCode)


                    'Write an activity entry stating that the new writing Company was attached to the agency profile group.
                    mclsAgency.Activities.InsertPolicyActivity(miActivityID, "", clsLineItemDetails.PolicyNumber, clsLineItemDetails.TransactionType, clsLineItemDetails.InsuredShortName, clsLineItemDetails.PolicyEffectiveDate, 0, clsLineItemDetails.TransactionEffectiveDate, clsLineItemDetails.CompanyNAICID, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), "Attaching Writing Company " & sCompGroup & " " & clsLineItemDetails.NAICCode & " to " & sCompGroup,
                                                                   PhxLibS.enumPolicyActivityType.paGeneral, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), clsLineItemDetails.PolicyExpirationDate, "", "")
                Else
                    clsLineItemDetails.CompanyNAICID = iCompNAICID
                End If
            Else
                clsLineItemDetails.CompanyNAICID = 0 'db14 during processing we retrieve 0.
            End If

            '------------------------------------------------------------------------------------------------------------------------------------------------------------------
            'STEP 3: Validation complete. Add the transaction line item to the agencies DBillDetail table.
            '------------------------------------------------------------------------------------------------------------------------------------------------------------------

            Dim sqlInsert As New SqlClient.SqlCommand("sPOL_DBillLineItemInsert")
            ' Parameters are added by name, so their order does not matter. Values that are not
            ' positive, and dates of Date.MinValue, are sent as DBNull.
            sqlInsert.CommandType = Data.CommandType.StoredProcedure

            ' Links the line to the summary row inserted earlier in the same transaction; this is
            ' 0 if that insert returned NULL.
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolDBillSummaryID", clsLineItemDetails.Summary.PolDBillSummaryID))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ItemNo", clsLineItemDetails.ItemNumber))

            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@InsuredShortName", clsLineItemDetails.InsuredShortName))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@InsuredAgencyID", clsLineItemDetails.InsuredAgencyID))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ProdSubCode", clsLineItemDetails.ProducerSubcode))

            If clsLineItemDetails.EmployeeID <= 0 Then
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@Prod_EmployeeID", DBNull.Value))
            Else
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@Prod_EmployeeID", clsLineItemDetails.EmployeeID))
            End If

            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolicyNo", clsLineItemDetails.PolicyNumber))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@NAICCode", clsLineItemDetails.NAICCode))
            ' AssignedInd is 1 only when a positive company NAIC ID was resolved.
            If clsLineItemDetails.CompanyNAICID <= 0 Then
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CompanyNAICID", DBNull.Value))
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@AssignedInd", 0))
            Else
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CompanyNAICID", clsLineItemDetails.CompanyNAICID))
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@AssignedInd", 1))
            End If

            ' Date.MinValue is what an empty date element yields here. Only the transaction date
            ' gets the NULL mapping; the policy dates are passed as they are.
            If clsLineItemDetails.TransactionEffectiveDate = Date.MinValue Then
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@TransEffDt", DBNull.Value))
            Else
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@TransEffDt", clsLineItemDetails.TransactionEffectiveDate))
            End If
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@TrnType", clsLineItemDetails.TransactionType))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@GrossAmt", clsLineItemDetails.GrossAmount))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CommRatePct", clsLineItemDetails.CommissionRatePercent))

            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CommAmt", clsLineItemDetails.CommissionAmount))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@InstallmentNo", clsLineItemDetails.InstallmentNumber))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PaymentCode", clsLineItemDetails.PaymentCode))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@LOBCode", clsLineItemDetails.LOBCode))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@LOBSubCode", clsLineItemDetails.LOBSubcode))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CompanyProdCode", clsLineItemDetails.CompanyProductCode))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolEffDt", clsLineItemDetails.PolicyEffectiveDate))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolExpDt", clsLineItemDetails.PolicyExpirationDate))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolVer", clsLineItemDetails.PolicyVersion))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@BillAcctNo", clsLineItemDetails.BillingAccountNumber))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CommAdj", clsLineItemDetails.CommissionAdjustment))
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ProcessedInd", clsLineItemDetails.ProcessedIndicator))
            If clsLineItemDetails.PolicyID <= 0 Then
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolicyID", DBNull.Value))
            Else
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@PolicyID", clsLineItemDetails.PolicyID))
            End If
            If clsLineItemDetails.ContractID <= 0 Then
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ContractID", DBNull.Value))
            Else
                sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ContractID", clsLineItemDetails.ContractID))
            End If

            ' ImportCommissionStatement always passes its transaction, so a rollback removes this
            ' row together with the summary. The no-transaction branch writes immediately.
            If clsTransaction Is Nothing Then
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlInsert)
            Else
                clsTransaction.ExecuteNonQuery(sqlInsert)
            End If

            ' Logs one billing activity for each inserted line item, with the company NAIC ID
            ' resolved above.
            mclsAgency.Activities.InsertPolicyActivity(miActivityID, "", clsLineItemDetails.PolicyNumber, clsLineItemDetails.TransactionType, clsLineItemDetails.InsuredShortName, clsLineItemDetails.PolicyEffectiveDate, 0, clsLineItemDetails.TransactionEffectiveDate, clsLineItemDetails.CompanyNAICID, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), String.Empty,
                                                               PhxLibS.enumPolicyActivityType.paBillingActivity, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), clsLineItemDetails.PolicyExpirationDate, "", "")

        Catch ex As Exception
            ' Rewraps the error as a plain Exception whose message is the full original text and
            ' stack. ImportCommissionStatement catches it and counts the statement as failed.
            Throw New Exception(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Imports one statement as a single all-or-nothing unit. The summary and all of its lines
    ''' commit together or roll back together.
    ''' </summary>
    Private Sub ImportCommissionStatement( _
        ByVal clsAL3 As ZENNEZO.AL3, _
        ByVal sSummaryKey As String, _
        ByVal colLineItemKeys As Collection, _
        ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, _
        ByVal iEntityID As Integer)

        ' Begins the transaction that the summary insert and every line insert share.
        Dim clsTransaction As MelviVan.CDatabase = mclsAgency.DatabaseProxy.BeginTransaction("")

        Try
            'Get the commission summary information.
            Dim clsSummaryDetails As CCommissionSummaryDetails = ImportCommissionSummary(clsAL3, sSummaryKey, clsTransaction, clsPolicy)

            ' Lines are inserted in file order. The totals are compared exactly as Decimals
            ' afterward; for example, a declared gross of 150.25 against lines of 100.00 and 50.00
            ' (sum 150.00) rolls back and logs one exception. Only the first mismatch among gross,
            ' commission and adjustment is reported.
            For Each sLineKey As String In colLineItemKeys

                'Import each commission line item.
                ImportCommissionLineItem(clsAL3, sLineKey, clsSummaryDetails, clsPolicy, iEntityID, clsTransaction)
            Next

            '-------------------------------------------------------------------------------------------------------------
            'STEP 4: Commit the entries to the agencies DBillDetail table and write any activity entries.
            '-------------------------------------------------------------------------------------------------------------

            'Test to see if there were any unmet commission statement constraints.

            If clsSummaryDetails.GrossAmountTotal <> clsSummaryDetails.GrossAmountRunningTotal Then
                'Then there was an error in the line item details - abort the commit and notify user.
                miExceptions += 1

                'Rollback the changes to the database.
                clsTransaction.RollbackTransaction()

                'Write the activity message to the log informing the user of what happened.
                mclsAgency.Activities.InsertPolicyActivity(miActivityID, String.Empty, String.Empty, String.Empty, String.Empty, Date.MinValue, 0,
                                                           Date.MinValue, 0, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount),
                                                              "The GrossAmountTotal does not equal the total of the individual line items.",
                                                              PhxLibS.enumPolicyActivityType.paException, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), Date.MinValue, "", "")

            ElseIf clsSummaryDetails.CommissionAmountTotal <> clsSummaryDetails.CommissionAmountRunningTotal Then
                'Then there was an error in the line item details - abort the commit and notify user.
                miExceptions += 1

                'Rollback the changes to the database.
                clsTransaction.RollbackTransaction()

                'If the Commission amounts are incorrect, then flag the error and write an activity log entry.
                mclsAgency.Activities.InsertPolicyActivity(miActivityID, String.Empty, String.Empty, String.Empty, String.Empty, Date.MinValue, 0,
                                                           Date.MinValue, 0, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount),
                                                              "The CommissionAmountTotal does not equal the total of the individual line items.",
                                                              PhxLibS.enumPolicyActivityType.paException, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), Date.MinValue, "", "")

            ElseIf clsSummaryDetails.CommissionAdjustmentTotal <> clsSummaryDetails.CommissionAdjustmentRunningTotal Then
                'Then there was an error in the line item details - abort the commit and notify user.
                miExceptions += 1

                'Rollback the changes to the database.
                clsTransaction.RollbackTransaction()
                ' This check is reached only when the gross and commission totals both matched; it
                ' compares 6DBC07 with the sum of the lines' 6DBD23 values.
                mclsAgency.Activities.InsertPolicyActivity(miActivityID, String.Empty, String.Empty, String.Empty, String.Empty, Date.MinValue, 0,
                                                           Date.MinValue, 0, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount),
                                                              "The CommissionAdjustmentTotal does not equal the total of the individual line items.",
                                                              PhxLibS.enumPolicyActivityType.paException, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), Date.MinValue, "", "")

            Else
                'Everything is ok - commit the commission summary and commission line items.
                clsTransaction.CommitTransaction()
            End If
        Catch ex As Exception
            ' Any failure in the summary or line inserts, including rethrown line item errors,
            ' counts once for the statement. The statement is rolled back and the full error text
            ' is logged as an importing error.
            miExceptions += 1

            clsTransaction.RollbackTransaction()

            mclsAgency.Activities.InsertPolicyActivity(miActivityID, String.Empty, String.Empty, String.Empty, String.Empty, Date.MinValue, 0,
                                                       Date.MinValue, 0, 0, CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount),
                                                       ex.ToString, PhxLibS.enumPolicyActivityType.paImportingError, miGroupProfileID, String.Empty, Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), Date.MinValue, "", "")


        End Try


    End Sub


    ''' <summary>
    ''' Parses a 6DBC group, resets the running totals to zero and inserts the summary row. It
    ''' returns the details object carrying the new row's ID, which the line items link to and add
    ''' their amounts to.
    ''' </summary>
    Private Function ImportCommissionSummary( _
        ByVal clsAL3 As ZENNEZO.AL3, _
        ByVal sGroupKey As String, _
        Optional ByVal clsTransaction As MelviVan.CDatabase = Nothing, _
        Optional ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo = Nothing) As CCommissionSummaryDetails

        'Parse the summary information.
        Dim clsSummaryDetails As New CCommissionSummaryDetails
        clsSummaryDetails.AgencyContractNumber = clsAL3.GetString(sGroupKey, "6DBC01")
        clsSummaryDetails.NumberOfItems = clsAL3.GetLong(sGroupKey, "6DBC03")
        clsSummaryDetails.GrossAmountTotal = clsAL3.GetDouble(sGroupKey, "6DBC04")
        clsSummaryDetails.GrossAmountRunningTotal = 0
        clsSummaryDetails.CommissionAmountTotal = clsAL3.GetDouble(sGroupKey, "6DBC05")
        clsSummaryDetails.CommissionAmountRunningTotal = 0
        clsSummaryDetails.AccountDate = clsAL3.GetDate(sGroupKey, "6DBC06")
        clsSummaryDetails.CommissionAdjustmentTotal = clsAL3.GetDouble(sGroupKey, "6DBC07")
        clsSummaryDetails.CommissionAdjustmentRunningTotal = 0

        Dim sqlInsert As New SqlClient.SqlCommand("sPOL_DBillSummaryInsert")
        sqlInsert.CommandType = Data.CommandType.StoredProcedure
        sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@NumItems", clsSummaryDetails.NumberOfItems))
        sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@GrossAmtTotal", clsSummaryDetails.GrossAmountTotal))
        sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CommAmtTotal", clsSummaryDetails.CommissionAmountTotal))

        ' Date.MinValue means no account date was read, so the parameter is sent as NULL.
        If clsSummaryDetails.AccountDate.Equals(Date.MinValue) Then
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@AcctDt", DBNull.Value))
        Else
            sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@AcctDt", clsSummaryDetails.AccountDate))
        End If
        sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@CommAdj", clsSummaryDetails.CommissionAdjustmentTotal))
        ' Stores this import run's activity ID on the summary row.
        sqlInsert.Parameters.Add(New SqlClient.SqlParameter("@ActivityID", miActivityID))


        Dim varTemp As Object

        If clsTransaction Is Nothing Then
            ' The scalar result of the insert procedure is taken as the new summary row's ID.
            varTemp = mclsAgency.DatabaseProxy.ExecuteScalar(sqlInsert)
        Else
            varTemp = clsTransaction.ExecuteScalar(sqlInsert)
        End If

        ' A DBNull result gives ID 0. A Nothing result also ends as 0, because CInt(Nothing) is 0.
        ' Line items then carry @PolDBillSummaryID 0.
        If IsDBNull(varTemp) Then
            clsSummaryDetails.PolDBillSummaryID = 0
        Else
            clsSummaryDetails.PolDBillSummaryID = CInt(varTemp)
        End If


        'Return the new summary details, containing the ID needed to associate the line items to this summary entry.
        Return clsSummaryDetails

    End Function

#End Region 'PROPERTIES/INTERFACES

End Class
