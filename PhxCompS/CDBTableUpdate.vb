' Writes one table's pending recordset changes to SQL Server and then cascades into child tables
' of the same kind. Each row's SIS_MODFLAG value chooses update, insert or delete. UpdateTable
' first calls Open to load the schema, then PrepareUPD, PrepareINS and PrepareDEL build
' parameterized commands from the recordset fields that exist in the schema. It then walks the
' rows, binds each field's current value to its parameter and runs the matching command.
' Old-to-new key pairs go into PKUpdates, which children receive so they can replace negative
' foreign keys. Data, Name, PKColumn, FKColumn and MyConnection must be set before UpdateTable
' runs.
Option Explicit On

Imports System.Text
Imports PhxLibS
Imports MelviVan

Public Class CDBTableUpdate

    ''' <summary>
    ''' Connection used by every prepared and ad hoc command; children are given this same
    ''' connection before they run.
    ''' </summary>
    Private mcnDB As SqlClient.SqlConnection
    ''' <summary>
    ''' Supplies the schema collection read by Open, and the DatabaseProxy that runs the comment
    ''' procedure.
    ''' </summary>
    Private mclsAgency As CAgency
    ''' <summary>
    ''' Written into the AddedBy/UpdatedBy audit columns and into comment calls; copied into each
    ''' child before it runs.
    ''' </summary>
    Private miEmployeeId As Integer

    ''' <summary>
    ''' Schema of all tables, filled only by Open; the Prepare methods look up Name in it to decide
    ''' which recordset fields become SQL columns.
    ''' </summary>
    Private mclsDBTables As PhxLibS.CDBSchema.CDBSchemaTables

    ''' <summary>
    ''' Recordset column whose value (0 update, 1 insert, 2 delete, from the enum order) selects the
    ''' action for a row; it is never written to the database.
    ''' </summary>
    Private Const UPDATE_COMMAND_FIELDNAME As String = "SIS_MODFLAG"

    Private mclsLog As CLog

#Region "Members"

    ''' <summary>
    ''' Rows to write; the per-row loop and every parameter binding read the current row of this
    ''' recordset.
    ''' </summary>
    Private mrsData As ADODB.Recordset
    Private msName As String ' Name of table for updates / the XML Node right now
    Private msPKColumn As String
    ''' <summary>
    ''' Column that links a row to its parent; when empty, no foreign-key remapping is attempted.
    ''' </summary>
    Private msFKColumn As String
    ''' <summary>
    ''' When False, deletes become an UPDATE that sets DeletedDt and DeletedInd instead of removing
    ''' the row.
    ''' </summary>
    Private mbHardDelete As Boolean

    Private mclsChildren As New CDBTableUpdates
    Private mclsKeyUpdates As New CDBTablePKs ' Data containing updates for children (PKs that changed along with new value)

    ''' <summary>
    ''' Comment text captured by PrepareINS for POLCLAIM and written after the next successful
    ''' insert, then cleared.
    ''' </summary>
    Private msComment As String

#End Region

    ''' <summary>
    ''' Numeric values 0, 1 and 2 are what SIS_MODFLAG must hold; the filter strings in UpdateTable
    ''' are built from them.
    ''' </summary>
    Public Enum enumDBUpdate
        dbupdUpdate
        dbupdInsert
        dbupdDelete
    End Enum

    ''' <summary>
    ''' Pairs a command parameter with the recordset field that feeds it, so each row only needs
    ''' objParam.Value = objField.Value, with no lookup by name.
    ''' </summary>
    Private Structure typeParamColumn
        Dim objParam As SqlClient.SqlParameter
        Dim objField As ADODB.Field
    End Structure

    ''' <summary>
    ''' Stores the agency and employee only; no connection is opened and the schema is not loaded
    ''' until Open runs.
    ''' </summary>
    Public Sub New(ByVal clsAgency As CAgency, iEmployeeId As Integer)
        mclsLog = New CLog([GetType]())
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId
    End Sub

    ''' <summary>
    ''' Only copies the agency's schema collection; UpdateTable calls this itself before preparing
    ''' commands.
    ''' </summary>
    Public Sub Open()

        mclsDBTables = mclsAgency.DBTables

    End Sub


#Region "Generic Properties"

    ''' <summary>
    ''' The setter casts to ADODB.Recordset, so anything else fails with a cast error; Nothing
    ''' passes through.
    ''' </summary>
    Public Property Data As Object
        Get
            Return mrsData
        End Get
        Set(value As Object)
            mrsData = CType(value, ADODB.Recordset)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Property PKColumn() As String
        Get
            Return msPKColumn
        End Get
        Set(ByVal Value As String)
            msPKColumn = Value
        End Set
    End Property

    Public Property FKColumn() As String
        Get
            Return msFKColumn
        End Get
        Set(ByVal Value As String)
            msFKColumn = Value
        End Set
    End Property

    Public Property HardDelete As Boolean
        Get
            Return mbHardDelete
        End Get
        Set(ByVal value As Boolean)
            mbHardDelete = value
        End Set
    End Property

    Public ReadOnly Property Children() As CDBTableUpdates
        Get
            Return mclsChildren
        End Get
    End Property

    Public ReadOnly Property PKUpdates() As CDBTablePKs
        Get
            Return mclsKeyUpdates
        End Get
    End Property

    Public Property MyConnection() As SqlClient.SqlConnection
        Get
            Return mcnDB
        End Get
        Set(value As SqlClient.SqlConnection)
            mcnDB = value
        End Set
    End Property

#End Region

#Region "RPC Properties"

    ''' <summary>
    ''' The getter writes name, PK, FK, hard-delete flag, children and key updates in that order.
    ''' The setter reads name, PK, FK, flag, a recordset, then children, so both sides of the bag
    ''' must keep this order.
    ''' </summary>
    Public Property RPCData() As CRPCBag
        Get
            Dim bagTemp As New CRPCBag

            bagTemp.AddString(msName)
            bagTemp.AddString(msPKColumn)
            bagTemp.AddString(msFKColumn)
            bagTemp.AddBoolean(mbHardDelete)
            bagTemp.AddPropertyBag(mclsChildren.RPCData)
            bagTemp.AddPropertyBag(mclsKeyUpdates.RPCData)

            Return bagTemp
        End Get
        Set(ByVal Value As CRPCBag)
            msName = Value.GetString
            msPKColumn = Value.GetString
            msFKColumn = Value.GetString
            mbHardDelete = Value.GetBoolean
            mrsData = CType(Value.GetRecordSet(), ADODB.Recordset)
            ' Children are cleared before the bag is loaded so entries from an earlier use do not
            ' remain.
            mclsChildren.Clear()
            mclsChildren.RPCData = Value.GetPropertyBag
        End Set
    End Property

