' Serves schedule read and save requests that arrive through the IPhxHandler dispatch, using a
' CRPCBag carried in the third method parameter for both request and reply. HandleCall rebuilds
' the bag, routes by method type to GetSchedule or SaveSchedule, and then serializes whichever bag
' those helpers leave behind. SaveSchedule walks a client recordset row by row, applying deletes
' and upserts through stored procedures on one reused SqlCommand. It then calls GetSchedule, so a
' successful reply ends with the re-read schedule for the enterprise.
Option Explicit On
Option Strict On

Imports PhxLibS
Imports system.Runtime.InteropServices
Imports MelviVan
Imports System.Data.SqlClient
Imports GalbeNia

Public Class CScheduler
	Implements PhxLibS.IPhxHandler
    '------------------------------------------------------------------------------
    ' Scheduled Process
    '------------------------------------------------------------------------------

    Private Const UPDATE_COMMAND_FIELDNAME As String = "SIS_MODFLAG"
	Private Const OBJTYPE As Long = 31000        'object Id for Scheduled Process
	Private Const CLASS_NAME As String = "CScheduler"
	''' <summary>
	''' Set on each HandleCall, and GetSchedule and SaveSchedule reach the database only through its
	''' DatabaseProxy, so the helpers must run after HandleCall has stored the agency.
	''' </summary>
	Private mclsAgency As PhxLibS.CAgency        'Agency object
	Private msState As String                    'PolicyState

	Private Property State() As String
		Get
			Return msState
		End Get
		Set(ByVal Value As String)
			msState = Value
		End Set
	End Property

	''' <summary>
	''' Both helpers take the bag ByRef and may swap it for a new one, so the bag serialized at the
	''' end is the reply rather than the request that was read from Params(2).
	''' </summary>
	Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
		Dim clsParam As New PhxLibS.CPhxParam
		mclsAgency = clsAgency

		Try

			Dim clsMeth As PhxLibS.CPhxMethod = clsMethod

			Dim clsBag As New MelviVan.CRPCBag(CType(clsMeth.Params(2).DeSerializeParamData(True), Byte()))

			Try

				Dim lRet As Long
				Dim lID As Long
				Dim lSaveRet As Long

				Select Case clsMeth.MethodType
                Case enumMethodType.efuncGetSchedule
                    ' The get request carries only the enterprise id, and the bag is replaced
                    ' after reading it so that the reply holds none of the consumed request data.
                    lID = clsBag.GetLong
                    clsBag = New MelviVan.CRPCBag    'reset bag
                    ' GetSchedule's Boolean becomes -1 for True or 0 for False here; the caller
                    ' receives only what GetSchedule writes into the bag.
                    lRet = CLng(GetSchedule(lID, clsBag))

                Case enumMethodType.efuncSaveSchedule
                    lSaveRet = CLng(SaveSchedule(clsBag))

                Case Else

                    ' The reference combines object and method, e.g. ObjType 31 with MethodType 3
                    ' is reported as 31003.
                    Throw New Exception("Not implemented MethodRef: " & ((clsMeth.ObjType * 1000) + clsMeth.MethodType))

                End Select

                clsParam.SerializeRPCBag(clsBag)

                Return clsParam

                'param not serializes before returning.
            Catch ex As Exception
                ' The current bag is serialized into clsParam before the rethrow, whichever helper
                ' was running.
                clsParam.SerializeRPCBag(clsBag)

                Throw New Exception(CLASS_NAME & ": " & ex.Message)
            End Try

        Catch ex As Exception

            ' Exceptions from the inner block are wrapped a second time, so a message M reaches
            ' the caller as "CScheduler: CScheduler: M".
            Throw New Exception(CLASS_NAME & ": " & ex.Message)
        End Try

    End Function


    '-----------------------------------------------------------------------------
    'Retrieve  Information from the Schedule table for a specific Enterprise ID
    '-----------------------------------------------------------------------------
    Private Function GetSchedule(ByVal lEnterpriseID As Long, ByRef clsBag As MelviVan.CRPCBag) As Boolean
        ' On success two entries are appended to the caller's bag: a 0 status, then the recordset.
        ' An exception replaces the bag with status 1, a filler 0 in the recordset's place and the
        ' exception text, and returns False. If the proxy returns Nothing without throwing, the
        ' bag is left untouched and the function returns False by default.
        Dim rsSchedule As ADODB.Recordset = Nothing
        Dim sSql As String

        Try

            ' lEnterpriseID is a Long, so the formatted text holds only digits and an optional
            ' minus sign, e.g. 42 gives "EXEC sSCH_GetSchedule 42".
            sSql = String.Format("EXEC sSCH_GetSchedule {0}", lEnterpriseID)

            rsSchedule = mclsAgency.DatabaseProxy.OpenADORecordset(sSql, True)

            If Not rsSchedule Is Nothing Then

                'Success! No Error
                clsBag.AddLong(0)

                clsBag.AddRecordSet(rsSchedule)

                rsSchedule.Close()
                rsSchedule = Nothing

                Return True

            End If

        Catch ex As Exception

            rsSchedule = Nothing

            ' Starting a new bag drops any entries already added, so a failure reply always has
            ' the layout status, filler, message.
            clsBag = New MelviVan.CRPCBag

            'failure
            clsBag.AddLong(1)

            clsBag.AddLong(0)   'passing a dammy value

            'passing a failure message from exception
            clsBag.AddString(ex.ToString)

            Return False

        End Try

    End Function

    '-----------------------------------------------------------------------------
    'Save data into the Schedule table
    '-----------------------------------------------------------------------------
    Private Function SaveSchedule(ByRef clsBag As MelviVan.CRPCBag) As Boolean

        ' Reads the enterprise id and the recordset of edited rows from the request bag, then
        ' replaces the bag with an empty reply. Flags other than 0, 1 and 2 leave a row untouched.
        ' Any error is rethrown with the full exception text. The Boolean result is always False,
        ' because the function ends with Return Nothing.
        Dim clsCommand As System.Data.SqlClient.SqlCommand
        Dim lEntID As Long
        Dim rsTemp As ADODB.Recordset
        Dim sSql_Update As String = "sSCH_ModifySchedule"
        Dim sSql_Delete As String = "sSCH_DELETESCHEDULE"
        clsCommand = New System.Data.SqlClient.SqlCommand
        Dim iRowCount As Integer
        Dim rdrResults As SqlDataReader

        Try
            lEntID = clsBag.GetLong()
            rsTemp = CType(clsBag.GetRecordSet(), ADODB.Recordset)
            clsBag = New CRPCBag    'the reply, also when no row is modified
            'loop through all the records in the recordset
            Do While rsTemp.EOF = False
               
                ' The same SqlCommand serves every row, so each branch sets its own procedure name
                ' and clears the parameters before adding its own; without Clear, a second row
                ' would add duplicate parameter names.
                Select Case CType(rsTemp.Fields(UPDATE_COMMAND_FIELDNAME).Value, enumDBUpdate)
                    'delete the record
                    Case enumDBUpdate.dbupdDelete
                        With clsCommand
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = sSql_Delete
                            .Parameters.Clear()
                            .Parameters.Add("@SCHSchedulesID", SqlDbType.Int)
                            ' When the field value is Nothing, the parameter is sent without a
                            ' value.
                            If Not rsTemp.Fields("SCHSchedulesID").Value Is Nothing Then
                                .Parameters("@SCHSchedulesID").Value = rsTemp.Fields("SCHSchedulesID").Value
                            End If
                            'send sql to be executed
                           
                            mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)

                        End With
                    Case enumDBUpdate.dbupdUpdate, enumDBUpdate.dbupdInsert
                        With clsCommand
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = sSql_Update
                            .Parameters.Clear()
                            .Parameters.Add("@SCHSchedulesID", SqlDbType.Int)
                            ' A null id is sent as 0, which covers rows the client added that have
                            ' no id yet.
                            If IsDBNull(rsTemp.Fields("SCHSchedulesID").Value) Then
                                .Parameters("@SCHSchedulesID").Value = 0 'new child so no id
                            Else
                                .Parameters("@SCHSchedulesID").Value = rsTemp.Fields("SCHSchedulesID").Value
                            End If
                            .Parameters.Add("@SCHProcessesID", SqlDbType.Int)
                            .Parameters("@SCHProcessesID").Value = rsTemp.Fields("SCHProcessesID").Value
                            .Parameters.Add("@EnterPriseID", SqlDbType.Int)
                            .Parameters("@EnterPriseID").Value = rsTemp.Fields("EnterpriseID").Value
                            .Parameters.Add("@EmployeeID", SqlDbType.Int)
                            .Parameters("@EmployeeID").Value = rsTemp.Fields("EmployeeID").Value
                            .Parameters.Add("@ProcessType", SqlDbType.Bit)
                            ' Null defaults differ by column: ProcessType becomes 1, while
                            ' RecurrenceIndicator and SCHRecurrenceID become 0. Every other column
                            ' is passed as it stands, nulls included.
                            If IsDBNull(rsTemp.Fields("ProcessType").Value) Then
                                .Parameters("@ProcessType").Value = 1
                            Else
                                .Parameters("@ProcessType").Value = rsTemp.Fields("ProcessType").Value
                            End If
                            .Parameters.Add("@StartTime", SqlDbType.DateTime)
                            .Parameters("@StartTime").Value = rsTemp.Fields("StartTime").Value
                            .Parameters.Add("@RecurrenceIndicator", SqlDbType.Bit)
                            If IsDBNull(rsTemp.Fields("RecurrenceIndicator").Value) Then
                                .Parameters("@RecurrenceIndicator").Value = 0
                            Else
                                .Parameters("@RecurrenceIndicator").Value = rsTemp.Fields("RecurrenceIndicator").Value
                            End If
                            .Parameters.Add("@PatternCde", SqlDbType.TinyInt)
                            .Parameters("@PatternCde").Value = rsTemp.Fields("PatternCde").Value
                            .Parameters.Add("@DayFlags", SqlDbType.TinyInt)
                            .Parameters("@DayFlags").Value = rsTemp.Fields("DayFlags").Value
                            .Parameters.Add("@IterationCde", SqlDbType.TinyInt)
                            .Parameters("@IterationCde").Value = rsTemp.Fields("IterationCde").Value
                            .Parameters.Add("@IntervalCde", SqlDbType.TinyInt)
                            .Parameters("@IntervalCde").Value = rsTemp.Fields("IntervalCde").Value
                            .Parameters.Add("@DayNo", SqlDbType.TinyInt)
                            .Parameters("@DayNo").Value = rsTemp.Fields("DayNo").Value

                            .Parameters.Add("@MonthNo", SqlDbType.TinyInt)
                            .Parameters("@MonthNo").Value = rsTemp.Fields("MonthNo").Value
                            .Parameters.Add("@Every", SqlDbType.TinyInt)
                            .Parameters("@Every").Value = rsTemp.Fields("Every").Value
                            .Parameters.Add("@StartDt", SqlDbType.DateTime)
                            .Parameters("@StartDt").Value = rsTemp.Fields("StartDt").Value
                            .Parameters.Add("@EndDt", SqlDbType.DateTime)
                            .Parameters("@EndDt").Value = rsTemp.Fields("EndDt").Value

                            .Parameters.Add("@SCHRecurrenceID", SqlDbType.Int)
                            If IsDBNull(rsTemp.Fields("SCHRecurrenceID").Value) Then
                                .Parameters("@SCHRecurrenceID").Value = 0
                            Else
                                .Parameters("@SCHRecurrenceID").Value = rsTemp.Fields("SCHRecurrenceID").Value
                            End If

                            ' This output value is read only after the Using block disposes the
                            ' reader, because SqlClient fills output parameters once the reader is
                            ' closed.
                            .Parameters.Add("@RowCount", SqlDbType.Int)
                            .Parameters("@RowCount").Direction = ParameterDirection.Output

                            ' send sql command to be executed
                            rdrResults = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
                            Using rdrResults
                                ' The reply bag is rebuilt for each upserted row, so after the
                                ' loop it holds only the Booleans of the last insert or update
                                ' row, and delete rows leave it alone. E.g. rows flagged 0, 2, 1
                                ' leave the third row's Booleans, followed by GetSchedule's 0 and
                                ' recordset.
                                clsBag = New CRPCBag

                                Do While rdrResults.Read
                                    clsBag.AddBoolean(rdrResults.GetBoolean(0))
                                Loop
                            End Using

                            iRowCount = CInt(.Parameters("@RowCount").Value)

                        End With
                End Select
                rsTemp.MoveNext()

            Loop
            ' This appends to the reply rather than replacing it. If the re-read throws,
            ' GetSchedule swaps in its failure bag instead.
            GetSchedule(lEntID, clsBag)
            rsTemp = Nothing
        Catch ex As Exception
            Throw New Exception("CScheduler.SaveSchedule: Error saving Schedule:" & ControlChars.CrLf & ex.ToString)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Values the client stores in SIS_MODFLAG; update and insert share one stored procedure path
    ''' in SaveSchedule.
    ''' </summary>
    Public Enum enumDBUpdate
        dbupdUpdate = CShort(0)
        dbupdInsert = CShort(1)
        dbupdDelete = CShort(2)
    End Enum

    ''' <summary>
    ''' MethodType values HandleCall accepts; any other value raises the not-implemented exception.
    ''' </summary>
    Private Enum enumMethodType
        efuncGetSchedule = 1
        efuncSaveSchedule = 2
    End Enum

End Class
