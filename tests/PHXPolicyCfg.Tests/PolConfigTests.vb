Imports System.IO
Imports BelnoBex
Imports PHXPolicyCfg
Imports Xunit

Public Class PolConfigTests

    <Fact>
    Public Sub NodeDefIsReadFromTheConversionArchive()
        ' A unique file name keeps separate runs from sharing an archive.
        Dim sArchive As String = Path.Combine(Path.GetTempPath(), "PolConfigTests." & Guid.NewGuid().ToString("N") & ".sdb")
        Dim rs As New ADODB.Recordset
        rs.Fields.Append("NodeName", ADODB.DataTypeEnum.adVarChar, 30)
        rs.Open()
        rs.AddNew()
        rs.Fields("NodeName").Value = "PolicyInfo"
        rs.Update()
        Dim clsDocument As New CSISDBDocument
        clsDocument.FileName = "NodeDef.xst"
        ' The NodeDef.xst document holds the recordset as ADTG bytes, the form CPolConfig rebuilds
        ' it from.
        clsDocument.Contents = MelviVan.CADOConverter.RecordsetToAdtgBytes(rs)
        CSISDBArchive.CreateArchive(sArchive, 4).AddDocument(clsDocument)

        ' The node definition is read from the archive named first. The connection string only
        ' names a loopback address.
        Dim clsConfig As New CPolConfig(sArchive, "", "Data Source=127.0.0.1,1")
        Dim rsNodeDef As ADODB.Recordset = clsConfig.GetNodeDef
        Assert.Equal("PolicyInfo", rsNodeDef.Fields("NodeName").Value)
        ' Every call builds its own recordset from the cached bytes.
        Assert.NotSame(rsNodeDef, clsConfig.GetNodeDef)
        File.Delete(sArchive)
    End Sub

End Class
