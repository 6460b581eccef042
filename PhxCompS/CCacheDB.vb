Option Explicit On
Option Strict Off

Imports System.Data.SqlClient

''' <summary>
''' Serves cached lookup data, either as recordsets run against the agency database or as files
''' read from the server. The agency is replaced on every HandleCall, so all reads go to the
''' agency of the current request.
''' </summary>
Public Class CCacheDB
    Implements PhxLibS.IPhxHandler

    ''' <summary>
    ''' Clients send these MethodType codes. Values run from 1 in declaration order, so
    ''' inserting a member renumbers every later code.
    ''' </summary>
    Private Enum enumMethodType
        'General table functions
        efuncGetCacheDBItem = 1
        efuncMarkItemUpdated
        efuncGetCacheDBDefinition
        efuncGetCacheItemDefinition
    End Enum

    Private Const OBJTYPE As Integer = 10000
    Private Const CLASS_NAME As String = "CCacheDB"

    Private Const PROC_UPDATE_TS As String = "sSYS_CacheDBUpdateTS"

    Dim mclsLog As New MelviVan.CLog(Me.GetType)
    Dim mclsAgency As PhxLibS.CAgency
    Dim miEmployeeId As Integer
    Dim msTableList As String


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Initializes a new class instance.
    ''' </summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Initializes a new class instance and sets the name of the agency.
    ''' </summary>
    ''' <param name="clsAgency"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency)
        mclsAgency = clsAgency
    End Sub

    ''' <summary>
    ''' Holds the first request parameter. After a CacheDB item is served, it is written back
    ''' into that parameter. Every other method clears the parameter to an empty string.
    ''' </summary>
    Private Property State() As String
        Get
            Return msTableList
        End Get
        Set(ByVal Value As String)
            msTableList = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: HandleCall
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Deserializes parameters and calls the appropriate member to handle the 
    '''     functionality of the called MethodRef.  The methodRef of this CacheDB Object is defined:
    '''     1.  The name of the agency of the current request (VARCHAR(60))
    '''     2.  The ID of the employee making the request (iEmployeeID) -- may be zero.
    '''     3.  The type of query desired:
    '''         A.  CacheDB Definition 
    '''         B.  CacheDB Item Definition 
    '''         C.  CacheDB Item
    '''         D.  Mark item updated
    ''' </summary>
    ''' <param name="bytaPhxReq"></param>
    ''' <param name="clsCommandInfo"></param>
    ''' <param name="clsAgency"></param>
    ''' <param name="iEmployeeId"></param>
    ''' <returns>PHX Parameter set for communication to the dll</returns>
    ''' <remarks>
    '''     This function is based on the 
    '''     Expert One-on-One Visual Basic .NET Business Objects, Apress
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsCommandInfo As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall

        Dim clsPhxParam As New PhxLibS.CPhxParam, sAgencyCheck As String, sLogString As String = ""
        Dim oResult As Object
        Dim sCacheItem As String
        Dim iCacheSourceType As Byte
        Dim clsMeth As PhxLibS.CPhxMethod

        mclsAgency = clsAgency
        Try
            clsMeth = clsCommandInfo

            'The first parameter is expected to be the state key
            sLogString = " fetching state key."
            ' This is read before dispatch for every method type. A request without a first
            ' parameter fails here and is logged as failing while fetching the state key.
            State = CStr(clsMeth.Params(1).DeSerializeParamData(False))

            Select Case clsMeth.MethodType

                Case enumMethodType.efuncGetCacheDBItem

                    ' { iEntityID, BranchID, iEmployeeId, LastAccessDate, bytaSecureBytes,  sAgencyName, sCacheItem }
                    'The sixth parameter is expected to be the name of the agency; this should match the name 
                    'of the currently running code.
                    sAgencyCheck = CStr(clsMeth.Params(5).DeSerializeParamData(False))
                    ' The names are compared case-insensitively with the invariant culture. A
                    ' mismatch stops the call before any database or file read.
                    If sAgencyCheck.ToLowerInvariant <> clsAgency.AgencyName.ToLowerInvariant Then
                        Throw New InvalidOperationException("CacheDB Call Routing Error: Expected Agency '" & sAgencyCheck & "', got '" & clsAgency.AgencyName & "'")
                    End If

                    sLogString = " getting CacheDB item."

                    'Run the function that will locate the desired item
                    oResult = GetCacheDBItem(CInt(clsMeth.Params(2).DeserializeParamData(False)),
                                             CInt(clsMeth.Params(3).DeserializeParamData(False)),
                                             CStr(clsMeth.Params(4).DeserializeParamData(False)),
                                           iCacheSourceType)
                    ' The serializer must match what GetCacheDBItem returned: 3 is an ADODB
                    ' recordset, and 1, 2 and 4 are a byte array. Any other code, including 0,
                    ' means Nothing came back, so the call fails.
                    Select Case iCacheSourceType
                        Case 3
                            sLogString = " serializing a recordset param."
                            clsPhxParam.SerializeRecordsetParam(oResult)
                        Case 1, 2, 4
                            sLogString = " serializing a binary param."
                            clsPhxParam.SerializeBinaryParam(oResult)
                        Case Else
                            sLogString = " CacheDB data type of '" & iCacheSourceType.ToString & "' was not expected."
                            ' The reported reference is ObjType * 1000 + MethodType, so
                            ' ObjType 10 with method 1 gives 10001.
                            Throw New Exception("Not implemented MethodRef: " & CStr(clsMeth.ObjType * 1000 + clsMeth.MethodType))
                    End Select

                    ' This is only reached after the payload is serialized, so the state is
                    ' echoed back only on success.
                    clsMeth.Params(1).SerializeStringParam(State)

                Case enumMethodType.efuncMarkItemUpdated
                    'Command Info Parameters:
                    'The third parameter should be the name of the cache item to update
                    sLogString = " fetching cache item to update."
                    sCacheItem = CStr(clsMeth.Params(2).DeSerializeParamData(False))

                    ' The State text here is only a progress note. The first parameter is
                    ' cleared below whatever it holds.
                    State = " marking " & sCacheItem & " as updated"
                    MarkItemUpdated(sCacheItem)

                    State = " calling serialize integer for  " & sCacheItem & " result"
                    ' Success is always the integer 1. A failure surfaces as an exception,
                    ' never as another value.
                    clsPhxParam.SerializeIntegerParam(1)
                    clsMeth.Params(1).SerializeStringParam("")

                Case enumMethodType.efuncGetCacheDBDefinition

                    clsPhxParam.SerializeRecordsetParam(GetCacheDBDefinition)
                    clsMeth.Params(1).SerializeStringParam("")

                Case enumMethodType.efuncGetCacheItemDefinition

                    clsPhxParam.SerializeRecordsetParam( _
                                GetCacheItemDefinition(CStr(clsMeth.Params(2).DeSerializeParamData(False))))
                    clsMeth.Params(1).SerializeStringParam("")

                Case Else

                    Throw New Exception("Not implemented MethodRef: " & CStr(clsMeth.ObjType * 1000 + clsMeth.MethodType))
            End Select

            Return clsPhxParam

        Catch exc As Exception

            ' Only the message travels back to the client. The full exception, with the step
            ' recorded in sLogString, stays in the server log.
            mclsLog.LogError("CCacheDB.HandleCall Exception thrown while " & sLogString, exc)
            Throw New Exception("CCacheDB: " & exc.Message)

        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: GetCacheDBItem
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the item from CacheDB and return it as Data Type.  In the event the 
    ''' item is location, it is executed against the database unit.
    ''' </summary>
    ''' <param name="sCacheItemName">Combined name of view (View Name denoted to gain data) and the item to get.</param>
    ''' <param name="iEntityId">The ID associated with the data</param>
    ''' <param name="iEmployeeID">The employee making the request</param>
    ''' <param name="iDataType">The Server Data Type</param>
    ''' <returns>Recordset or Binary data type</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetCacheDBItem(ByVal iEntityID As Integer,
                                   ByVal iEmployeeID As Integer,
                                   ByVal sCacheItemName As String,
                                   ByRef iDataType As Byte) As Object

        ' Returns an ADODB.Recordset for type 3, a Byte() for types 1, 2 and 4, and Nothing
        ' for any other type. iDataType is written only when the source row exists.
        Dim dr As IDataReader,
            sDBName As String,
            sItemName As String,
            sSQL As String,
            sCacheSource As String = "",
            sFmtExpr As String = String.Empty
        Dim cmdSource As SqlCommand

        'Strip the DB name and item name
        sDBName = GetDBName(sCacheItemName)
        sItemName = GetItemName(sCacheItemName)
        ' Rejects names with an empty half, such as ":States" or "Lookup:".
        If Len(sDBName) = 0 Or Len(sItemName) = 0 Then _
                            Throw New Exception("Unable to parse cache item name (" & sCacheItemName & ")")


        'Get the item type and source pattern
        Try
            sSQL = "EXEC sSYS_CacheDBGetItemSource @DBName, @ItemName"

            cmdSource = New SqlCommand(sSQL)
            cmdSource.Parameters.AddWithValue("@DBName", sDBName)
            cmdSource.Parameters.AddWithValue("@ItemName", sItemName)

            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSource)
            Using dr
                ' Only the first row is read: column 0 is the type byte and column 1 is the
                ' source text. With no row, the source stays empty and the type stays
                ' unchanged.
                If dr.Read Then
                    iDataType = dr.GetByte(0)

                    sCacheSource = dr.GetString(1)
                End If
            End Using

            ' A source starting with "EXEC sSYS_Lookup", in any case, is rebuilt from the item
            ' name, keeping only @EntityID. For example, item "States_old " becomes "Exec
            ' [sSYS_LookupTables_states]". The closing bracket is doubled so the name stays
            ' one bracketed identifier.
            If sCacheSource.StartsWith("EXEC sSYS_Lookup", StringComparison.InvariantCultureIgnoreCase) Then
                sFmtExpr = "Exec [sSYS_LookupTables_" & sItemName.ToLower.Replace("_old", String.Empty).TrimEnd().Replace("]", "]]") & "]"
                ' This match is case-sensitive, so "@entityid" would not be carried over.
                If sCacheSource.Contains("@EntityID") Then
                    sFmtExpr = sFmtExpr & " @EntityID"
                End If
                sCacheSource = sFmtExpr
            End If

            'return the item in serialized format
            Select Case iDataType
                Case 3 'Recordset
                    ' Replace here is case-sensitive. With entity 42, "... @EntityID" becomes
                    ' "... @EntityID = 42". @EmployeeID is handled the same way.
                    sCacheSource = Replace(sCacheSource, "@EntityID", "@EntityID = " & iEntityID)
                    sCacheSource = Replace(sCacheSource, "@EmployeeID", "@EmployeeID = " & iEmployeeID)
                    Return getRecordset(sCacheSource)

                Case 1, 2, 4    ' File, bin. Hash or  BI structure
                    ' For these types the source is a server file path, and placeholders are
                    ' not substituted.
                    Return getServerFile(sCacheSource)
                Case Else
                    'Do nothing -- an undefined type was requested
                    Return Nothing
            End Select

        Catch exc As Exception
            'Item was not located
            mclsLog.LogError("Unable to locate CacheDB Source -- " & sCacheItemName, exc)
            ' The original exception type is lost. Callers see only this message, which
            ' carries the item name and the inner message.
            Throw New Exception("Unable to locate CacheDB Source -- " & sCacheItemName & vbCrLf & exc.Message)
        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: getRecordset
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the requested data and returns it as a recordset.
    ''' </summary>
    ''' <param name="sSQL">The SQL script to run</param>
    ''' <returns>The Recordset specified by the SQL Script</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function getRecordset(ByVal sSQL As String) As ADODB.Recordset

        Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: getServerFile
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the requested file
    ''' </summary>
    ''' <param name="sSource">The filename (and path) of the desired file.</param>
    ''' <returns>The requested file as byte array</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function getServerFile(ByVal sSource As String) As Byte()

        Dim clsFile As New PhxLibS.CServerFile(mclsAgency)

        Return clsFile.ReadFile(sSource)


    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: MarkItemUpdated
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Marks the cache as being refreshed on the server
    ''' </summary>
    ''' <param name="sCacheItemName">Item to refresh</param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub MarkItemUpdated(ByVal sCacheItemName As String)

        Dim cmdObj As SqlCommand,
            sDBName As String,
            sItemName As String,
            sMsg As String


        'Strip out the DBName and Item Name
        Try
            sDBName = GetDBName(sCacheItemName)
            sItemName = GetItemName(sCacheItemName)
        Catch exc As Exception
            sMsg = String.Format("Unable to parse cache item name ({0}. The exception has been logged on the server.", sCacheItemName)
            mclsLog.LogError(sMsg, exc)
            Throw New Exception(sMsg)
        End Try

        ' Both halves must still be non-empty. "Lookup:" parses without error but is rejected
        ' here.
        If Len(sDBName) = 0 Or Len(sItemName) = 0 Then
            sMsg = String.Format("Unable to parse cache item name ({0}", sCacheItemName)
            mclsLog.LogError(sMsg)
            Throw New Exception(sMsg)
        End If

        'Mark the item as updated
        Try
            cmdObj = New SqlCommand(PROC_UPDATE_TS)
            ' PROC_UPDATE_TS is a procedure name, not SQL text, so it runs as a stored
            ' procedure.
            cmdObj.CommandType = CommandType.StoredProcedure

            With cmdObj
                .Parameters.AddWithValue("@DBName", sDBName)
                .Parameters.AddWithValue("@ItemName", sItemName)
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdObj)
        Catch exc As Exception
            sMsg = String.Format("{0}.MarkItemUpdated: Error setting timestamp for cache ({1}). The exception has been logged on the server.", CLASS_NAME, sCacheItemName)
            mclsLog.LogError(sMsg, exc)
            Throw New Exception(sMsg)
        End Try

    End Sub


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: GetCacheDBDefinition
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get all of the definitions about the CacheDB that is populated on the server
    ''' </summary>
    ''' <returns>Recordset of all items in CacheDB</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    <CLSCompliant(False)> Public Function GetCacheDBDefinition() As ADODB.Recordset

        Dim mCmd As New SqlCommand, dr As IDataReader
        Dim sPhase As String = String.Empty

        'Find the recordset and return it (in packaged delimited format)
        Try
            With mCmd
                sPhase = "Building command object"
                .CommandText = "sSYS_CacheDBDefinition"
                .CommandType = CommandType.StoredProcedure
            End With

            sPhase = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(mCmd)
            ' The converter reads from the open reader. Using disposes the reader only after
            ' the recordset has been built for Return.
            Using dr
                sPhase = "converting to ADO classic recordset"
                Return MelviVan.CADOConverter.DataReaderToRecordset(dr)
            End Using
        Catch exc As Exception
            ' exc.ToString carries the stack trace into the message. Nothing is logged here,
            ' so the caller's log is the only record.
            Throw New Exception("CCacheDB.GetCacheDBDefinition: Unable to retrieve cache DB Definition:" & Chr(13) & Chr(10) _
                          & exc.ToString)
        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: GetCacheItemDefinition
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the Definition about the specific CacheDB item
    ''' </summary>
    ''' <returns>Recordset of the CacheDB Item specified</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    <CLSCompliant(False)> Public Function GetCacheItemDefinition(ByVal strItemName As String) As ADODB.Recordset

        Dim mCmd As New SqlCommand, dr As IDataReader
        Dim sPhase As String = String.Empty

        'Find the recordset and return it (in packaged delimited format)
        Try
            With mCmd
                sPhase = "Building command object"
                .CommandText = "sSYS_CacheDBItemDefinition"
                .CommandType = CommandType.StoredProcedure
                ' The item name is sent in @DBName. SqlClient cuts input values to the
                ' declared size, so names longer than 20 characters arrive truncated.
                .Parameters.Add("@DBName", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = strItemName
            End With

            sPhase = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(mCmd)
            Using dr
                sPhase = "converting to ADO classic recordset"
                Return MelviVan.CADOConverter.DataReaderToRecordset(dr)
            End Using
        Catch exc As Exception
            Throw New Exception("CCacheDB.GetCacheItemDefinition: Unable to retrieve cache Item Definition:" & Chr(13) & Chr(10) _
                        & exc.ToString)
        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: getDBName
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Extract the DB Name from a concatenated string assuming it is of the 
    ''' following format: DBName:ItemName 
    ''' </summary>
    ''' <param name="sCombinedString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetDBName(ByVal sCombinedString As String) As String

        ' Returns the text before the first colon, so "Lookup:States:Old" gives "Lookup". With
        ' no colon, InStr returns 0 and Left gets length -1, which throws ArgumentException.
        Return Left(sCombinedString, InStr(sCombinedString, ":") - 1)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' Class		: CCacheDB
    ''' Function	: getItemName
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Extract the item name from a concatenated string assuming it is of the 
    ''' following format: DBName:ItemName 
    ''' </summary>
    ''' <param name="sCombinedString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetItemName(ByVal sCombinedString As String) As String

        ' Returns the text after the first colon, so "Lookup:States:Old" gives "States:Old".
        ' With no colon, the whole string comes back.
        Return Mid(sCombinedString, InStr(sCombinedString, ":") + 1)

    End Function
End Class
