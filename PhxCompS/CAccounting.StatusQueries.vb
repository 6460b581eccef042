' Answers yes-or-no and single-value accounting questions for the current entity, and fetches
' single policy, transaction-type and AR records, by calling stored procedures through
' mclsAgency.DatabaseProxy. Every method sends Me.miEntityID as @EntityID, so the entity must be
' set on the instance before any of them runs. The scalar methods run ExecuteNonQuery, read one
' output parameter, wrap it as a Boolean or String in a CRPCBag and serialize that bag into the
' returned CPhxParam. The record methods turn an IDataReader into an ADO classic recordset and
' pack it the same way. All methods keep a step label in psCurrentState for the server log, but
' the scalar methods rethrow a wrapped exception, while the record methods return a CPhxParam that
' carries a serialized error message instead.
Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan

Partial Public Class CAccounting
    Implements IPhxHandler


#Region "Any Producer Statements Needing Reconciled"

    '-------------------------------------------------------------------------------
    ' Name: AnyProducerStatementsNeedingReconciled
    '
    ' Abstract: Determines whether there are any Producer Statements needing Reconciled.
    '-------------------------------------------------------------------------------
    Private Function AnyProducerStatementsNeedingReconciled() As CPhxParam
        ' The result is a CPhxParam holding a one-item CRPCBag with the Boolean read from @Result.
        ' No CPhxParam comes back on failure, because the catch block rethrows.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        ' Step label read only by the catch block, so the log shows whether the failure happened
        ' while building the command or while running it.
        Dim psCurrentState As String = String.Empty

        Try
            ' The Using block disposes the command on both success and exception. Only the text,
            ' type and parameters are set on it here; no Connection is assigned in this method.
            Using pclsComm As New SqlCommand("sACT_AnyProducerStatementsNeedingReconciled")

                With pclsComm

                    psCurrentState = "Building command object"

                    ' With StoredProcedure, the command text is treated as a procedure name and
                    ' the parameters are sent by name.
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Each Add appends to the end of the collection, so Count - 1 is the parameter
                    ' just added. Keep each Add directly followed by its setter, or the value
                    ' lands on the wrong parameter.
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    ' @Result is output only, so no value is sent for it; the bit the procedure
                    ' assigns can be read once execution ends.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                ' Output parameter values are filled in only after this call completes, so @Result
                ' must not be read before it.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' A bit of 1 becomes True and 0 becomes False. If the procedure leaves @Result
                ' NULL, the value is DBNull, CType throws InvalidCastException, and the catch
                ' block logs it with the state still "Executing SQL".
                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                ' The bag is serialized after the output has been read, so the returned object
                ' carries exactly one Boolean.
                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' The log records the step reached, the entity, the client State and the original
            ' exception. This gives the server log the detail that the client-facing message
            ' leaves out.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", psCurrentState, Me.miEntityID, Me.State), ex)
            ' A new exception with a support-facing message is thrown, with the original kept as
            ' InnerException. Callers must catch an exception here; they do not get an error
            ' inside the returned CPhxParam.
            Throw New Exception("Failed to Determine if there were any Producer Statements Needing Reconciled.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        ' Reached only on success, since every failure path above throws.
        Return pcolParams
    End Function

#End Region

#Region "Any Direct Bill Statements Needing Reconciled"

    '-------------------------------------------------------------------------------
    ' Name: AnyDirectBillStatementsNeedingReconciled
    '
    ' Abstract: Determines whether there are any Direct Bill Statements needing Reconciled.
    '-------------------------------------------------------------------------------
    Private Function AnyDirectBillStatementsNeedingReconciled() As CPhxParam
        ' Same flow as the producer statement check, but it calls
        ' sACT_AnyDirectBillStatementsNeedingReconciled. The reply is one Boolean in the
        ' serialized bag.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_AnyDirectBillStatementsNeedingReconciled")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Only the entity scopes this question; no statement, date or other argument
                    ' is sent.
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' A NULL @Result fails the Boolean conversion and is handled by the catch block
                ' below; it is not treated as False.
                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", psCurrentState, Me.miEntityID, Me.State), ex)
            ' Failure propagates as an exception rather than as an error param, the same as in the
            ' other Boolean checks in this class.
            Throw New Exception("Failed to Determine if there were any Direct Bill Statements Needing Reconciled.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Is Previous Fiscal Year Closed"

    '-------------------------------------------------------------------------------
    ' Name: IsPreviousFiscalYearClosed
    '
    ' Abstract: Determines whether the Previous Fiscal Year was Closed.
    '-------------------------------------------------------------------------------
    Private Function IsPreviousFiscalYearClosed() As CPhxParam
        ' Asks sACT_IsPreviousFiscalYearClosed about the current entity. No date is passed, so
        ' which year counts as previous is decided entirely by the procedure.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_IsPreviousFiscalYearClosed")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                ' Run without a result set; the answer comes back only through the @Result output
                ' parameter.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", psCurrentState, Me.miEntityID, Me.State), ex)
            ' The wrapped exception keeps the original error as InnerException for callers that
            ' need the database detail.
            Throw New Exception("Failed to Determine if the Previous Fiscal Year was Closed.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Any NSF Checks In Deposit"

    '-------------------------------------------------------------------------------
    ' Name: AnyNSFChecksInDeposit
    '
    ' Abstract: Determines whether there are any NSF Checks in the Deposit.
    '-------------------------------------------------------------------------------
    Private Function AnyNSFChecksInDeposit(iActBankTransactionID As Integer) As CPhxParam
        ' Unlike the entity-wide checks above, this one is scoped to a single deposit: the bank
        ' transaction id is sent together with the entity id.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_AnyNSFChecksInDeposit")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
                    ' The id is passed exactly as given. A value of 0, or an id that belongs to
                    ' another entity, is sent unchanged, and the procedure decides the answer.
                    .Parameters(.Parameters.Count - 1).Value = iActBankTransactionID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' The log keys this failure by the bank transaction id rather than by the entity id
            ' used in the entity-wide checks.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActBankTransactionID {1}. Client State is {2}", psCurrentState, iActBankTransactionID, Me.State), ex)
            Throw New Exception("Failed to Determine if there are any NSF Checks in the Deposit.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Is Date In A Closed Period"

    '-------------------------------------------------------------------------------
    ' Name: IsDateInAClosedPeriod
    '
    ' Abstract: Determines whether the Date is in a Closed Period.
    '-------------------------------------------------------------------------------
    Private Function IsDateInAClosedPeriod(dtInputDt As Date) As CPhxParam
        ' Sends a date to sACT_IsDateInAClosedPeriod and returns True or False as one Boolean in
        ' the bag.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_IsDateInAClosedPeriod")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@InputDt", SqlDbType.DateTime)
                    ' SqlDbType.DateTime accepts only dates from 1753-01-01 onward. Passing
                    ' Date.MinValue (0001-01-01) raises an overflow when the command runs, which
                    ' is then logged and rethrown. The time part of the date is sent along with
                    ' it.
                    .Parameters(.Parameters.Count - 1).Value = dtInputDt

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' The date is formatted into the log message using the server's current culture.
            mclsLog.LogError(String.Format("Exception raised while {0} for dtInputDt {1}. Client State is {2}", psCurrentState, dtInputDt, Me.State), ex)
            Throw New Exception("Failed to Determine if the Date is in a Closed Period.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region


#Region "Does GL Account Have Activity"

    '-------------------------------------------------------------------------------
    ' Name: DoesGLAccountHaveActivity
    '
    ' Abstract: Determines whether the GL Account has Activity.
    '-------------------------------------------------------------------------------
    Private Function DoesGLAccountHaveActivity(iActChartOfAcctID As Integer) As CPhxParam
        ' Checks one chart-of-accounts row, identified by iActChartOfAcctID, for activity within
        ' the current entity.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_DoesGLAccountHaveActivity")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    ' The account id is sent with the entity id, so the procedure receives both
                    ' the entity and the account to decide the answer.
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' Failures are logged by account id, which is the key a maintainer needs to reproduce
            ' the call.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", psCurrentState, iActChartOfAcctID, Me.State), ex)
            Throw New Exception("Failed to Determine if the GL Account has Activity.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region


#Region "Does GL Account Have Budget Figures For Current Year"

    '-------------------------------------------------------------------------------
    ' Name: DoesGLAccountHaveBudgetFiguresForCurrentYear
    '
    ' Abstract: Determines whether the GL Account has Budget Figures for the Current Year.
    '-------------------------------------------------------------------------------
    Private Function DoesGLAccountHaveBudgetFiguresForCurrentYear(iActChartOfAcctID As Integer) As CPhxParam
        ' Takes the same account parameter as the activity check, but asks
        ' sACT_DoesGLAccountHaveBudgetFiguresForCurrentYear. No year or date is sent, so the
        ' procedure resolves what the current year is.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_DoesGLAccountHaveBudgetFiguresForCurrentYear")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' A NULL result raises InvalidCastException here and reaches the catch block; it
                ' never comes back as False.
                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", psCurrentState, iActChartOfAcctID, Me.State), ex)
            Throw New Exception("Failed to Determine if the GL Account has Budget Figures for the Current Year.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Get Total Amount Of Client Beginning Balances"

    '-------------------------------------------------------------------------------
    ' Name: GetTotalAmountOfClientBeginningBalances
    '
    ' Abstract: Gets the Total Amount of All Client Beginning Balances.
    '-------------------------------------------------------------------------------
    Private Function GetTotalAmountOfClientBeginningBalances() As CPhxParam
        ' Returns a String rather than a Boolean: the Money output total is converted to text
        ' before it is put in the bag.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_GetTotalAmountOfClientBeginningBalances")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    ' A Money output parameter needs no size. After execution its value arrives as
                    ' a Decimal, or DBNull if the procedure sets no amount.
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' CType to String turns the Decimal into text. A NULL total (DBNull) throws
                ' InvalidCastException and is reported through the catch block; it is not returned
                ' as zero.
                pclsBag.AddString(CType(pclsComm.Parameters("@Amount").Value, String))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' The log uses the entity id, since this total takes no other input.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", psCurrentState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Get the Total Amount of All Client Beginning Balances.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Get System Defaults"

    '-------------------------------------------------------------------------------
    ' Name: GetSystemDefaults
    '
    ' Abstract: Gets the System Default
    '-------------------------------------------------------------------------------
    Private Function GetSystemDefaults(iValueRequested As Integer, dtCurrentSystemDt As Date) As CPhxParam
        ' Returns a single text value chosen by iValueRequested. What each code means, and how the
        ' supplied date is used, are left to sACT_GetSystemDefaults.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_GetSystemDefaults")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ValueRequested", SqlDbType.Int)
                    ' The requested code is passed as given; an unknown code is not checked here.
                    .Parameters(.Parameters.Count - 1).Value = iValueRequested

                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    ' Same DateTime range limit as IsDateInAClosedPeriod: a date before 1753 fails
                    ' when the command runs, and the failure is logged and rethrown.
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

                    ' A variable-length output parameter needs an explicit size. 50 caps how many
                    ' characters can come back, so a longer value from the procedure is cut to 50.
                    .Parameters.Add("@Result", SqlDbType.VarChar, 50)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' The output is text already, so CType only unboxes it. A NULL result still cannot
                ' convert and goes through the catch block.
                pclsBag.AddString(CType(pclsComm.Parameters("@Result").Value, String))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' Only the requested code is logged, not the date that was sent with it.
            mclsLog.LogError(String.Format("Exception raised while {0} for ValueRequested {1}. Client State is {2}", psCurrentState, iValueRequested, Me.State), ex)
            Throw New Exception("Failed to Get the System Default.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Has Direct Bill Been Reconciled"

    '-------------------------------------------------------------------------------
    ' Name: HasDirectBillBeenReconciled
    '
    ' Abstract: Determines whether the Direct Bill has been reconciled.
    '-------------------------------------------------------------------------------
    Private Function HasDirectBillBeenReconciled(iActARSaleID As Integer) As CPhxParam
        ' Checks one AR sale record, identified by iActARSaleID, for reconciliation within the
        ' current entity.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_HasDirectBillBeenReconciled")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARSaleID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' True or False comes straight from the procedure's bit; this method applies no
                ' rule of its own.
                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", psCurrentState, iActARSaleID, Me.State), ex)
            Throw New Exception("Failed to Determine if the Direct Bill has been Reconciled.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Has Invoice Number Been Used"

    '-------------------------------------------------------------------------------
    ' Name: HasInvoiceNumberBeenUsed
    '
    ' Abstract: Determines whether the Invoice Number has been used.
    '-------------------------------------------------------------------------------
    Private Function HasInvoiceNumberBeenUsed(sInvNo As String) As CPhxParam
        ' Looks up an invoice number for the current entity and returns whether it is already in
        ' use, as one Boolean.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_HasInvoiceNumberBeenUsed")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    ' The input is declared VarChar(10), and SqlClient cuts a longer string to its
                    ' first 10 characters before sending it. For example, "INV-0001234" (11
                    ' characters) is checked as "INV-000123".
                    .Parameters.Add("@InvNo", SqlDbType.VarChar, 10)
                    .Parameters(.Parameters.Count - 1).Value = sInvNo

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            ' The invoice number is written into the log exactly as the caller passed it, before
            ' any truncation.
            mclsLog.LogError(String.Format("Exception raised while {0} for InvNo {1}. Client State is {2}", psCurrentState, sInvNo, Me.State), ex)
            Throw New Exception("Failed to Determine if the Invoice Number has been used.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Has Check Been Reconciled"

    '-------------------------------------------------------------------------------
    ' Name: HasCheckBeenReconciled
    '
    ' Abstract: Determines whether the Check has been reconciled.
    '-------------------------------------------------------------------------------
    Private Function HasCheckBeenReconciled(iActAPPaymentID As Integer) As CPhxParam
        ' Checks one AP payment, identified by iActAPPaymentID, for reconciliation within the
        ' current entity.
        Dim pcolParams As New CPhxParam
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty

        Try
            Using pclsComm As New SqlCommand("sACT_HasCheckBeenReconciled")

                With pclsComm

                    psCurrentState = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                psCurrentState = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(pclsComm)

                ' The output bit is read only after ExecuteNonQuery has returned; reading it
                ' earlier would give no value.
                pclsBag.AddBoolean(CType(pclsComm.Parameters("@Result").Value, Boolean))

                pcolParams.SerializeRPCBag(pclsBag)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", psCurrentState, iActAPPaymentID, Me.State), ex)
            Throw New Exception("Failed to Determine if the Check has been Reconciled.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Get Policy Information"

    '-------------------------------------------------------------------------------
    ' Name: GetPolicyInformation
    '
    ' Abstract: Gets Policy Information.
    '-------------------------------------------------------------------------------
    Private Function GetPolicyInformation(iPolTrackingID As Integer) As CPhxParam
        ' Returns the procedure's rows as an ADO classic recordset instead of a scalar. On failure
        ' it reports the error inside the returned CPhxParam rather than throwing.
        Dim pcolParams As New CPhxParam
        ' Here the command is created with New instead of a Using block, and its text is set
        ' inside the With block below.
        Dim pclsComm As New SqlClient.SqlCommand
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty
        ' Assigned only when ExecuteReader succeeds; the inner Finally disposes it.
        Dim prdr As IDataReader

        Try
            With pclsComm
                psCurrentState = "Building command object"
                .CommandText = "sACT_GetPolicyInformation"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                ' The policy tracking id and the entity id are the only inputs; the columns
                ' returned are whatever the procedure selects.
                .Parameters(.Parameters.Count - 1).Value = iPolTrackingID
            End With

            psCurrentState = "Executing SQL"
            ' If this call throws, prdr stays unassigned, the inner Try is never entered, and the
            ' outer catch handles the error.
            prdr = mclsAgency.DatabaseProxy.ExecuteReader(pclsComm)
            Try
                psCurrentState = "Converting to ADO classic recordset"
                ' The reader is consumed into a recordset while it is still open, so the
                ' conversion must finish before the Finally disposes the reader.
                pclsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(prdr))
                pcolParams.SerializeRPCBag(pclsBag)
            Finally
                ' Runs whether the conversion succeeds or fails, so the reader is closed before
                ' the outer catch writes its log entry.
                If prdr IsNot Nothing Then prdr.Dispose()
            End Try
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for PolTrackingID {1}. Client State is {2}", psCurrentState, iPolTrackingID, Me.State), ex)
            ' The message is serialized into pcolParams instead of being thrown. Callers must
            ' inspect the returned CPhxParam for an error rather than catch an exception.
            pcolParams.SerializeErrorParam("Failed to retrieve Policy Information.  This error has been logged on the server, please Contact Support.")
        End Try
        ' Returned on both paths: it holds the recordset on success and the error param on
        ' failure.
        Return pcolParams
    End Function

#End Region

#Region "Get Transaction Type Information"

    '-------------------------------------------------------------------------------
    ' Name: GetTransactionTypeInformation
    '
    ' Abstract: Gets Transaction Type Information.
    '-------------------------------------------------------------------------------
    Private Function GetTransactionTypeInformation(iActTransactionListID As Integer) As CPhxParam
        ' Same reader-to-recordset flow as GetPolicyInformation, keyed by iActTransactionListID,
        ' with errors returned inside the CPhxParam.
        Dim pcolParams As New CPhxParam
        Dim pclsComm As New SqlClient.SqlCommand
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty
        Dim prdr As IDataReader

        Try
            With pclsComm
                psCurrentState = "Building command object"
                .CommandText = "sACT_GetTransactionTypeInformation"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActTransactionListID
            End With

            psCurrentState = "Executing SQL"
            ' The step label changes only after this call returns, so a failure inside it is
            ' logged as "Executing SQL".
            prdr = mclsAgency.DatabaseProxy.ExecuteReader(pclsComm)
            Try
                psCurrentState = "Converting to ADO classic recordset"
                ' Conversion reads the open reader; moving the Dispose in the Finally ahead of
                ' this would leave nothing to convert.
                pclsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(prdr))
                pcolParams.SerializeRPCBag(pclsBag)
            Finally
                If prdr IsNot Nothing Then prdr.Dispose()
            End Try
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActTransactionListID {1}. Client State is {2}", psCurrentState, iActTransactionListID, Me.State), ex)
            ' The client gets only this generic message; the transaction list id and the exception
            ' detail stay in the server log.
            pcolParams.SerializeErrorParam("Failed to retrieve Transaction Type Information.  This error has been logged on the server, please Contact Support.")
        End Try
        Return pcolParams
    End Function

#End Region

#Region "Get AR Open Record"

    '-------------------------------------------------------------------------------
    ' Name: GetAROpenRecord
    '
    ' Abstract: Gets the AR Open Record.
    '-------------------------------------------------------------------------------
    Private Function GetAROpenRecord(iActAROpenID As Integer) As CPhxParam
        ' Fetches the open AR record identified by iActAROpenID through the same
        ' reader-to-recordset flow, returning failures inside the CPhxParam.
        Dim pcolParams As New CPhxParam
        Dim pclsComm As New SqlClient.SqlCommand
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty
        Dim prdr As IDataReader

        Try
            With pclsComm
                psCurrentState = "Building command object"
                .CommandText = "sACT_GetAROpenRecord"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAROpenID
            End With

            psCurrentState = "Executing SQL"
            ' The reader returned here is owned by this method and is closed in the Finally below.
            prdr = mclsAgency.DatabaseProxy.ExecuteReader(pclsComm)
            Try
                psCurrentState = "Converting to ADO classic recordset"
                pclsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(prdr))
                pcolParams.SerializeRPCBag(pclsBag)
            Finally
                If prdr IsNot Nothing Then prdr.Dispose()
            End Try
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAROpenID {1}. Client State is {2}", psCurrentState, iActAROpenID, Me.State), ex)
            ' No exception leaves this method; the caller sees the failure only as the serialized
            ' error param.
            pcolParams.SerializeErrorParam("Failed to retrieve AR Open Record.  This error has been logged on the server, please Contact Support.")
        End Try
        Return pcolParams
    End Function

#End Region


#Region "Get AR Payment Record"

    '-------------------------------------------------------------------------------
    ' Name: GetARPaymentRecord
    '
    ' Abstract: Gets the AR Payment Record.
    '-------------------------------------------------------------------------------
    Private Function GetARPaymentRecord(iActARPaymentID As Integer) As CPhxParam
        ' Fetches the AR payment record identified by iActARPaymentID, using the same
        ' reader-to-recordset flow as the other record lookups.
        Dim pcolParams As New CPhxParam
        Dim pclsComm As New SqlClient.SqlCommand
        Dim pclsBag As New CRPCBag
        Dim psCurrentState As String = String.Empty
        Dim prdr As IDataReader

        Try
            With pclsComm
                psCurrentState = "Building command object"
                .CommandText = "sACT_GetARPaymentRecord"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

                .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActARPaymentID
            End With

            psCurrentState = "Executing SQL"
            prdr = mclsAgency.DatabaseProxy.ExecuteReader(pclsComm)
            Try
                psCurrentState = "Converting to ADO classic recordset"
                pclsBag.AddRecordSet(CADOConverter.DataReaderToRecordset(prdr))
                pcolParams.SerializeRPCBag(pclsBag)
            Finally
                ' The null check covers the case where the Finally runs without a reader having
                ' been assigned.
                If prdr IsNot Nothing Then prdr.Dispose()
            End Try
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", psCurrentState, iActARPaymentID, Me.State), ex)
            ' As in the other record lookups, failure becomes an error entry in the returned
            ' CPhxParam rather than a thrown exception.
            pcolParams.SerializeErrorParam("Failed to retrieve AR Payment Record.  This error has been logged on the server, please Contact Support.")
        End Try
        ' The same CPhxParam instance is returned on success and on failure; only its contents
        ' differ.
        Return pcolParams
    End Function

#End Region


End Class
