Imports PhxPolenv

Public Class CHTMLGeneratorTests
    ''' <summary>
    ''' The same builder as in the code list tests, with 1000-character fields wide enough for
    ''' template HTML, and moved to the first row before it is returned.
    ''' </summary>
    Private Shared Function Recordset(ByVal sFields() As String, ByVal ParamArray oRows()() As Object) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        For Each sField As String In sFields
            rs.Fields.Append(sField, ADODB.DataTypeEnum.adVarChar, 1000, ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        rs.Open()
        For Each oRow As Object() In oRows
            rs.AddNew(sFields, oRow)
        Next
        rs.UpdateBatch()
        rs.MoveFirst()
        Return rs
    End Function

    <Fact>
    Public Sub CommentSectionRendersTheTemplateOncePerRecord()
        ' Tokens are field names between ^^ pairs; FieldMapping lists the columns the template may
        ' use, and RepeatingInd True repeats the body once per record.
        Dim rsTemplates As ADODB.Recordset = Recordset({"TemplateName", "TemplateHTML", "FieldMapping", "RepeatingInd"},
            New Object() {"CommentOnly", "<table class=^^_indention^^><tbody><tr><td>^^Comments^^</td><td>^^Notes^^</td></tr></tbody></table>", "Comments,Notes,CommentType,CommentLogo", "True"})
        Dim rsComments As ADODB.Recordset = Recordset({"Comments", "Notes", "CommentType", "CommentLogo"},
            New Object() {"Renewal due", "Call <client> & agent", "N", ""},
            New Object() {"Paid", "", "N", ""})

        Dim sHTML As String = New CHTMLGenerator().GenerateHTML(CHTMLGenerator.enumHTML.eComment, rsTemplates, rsComments, "", "Notes")

        Assert.StartsWith("<HTML><HEAD>", sHTML)
        ' The expected text shows the renderer's rules: ^^_indention^^ becomes Indent0, the tbody
        ' tags are dropped, the first row gets class Row and the second RowAlternate, <, > and &
        ' are HTML-encoded, and an empty Notes gives an empty cell.
        Assert.Contains("<table class=Indent0><tr class=Row><td>Renewal due</td><td>Call &lt;client&gt; &amp; agent</td></tr><tr class=RowAlternate><td>Paid</td><td></td></tr>", sHTML)
        Assert.EndsWith("</body></html>", sHTML)
    End Sub

    <Fact>
    Public Sub FooterTokensAreFilledFromTheFirstRecord()
        Dim rsTemplates As ADODB.Recordset = Recordset({"TemplateName", "TemplateHTML", "FieldMapping", "RepeatingInd"},
            New Object() {"CommentOnly", "<table><tbody><tr><td>^^Comments^^</td></tr></tbody><tfoot>^^Notes^^</tfoot></table>", "Comments,Notes,CommentType,CommentLogo", "True"})
        Dim rsComments As ADODB.Recordset = Recordset({"Comments", "Notes", "CommentType", "CommentLogo"},
            New Object() {"Renewal due", "first note", "N", ""},
            New Object() {"Paid", "second note", "N", ""})

        Dim sHTML As String = New CHTMLGenerator().GenerateHTML(CHTMLGenerator.enumHTML.eComment, rsTemplates, rsComments, "", "Notes")

        ' Tokens outside the repeated body are filled once, from the first record, so the second
        ' note never reaches the footer.
        Assert.Contains("<tfoot>first note</tfoot>", sHTML)
    End Sub

    <Fact>
    Public Sub IndividualSummaryMasksAnUndashedSSNWhenHidden()
        Dim rsTemplates As ADODB.Recordset = Recordset({"TemplateName", "TemplateHTML", "FieldMapping", "RepeatingInd"},
            New Object() {"Contacts4A", "<p>^^FullName^^</p>", "FullName", "False"},
            New Object() {"IndividualSummary", "<td>^^SSN^^</td>", "Salutation,Title,DOB,SSN", "False"})

        Dim rsIndividual As ADODB.Recordset = Recordset({"FullName", "Salutation", "Title", "DOB", "TaxID"}, New Object() {"Ann Lee", "", "", "", "123456789"})

        ' For eIndividual the data is an object array with the individual's recordset at index 1;
        ' the trailing True hides the SSN, which the ^^SSN^^ token must take from the TaxID
        ' column.
        Dim sHTML As String = New CHTMLGenerator().GenerateHTML(CHTMLGenerator.enumHTML.eIndividual, rsTemplates, New Object() {Nothing, rsIndividual, Nothing}, "", "", True)

        ' The masked form keeps the last four digits and adds the dashes that the stored 123456789
        ' lacks.
        Assert.Contains("<td>###-##-6789</td>", sHTML)
    End Sub

    <Fact>
    Public Sub PhoneTokenWithLettersShowsItsOwnValue()
        Dim rsTemplates As ADODB.Recordset = Recordset({"TemplateName", "TemplateHTML", "FieldMapping", "RepeatingInd"},
            New Object() {"Contacts4A", "<td>^^Phone^^</td><td>^^PhoneExt^^</td>", "FullName,Addr1,Addr2,City,State,Zip,Phone,Fax,Web,Email,ProfileID,CommentLogo,ProfileType,PhoneExt", "False"})
        Dim rsContact As ADODB.Recordset = Recordset({"Phone", "PhoneExt"}, New Object() {"555-1234", "ext 12"})

        Dim sHTML As String = New CHTMLGenerator().GenerateHTML(CHTMLGenerator.enumHTML.eSubContact, rsTemplates, rsContact)

        ' A phone value that holds letters is passed through as it stands, with no phone
        ' formatting applied.
        Assert.Contains("<td>555-1234</td><td>ext 12</td>", sHTML)

        ' The XML render passes the value the same way, here from a recordset with no Phone column.
        Dim clsTemplate As New CHTMLTemplate With {.ReturnXML = True, .Summaries = Recordset({"Name"}, New Object() {"Vehicles"}),
            .Profile = Recordset({"TemplateHTML", "FieldMapping", "RepeatingInd"}, New Object() {"<Phone>^^PhoneHome^^</Phone>", "PhoneHome", "False"}),
            .recordset = Recordset({"HomePhone"}, New Object() {"555-HOME"})}
        ' FieldNames names the recordset's HomePhone column while the template token is PhoneHome,
        ' and the XML output must still carry 555-HOME unchanged.
        clsTemplate.FieldNames = "HomePhone"

        Assert.Equal("<Phone>555-HOME</Phone>", clsTemplate.XML)
    End Sub
End Class
