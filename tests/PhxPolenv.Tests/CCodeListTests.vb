Imports PhxPolenv

''' <summary>
''' Code lists read from the server folder's Global\Config: the cache definition names each list's
''' document in POLCODES.SDB.
''' </summary>
Public Class CCodeListTests
    ''' <summary>
    ''' Builds a disconnected in-memory recordset: every field is a nullable 100-character varchar
    ''' appended before Open, each row is added by field name, and UpdateBatch commits the rows
    ''' before the caller saves or converts them.
    ''' </summary>
    Private Shared Function Recordset(ByVal sFields() As String, ByVal ParamArray oRows()() As Object) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        For Each sField As String In sFields
            rs.Fields.Append(sField, ADODB.DataTypeEnum.adVarChar, 100, ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        rs.Open()
        For Each oRow As Object() In oRows
            rs.AddNew(sFields, oRow)
        Next
        rs.UpdateBatch()
        Return rs
    End Function

    <Fact>
    Public Sub CodeListComesFromTheGlobalConfigArchive()
        Dim sServer As String = CTestEnvironment.NewFolder()
        Dim sConfig As String = Path.Combine(sServer, "Global", "Config")
        Directory.CreateDirectory(sConfig)
        ' The cache definition names AUTOXXXVEH as its ItemName, and POLCODES.SDB below holds a
        ' document of that name; Save with no format argument writes ADTG.
        Recordset({"ItemName", "BRADATECIndex"}, New Object() {"AUTOXXXVEH", "1"}).Save(Path.Combine(sConfig, "CacheDBDef_POLCODES.adtg"))
        Dim clsArchive As BelnoBex.CSISDBArchive = BelnoBex.CSISDBArchive.CreateArchive(Path.Combine(sConfig, "POLCODES.SDB"), 4)
        Dim clsDocument As New BelnoBex.CSISDBDocument
        clsDocument.FileName = "AUTOXXXVEH"
        clsDocument.Contents = MelviVan.CADOConverter.RecordsetToAdtgBytes(Recordset({"Code", "Seq", "Description"}, New Object() {"PP", "1", "Private passenger"}))
        clsArchive.AddDocument(clsDocument)

        ' The lookup for AUTO, NY and VEH has to reach the AUTOXXXVEH document through the cache
        ' definition; MoveFirst follows so the read does not depend on the recordset's position.
        Dim rs As ADODB.Recordset = New CCodeList(CTestEnvironment.AgencyWithServerDirectory(sServer)).GetCodeList("AUTO", "NY", "VEH")

        rs.MoveFirst()
        Assert.Equal("Private passenger", rs.Fields("Description").Value)
    End Sub
End Class