#End Region


#Region "Methods"

#Region "Table Updates"

    ''' <summary>
    ''' Returns True when every row and child succeeded; failures are logged and rethrown.
    ''' clsParentPKs holds the parent's old-to-new keys, clsParent supplies the -1 fallback value,
    ''' and trTran is attached to every command so the whole tree can share one transaction.
    ''' </summary>
    Public Function UpdateTable(Optional ByVal clsParentPKs As CDBTablePKs = Nothing,
                                Optional ByVal clsParent As CDBTableUpdate = Nothing,
                                Optional ByVal trTran As SqlClient.SqlTransaction = Nothing) As Boolean

        Dim updType As enumDBUpdate
        Dim clsChild As CDBTableUpdate

        Dim fldModflag As ADODB.Field
        Dim fldParentKey As ADODB.Field
        Dim fldKey As ADODB.Field
        Dim fldOtherKey As ADODB.Field

        Dim bBulkSize As Boolean
        Dim bChildrenRun As Boolean = False

        Dim cmdTemp As SqlClient.SqlCommand

        Dim iKey As Integer
        Dim iNewKey As Integer
        Dim i As Integer
        Dim strSQL As String = String.Empty
        Dim strFieldName As String

        cmdTemp = New SqlClient.SqlCommand()


        Try
            Call Open()

            With mrsData
                bBulkSize = False
                ' Each filter counts the rows of one action. More than three rows makes that
                ' command get prepared on the server. For example, five rows flagged 0 give
                ' RecordCount 5, so the UPDATE is prepared. The filter also leaves the current row
                ' on the first matching record, which the POLCLAIM comment code in the Prepare
                ' methods reads.
                .Filter = UPDATE_COMMAND_FIELDNAME & "=" & enumDBUpdate.dbupdUpdate
                If Not .EOF Then
                    bBulkSize = (.RecordCount > 3)
                End If
                ' PrepareUPD, PrepareINS and PrepareDEL run for every call, whether or not any
                ' rows carry that action. PrepareDEL therefore requires a schema entry with the PK
                ' column for every table.
                PrepareUPD(bBulkSize, trTran)

                .Filter = UPDATE_COMMAND_FIELDNAME & "=" & enumDBUpdate.dbupdInsert
                If Not .EOF Then
                    bBulkSize = (.RecordCount > 3)
                End If
                PrepareINS(bBulkSize, trTran)

                .Filter = UPDATE_COMMAND_FIELDNAME & "=" & enumDBUpdate.dbupdDelete
                If Not .EOF Then
                    bBulkSize = (.RecordCount > 3)
                End If
                PrepareDEL(bBulkSize, trTran)

                ' Clearing the filter returns the cursor to the first of all rows, so the loop
                ' below handles rows in recordset order, with the actions mixed.
                .Filter = ADODB.FilterGroupEnum.adFilterNone
            End With  ' mrsData
        Catch ex As Exception
            mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf &
                                            "Name: '{2}'" & vbCrLf &
                                            "PK: '{3}'" & vbCrLf &
                                            "FK: '{4}'" & vbCrLf &
                                            "{5}", "CDBTableUpdate", "UpdateTable",
                                            GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), ex.Message), ex)
            ' Preparation failures end the call here, before any row is written.
            Throw New Exception("Unable to update table - prepared statements failed:" & vbCrLf & ex.ToString, ex)
        End Try

        Try


            fldModflag = Nothing
            fldParentKey = Nothing
            fldKey = Nothing

            ' Finds the flag, key and parent-key fields once, so the loop can read them by
            ' reference for each row. The recordset must contain SIS_MODFLAG and the PK column, or
            ' the loop fails on a null field.
            For Each fldOtherKey In mrsData.Fields
                If fldOtherKey.Name.ToUpper.CompareTo(UPDATE_COMMAND_FIELDNAME) = 0 Then
                    fldModflag = fldOtherKey
                End If
                If fldOtherKey.Name.ToLower.CompareTo(msPKColumn.ToLower) = 0 Then
                    fldKey = fldOtherKey
                End If
                ' The parent-key field is only looked up when FKColumn is set; otherwise
                ' fldParentKey stays Nothing and every parameter copies straight from its field.
                If msFKColumn.Length > 0 Then
                    If fldOtherKey.Name.ToLower.CompareTo(msFKColumn.ToLower) = 0 Then
                        fldParentKey = fldOtherKey
                    End If
                End If
            Next

            With mrsData
                While Not .EOF
                    ' Rows with a null flag are unchanged rows and are passed over without any
                    ' SQL.
                    If Not IsDBNull(fldModflag.Value) Then
                        updType = CType(fldModflag.Value, enumDBUpdate)
                    Else
                        GoTo SkipRecord
                    End If

                    ' Transaction table - TransID and ItemID update
                    If Not fldParentKey Is Nothing And Not clsParentPKs Is Nothing Then
                        ' A negative foreign key marks a parent row that had no real key yet. Its
                        ' entry in the parent's key updates supplies NewPK, which is written back
                        ' into this row. For example, a parent inserted with key -3 and identity
                        ' 1045 turns FK -3 into 1045 before the insert or update runs.
                        Dim otherPK As CDBTablePK = Nothing
                        If msFKColumn.Length > 0 Then
                            If (mrsData.Fields(msFKColumn).Value < 0) AndAlso (clsParentPKs.Count > 0) Then
                                otherPK = clsParentPKs.Item(CInt(fldParentKey.Value))
                            End If
                        End If
                        If otherPK IsNot Nothing Then
                            fldParentKey.Value = otherPK.NewPK
                        End If
                    End If


                    Select Case updType
                        Case enumDBUpdate.dbupdInsert

                            ' Captured before the insert, because this row key (often a temporary
                            ' negative value) is what children and the key map refer to.
                            iKey = CInt(fldKey.Value)
                            With mcmdInsert

                                For i = 0 To miInsertFields - 1
                                    strFieldName = mobjaINSParams(i).objField.Name

                                    ' Every parameter takes its field's value except the
                                    ' foreign-key column. That one takes the remapped parent key,
                                    ' or, if it is still -1, the value of the FKColumn field in
                                    ' the parent's recordset at its current row.
                                    If (fldParentKey Is Nothing) OrElse
                                    (Not fldParentKey Is Nothing AndAlso fldParentKey.Name.ToLower.CompareTo(mobjaINSParams(i).objField.Name.ToLower) <> 0) Then
                                        mobjaINSParams(i).objParam.Value = mobjaINSParams(i).objField.Value
                                    Else
                                        ' Temporary hack to get tables working with a signed parent 
                                        ' key at root/main level
                                        If fldParentKey.Value = -1 Then
                                            mobjaINSParams(i).objParam.Value = CType(clsParent.Data, ADODB.Recordset).Fields(msFKColumn).Value
                                        Else
                                            mobjaINSParams(i).objParam.Value = fldParentKey.Value
                                        End If
                                    End If
                                Next
                                cmdTemp = mcmdInsert
                                ' The INSERT text ends with SELECT Scope_Identity(), so
                                ' ExecuteScalar returns the new identity. CInt fails if that is
                                ' null.
                                iNewKey = CInt(mcmdInsert.ExecuteScalar)
                            End With
                            ' Recording old to new, for example -3 to 1045, is what lets children
                            ' replace -3 in their foreign keys.
                            mclsKeyUpdates.Add(iKey, iNewKey)

                            ' Only the first insert after PrepareINS uses the comment, because it
                            ' is cleared on success. It runs through DatabaseProxy with no
                            ' transaction set, and the empty Catch lets the insert loop continue
                            ' if it fails.
                            If Not String.IsNullOrEmpty(msComment) Then
                                Try
                                    Dim sSQL As String = "sCLN_ModComment 1, " & iNewKey & ", 'L', '" & msComment & "', " & miEmployeeId & ", 0"
                                    Dim cmdComment As New SqlClient.SqlCommand("sCLN_ModComment")

                                    cmdComment.CommandType = CommandType.StoredProcedure
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@EntityID", 1))
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@ItemID", iNewKey))
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@ItemType", "L"))
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@Comment", msComment))
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", miEmployeeId))
                                    cmdComment.Parameters.Add(New SqlClient.SqlParameter("@AutoOpen", 0))
                                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdComment)
                                    msComment = ""
                                Catch
                                End Try
                            End If


                            ' Handles a back-reference: this table's FK is the parent's PK column
                            ' and this table's PK is the parent's FK column. After the insert, the
                            ' parent row is updated to point at the new key.
                            If Not clsParent Is Nothing Then
                                If msFKColumn.CompareTo(clsParent.PKColumn) = 0 And _
                                    PKColumn.CompareTo(clsParent.FKColumn) = 0 Then

                                    ' Both parent column names are checked against the parent's
                                    ' schema before being formatted into the SQL text. iNewKey is
                                    ' an Integer, so it is formatted as a number.
                                    Dim clsParentSchema As CDBSchema.CDBSchemaTable = CType(mclsDBTables.Item(clsParent.Name), CDBSchema.CDBSchemaTable)
                                    RequireSchemaColumn(clsParentSchema, clsParent.FKColumn)
                                    RequireSchemaColumn(clsParentSchema, clsParent.PKColumn)

                                    ' strSQL keeps this text, so if a later error occurs,
                                    ' GetParameterReport shows it instead of the failing command's
                                    ' text.
                                    strSQL = String.Format("Update {0} Set {1} = {2} Where {3} = @ParentKey", clsParent.Name, clsParent.FKColumn, iNewKey, clsParent.PKColumn)
                                    Dim cmdFix As SqlClient.SqlCommand
                                    cmdFix = New SqlClient.SqlCommand()
                                    With cmdFix
                                        If Not trTran Is Nothing Then .Transaction = trTran
                                        .CommandType = CommandType.Text
                                        .Connection = mcnDB
                                        .CommandText = strSQL
                                        .Parameters.AddWithValue("@ParentKey", fldParentKey.Value)
                                        .ExecuteNonQuery()
                                        .Dispose()
                                    End With
                                End If
                            End If
                        ' The update parameters include the PK, which feeds the WHERE clause; the
                        ' foreign-key column follows the same parent-key rule as inserts.
                        Case enumDBUpdate.dbupdUpdate
                            With mcmdUpdate
                                For i = 0 To miUpdateFields - 1

                                    If (fldParentKey Is Nothing) OrElse
                                    (Not fldParentKey Is Nothing AndAlso fldParentKey.Name.ToLower.CompareTo(mobjaUPDParams(i).objField.Name.ToLower) <> 0) Then
                                        mobjaUPDParams(i).objParam.Value = mobjaUPDParams(i).objField.Value
                                    Else
                                        If fldParentKey.Value = -1 Then
                                            mobjaUPDParams(i).objParam.Value = CType(clsParent.Data, ADODB.Recordset).Fields(msFKColumn).Value
                                        Else
                                            mobjaUPDParams(i).objParam.Value = fldParentKey.Value
                                        End If
                                    End If
                                Next
                                cmdTemp = mcmdUpdate
                                ' Zero affected rows means no row had that key, which is treated
                                ' as a failure so the transaction can be abandoned.
                                If mcmdUpdate.ExecuteNonQuery() = 0 Then
                                    Throw New Exception("Update failed on PK=" & fldKey.Value)
                                Else
                                    ' Unchanged keys are recorded as key-to-key pairs so children
                                    ' can find their parent in the map whether it was inserted or
                                    ' updated.
                                    mclsKeyUpdates.Add(fldKey.Value, fldKey.Value)
                                End If
                            End With
                        Case enumDBUpdate.dbupdDelete
                            ' Each child processes its whole recordset before the first deleted
                            ' row is deleted, and only once per call. No parent is
                            ' passed, so a child row whose FK is -1 cannot be resolved here.
                            mobjaDELParam.objParam.Value = mobjaDELParam.objField.Value

                            ' Delete the children recordsets in reverse 
                            ' order (from bottom up)
                            If Children.Count > 0 AndAlso Not bChildrenRun Then
                                ' Setting this stops the child pass after the loop from running
                                ' the children a second time.
                                bChildrenRun = True
                                For Each clsChild In Children.Values
                                    clsChild.mclsAgency = mclsAgency
                                    clsChild.miEmployeeId = miEmployeeId
                                    clsChild.MyConnection = mcnDB

                                    ' Children get this table's key map but no parent, and they
                                    ' share its connection and transaction.
                                    If Not clsChild.UpdateTable(mclsKeyUpdates, , trTran) Then
                                        UpdateTable = False
                                        Exit For
                                    End If
                                Next
                            End If

                            cmdTemp = mcmdDelete

                            ' Hard and soft deletes both must touch exactly one row, or the call
                            ' fails.
                            If mcmdDelete.ExecuteNonQuery <> 1 Then

                                Throw New Exception("Delete failed on PK=" & fldKey.Value)

                            End If


                    End Select

' Label for the null-flag case: a null flag skips all SQL for the row.
SkipRecord:
                    ' Move to the next record
                    ' -------------------------------
                    mrsData.MoveNext()
                End While

                ' Set after the loop, so a child failure in the delete branch is not what decides
                ' this value.
                UpdateTable = True

                ' Children run here unless they already ran in the delete branch.
                ' With no rows at all, children run.
                If Not bChildrenRun Then

                    ' Each child gets this table as parent so it can resolve -1 foreign keys and
                    ' back-references, plus the full key map built above.
                    For Each clsChild In Children.Values
                        clsChild.mclsAgency = mclsAgency
                        clsChild.miEmployeeId = miEmployeeId
                        Dim clsADOData As ADODB.Recordset = CType(Me.Data, ADODB.Recordset)
                        ' Rewinding first means the -1 fallback in the child reads this
                        ' recordset's first row instead of EOF. An empty recordset is left as it
                        ' is.
                        If Not clsADOData Is Nothing AndAlso clsADOData.RecordCount > 0 Then
                            clsADOData.MoveFirst()
                        End If
                        clsChild.MyConnection = mcnDB

                        If Not clsChild.UpdateTable(mclsKeyUpdates, Me, trTran) Then
                            UpdateTable = False
                            Exit For
                        End If
                    Next

                End If
            End With  ' mrsData



        Catch exSQL As SqlClient.SqlException
            ' cmdTemp is the last command that ran, so the report shows the parameters that were
            ' bound when the error occurred; the original exception is rethrown.
            mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf & "Name: '{3}'" & vbCrLf &
                                            "PK: '{4}'" & vbCrLf &
                                            "FK: '{5}'" & vbCrLf &
                                            "{6}",
                                            "CDBTableUpdate", "UpdateTable",
                                            GetParameterReport(cmdTemp, strSQL), GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), exSQL.Message), exSQL)
            Throw
        Catch ex As Exception
            Dim strMsg As String

            mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                            "Name: '{3}'" & vbCrLf &
                                            "PK: '{4}'" & vbCrLf &
                                            "FK: '{5}'" & vbCrLf &
                                            "{6}",
                                            "CDBTableUpdate", "UpdateTable", GetParameterReport(cmdTemp, strSQL),
                                            GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), ex.Message), ex)

            strMsg = "Error invoking SQL statement: {0}"
            ' Also sent to Trace so the error is visible without the log.
            Trace.TraceError(strMsg, ex.ToString)

            Throw

        Finally
            ' Release all resources (reduced the server footprint)
            mcmdUpdate.Dispose()
            ' Runs on success and failure of the row loop. Prepared commands are never reused
            ' across calls; each call builds them again.
            mcmdInsert.Dispose()
            mcmdDelete.Dispose()
        End Try
    End Function
#End Region

#Region "Updates"

    ''' <summary>
    ''' Rebuilt by the Prepare methods on every UpdateTable call and disposed in its Finally block.
    ''' </summary>
    Private mcmdUpdate As SqlClient.SqlCommand
    Private mcmdInsert As SqlClient.SqlCommand
    Private mcmdDelete As SqlClient.SqlCommand

    ''' <summary>
    ''' Count of filled slots in the matching parameter array. The array can be one longer than this
    ''' because SIS_MODFLAG is skipped, so loops must use this count, not the array length.
    ''' </summary>
    Private miUpdateFields As Integer
    Private miInsertFields As Integer

    Private mobjaUPDParams() As typeParamColumn
    Private mobjaINSParams() As typeParamColumn
    Private mobjaDELParam As typeParamColumn

    Private Function PrepareUPD(ByVal bPrepare As Boolean,
                                objCurrentTransaction As SqlClient.SqlTransaction) As Boolean

        Dim clsTableSchema As CDBSchema.CDBSchemaTable
        Dim eType As SqlDbType
        Dim iFieldIndex As Integer = 0
        Dim fld As ADODB.Field
        Dim strField As String
        Dim param As SqlClient.SqlParameter
        Dim strComma As String
        Dim strFirst As String
        Dim strFields As String
        strFirst = Nothing
        strComma = Nothing
        strFields = Nothing

        Dim aryFields As New List(Of ADODB.Field)

        mcmdUpdate = New SqlClient.SqlCommand()

        If IsNothing(mclsDBTables) Then
            mclsLog.LogWarn("DBTables collection is nothing, please restart IIS.")
            Exit Function
        End If

        ' Unknown tables leave an empty command, while a known table must contain the PK column.
        clsTableSchema = CType(mclsDBTables.Item(msName), CDBSchema.CDBSchemaTable)
        If clsTableSchema Is Nothing Then Exit Function
        RequireSchemaColumn(clsTableSchema, msPKColumn)


        ' Only fields that are also schema columns take part. Extra recordset columns, such as
        ' display values, are ignored except for the POLCLAIM Comments case below.
        For Each fld In mrsData.Fields

            If clsTableSchema.Columns.Item(fld.Name) IsNot Nothing Then
                aryFields.Add(fld)
            Else
                ' Writes the comment at prepare time, from the current row after the update
                ' filter. Only that row's comment is written, and before any update runs.
                ' PolClaimID must come before Comments in field order for Find to return it;
                ' otherwise the call fails, and the empty Catch ignores the failure.
                If msName.ToUpper = "POLCLAIM" And fld.Name.ToUpper = "COMMENTS" Then
                    Try
                        Dim fldPK As ADODB.Field = aryFields.Find(Function(field) field.Name = "PolClaimID")
                        Dim cmdComment As New SqlClient.SqlCommand("sCLN_ModComment")

                        cmdComment.CommandType = CommandType.StoredProcedure
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@EntityID", 1))
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@ItemID", Convert.ToInt32(fldPK.Value)))
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@ItemType", "L"))
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@Comment", fld.Value))
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", miEmployeeId))
                        cmdComment.Parameters.Add(New SqlClient.SqlParameter("@AutoOpen", 0))
                        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdComment)
                    Catch
                    End Try


                End If

            End If
        Next

        ' Sized for all schema fields, including SIS_MODFLAG if the schema lists it, although that
        ' field never gets a slot.
        ReDim mobjaUPDParams(aryFields.Count - 1)

        For Each fld In aryFields
            strField = fld.Name
            If strField.ToUpper.CompareTo(UPDATE_COMMAND_FIELDNAME) <> 0 Then

                ' The PK goes in the WHERE clause, not the SET list, but it still gets a parameter
                ' below so each row's key is bound.
                If strField.ToLower.CompareTo(msPKColumn.ToLower) <> 0 Then
                    strFields = strFields & strComma & strField & "=@" & strField
                    If Len(strComma) = 0 Then
                        strComma = ","
                    End If
                End If

                ' Size comes from DefinedSize because SqlCommand.Prepare needs an explicit size
                ' for variable-length parameters.
                eType = SQLType(fld.Type)
                Select Case eType
                    ' Numeric types also carry the field's precision so prepared decimal
                    ' parameters keep their declared form.
                    Case SqlDbType.Decimal, SqlDbType.Float, SqlDbType.Money, SqlDbType.SmallMoney
                        param = mcmdUpdate.Parameters.Add("@" & strField, eType, fld.DefinedSize)
                        param.Precision = fld.Precision
                        param.Size = CInt(fld.NumericScale)
                    Case Else
                        param = mcmdUpdate.Parameters.Add("@" & strField, eType, fld.DefinedSize)

                End Select

                mobjaUPDParams(iFieldIndex).objParam = param
                mobjaUPDParams(iFieldIndex).objField = fld

                iFieldIndex += 1
            End If
        Next

        ' Stamps UpdatedTs and UpdatedBy unless UpdatedBy is among the edited fields, UpdatedTs
        ' only when it is not edited either. At least one non-key schema column is needed,
        ' otherwise strFields is Nothing and IndexOf throws.
        If strFields.IndexOf("UpdatedBy") = -1 Then
            ' The outer test is ordinal and case-sensitive and matches anywhere in the SET text,
            ' including inside "@UpdatedBy". For example, with Amount and Status edited and
            ' employee 17: "Amount=@Amount,Status=@Status,UpdatedTs=GetDate(),UpdatedBy=17".
            If Not clsTableSchema.Columns.Item("UpdatedTs") Is Nothing AndAlso strFields.IndexOf("@UpdatedTs", StringComparison.OrdinalIgnoreCase) = -1 Then
                strFields = strFields & strComma & String.Format("{0}=GetDate()", "UpdatedTs")
            End If
            If Not clsTableSchema.Columns.Item("UpdatedBy") Is Nothing Then
                strFields = strFields & strComma & String.Format("{0}={1}", "UpdatedBy", miEmployeeId)

            End If
        End If

        ' Every non-flag schema field was given a slot, including the PK, so this also counts the
        ' WHERE parameter.
        miUpdateFields = iFieldIndex

        ' Name and PK are concatenated into the text; the PK was checked against the schema above.
        strFields = "UPDATE " & msName & " SET " & strFields & " WHERE " & msPKColumn & "=@" & msPKColumn

        With mcmdUpdate
            Try
                ' The transaction must be set on the command, or SqlClient refuses to run it on a
                ' connection that has an open transaction.
                If Not objCurrentTransaction Is Nothing Then .Transaction = objCurrentTransaction
                .CommandType = CommandType.Text
                .Connection = mcnDB
                .CommandText = strFields
                If bPrepare Then
                    .Prepare()
                End If
            Catch exSQL As SqlClient.SqlException
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                                "Name: '{3}'" & vbCrLf &
                                                "PK: '{4}'" & vbCrLf &
                                                "FK: '{5}'" & vbCrLf &
                                                "{6}",
                                                "CDBTableUpdate", "PrepareUPD",
                                                GetParameterReport(mcmdUpdate, ""), GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), exSQL.Message), exSQL)
                ' SqlException is wrapped with the statement kind; UpdateTable's first Catch then
                ' wraps it again.
                Throw New Exception("Error in SQL Prepare for Update", exSQL)
            Catch ex As Exception
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                                   "Name: '{3}'" & vbCrLf &
                                                   "PK: '{4}'" & vbCrLf &
                                                   "FK: '{5}'" & vbCrLf &
                                                   "{6}",
                                                "CDBTableUpdate", "PrepareUPD",
                                                 GetParameterReport(mcmdUpdate, ""), GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), ex.Message), ex)
                Throw

            End Try

        End With
        Return True
    End Function

    Private Function PrepareINS(ByVal bPrepare As Boolean, objCurrentTransaction As SqlClient.SqlTransaction) As Boolean

        Dim clsTableSchema As CDBSchema.CDBSchemaTable
        Dim eType As SqlDbType
        Dim iFieldIndex As Integer = 0
        Dim fld As ADODB.Field
        Dim strField As String
        Dim param As SqlClient.SqlParameter
        Dim strComma As String
        Dim strFields As String
        Dim strValues As String
        strFields = Nothing
        strComma = Nothing
        strValues = Nothing

        Dim aryFields As New List(Of ADODB.Field)

        ' No check on the schema collection here; unlike PrepareUPD, a missing collection fails
        ' here instead of exiting.
        clsTableSchema = mclsDBTables.Item(msName)
        If clsTableSchema Is Nothing Then Exit Function

        ' Created only after the table is found, so an unknown table leaves the command from
        ' before.
        mcmdInsert = New SqlClient.SqlCommand()

        For Each fld In mrsData.Fields

            If clsTableSchema.Columns.Item(fld.Name) IsNot Nothing Then
                aryFields.Add(fld)
            Else
                ' Captures the comment from the current row after the insert filter, so one
                ' comment serves the whole call. A null value fails the cast and leaves the
                ' earlier text.
                If msName.ToUpper = "POLCLAIM" And fld.Name.ToUpper = "COMMENTS" Then
                    Try
                        msComment = CType(fld.Value, String)
                    Catch
                    End Try
                End If

            End If
        Next

        ' Sized for all schema fields; the PK and flag are skipped, so the trailing slots stay
        ' empty and miInsertFields gives the real count.
        ReDim mobjaINSParams(aryFields.Count - 1)

        For Each fld In aryFields
            strField = fld.Name
            If strField.ToLower.CompareTo(msPKColumn.ToLower) <> 0 Then

                If strField.ToUpper.CompareTo(UPDATE_COMMAND_FIELDNAME) <> 0 Then

                    ' strFields holds the @ placeholders and strValues the column names; the names
                    ' are swapped relative to their use.
                    strFields = strFields & strComma & "@" & strField

                    strValues = strValues & strComma & strField

                    If Len(strComma) = 0 Then
                        strComma = ","
                    End If

                    ' Size and precision are set on the insert parameters as on the update
                    ' parameters, so Prepare can be used.
                    eType = SQLType(fld.Type)

                    Select Case eType
                        Case SqlDbType.Decimal, SqlDbType.Float, SqlDbType.Money, SqlDbType.SmallMoney
                            param = mcmdInsert.Parameters.Add("@" & strField, eType, fld.DefinedSize)
                            param.Precision = fld.Precision
                            param.Size = CInt(fld.NumericScale)
                        Case Else
                            param = mcmdInsert.Parameters.Add("@" & strField, eType, fld.DefinedSize)

                    End Select

                    mobjaINSParams(iFieldIndex).objParam = param
                    mobjaINSParams(iFieldIndex).objField = fld

                    iFieldIndex += 1

                End If
            End If
        Next

        ' Number of leading slots that the insert loop binds per row.
        miInsertFields = iFieldIndex

        ' Audit stamps are added only when AddedBy is not among the edited fields, and each
        ' only when its own column is not edited either. Example
        ' with employee 17: "INSERT INTO T (Amount,AddedTs,AddedBy) VALUES
        ' (@Amount,GetDate(),17)".
        If strFields.IndexOf("AddedBy") = -1 Then
            ' The placeholder search ignores case, so an edited AddedTs column keeps its own value
            ' instead of GetDate().
            If Not clsTableSchema.Columns.Item("AddedTs") Is Nothing AndAlso strFields.IndexOf("@AddedTs", StringComparison.OrdinalIgnoreCase) = -1 Then
                strValues = strValues & strComma & "AddedTs"
                strFields = strFields & strComma & "GetDate()"
            End If

            If Not clsTableSchema.Columns.Item("AddedBy") Is Nothing Then
                strValues = strValues & strComma & "AddedBy"
                ' The employee id is written as a literal number, not a parameter.
                strFields = strFields & strComma & miEmployeeId
            End If

            ' Inserts also stamp the Updated columns, so a new row starts with matching added and
            ' updated audit values.
            If Not clsTableSchema.Columns.Item("UpdatedTs") Is Nothing AndAlso strFields.IndexOf("@UpdatedTs", StringComparison.OrdinalIgnoreCase) = -1 Then
                strValues = strValues & strComma & "UpdatedTs"
                strFields = strFields & strComma & "GetDate()"
            End If

            If Not clsTableSchema.Columns.Item("UpdatedBy") Is Nothing AndAlso strFields.IndexOf("@UpdatedBy", StringComparison.OrdinalIgnoreCase) = -1 Then
                strValues = strValues & strComma & "UpdatedBy"
                strFields = strFields & strComma & miEmployeeId
            End If
        End If

        ' The CRLF separates two statements in one batch; the SELECT returns the new key to
        ' ExecuteScalar.
        strFields = "INSERT INTO " & msName & " (" & strValues & ") VALUES (" & strFields & ")" & vbCrLf & _
            "SELECT 'PK' = Scope_Identity()"

        With mcmdInsert
            Try
                If Not objCurrentTransaction Is Nothing Then .Transaction = objCurrentTransaction
                .CommandType = CommandType.Text
                .Connection = mcnDB
                .CommandText = strFields
                If bPrepare Then
                    .Prepare()
                End If
            Catch exSQL As SqlClient.SqlException
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                                "Name: '{3}'" & vbCrLf &
                                                "PK: '{4}'" & vbCrLf &
                                                "FK: '{5}'" & vbCrLf &
                                                "{6}",
                                               "CDBTableUpdate", "PrepareINS",
                                                GetParameterReport(mcmdInsert, ""),
                                                GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), exSQL.Message), exSQL)
                Throw New Exception("Error in SQL Prepare for Insert", exSQL)
            Catch ex As Exception
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                               "Name: '{3}'" & vbCrLf &
                                               "PK: '{4}'" & vbCrLf &
                                               "FK: '{5}'" & vbCrLf &
                                               "{6}",
                                               "CDBTableUpdate", "PrepareINS",
                                               GetParameterReport(mcmdInsert, ""),
                                                GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), ex.Message), ex)
                Throw
            End Try

        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds a single-parameter statement keyed on PKColumn: a real DELETE when HardDelete is set,
    ''' otherwise a soft delete that stamps DeletedDt and sets DeletedInd to 1.
    ''' </summary>
    Private Function PrepareDEL(ByVal bPrepare As Boolean, objCurrentTransaction As SqlClient.SqlTransaction) As Boolean
        Dim fld As ADODB.Field
        Dim strField As String = ""

        mcmdDelete = New SqlClient.SqlCommand()

        Dim clsTableSchema As CDBSchema.CDBSchemaTable = Nothing
        If Not IsNothing(mclsDBTables) Then
            clsTableSchema = CType(mclsDBTables.Item(msName), CDBSchema.CDBSchemaTable)
        End If
        ' Throws when the schema is not loaded, the table is unknown or it has no PK column.
        ' Because this runs for every table, that requirement holds even when no rows are deleted.
        RequireSchemaColumn(clsTableSchema, msPKColumn)

        ' Reading the field by name also requires PKColumn to exist in the recordset.
        fld = CType(mrsData.Fields(msPKColumn), ADODB.Field)
        If mbHardDelete Then
            strField = "DELETE FROM " & msName & " WHERE " & msPKColumn & "=@" & msPKColumn
        Else
            ' Soft delete assumes the table has DeletedDt and DeletedInd columns; they are not
            ' checked against the schema.
            strField = "UPDATE " & msName & " SET DeletedDt = GETDATE(), DeletedInd = 1 WHERE " & msPKColumn & "=@" & msPKColumn
        End If

        ' Typed and sized from the PK field, so the parameter matches how the key is bound in the
        ' update command.
        mobjaDELParam.objParam = mcmdDelete.Parameters.Add("@" & msPKColumn, SQLType(fld.Type), fld.DefinedSize)
        mobjaDELParam.objField = fld

        With mcmdDelete
            Try
                If Not objCurrentTransaction Is Nothing Then .Transaction = objCurrentTransaction
                .CommandType = CommandType.Text
                .Connection = mcnDB
                .CommandText = strField
                If bPrepare Then
                    .Prepare()
                End If
            Catch exSQL As SqlClient.SqlException
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                   "Name: '{3}'" & vbCrLf &
                                   "PK: '{4}'" & vbCrLf &
                                   "FK: '{5}'" & vbCrLf &
                                   "{6}",
                                   "CDBTableUpdate", "PrepareDEL",
                                   GetParameterReport(mcmdDelete, ""),
                                    GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), exSQL.Message), exSQL)
                Throw New Exception("Error in SQL Prepare for Delete", exSQL)
            Catch ex As Exception
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "{2}" & vbCrLf &
                                       "Name: '{3}'" & vbCrLf &
                                       "PK: '{4}'" & vbCrLf &
                                       "FK: '{5}'" & vbCrLf &
                                       "{6}",
                                       "CDBTableUpdate", "PrepareDEL",
                                       GetParameterReport(mcmdDelete, ""),
                                        GetSafeString(Name), GetSafeString(PKColumn), GetSafeString(FKColumn), ex.Message), ex)
                Throw
            End Try

        End With

        Return True
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Maps ADO field types to SqlClient types and throws for kinds that cannot be bound. A type
    ''' not listed returns the enum default, which is SqlDbType.BigInt.
    ''' </summary>
    Private Function SQLType(ByVal eFieldType As ADODB.DataTypeEnum) As SqlDbType

        Select Case eFieldType
            ' Array fields are sent as Image, the largest binary type.
            Case ADODB.DataTypeEnum.adArray  'max in length
                Return SqlDbType.Image
            Case ADODB.DataTypeEnum.adBigInt
                Return SqlDbType.BigInt
            Case ADODB.DataTypeEnum.adBinary
                ' raiserror will be generated if the parameter is too long.
                Return SqlDbType.Binary
            Case ADODB.DataTypeEnum.adBoolean
                Return SqlDbType.Bit
            Case ADODB.DataTypeEnum.adBSTR
                Throw New Exception("'BSTR' Column Type not supported")
            Case ADODB.DataTypeEnum.adChapter
                Throw New Exception("'Chapter' Column Type not supported")
            Case ADODB.DataTypeEnum.adChar
                Return SqlDbType.Char
            Case ADODB.DataTypeEnum.adCurrency
                Return SqlDbType.Money
            ' Date, date-only and time-only fields all bind as DateTime, so a time-only value
            ' carries a date part as well.
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime
                Return SqlDbType.DateTime
            Case ADODB.DataTypeEnum.adDBTimeStamp
                Return SqlDbType.DateTime
            Case ADODB.DataTypeEnum.adDecimal
                Return SqlDbType.Decimal
            Case ADODB.DataTypeEnum.adDouble
                Return SqlDbType.Float
            Case ADODB.DataTypeEnum.adEmpty
                Throw New Exception("'Empty' Column Type not supported")
            Case ADODB.DataTypeEnum.adError
                Throw New Exception("'Error' Column Type not supported")
            Case ADODB.DataTypeEnum.adFileTime
                Throw New Exception("'FileTime' Column Type not supported")
            Case ADODB.DataTypeEnum.adGUID
                Return SqlDbType.UniqueIdentifier
            Case ADODB.DataTypeEnum.adIDispatch
                Throw New Exception("'IDispatch' Column Type not supported")
            Case ADODB.DataTypeEnum.adInteger
                Return SqlDbType.Int
            Case ADODB.DataTypeEnum.adIUnknown
                Throw New Exception("'IUnknown' Column Type not supported")
            Case ADODB.DataTypeEnum.adLongVarBinary
                Throw New Exception("'LongVarBinary' Column Type not supported")
            Case ADODB.DataTypeEnum.adLongVarChar
                Throw New Exception("'LongVarChar' Column Type not supported")
            Case ADODB.DataTypeEnum.adLongVarWChar
                Throw New Exception("'LongVarWChar' Column Type not supported")
            ' Numeric and Decimal both map to Decimal; precision is then copied by the Prepare
            ' methods.
            Case ADODB.DataTypeEnum.adNumeric
                Return SqlDbType.Decimal
            Case ADODB.DataTypeEnum.adPropVariant
                Throw New Exception("'PropVariant' Column Type not supported")
            Case ADODB.DataTypeEnum.adSingle
                Return SqlDbType.Real
            Case ADODB.DataTypeEnum.adSmallInt
                Return SqlDbType.SmallInt
            Case ADODB.DataTypeEnum.adTinyInt
                Return SqlDbType.TinyInt
            Case ADODB.DataTypeEnum.adUnsignedBigInt
                ' Unsigned types map to the signed type of the same width, so values in the upper
                ' half of the unsigned range do not fit.
                Return SqlDbType.BigInt
            Case ADODB.DataTypeEnum.adUnsignedInt
                Return SqlDbType.Int
            Case ADODB.DataTypeEnum.adUnsignedSmallInt
                Return SqlDbType.SmallInt
            Case ADODB.DataTypeEnum.adUnsignedTinyInt
                Return SqlDbType.TinyInt
            Case ADODB.DataTypeEnum.adUserDefined
                Throw New Exception("'UserDefined' Column Type not supported")
            Case ADODB.DataTypeEnum.adVarBinary
                Return SqlDbType.VarBinary
            Case ADODB.DataTypeEnum.adVarChar
                Return SqlDbType.VarChar
            Case ADODB.DataTypeEnum.adVariant
                ' Variant binds as sql_variant, with the value's own type decided at execution.
                Return SqlDbType.Variant
            Case ADODB.DataTypeEnum.adVarNumeric
                Throw New Exception("'VarNumeric' Column Type not supported")
            Case ADODB.DataTypeEnum.adVarWChar
                Return SqlDbType.NVarChar
            Case ADODB.DataTypeEnum.adWChar
                Return SqlDbType.NChar
        End Select

    End Function

    ''' <summary>
    ''' Builds a log report of the SQL text and each parameter's current value. A non-empty
    ''' strExecutingSQL takes the place of the command's own text.
    ''' </summary>
    Private Function GetParameterReport(ByRef cmdTemp As SqlClient.SqlCommand, Optional strExecutingSQL As String = "") As String
        Dim prmTemp As SqlClient.SqlParameter
        Dim bdrReport As New StringBuilder
        ' Only when there is neither a command nor SQL text is the fixed message returned; with
        ' SQL but no command, the report has the text alone.
        If IsNothing(cmdTemp) AndAlso strExecutingSQL.Length = 0 Then
            Return "Command object is nothing."
        End If

        With bdrReport
            .Append("SQL: '")

            If strExecutingSQL.Length = 0 Then
                .Append(cmdTemp.CommandText)
            Else
                .Append(strExecutingSQL)
            End If

            .Append("'")
            .AppendLine()

            If Not IsNothing(cmdTemp) Then
                .Append("Parameters:")
                .AppendLine()

                ' Values are the ones bound most recently, so in UpdateTable they show the row
                ' that failed.
                For Each prmTemp In cmdTemp.Parameters
                    .Append(prmTemp.ParameterName)
                    .Append("='")
                    .Append(prmTemp.Value)
                    .Append("'")
                    .AppendLine()
                Next
            End If

        End With
        Return bdrReport.ToString

    End Function

    ''' <summary>
    ''' Turns a Nothing property into an empty string so String.Format in the log calls always
    ''' receives text.
    ''' </summary>
    Private Function GetSafeString(ByVal strTemp As String) As String
        If IsNothing(strTemp) Then Return String.Empty
        Return strTemp
    End Function

    ''' <summary>
    ''' Guards column names that are concatenated into SQL text. It throws if the schema is missing,
    ''' the name is empty or the column is not in the table, and the message names only the column.
    ''' </summary>
    Private Sub RequireSchemaColumn(ByVal clsTableSchema As CDBSchema.CDBSchemaTable, ByVal strColumn As String)
        If clsTableSchema Is Nothing OrElse String.IsNullOrEmpty(strColumn) OrElse clsTableSchema.Columns.Item(strColumn) Is Nothing Then
            Throw New Exception(String.Format("Column '{0}' not found in table schema", GetSafeString(strColumn)))
        End If
    End Sub

#End Region

#End Region

End Class
