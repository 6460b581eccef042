''' <summary>
''' Static helpers that read one named column of the current row from either an ADODB Recordset or a
''' SqlDataReader and turn a database null into a default: False, 0, an empty string, or Nothing for
''' dates, which is Date.MinValue. Recordset overloads convert with CBool, CByte, CDate, CDec, CInt,
''' CShort or CStr, so compatible types are coerced. Reader overloads resolve the name with
''' GetOrdinal and use the typed getter, which throws unless the column already has that type. The
''' caller must position the row first.
''' </summary>
Public Class CData
    <CLSCompliant(False)> _
    Public Shared Function GetBoolean(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Boolean
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return False
        Else
            Return CBool(oVal)
        End If
    End Function
    Public Shared Function GetBoolean(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Boolean
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return False
            Else
                Return .GetBoolean(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetByte(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Byte
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return 0
        Else
            Return CByte(oVal)
        End If
    End Function
    Public Shared Function GetByte(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Byte
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return 0
            Else
                Return .GetByte(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetDate(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Date
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return Nothing
        Else
            Return CDate(oVal)
        End If
    End Function
    Public Shared Function GetDate(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Date
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return Nothing
            Else
                Return .GetDateTime(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetDecimal(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Decimal
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return 0
        Else
            Return CDec(oVal)
        End If
    End Function
    Public Shared Function GetDecimal(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Decimal
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return 0
            Else
                Return .GetDecimal(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetInteger(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Integer
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return 0
        Else
            Return CInt(oVal)
        End If
    End Function
    Public Shared Function GetInteger(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Integer
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return 0
            Else
                Return .GetInt32(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetShort(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As Short
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return 0
        Else
            Return CShort(oVal)
        End If
    End Function
    Public Shared Function GetShort(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As Short
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return 0
            Else
                Return .GetInt16(nFieldIndex)
            End If
        End With
    End Function
    <CLSCompliant(False)> _
    Public Shared Function GetString(ByVal rsRecordset As ADODB.Recordset, ByVal sFieldName As String) As String
        Dim oVal As Object

        oVal = rsRecordset.Fields(sFieldName).Value


        If IsDBNull(oVal) Then
            Return ""
        Else
            Return CStr(oVal)
        End If
    End Function
    Public Shared Function GetString(ByVal rdrReader As SqlClient.SqlDataReader, ByVal sFieldName As String) As String
        With rdrReader
            Dim nFieldIndex As Integer

            nFieldIndex = .GetOrdinal(sFieldName)
            If .IsDBNull(nFieldIndex) Then
                Return ""
            Else
                Return .GetString(nFieldIndex)
            End If
        End With
    End Function
End Class
