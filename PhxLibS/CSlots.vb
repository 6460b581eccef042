' Holds an agency's license slots. LoadSlots reads them through the agency's DatabaseProxy,
' SaveSlots rewrites them in one transaction, and RPCData packs or unpacks them for transport.
' Agency must be set first: the database methods return False without it, and IsSlotAvailable
' reads its license counts. Add accepts a slot only while the count is below the licensed number,
' whereas LoadSlots and the RPCData setter fill the collection without that check.
Imports System.Security.Cryptography
Imports System.threading
Imports MelviVan

Public Class CSlots

#Region " Database methods for CLickey collection "

    Private Const CLASS_NAME As String = "CSlots"
    Private Const SP_CLEAR_LICKEYS As String = "sSYS_LicenseClearKeys"
    Private Const SP_ADD_LICKEY As String = "sSYS_LicenseAddKey"
    Private Const SP_LOAD_LICKEYS As String = "sSYS_LicenseLoadKeys"

    ''' <summary>
    ''' A VB Collection, so items are numbered from 1.
    ''' </summary>
    Private mcolSlots As New Collection
    Private mclsAgency As CAgency

    ''' <summary>
    ''' Rows are appended to whatever the collection already holds. Returns False with no agency and
    ''' True after reading; any database error is rethrown wrapped.
    ''' </summary>
    Friend Function LoadSlots() As Boolean

        Dim slot As CSlot
        Dim sStationCode As String
        Dim sRoamingStationCode As String
        Dim sMachineName As String
        Dim sRoamingName As String
        Dim sValue As String
        Dim nID As Integer
        Dim nSlotNo As Int16

        'exit if the agency has not been set
        If (mclsAgency Is Nothing) Then
            Return False
        End If

        'load the slots from the database
        Try

            Dim oSqlCommand As New SqlClient.SqlCommand(SP_LOAD_LICKEYS)
            oSqlCommand.CommandType = CommandType.StoredProcedure

            Using oReader As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(oSqlCommand)


                ' Column ordinals are looked up once, after the first row proves there is data;
                ' the Do...Loop While then handles that row before reading the next. An empty
                ' result leaves the collection unchanged.
                If (oReader.Read()) Then

                    Dim nKeyIDIndex As Integer = oReader.GetOrdinal("LicKeyID")
                    Dim nSlotNoIndex As Integer = oReader.GetOrdinal("SlotNo")
                    Dim nStationCodeIndex As Integer = oReader.GetOrdinal("StationCode")
                    Dim nRoamingStationCodeIndex As Integer = oReader.GetOrdinal("RoamingStationCode")
                    Dim nMachineNameIndex As Integer = oReader.GetOrdinal("MachineName")
                    Dim nRoamingNameINdex As Integer = oReader.GetOrdinal("RoamingName")
                    Dim nValueIndex As Integer = oReader.GetOrdinal("Value")

                    Do
                        ' NULL columns fall back to defaults: -1 for the key ID and slot number,
                        ' and an empty string for text.
                        nID = GetReaderInt32(oReader, nKeyIDIndex, -1)
                        nSlotNo = CShort(GetReaderInt16(oReader, nSlotNoIndex, -1))
                        sStationCode = GetReaderString(oReader, nStationCodeIndex, "")
                        sRoamingStationCode = GetReaderString(oReader, nRoamingStationCodeIndex, "")
                        sMachineName = GetReaderString(oReader, nMachineNameIndex, "")
                        sRoamingName = GetReaderString(oReader, nRoamingNameINdex, "")
                        sValue = GetReaderString(oReader, nValueIndex, "")

                        slot = New CSlot(nID, nSlotNo, sStationCode, sRoamingStationCode, sMachineName, sRoamingName, sValue)

                        mcolSlots.Add(slot)
                    Loop While (oReader.Read())
                End If
            End Using

        Catch ex As Exception
            Debug.WriteLine(".LoadSlots: Error retrieving slot information: " & ex.ToString)

            Throw New Exception("CSlots.LoadSlots: " & ex.ToString)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' The three readers share one rule: a NULL column returns the caller's default instead of
    ''' letting the typed getter throw.
    ''' </summary>
    Private Function GetReaderString(ByVal drReader As SQLClient.SqlDataReader, ByVal nColIndex As Integer, ByVal sDefault As String) As String

        If (drReader.IsDBNull(nColIndex) = True) Then
            Return sDefault
        End If

        Return drReader.GetString(nColIndex)

    End Function

    Private Function GetReaderInt16(ByVal drReader As SQLClient.SqlDataReader, ByVal nColIndex As Integer, ByVal nDefault As Integer) As Integer

        If (drReader.IsDBNull(nColIndex) = True) Then
            Return nDefault
        End If

        Return drReader.GetInt16(nColIndex)

    End Function

    Private Function GetReaderInt32(ByVal drReader As SQLClient.SqlDataReader, ByVal nColIndex As Integer, ByVal nDefault As Integer) As Integer

        If (drReader.IsDBNull(nColIndex) = True) Then
            Return nDefault
        End If

        Return drReader.GetInt32(nColIndex)

    End Function
#End Region

#Region " Methods to check slot availability/validity "

    Public Function IsSlotAvailable() As Boolean

        Dim lAvailableSlots As Long

        ' A non-empty license key code selects License.Licenses; otherwise the CD key count
        ' applies. With 5 licenses, 4 slots leave room and 5 do not.
        If Len(mclsAgency.License.KeyCode) > 0 Then
            lAvailableSlots = mclsAgency.License.Licenses
        Else
            lAvailableSlots = mclsAgency.CDKey.Licenses
        End If

        Return (mcolSlots.Count < lAvailableSlots)

    End Function

#End Region

#Region " Properties for the colleciton "

    Public Property Agency() As CAgency
        Get
            Return mclsAgency
        End Get
        Set(ByVal Value As CAgency)
            mclsAgency = Value
        End Set
    End Property

    Default Public ReadOnly Property Slot(ByVal l As Long) As CSlot
        Get
            If (mcolSlots.Count > l) Then
                Return DirectCast(mcolSlots(l), CSlot)
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region " Methods for the collection "

    ''' <summary>
    ''' Returns False without adding when every licensed slot is already taken.
    ''' </summary>
    Public Function Add(ByVal clsSlot As CSlot) As Boolean

        If (IsSlotAvailable() = False) Then
            Return False
        End If

        mcolSlots.Add(clsSlot)

        Return True

    End Function

    Public Function Remove(ByVal index As Integer) As Boolean

        If (mcolSlots.Count > index) Then
            mcolSlots.Remove(index)
            Return True
        End If

        Return False

    End Function

    Friend Function SaveSlots() As Boolean

        Dim clsDB As CDatabase
        Dim slot As CSlot

        If mclsAgency Is Nothing Then
            Return False
        End If

        clsDB = Nothing

        ' Clearing and re-adding run in one transaction, so a failure partway rolls back to the
        ' previous rows rather than leaving the table empty or half written.
        Try

            'begin a transaction
            clsDB = mclsAgency.DatabaseProxy.BeginTransaction("LicenseKeyUpdateTransaction")

            'clear all of the keys from the database
            Dim oClearSqlCommand As New SqlClient.SqlCommand(SP_CLEAR_LICKEYS)
            oClearSqlCommand.CommandType = CommandType.StoredProcedure
            clsDB.ExecuteNonQuery(oClearSqlCommand)

            'add the keys to the database
            For Each slot In mcolSlots
                Dim oAddSqlCommand As New SqlClient.SqlCommand(SP_ADD_LICKEY)
                oAddSqlCommand.CommandType = CommandType.StoredProcedure

                With oAddSqlCommand.Parameters
                    .AddWithValue("@LicKeyID", slot.LicenseID)
                    .AddWithValue("@SlotNo", slot.SlotNo)
                    ' Blank or whitespace-only station codes are stored as NULL; machine and
                    ' roaming names are passed as they are.
                    .AddWithValue("@StationCode", NullIfEmpty(slot.FixedCode))
                    .AddWithValue("@RoamingStationCode", NullIfEmpty(slot.RoamingCode))
                    .AddWithValue("@MachineName", slot.FixedName)
                    .AddWithValue("@RoamingName", slot.RoamingName)
                    .AddWithValue("@Value", slot.Lickey.KeyCode)
                End With
                clsDB.ExecuteNonQuery(oAddSqlCommand)

            Next
            clsDB.CommitTransaction()

        Catch ex As Exception

            ' A rollback error is swallowed so that the exception which caused the failure is the
            ' one rethrown.
            Try
                If Not (clsDB Is Nothing) Then
                    clsDB.RollbackTransaction()
                End If
            Catch ex1 As Exception
                Debug.WriteLine("CSlots.SaveSlots: ignoring error resulting from attempt to roll back transaction.")
            End Try

            Throw New Exception("CSlots.SaveSlots: Error saving new slot information." & vbNewLine & ex.ToString)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Trim makes "   " count as empty, so it maps to DBNull.Value just like "".
    ''' </summary>
    Private Function NullIfEmpty(ByVal sCode As String) As Object

        If Trim(sCode) = "" Then
            Return DBNull.Value
        Else
            Return sCode
        End If

    End Function

#End Region

#Region " RPC facilities "

    Public Property RPCData() As CRPCBag
        Get

            Dim rpcbag As New CRPCBag
            Dim slot As CSlot

            ' The layout is the count as a Short, followed by one property bag per slot in
            ' collection order; the setter reads the same order back.
            rpcbag.AddInteger(CType(mcolSlots.Count, Short))

            For i As Int32 = 1 To mcolSlots.Count
                slot = DirectCast(mcolSlots.Item(i), CSlot)
                rpcbag.AddPropertyBag(slot.RPCData)
            Next

            Return rpcbag

        End Get
        Set(ByVal Value As CRPCBag)

            ' Discards the current slots and rebuilds them from the bag, without the license check
            ' that Add applies.
            mcolSlots = New Collection

            Dim nCount As Int32

            nCount = Value.GetInteger

            For i As Int32 = 1 To nCount
                Dim slot As New CSlot(Value.GetPropertyBag())
                mcolSlots.Add(slot)
            Next
        End Set
    End Property
#End Region

End Class
