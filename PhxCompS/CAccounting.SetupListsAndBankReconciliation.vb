' Runs the accounting stored procedures for the setup lists (automated entries, GL beginning
' balances, payment terms and types, campaign types, invoice message types, transaction and sub
' type lists), a few lookups, and bank reconciliation. Every method builds a SqlCommand scoped to
' the current entity through miEntityID, runs it through the agency's database proxy, and packs
' the outcome into a CRPCBag that is serialized into the CPhxParam it returns. Write methods put a
' single True in the bag. On failure they log and throw a wrapped exception. Read methods convert
' the data reader into an ADO classic recordset, and on failure they return an error param instead
' of throwing. Grid data strings are passed to the procedures as they are, without being parsed
' here.
#Region " Imports "

Imports ADODB
Imports System.Data
Imports System.Data.SqlClient
Imports MelviVan
Imports PhxLibS
Imports GalbeNia


#End Region

Partial Public Class CAccounting
    Implements IPhxHandler

#Region " Declarations "
#End Region

#Region " SaveAutomatedEntries "
    ''' <summary>
    ''' Saves one automated entry list by handing its header values and the grid text to a single
    ''' stored procedure. The caller gets back a param whose bag holds True. Any failure ends in a
    ''' thrown exception instead of a False result.
    ''' </summary>
    Private Function SaveAutomatedEntries(iActAEListID As Integer,
                                            sDescription As String,
                                            dtDurationDt As Date,
                                            sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        ' Holds the label of the current stage so the Catch can report where the failure happened.
        ' For example, if the procedure raises an error, the log reads "Exception raised while
        ' Executing SQL for EntityID ..." because that label was set just before the call.
        Dim sStep As String = String.Empty

        Try

            ' The Using block disposes the command whether the call succeeds or throws. The
            ' command text is the procedure name, which only takes effect once CommandType is set
            ' below.
            Using conCommand As New SqlCommand("sACT_AutomatedEntries_Save")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Count - 1 addresses the parameter added on the line before, so each Add and
                    ' its Value assignment must stay together as a pair. An Add inserted between
                    ' them would receive the wrong value.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ActAEListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAEListID

                    ' The declared length of 50 caps the description text sent to the procedure.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 50)
                    .Parameters(.Parameters.Count - 1).Value = sDescription

                    .Parameters.Add("@DurationDt", SqlDbType.DateTime)
                    ' Date.MinValue marks "no duration date" and is sent as database NULL. For
                    ' example, a Date variable left at its default equals Date.MinValue, so the
                    ' procedure receives NULL rather than the year-one date, which the SQL
                    ' datetime type cannot store. IIf returns Object, so Value holds either
                    ' DBNull.Value or the boxed date.
                    .Parameters(.Parameters.Count - 1).Value = IIf(dtDurationDt = Date.MinValue, DBNull.Value, dtDurationDt)

                    ' The grid contents travel as one Text value, and interpreting them is left
                    ' entirely to the stored procedure.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                ' The command carries no connection of its own here. It is given to the agency's
                ' database proxy to run, and any row count it returns is ignored.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                ' This line is reached only if the execution did not throw, so the bag can only
                ' ever carry True.
                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            ' Catches every exception, not only SQL ones. It logs the stage label, the entity and
            ' the client State alongside the original exception.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            ' The caller sees only the generic message. The original exception rides along as
            ' InnerException for anyone inspecting it.
            Throw New Exception("Failed to Save Automated Entries.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        ' Returned only on the success path, because the Catch always throws.
        Return clsParam

    End Function
#End Region

#Region " SaveGLBegBalances "
    ''' <summary>
    ''' Sends the whole beginning-balance grid for the current entity to one procedure. It has the
    ''' same success and failure behaviour as SaveAutomatedEntries.
    ''' </summary>
    Private Function SaveGLBegBalances(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_GLBegBalances_Save")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                ' The procedure's effect is the only result. Nothing is read back, so the True
                ' below reports only that no exception occurred.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            ' The message names GL beginning balances so support can tell which save failed. The
            ' logged text alone differs only by its stage and entity.
            Throw New Exception("Failed to Save GL Beginning Balances.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostPaymentTerms "
    ''' <summary>
    ''' Posts the payment terms grid for the current entity. It differs from the other Post methods
    ''' only in procedure name and error message, so a change to this shape usually applies to all
    ''' of them.
    ''' </summary>
    Private Function PostPaymentTerms(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_PaymentTerms_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                ' Execution happens inside the Using, so the command is disposed before the param
                ' is returned.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            Throw New Exception("Failed to Post Payment Terms.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostPaymentTypes "
    ''' <summary>
    ''' Posts the payment types grid through its own procedure. It returns True on success and
    ''' throws a wrapped exception on failure.
    ''' </summary>
    Private Function PostPaymentTypes(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_PaymentTypes_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                ' A failure here leaves sStep at "Executing SQL", which is what the log will show.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            Throw New Exception("Failed to Post Payment Types.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostCampaignTypes "
    ''' <summary>
    ''' Posts the campaign types grid for the current entity through a single procedure call.
    ''' </summary>
    Private Function PostCampaignTypes(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_CampaignTypes_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            ' Rethrowing means the caller, not this method, decides how the failure reaches the
            ' client.
            Throw New Exception("Failed to Post Campaign Types.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostInvoiceMessageTypes "
    ''' <summary>
    ''' Posts the invoice message types grid, following the same build, execute, serialize and
    ''' rethrow sequence as the other list posts.
    ''' </summary>
    Private Function PostInvoiceMessageTypes(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_InvoiceMessageTypes_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            Throw New Exception("Failed to Post Invoice Message Types.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostTransactionList "
    ''' <summary>
    ''' Posts the transaction list grid. Its entries are the ones whose links are looked up later by
    ''' ActTransactionListID in GetAcordTransactionLinks and DoesAcordTransactionLinkAlreadyExist.
    ''' </summary>
    Private Function PostTransactionList(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_TransactionList_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            ' The thrown message is the only place this method's failure is distinguished from the
            ' other list posts.
            Throw New Exception("Failed to Post the Transaction List.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " PostTrnSubTypeList "
    ''' <summary>
    ''' Posts the transaction sub type list grid for the current entity through one procedure.
    ''' </summary>
    Private Function PostTrnSubTypeList(sGridData As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_TrnSubTypeList_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStep, miEntityID, State), excSQL)
            Throw New Exception("Failed to Post the Transaction Sub Type List.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " GetAcordTransactionLinks "
    ''' <summary>
    ''' Loads the link rows for one transaction list entry and returns them to the caller as an ADO
    ''' classic recordset inside the bag. Unlike the write methods, it reports failure through an
    ''' error param rather than an exception.
    ''' </summary>
    Private Function GetAcordTransactionLinks(iActTransactionListID As Integer) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim cmdStored As New SqlCommand
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty
        ' Declared outside the inner Try so the Finally block can still reach the reader to
        ' dispose it.
        Dim rdrData As IDataReader

        Try

            With cmdStored
                'Build Command Object'
                sStep = "Building command object"
                .CommandText = "sACT_frmTrnLink_LoadData"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActTransactionListID

            End With

            'execute SQL'
            sStep = "Executing SQL"
            ' The reader returned by the proxy stays open until the Finally below disposes it, so
            ' conversion must finish before then.
            rdrData = mclsAgency.DatabaseProxy.ExecuteReader(cmdStored)

            Try

                ' The label changes before conversion, so the log separates a failed query from a
                ' failed conversion to the recordset.
                sStep = "Converting to ADO classic recordset"
                ' The recordset is the only item in the bag, so callers read it as the first
                ' entry.
                clsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(rdrData))
                clsParam.SerializeRPCBag(clsBag)

            Finally
                ' The Finally runs even if conversion or serialization throws, so the reader is
                ' released on every path once ExecuteReader has returned. The Nothing check guards
                ' against a reader that was never assigned.
                If rdrData IsNot Nothing Then
                    rdrData.Dispose()

                End If

            End Try

        Catch excSQL As Exception
            ' The log is keyed by ActTransactionListID rather than the entity, because that ID
            ' identifies the request.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActTransactionListID {1}. Client State is {2}", sStep, iActTransactionListID, State), excSQL)
            ' The error is serialized into the same param that is returned, so the caller receives
            ' a normal return value carrying the failure message and must check it.
            clsParam.SerializeErrorParam("Failed to retrieve Acord Transaction Links.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsParam

    End Function
#End Region

#Region " DoesAcordTransactionLinkAlreadyExist "
    ''' <summary>
    ''' Asks one procedure whether a link of the given type already exists for a transaction list
    ''' entry. The answer comes back through an output parameter and is returned as the bag's single
    ''' Boolean.
    ''' </summary>
    Private Function DoesAcordTransactionLinkAlreadyExist(iActTransactionListID As Integer,
                                                            sTrnType As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_DoesAcordTrnLinkAlreadyExist")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActTransactionListID

                    ' Transaction type codes are sent as VarChar of length 3, which caps the
                    ' characters passed.
                    .Parameters.Add("@TrnType", SqlDbType.VarChar, 3)
                    .Parameters(.Parameters.Count - 1).Value = sTrnType

                    ' The output parameter gets no input value. The procedure fills it, and it can
                    ' be read only after execution completes.
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                ' The output value is read by name after ExecuteNonQuery. If the procedure leaves
                ' @Result unset, the value is DBNull, CType throws, and the Catch turns that into
                ' the wrapped exception.
                clsBag.AddBoolean(CType(conCommand.Parameters("@Result").Value, Boolean))
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActTransactionListID {1}. Client State is {2}", sStep, iActTransactionListID, State), excSQL)
            ' This check throws on failure, unlike the Get methods, so callers never mistake an
            ' error for a False answer.
            Throw New Exception("Failed to determine whether the Acord Transaction Link already exists.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " GetGLAccountInformation "
    ''' <summary>
    ''' Fetches the details of one chart-of-accounts entry for the current entity and returns them
    ''' as a recordset. On failure it returns an error param.
    ''' </summary>
    Private Function GetGLAccountInformation(iActChartOfAcctID As Integer) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim cmdStored As New SqlCommand
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty
        Dim rdrData As IDataReader

        Try

            With cmdStored
                'Build Command Object'
                sStep = "Building command object"
                .CommandText = "sACT_frmAddGLAcct_SelGLAcct"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

            End With

            'execute SQL'
            sStep = "Executing SQL"
            ' An empty result still converts to a recordset with no rows. A missing account
            ' therefore shows up as an empty recordset, not as an error.
            rdrData = mclsAgency.DatabaseProxy.ExecuteReader(cmdStored)

            Try

                sStep = "Converting to ADO classic recordset"
                clsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(rdrData))
                clsParam.SerializeRPCBag(clsBag)

            Finally
                If rdrData IsNot Nothing Then
                    rdrData.Dispose()

                End If

            End Try

        Catch excSQL As Exception
            ' Logs by ActChartOfAcctID so the failing account can be found in the log.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sStep, iActChartOfAcctID, State), excSQL)
            clsParam.SerializeErrorParam("Failed to retrieve GL Account Information.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsParam

    End Function
#End Region

#Region " GetMiscBankTransactionDetails "
    ''' <summary>
    ''' Returns the detail rows of one miscellaneous bank transaction as a recordset. It follows the
    ''' same reader, convert, dispose sequence as the other Get methods.
    ''' </summary>
    Private Function GetMiscBankTransactionDetails(iActBankTransactionID As Integer) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim cmdStored As New SqlCommand
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty
        Dim rdrData As IDataReader

        Try

            With cmdStored
                'Build Command Object'
                sStep = "Building command object"
                .CommandText = "sACT_frmBankTrn_SelMiscTrnDetails"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActBankTransactionID

            End With

            'execute SQL'
            sStep = "Executing SQL"
            rdrData = mclsAgency.DatabaseProxy.ExecuteReader(cmdStored)

            Try

                sStep = "Converting to ADO classic recordset"
                ' The conversion consumes the reader, and the Finally then disposes it.
                clsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(rdrData))
                clsParam.SerializeRPCBag(clsBag)

            Finally
                If rdrData IsNot Nothing Then
                    rdrData.Dispose()

                End If

            End Try

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActBankTransactionID {1}. Client State is {2}", sStep, iActBankTransactionID, State), excSQL)
            ' Only the generic message reaches the client. The details stay in the server log.
            clsParam.SerializeErrorParam("Failed to retrieve Miscellaneous Bank Transaction Details.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsParam

    End Function
#End Region

#Region " LoadComboBoxList "
    ''' <summary>
    ''' One procedure serves many combo box lists, picked by name. The inactive list ID and employee
    ''' ID are passed through for the procedure to use in its query.
    ''' </summary>
    Private Function LoadComboBoxList(sListName As String,
                                        iInactiveListID As Integer,
                                        iEmployeeID As Integer) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim cmdStored As New SqlCommand
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty
        Dim rdrData As IDataReader

        Try

            With cmdStored
                'Build Command Object'
                sStep = "Building command object"
                .CommandText = "sACT_ComboBoxLoadList"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                ' List names longer than 100 characters are cut to the declared length of the
                ' parameter.
                .Parameters.Add("@ListName", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = sListName

                .Parameters.Add("@InactiveListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iInactiveListID

                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmployeeID

            End With

            'execute SQL'
            sStep = "Executing SQL"
            ' Failure in the query is caught below and returned as an error param, so a list that
            ' fails to load does not throw to the caller.
            rdrData = mclsAgency.DatabaseProxy.ExecuteReader(cmdStored)

            Try

                sStep = "Converting to ADO classic recordset"
                clsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(rdrData))
                clsParam.SerializeRPCBag(clsBag)

            Finally
                If rdrData IsNot Nothing Then
                    rdrData.Dispose()

                End If

            End Try

        Catch excSQL As Exception
            ' Logs by list name because that is what selects the query.
            mclsLog.LogError(String.Format("Exception raised while {0} for ListName {1}. Client State is {2}", sStep, sListName, State), excSQL)
            clsParam.SerializeErrorParam("Failed to load ComboBox List.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsParam

    End Function
#End Region

#Region " Bank Reconciliation Methods "

#Region " PostBankReconciliation "
    ''' <summary>
    ''' Posts a bank reconciliation for one bank account. It sends the statement date and balance,
    ''' the posting employee and two grids in one procedure call. It returns True on success and
    ''' throws on failure.
    ''' </summary>
    Private Function PostBankReconciliation(iBank_ActChartOfAcctID As Integer,
                                        dtStatementDt As Date,
                                        dStatementBalance As Decimal,
                                        iEmployeeID As Integer,
                                        sGridData1 As String,
                                        sGridData2 As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_BankReconciliation_Post")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' Allows 240 seconds instead of the SqlCommand default of 30, since all three
                    ' reconciliation procedures are given this longer limit.
                    .CommandTimeout = 240

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID

                    .Parameters.Add("@StatementDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtStatementDt

                    ' Money matches the Decimal balance. The statement balance is sent as is, with
                    ' no rounding here.
                    .Parameters.Add("@StatementBalance", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dStatementBalance

                    ' The employee is sent only when posting. SaveBankReconciliation and
                    ' ClearBankReconciliation do not pass it.
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    ' The two grids are separate Text parameters, so their order must match what
                    ' the procedure expects for @GridData1 and @GridData2.
                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1

                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sStep, iBank_ActChartOfAcctID, State), excSQL)
            ' The log is keyed by the bank account ID, since each reconciliation belongs to one
            ' bank account.
            Throw New Exception("Failed to Post Bank Reconciliation.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " SaveBankReconciliation "
    ''' <summary>
    ''' Saves a reconciliation in progress with the same values as PostBankReconciliation minus the
    ''' employee. The difference between saving and posting lies in the procedure called.
    ''' </summary>
    Private Function SaveBankReconciliation(iBank_ActChartOfAcctID As Integer,
                                        dtStatementDt As Date,
                                        dStatementBalance As Decimal,
                                        sGridData1 As String,
                                        sGridData2 As String) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_BankReconciliation_Save")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' Uses the same 240-second limit as posting, because it sends the same two
                    ' grids.
                    .CommandTimeout = 240

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID

                    .Parameters.Add("@StatementDt", SqlDbType.DateTime)
                    ' The statement date is sent as given. Unlike the duration date in
                    ' SaveAutomatedEntries, Date.MinValue is not mapped to NULL here.
                    .Parameters(.Parameters.Count - 1).Value = dtStatementDt

                    .Parameters.Add("@StatementBalance", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dStatementBalance

                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1

                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sStep, iBank_ActChartOfAcctID, State), excSQL)
            ' Any failure here, including a timeout, surfaces to the caller as this wrapped
            ' exception.
            Throw New Exception("Failed to Save Bank Reconciliation.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        Return clsParam

    End Function
#End Region

#Region " ClearBankReconciliation "
    ''' <summary>
    ''' Clears the reconciliation state for one bank account of the current entity. Only the account
    ''' ID is needed, and it returns True on success.
    ''' </summary>
    Private Function ClearBankReconciliation(iBank_ActChartOfAcctID As Integer) As CPhxParam

        Dim clsParam As New CPhxParam
        Dim clsBag As New CRPCBag
        Dim sStep As String = String.Empty

        Try

            Using conCommand As New SqlCommand("sACT_BankReconciliation_Clear")
                With conCommand
                    'Build Command Object'
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' Keeps the same extended timeout as the other reconciliation calls.
                    .CommandTimeout = 240

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID

                End With

                'execute SQL'
                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(conCommand)

                clsBag.AddBoolean(True)
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch excSQL As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sStep, iBank_ActChartOfAcctID, State), excSQL)
            ' The original exception remains attached as InnerException for diagnosis.
            Throw New Exception("Failed to Clear Bank Reconciliation.  This error has been logged on the server, please Contact Support.", excSQL)

        End Try

        ' Reached only after a successful clear, because every failure path throws.
        Return clsParam

    End Function
#End Region

#End Region

End Class
