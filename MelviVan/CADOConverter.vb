' Converts ADO.NET data readers into classic ADO Recordsets, and moves Recordsets to and from XML
' strings and ADTG byte arrays. DataReaderToRecordset builds a disconnected Recordset's fields
' from the reader's schema table, using AdjustFieldProperties to map each type name to an ADO
' type, size, precision and nullability, and then copies every row. Each persistence method goes
' through a randomly named file in the system temp folder, because Recordset Save and Open work on
' file paths. That file is deleted afterwards, and a failed delete is only logged.
' DataReaderToRecordsetXml chains the reader conversion with RecordsetToXml.
Imports ADODB

Public Class CADOConverter

    Private Shared sclsLog As New CLog(GetType(CADOConverter))
    ''' <summary>
    ''' Reads the reader to its end, so the caller cannot read those rows again; the returned
    ''' Recordset sits on its first record when it has any.
    ''' </summary>
    Public Shared Function DataReaderToRecordset(clsReader As IDataReader) As Recordset
        Dim bAllowNulls As Boolean
        Dim clsRS As New Recordset
        Dim dtbSchema As DataTable = clsReader.GetSchemaTable
        For Each clsSchemaRow As DataRow In dtbSchema.Select
            Dim sName As String = clsSchemaRow("ColumnName")
            Dim objType As Object = clsSchemaRow("DataType")
            Dim sTypeName As String = clsSchemaRow("DataTypeName")
            Dim iSize As Integer = clsSchemaRow("ColumnSize")
            Dim iPrecision As Integer = clsSchemaRow("NumericPrecision")
            Dim iScale As Integer = clsSchemaRow("NumericScale")
            bAllowNulls = clsSchemaRow("AllowDBNull")
            Dim eType As ADODB.DataTypeEnum
            Dim iADOSize As Integer
            Dim iADOPrecision As Integer
            Dim iADOScale As Integer
            Dim eADOAttribs As FieldAttributeEnum
            ' For example, "decimal" with precision 18 and scale 2 comes back as adDecimal with
            ' size 0, precision 18 and scale 2, so the block below applies them.
            AdjustFieldProperties(sTypeName, iSize, iPrecision, iScale, bAllowNulls, eType, iADOSize, iADOPrecision, iADOScale, eADOAttribs)
            clsRS.Fields.Append(sName, eType, iADOSize, eADOAttribs)
            ' Only decimal and numeric leave a nonzero precision, and it is set after Append
            ' because Append takes no precision argument.
            If iADOPrecision > 0 Then
                clsRS.Fields(sName).Precision = iADOPrecision
                clsRS.Fields(sName).NumericScale = iADOScale
            End If
        Next
        ' Opening with no source after appending fields gives an empty disconnected Recordset,
        ' which accepts AddNew.
        clsRS.Open()
        Dim lngIdx As Integer
        ' Both arrays are sized to the field count, and names follow append order, which is schema
        ' order, so GetValues fills values in the same positions.
        Dim aobjFieldNames(clsRS.Fields.Count - 1) As Object
        Dim aobjFieldValues(clsRS.Fields.Count - 1) As Object

        lngIdx = 0
        For Each clsField As Field In clsRS.Fields
            aobjFieldNames(lngIdx) = clsField.Name
            lngIdx = lngIdx + 1
        Next

        ' Rows are only buffered by AddNew; UpdateBatch then commits them all at once.
        Do While clsReader.Read
            clsReader.GetValues(aobjFieldValues)
            clsRS.AddNew(aobjFieldNames, aobjFieldValues)
        Loop
        clsRS.UpdateBatch()
        ' MoveFirst on an empty Recordset raises an error, so it is skipped when no rows were
        ' copied.
        If clsRS.RecordCount > 0 Then
            clsRS.MoveFirst()
        End If
        Return clsRS
    End Function
    Public Shared Function DataReaderToRecordsetXml(clsReader As IDataReader) As String
        Dim clsRS As Recordset = DataReaderToRecordset(clsReader)
        Dim sRSXml As String = RecordsetToXml(clsRS)
        Return sRSXml
    End Function
    ''' <summary>
    ''' The source size is kept only for char and varchar; any unlisted name, such as nvarchar,
    ''' becomes adVarChar with a fixed size of 8192, and text or ntext gets Integer.MaxValue as a
    ''' long field.
    ''' </summary>
    Private Shared Sub AdjustFieldProperties(sTypeName As String,
                                             iSize As Integer,
                                             iPrecision As Integer,
                                             iScale As Integer,
                                             bAllowsNulls As Boolean,
                                             ByRef eADOType As DataTypeEnum,
                                             ByRef iADOSize As Integer,
                                             ByRef iADOPrecision As Integer,
                                             ByRef iADOScale As Integer,
                                             ByRef eADOAttribs As FieldAttributeEnum)
        iADOPrecision = 0
        iADOScale = 0
        eADOAttribs = 0

        Select Case sTypeName
            Case "int"
                eADOType = DataTypeEnum.adInteger
                iADOSize = 0
            Case "smallint"
                eADOType = DataTypeEnum.adSmallInt
                iADOSize = 0
            Case "tinyint"
                eADOType = DataTypeEnum.adUnsignedTinyInt
                iADOSize = 0
            Case "bit"
                eADOType = DataTypeEnum.adBoolean
                iADOSize = 0
            Case "money"
                eADOType = DataTypeEnum.adCurrency
                iADOSize = 0
            Case "smallmoney"
                eADOType = DataTypeEnum.adCurrency
                iADOSize = 0
            Case "decimal"
                eADOType = DataTypeEnum.adDecimal
                iADOSize = 0
                iADOPrecision = iPrecision
                iADOScale = iScale
            Case "numeric"
                eADOType = DataTypeEnum.adNumeric
                iADOSize = 0
                iADOPrecision = iPrecision
                iADOScale = iScale
            Case "char"
                eADOType = DataTypeEnum.adChar
                iADOSize = iSize
            Case "varchar"
                eADOType = DataTypeEnum.adVarChar
                iADOSize = iSize
            Case "datetime"
                eADOType = DataTypeEnum.adDBTimeStamp
                iADOSize = 0
            Case "text", "ntext"
                eADOType = DataTypeEnum.adLongVarChar
                iADOSize = Integer.MaxValue
            Case Else
                eADOType = DataTypeEnum.adVarChar
                iADOSize = 8192
        End Select

        ' adFldIsNullable is the only attribute this method ever sets.
        If bAllowsNulls Then
            eADOAttribs = FieldAttributeEnum.adFldIsNullable
        End If
    End Sub
    ''' <summary>
    ''' Persists in the binary ADTG format and returns the file's raw bytes, which
    ''' AdtgBytesToRecordset can load back.
    ''' </summary>
    Public Shared Function RecordsetToAdtgBytes(rsRecordset As Recordset) As Byte()
        Dim sTempFilename As String = GetTempFileName()
        rsRecordset.Save(sTempFilename, PersistFormatEnum.adPersistADTG)

        Dim bytaData() As Byte = System.IO.File.ReadAllBytes(sTempFilename)
        Try
            System.IO.File.Delete(sTempFilename)
        Catch ex As Exception
            sclsLog.LogError("Cannot delete temp file: " & sTempFilename, ex)
        End Try

        Return bytaData
    End Function
    ''' <summary>
    ''' Persists as XML and reads the file back as text, which XmlToRecordset can load back.
    ''' </summary>
    Public Shared Function RecordsetToXml(rsRecordset As Recordset) As String
        Dim sTempFilename As String = GetTempFileName()

        rsRecordset.Save(sTempFilename, PersistFormatEnum.adPersistXML)

        Dim sXmlData As String = System.IO.File.ReadAllText(sTempFilename)

        Try
            System.IO.File.Delete(sTempFilename)
        Catch ex As Exception
            sclsLog.LogError("Cannot delete temp file: " & sTempFilename, ex)
        End Try

        Return sXmlData
    End Function
    Public Shared Function XmlToRecordset(sXml As String) As Recordset
        Dim sTempFilename As String = GetTempFileName()

        System.IO.File.WriteAllText(sTempFilename, sXml)

        Dim rsRec As New Recordset
        ' Open with only a path loads the persisted Recordset using the default lock and cursor
        ' types.
        rsRec.Open(sTempFilename)

        Try
            System.IO.File.Delete(sTempFilename)
        Catch ex As Exception
            sclsLog.LogError("Cannot delete temp file: " & sTempFilename, ex)
        End Try

        Return rsRec
    End Function
    Public Shared Function AdtgBytesToRecordset(bytaData As Byte()) As Recordset
        Dim sTempFilename As String = GetTempFileName()

        System.IO.File.WriteAllBytes(sTempFilename, bytaData)

        Dim rsRec As New Recordset
        ' Lock and cursor types are set before Open because they cannot be changed once the
        ' Recordset is open.
        rsRec.LockType = LockTypeEnum.adLockOptimistic
        rsRec.CursorType = CursorTypeEnum.adOpenStatic
        rsRec.Open(sTempFilename)

        Try
            System.IO.File.Delete(sTempFilename)
        Catch ex As Exception
            sclsLog.LogError("Cannot delete temp file: " & sTempFilename, ex)
        End Try

        Return rsRec
    End Function
    ''' <summary>
    ''' Returns a random path under the temp folder without creating a file, unlike
    ''' Path.GetTempFileName, so Save has no existing file to collide with.
    ''' </summary>
    Private Shared Function GetTempFileName() As String
        Dim sTempFolder As String = System.IO.Path.GetTempPath()
        Dim sRandomFolder As String = System.IO.Path.GetRandomFileName()
        Return System.IO.Path.Combine(sTempFolder, sRandomFolder)
    End Function

End Class
