' Runs SQL Server stored procedures for producer, direct bill and account current reconciliations,
' and for adding a disbursement check. Every call is scoped to the current entity through
' miEntityID. Each function follows the same path: build a SqlCommand for a named procedure, add
' typed parameters by name, run it through mclsAgency.DatabaseProxy.ExecuteNonQuery, place the
' result in a CRPCBag and serialize that bag into a CPhxParam for the caller. Reconciliation grids
' travel as one text blob in @GridData and are read only by the procedures. The functions share
' only the class fields miEntityID, mclsAgency, mclsLog and State, and none of them calls another.
Imports PhxLibS
Imports ObvaNex
Imports ADODB
Imports System.Data.SqlClient

Partial Public Class CAccounting
  Implements IPhxHandler

#Region "declarations"


#End Region

#Region "Public Functions"


#Region "Hybrid Code"


#Region "Producer Reconciliation"

#Region "post"
  Private Function PostProducerReconciliation(ByVal dtCurrentSystemDt As Date, ByVal iEmployeeID As Integer, _
                                   ByVal iProducerID As Integer, ByVal sGridData As String) As PhxLibS.CPhxParam
    ' The reply container is filled only after the procedure succeeds, because an exception skips
    ' straight to the Catch and is rethrown. The Return below therefore never hands back a
    ' half-built result.
    Dim clsParam As New PhxLibS.CPhxParam
    ' Values added to this bag form the reply payload once it is serialized into clsParam.
    Dim brpc As New MelviVan.CRPCBag
    ' Records the step in progress so the Catch can log whether the failure came while building
    ' the command or while running it. It stays empty if the SqlCommand constructor itself throws.
    Dim ostep As String = String.Empty

    Try
      'execute the sproc
      Using cm As New SqlClient.SqlCommand("sACT_ProdReconciliation_Post")
        With cm
          ostep = "Building command object"
          .CommandType = CommandType.StoredProcedure
          ' Sets 240 seconds, eight times SqlCommand's 30-second default. A slower run raises a
          ' timeout exception, which the Catch logs as failing while Executing SQL.
          .CommandTimeout = 240

          'parameters
          .Parameters.Add("@EntityID", SqlDbType.Int)
          ' Each value is set on the parameter just added by indexing Count - 1, which relies on
          ' Add appending at the end. SqlClient binds stored procedure parameters by name, so the
          ' order of these Add calls does not have to match the procedure's declaration.
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID

          .Parameters.Add("@ProducerID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iProducerID

          ' Text with no size lets the whole grid string through at any length. Its format is
          ' agreed between the client and the procedure and is not checked here.
          .Parameters.Add("@GridData", SqlDbType.Text)
          .Parameters(.Parameters.Count - 1).Value = sGridData

          ' This output parameter gets no input value; the procedure writes the new post group
          ' into it. It can only be read after ExecuteNonQuery returns, and while cm is still
          ' alive inside the Using block.
          .Parameters.Add("@NextPostGrp", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

          ostep = "Executing SQL"
          ' cm is created with no connection, so running it depends entirely on the proxy. If
          ' @NextPostGrp comes back NULL, the CType conversion to Integer after this call throws
          ' and is handled like any other failure, even though the procedure has already returned.
          mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

          'Return the value of the NextPostGrp parameter
          brpc.AddLong(CType(.Parameters("@NextPostGrp").Value, Integer))

          'wrap results
          clsParam.SerializeRPCBag(brpc)
        End With

      End Using

    Catch ex As Exception
      ' The log line keeps the real step, the producer ID and the client State together with the
      ' original exception. The message rethrown to the client is fixed text, but the inner
      ' exception is kept so server-side handlers can still reach the cause.
      mclsLog.LogError(String.Format("Exception raised while {0} for ProducerID {1}. Client State is {2}", ostep, iProducerID, State), ex)
      Throw New Exception("Failed to Post Producer Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function
#End Region

#Region "unpost"
  ''' <summary>
  ''' Reverses a producer reconciliation post. It sends the same entity, date, employee, producer
  ''' and grid values as the post, plus iPostGrp, and replies with a single True. A failure never
  ''' yields False; it raises the wrapped exception instead.
  ''' </summary>
  Private Function UnpostProducerReconciliation(ByVal dtCurrentSystemDt As Date, ByVal iEmployeeID As Integer, _
                                 ByVal iProducerID As Integer, ByVal sGridData As String, ByVal iPostGrp As Integer) As PhxLibS.CPhxParam
    Dim clsParam As New PhxLibS.CPhxParam
    Dim brpc As New MelviVan.CRPCBag
    Dim ostep As String = String.Empty

    Try
      'execute the sproc
      Using cm As New SqlClient.SqlCommand("sACT_ProdReconciliation_Unpost")
        With cm
          ostep = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .CommandTimeout = 240

          'parameters
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID

          .Parameters.Add("@ProducerID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iProducerID

          .Parameters.Add("@GridData", SqlDbType.Text)
          .Parameters(.Parameters.Count - 1).Value = sGridData

          ' The post group is sent as given, with no check here that it is positive or came from
          ' an earlier post.
          .Parameters.Add("@PostGrp", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iPostGrp

          ostep = "Executing SQL"
          mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

          ' The Boolean is a constant success flag: reaching this line means the procedure
          ' returned without error.
          brpc.AddBoolean(True)

          'wrap results
          clsParam.SerializeRPCBag(brpc)
        End With

      End Using

    Catch ex As Exception
      mclsLog.LogError(String.Format("Exception raised while {0} for ProducerID {1}. Client State is {2}", ostep, iProducerID, State), ex)
      Throw New Exception("Failed to Unpost Producer Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function
#End Region

#Region "save"
  ''' <summary>
  ''' Stores the producer's grid without posting it, so no date, employee or post group is sent and
  ''' none is returned. The reply is the same constant True used by unpost.
  ''' </summary>
  Private Function SaveProducerReconciliation(ByVal iProducerID As Integer, ByVal sGridData As String) As PhxLibS.CPhxParam
    Dim clsParam As New PhxLibS.CPhxParam
    Dim brpc As New MelviVan.CRPCBag
    Dim ostep As String = String.Empty

    Try
      'execute the sproc
      Using cm As New SqlClient.SqlCommand("sACT_ProdReconciliation_Save")
        With cm
          ostep = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .CommandTimeout = 240

          'parameters
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@ProducerID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iProducerID

          .Parameters.Add("@GridData", SqlDbType.Text)
          .Parameters(.Parameters.Count - 1).Value = sGridData

          ostep = "Executing SQL"
          mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

          brpc.AddBoolean(True)

          'wrap results
          clsParam.SerializeRPCBag(brpc)
        End With

      End Using

    Catch ex As Exception
      mclsLog.LogError(String.Format("Exception raised while {0} for ProducerID {1}. Client State is {2}", ostep, iProducerID, State), ex)
      Throw New Exception("Failed to Save Producer Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function
#End Region

#Region "clear"
  ''' <summary>
  ''' Sends only the entity and the producer, so whatever is cleared is chosen by the procedure from
  ''' those two keys alone. The reply is the constant True.
  ''' </summary>
  Private Function ClearProducerReconciliation(ByVal iProducerID As Integer) As PhxLibS.CPhxParam
    Dim clsParam As New PhxLibS.CPhxParam
    Dim brpc As New MelviVan.CRPCBag
    Dim ostep As String = String.Empty

    Try
      'execute the sproc
      Using cm As New SqlClient.SqlCommand("sACT_ProdReconciliation_Clear")
        With cm
          ostep = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .CommandTimeout = 240

          'parameters
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@ProducerID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iProducerID

          ostep = "Executing SQL"
          mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

          brpc.AddBoolean(True)

          'wrap results
          clsParam.SerializeRPCBag(brpc)
        End With

      End Using

    Catch ex As Exception
      mclsLog.LogError(String.Format("Exception raised while {0} for ProducerID {1}. Client State is {2}", ostep, iProducerID, State), ex)
      Throw New Exception("Failed to Clear Producer Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function
#End Region

#End Region

#Region "Direct Bill Reconciliation"

#Region "post"
    ''' <summary>
    ''' The direct bill counterpart of the producer post, keyed by company instead of producer.
    ''' Unlike the producer post it declares no output parameter, so the reply carries only True and
    ''' no post group.
    ''' </summary>
    Private Function PostDirectBillReconciliation(ByVal iEmployeeID As Integer, ByVal iCompanyID As Integer, _
                                                                           ByVal dtCurrentSystemDt As Date, _
                         ByVal sGridData As String) As PhxLibS.CPhxParam
        Dim clsParam As New PhxLibS.CPhxParam
        Dim brpc As New MelviVan.CRPCBag
        Dim ostep As String = String.Empty

        Try
            'execute the sproc
            Using cm As New SqlClient.SqlCommand("sACT_DBReconciliation_Post")
                With cm
                    ostep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 240

                    'parameters
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    .Parameters.Add("@CompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompanyID

                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    ostep = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

                    brpc.AddBoolean(True)

                    'wrap results
                    clsParam.SerializeRPCBag(brpc)
                End With

            End Using

        Catch ex As Exception
            ' Direct bill and account current failures are logged under CompanyID, the key these
            ' functions take in place of a producer. The wrapped exception reaches the caller
            ' exactly as in the producer functions.
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", ostep, iCompanyID, State), ex)
            Throw New Exception("Failed to Post Direct Bill Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return clsParam
    End Function
#End Region

#Region "unpost"

    ''' <summary>
    ''' Unposts a direct bill reconciliation for one company and post group. It sends the same
    ''' values as the direct bill post plus iPostGrp, and success replies True.
    ''' </summary>
    Private Function UnpostDirectBillReconciliation(ByVal iEmployeeID As Integer, ByVal iCompanyID As Integer, _
                                                    ByVal dtCurrentSystemDt As Date, _
                                                    ByVal sGridData As String, ByVal iPostGrp As Integer) As PhxLibS.CPhxParam
        Dim clsParam As New PhxLibS.CPhxParam
        Dim brpc As New MelviVan.CRPCBag
        Dim ostep As String = String.Empty

        Try
            'execute the sproc
            Using cm As New SqlClient.SqlCommand("sACT_DBReconciliation_Unpost")
                With cm
                    ostep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 240

                    'parameters
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    .Parameters.Add("@CompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompanyID

                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    .Parameters.Add("@PostGrp", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPostGrp

                    ostep = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

                    brpc.AddBoolean(True)

                    'wrap results
                    clsParam.SerializeRPCBag(brpc)
                End With

            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", ostep, iCompanyID, State), ex)
            Throw New Exception("Failed to Unpost Direct Bill Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return clsParam
    End Function
#End Region

#Region "save"
    ''' <summary>
    ''' Saves a direct bill reconciliation grid without posting it. The reply is the constant True,
    ''' and failures are logged and wrapped like the other functions.
    ''' </summary>
    Private Function SaveDirectBillReconciliation(ByVal iCompanyID As Integer, ByVal sGridData As String) As PhxLibS.CPhxParam
        Dim clsParam As New PhxLibS.CPhxParam
        Dim brpc As New MelviVan.CRPCBag
        Dim ostep As String = String.Empty

        Try
            'execute the sproc
            Using cm As New SqlClient.SqlCommand("sACT_DBReconciliation_Save")
                With cm
                    ostep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 240

                    'parameters
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    ostep = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

                    brpc.AddBoolean(True)

                    'wrap results
                    clsParam.SerializeRPCBag(brpc)
                End With

            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", ostep, iCompanyID, State), ex)
            Throw New Exception("Failed to Save Direct Bill Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return clsParam
    End Function
#End Region

#End Region

#Region "Account Current Reconciliation"


#Region "save"
    ''' <summary>
    ''' Saves an account current reconciliation grid with the same command shape and reply as the
    ''' direct bill save, but against its own procedure. This region has no post, unpost or clear
    ''' function.
    ''' </summary>
    Private Function SaveAccountCurrentReconciliation(ByVal iCompanyID As Integer, _
                                                      ByVal sGridData As String) As PhxLibS.CPhxParam
        Dim clsParam As New PhxLibS.CPhxParam
        Dim brpc As New MelviVan.CRPCBag
        Dim ostep As String = String.Empty

        Try
            'execute the sproc
            Using cm As New SqlClient.SqlCommand("sACT_ACReconciliation_Save")
                With cm
                    ostep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 240

                    'parameters
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    ostep = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

                    brpc.AddBoolean(True)

                    'wrap results
                    clsParam.SerializeRPCBag(brpc)
                End With

            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", ostep, iCompanyID, State), ex)
            Throw New Exception("Failed to Save Account Current Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return clsParam
    End Function
#End Region

#End Region

#End Region

#Region "Disbursement"

#Region "add"
    ''' <summary>
    ''' Adds a disbursement check and returns the new AP payment ID, read from the procedure's
    ''' output parameter, as a single Long. Besides the check amount, it forwards four more amount
    ''' lines (MVR, miscellaneous, direct bill and OI), each with its own chart-of-account, branch,
    ''' division and department IDs. No totals are compared here, so any balancing between them is
    ''' left to the procedure. Two grid blobs and the reconciliation and resequence flags are passed
    ''' through the same way.
    ''' </summary>
    Private Function AddCheck(ByVal iEmployeeID As Integer, ByVal sCheckNo As String, ByVal iTrnPartyID As Integer, _
                               ByVal sTrnPartyType As String, ByVal dtTrnDt As Date, ByVal dCheckAmt As Decimal, _
                               ByVal iBank_ActChartOfAcctID As Integer, ByVal iPymtClassRefID As Integer, _
                               ByVal iMVR_ActChartOfAcctID As Integer, ByVal dMVRAmt As Decimal, _
                               ByVal iMVR_ActBranchID As Integer, ByVal iMVR_ActDivisionID As Integer, _
                               ByVal iMVR_ActDepartmentID As Integer, ByVal iMisc_ActChartOfAcctID As Integer, _
                               ByVal dMiscAmt As Decimal, ByVal iMisc_ActBranchID As Integer, _
                               ByVal iMisc_ActDivisionID As Integer, ByVal iMisc_ActDepartmentID As Integer, _
                               ByVal sPayee As String, ByVal sAltAddress As String, ByVal sMemo As String, _
                               ByVal sNote As String, ByVal sBillMethodRef As String, _
                               ByVal iDBill_ActChartOfAcctID As Integer, ByVal dDBillAmt As Decimal, _
                               ByVal iDBill_ActBranchID As Integer, ByVal iDBill_ActDivisionID As Integer, _
                               ByVal iDBill_ActDepartmentID As Integer, ByVal iOI_ActChartOfAcctID As Integer, _
                               ByVal dOIAmt As Decimal, ByVal iOI_ActBranchID As Integer, ByVal iOI_ActDivisionID As Integer, _
                               ByVal iOI_ActDepartmentID As Integer, ByVal sGridData1 As String, _
                               ByVal sGridData2 As String, ByVal bFromReconciliation As Boolean, _
                               ByVal bResequence As Boolean) As PhxLibS.CPhxParam
        Dim clsParam As New PhxLibS.CPhxParam
        Dim brpc As New MelviVan.CRPCBag
        Dim ostep As String = String.Empty

        Try
            Using cm As New SqlClient.SqlCommand("sACT_Check_Add")
                With cm
                    ostep = "Building command object"
                    ' No CommandTimeout is set, so this call keeps SqlCommand's 30-second default
                    ' instead of the 240 seconds used by the reconciliation functions.
                    .CommandType = CommandType.StoredProcedure

                    'parameters
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    ' Strings are sent with fixed sizes: 20, 1, 100, 255, 100, 500 and 2.
                    ' SqlClient sends at most Size characters of an input value, so a 25-character
                    ' check number reaches the procedure as its first 20 characters. A string
                    ' argument left as Nothing gives its parameter no value, which SqlClient
                    ' treats as not supplied.
                    .Parameters.Add("@CheckNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCheckNo
                    .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTrnPartyID
                    .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTrnPartyType
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    ' Decimal amounts go to money parameters, which hold four decimal places.
                    .Parameters.Add("@CheckAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dCheckAmt
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    .Parameters.Add("@PymtClassRefID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPymtClassRefID
                    .Parameters.Add("@MVR_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActChartOfAcctID
                    .Parameters.Add("@MVRAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dMVRAmt
                    .Parameters.Add("@MVR_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActBranchID
                    .Parameters.Add("@MVR_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActDivisionID
                    .Parameters.Add("@MVR_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActDepartmentID
                    .Parameters.Add("@Misc_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActChartOfAcctID
                    .Parameters.Add("@MiscAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dMiscAmt
                    .Parameters.Add("@Misc_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActBranchID
                    .Parameters.Add("@Misc_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActDivisionID
                    .Parameters.Add("@Misc_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActDepartmentID
                    .Parameters.Add("@Payee", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sPayee
                    .Parameters.Add("@AltAddress", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sAltAddress
                    .Parameters.Add("@Memo", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sMemo
                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    .Parameters.Add("@BillMethodRef", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sBillMethodRef
                    .Parameters.Add("@DBill_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActChartOfAcctID
                    .Parameters.Add("@DBillAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dDBillAmt
                    .Parameters.Add("@DBill_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActBranchID
                    .Parameters.Add("@DBill_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActDivisionID
                    .Parameters.Add("@DBill_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActDepartmentID
                    .Parameters.Add("@OI_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActChartOfAcctID
                    .Parameters.Add("@OIAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dOIAmt
                    .Parameters.Add("@OI_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActBranchID
                    .Parameters.Add("@OI_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActDivisionID
                    .Parameters.Add("@OI_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActDepartmentID
                    ' Two separate grid blobs are each sent as unsized Text. This function does
                    ' not read them or relate them to the amounts above.
                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1
                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2
                    .Parameters.Add("@FromReconciliation", SqlDbType.Bit)
                    ' IIf returns Object, so the Bit parameter receives a boxed Integer: True
                    ' becomes 1 and False becomes 0, which SqlClient converts to the bit value.
                    .Parameters(.Parameters.Count - 1).Value = IIf(bFromReconciliation, 1, 0)
                    .Parameters.Add("@Resequence", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Value = IIf(bResequence, 1, 0)
                    ' This output parameter receives the ID of the created payment. It is read by
                    ' name after execution, while cm is still inside the Using block.
                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                    ostep = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cm)

                    ' If the procedure leaves @ActAPPaymentID NULL, converting DBNull to Integer
                    ' throws here, after ExecuteNonQuery has already returned. The caller then
                    ' sees the generic Add Check failure message.
                    brpc.AddLong(CType(.Parameters("@ActAPPaymentID").Value, Integer))

                    'wrap results
                    clsParam.SerializeRPCBag(brpc)
                End With

            End Using

        Catch ex As Exception
            ' The failure is logged under TrnPartyID, because the add returns no payment ID when
            ' it fails.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", ostep, iTrnPartyID, State), ex)
            Throw New Exception("Failed to Add Check.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return clsParam
    End Function
#End Region


#End Region

#End Region

End Class
