Imports PhxPolenv

''' <summary>
''' The XForm configuration read from the server folder's Global\Data\XFORM.TFL, the folder the rest
''' of the code keeps global data in.
''' </summary>
Public Class CXFormTests
    <Fact>
    Public Sub XFormConfigReadsTheFormsFromTheGlobalDataArchive()
        Dim sServer As String = CTestEnvironment.NewFolder()
        Directory.CreateDirectory(Path.Combine(sServer, "Global", "Data"))
        Dim clsArchive As BelnoBex.CSISDBArchive = BelnoBex.CSISDBArchive.CreateArchive(Path.Combine(sServer, "Global", "Data", "XFORM.TFL"), 4)
        Dim clsDocument As New BelnoBex.CSISDBDocument
        clsDocument.FileName = "auto.xfm"
        clsDocument.Contents = Text.Encoding.ASCII.GetBytes("<form/>")
        clsArchive.AddDocument(clsDocument)

        Dim colDocuments As Collection = New CXForm(CTestEnvironment.AgencyWithServerDirectory(sServer)).GetXFormConfig("auto.xfm")

        Assert.Equal(2, colDocuments.Count)
        Dim rsNames As ADODB.Recordset = colDocuments(1)
        rsNames.MoveFirst()
        Assert.Equal("auto.xfm", rsNames.Fields("RecordsetName").Value)
    End Sub
End Class
