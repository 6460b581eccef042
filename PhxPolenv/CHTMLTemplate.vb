' Fills a template held in the Profile recordset by replacing ^^name^^ tokens with values from the
' data recordset, producing HTML or plain markup text. Assigning FieldNames is what triggers
' rendering: it pairs the given comma-separated column names with Profile's FieldMapping token
' list by position, then runs RenderHTML or RenderXML according to ReturnXML. Profile, recordset,
' ReturnXML, SectionHeader, Indention and, for the XML path, Summaries and the objects handed to
' CPolicySummarizer must therefore be set first. Both renderers append the row template once per
' record when RepeatingInd is set, split the growing buffer on ^^ and fill each token in turn,
' with special formatting chosen by token name. In the HTML path, tokens starting with @@ are
' commands run by ProcessTokens and the Format helpers; in the XML path, a token named in
' Summaries becomes a whole child section built by CPolicySummarizer.
Option Explicit On

Imports BRADATEC
Imports PhxPolenv.CEnumerations
Imports ObvaNex
Imports GalbeNia

Public Class CHTMLTemplate

    Private mrsRecordset As ADODB.Recordset
    ''' <summary>
    ''' Template source: its TemplateHTML, FieldMapping and RepeatingInd columns drive rendering,
    ''' and RenderXML narrows its Filter to a child template while that child is built.
    ''' </summary>
    Private mrsProfile As ADODB.Recordset
    ''' <summary>
    ''' Child-section lookup for RenderXML, filtered by [Name] for each token; a match replaces the
    ''' token with a rendered child section.
    ''' </summary>
    Private mrsSummaries As ADODB.Recordset
    Private mclsLOBInfo As JaltaVo.CLOBInfo
    Private mclsXSet As TalleVo.CXSet
    Private mclsCodeLists As CCodeList

    ''' <summary>
    ''' Parallel arrays filled by the FieldNames setter: the token at index i of mVTokenNames is
    ''' read from the recordset column named at index i of mVFieldNames.
    ''' </summary>
    Private mVFieldNames As Object
    Private mVTokenNames As Object
    ''' <summary>
    ''' Set on the first read of HTML or XML; it does not change what those getters return.
    ''' </summary>
    Private mBRendered As Boolean = False

    ''' <summary>
    ''' mclsHTML is rebuilt by RenderHTML; mXML is created only by RenderXML, so it stays Nothing
    ''' until an XML render has run.
    ''' </summary>
    Private mclsHTML As New System.Text.StringBuilder
    Private mXML As System.Text.StringBuilder

    ''' <summary>
    ''' Empty by default, so an unset header removes the ^^_sectionheader^^ token instead of leaving
    ''' it in the output.
    ''' </summary>
    Private msSectionHeader As String = ""

    Private miIndention As enumIndentionLevel
    Private msIndentionClass As String

    'Agency used to look up company-specific coverage codes
    Private mclsAgency As PhxLibS.CAgency

    Private Const DHTMLTOKEN As String = "@@"
    Private Const DISPLAYURL As String = "#DisplayURL"
    Private Const CSZDISPLAY As String = "#CityStateZip"
    Private Const ZIPCODEDISPLAY As String = "#Zip"
    Private Const PHONEFAXDISPLAY As String = "#PhoneFax"
    Private Const MONEYDISPLAY As String = "#Money"
    Private mParamArgs() As String
    Private mInputString As String
    Private getXML As Boolean
    'Name value pair collection object holding fields for substitution 
    Private mclsNVP As CNameValuePairCollection
    ''' <summary>
    ''' When True, SSN tokens whose trimmed value has 9 or 11 characters are masked; it is read
    ''' during rendering, so set it before FieldNames.
    ''' </summary>
    Public mbHideSSN As Boolean

    ''' <summary>
    ''' Goes through the Indention property so msIndentionClass is filled as well.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Indention = enumIndentionLevel.Level0
    End Sub

    ''' <summary>
    ''' Keeps the agency that RenderXML passes to GetCompanyUniqueCovCd for CODE tokens and to child
    ''' ProcessTemplate calls; the parameterless constructor leaves it Nothing.
    ''' </summary>
    Public Sub New(clsAgency As PhxLibS.CAgency)

        MyBase.New()
        Indention = enumIndentionLevel.Level0

        mclsAgency = clsAgency

    End Sub


    Public Property NVP() As CNameValuePairCollection
        Get
            Return mclsNVP
        End Get
        Set(ByVal Value As CNameValuePairCollection)
            mclsNVP = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the renderer when FieldNames is assigned, so it must be set before that assignment;
    ''' RenderXML also passes it on to child templates.
    ''' </summary>
    Public Property ReturnXML() As Boolean
        Get
            Return getXML
        End Get
        Set(ByVal Value As Boolean)
            getXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this property renders at once. The value is split on commas and paired by position
    ''' with Profile's FieldMapping list; more names than tokens is accepted, the extras never being
    ''' reached, but fewer throws. FieldMapping 'Name,Zip' with value 'CustName,PostalCd' maps token
    ''' Zip to column PostalCd.
    ''' </summary>
    Public Property FieldNames() As String
        Get
            Return mVFieldNames
        End Get
        Set(ByVal Value As String)
            Dim d As Char() = {","}

            mVFieldNames = Value.Split(d)

            ' Profile must already be set, or this line fails before anything is rendered.
            mVTokenNames = mrsProfile.Fields("FieldMapping").Value.ToString().Split(d)
            If UBound(mVFieldNames) < UBound(mVTokenNames) Then
                Throw New Exception("Given list of fieldnames does not map 1 to 1 to list of tokens in selected template." & _
                                        System.Environment.NewLine & "Tokens:" & mrsProfile.Fields("FieldMapping").Value.ToString() & System.Environment.NewLine & _
                                        "Field Names:" & Value)
            End If

            If ReturnXML Then
                RenderXML()
            Else
                RenderHTML()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns the text left by the last RenderHTML; reading it does not render again.
    ''' </summary>
    Public ReadOnly Property HTML() As String
        Get
            If mBRendered = True Then
                Return mclsHTML.ToString
            End If

            HTML = mclsHTML.ToString
            mBRendered = True
            Return HTML

        End Get
    End Property

    ''' <summary>
    ''' mXML exists only after RenderXML, so reading this after an HTML render, or before any
    ''' render, fails on a null reference.
    ''' </summary>
    Public ReadOnly Property XML() As String
        Get
            If mBRendered Then
                Return mXML.ToString
            End If
            XML = mXML.ToString
            mBRendered = True
            Return XML

        End Get
    End Property

    ''' <summary>
    ''' Searches mVTokenNames case-insensitively and returns the column name at the same position;
    ''' the first match wins if a token repeats, and an unknown token throws. With tokens 'Name,Zip'
    ''' and fields 'CustName,PostalCd', RecordsetField("zip") returns "PostalCd".
    ''' </summary>
    Private Function RecordsetField(ByVal sTokenName As String) As String

        Dim i As Integer
        Dim iIndex As Integer = -1

        For i = LBound(mVTokenNames) To UBound(mVTokenNames)
            If UCase(mVTokenNames(i)) = UCase(sTokenName) Then
                iIndex = i
                Exit For
            End If
        Next

        If iIndex = -1 Then
            Throw New Exception("Recordset field for token '" & sTokenName & "' not found.")
        End If

        Return mVFieldNames(iIndex)

    End Function

    ''' <summary>
    ''' Fills the fixed tokens, cuts the template at the tbody tags into header, repeating row and
    ''' footer, then on each loop pass appends one row and substitutes every token still present
    ''' anywhere in the buffer. Header tokens are therefore filled on the first pass from the record
    ''' then current. The footer is filled last by ProcessFooter.
    ''' </summary>
    Private Sub RenderHTML()

        Dim bRepeating As Boolean
        Dim bEOF As Boolean
        Dim i As Long
        Dim lRowCount As Long
        Dim bIsEmailToken As Boolean
        Dim rs As ADODB.Recordset
        Dim sTokenArray() As String = {"^^"}
        Dim sFieldValue As String
        Dim sHeader As String
        Dim sFooter As String
        Dim sSections() As String
        Dim sRows() As String
        Dim sTemplate As String
        Dim sHTML As String = ""
        Dim sTokenStartRow() As String = {"<tbody>", "<TBODY>", "<Tbody>", "<TBody>"}
        Dim sTokenEndRow() As String = {"</tbody>", "</TBODY>", "</Tbody>", "</TBody>"}
        Dim startRowTag As String = ""
        Dim sTokenName As String
        Dim f As ADODB.Field

        bIsEmailToken = False
        bRepeating = False
        ' Decides whether the row part is emitted once per record or the whole template is filled
        ' once.
        bRepeating = Convert.ToBoolean(mrsProfile.Fields("RepeatingInd").Value)
        rs = recordset
        'sFooter holds the part of the template after the row-repeating section to process tokens in, if applicable 
        sTemplate = mrsProfile.Fields("TemplateHTML").Value.ToString()

        ' These fixed tokens are replaced before any split, so the ^^ split below never sees them.
        sTemplate = sTemplate.Replace("^^_sectionheader^^", Me.msSectionHeader)

        sTemplate = sTemplate.Replace("^^_indention^^", Me.msIndentionClass)

        sTemplate = sTemplate.Replace("^^ImagePath^^", "LOGO_PATH_PLACEHOLDER")

        ' Split drops its delimiters, so the tbody tags do not appear in the output; only the four
        ' listed casings are recognised, and a repeating template without them fails on the index
        ' into the split result.
        If bRepeating Then
            'following line - bRepeating will generate an error if template document does not have 
            'the special tokens in place. 
            sSections = sTemplate.Split(sTokenStartRow, StringSplitOptions.None)
            '0 = Header
            sHeader = sSections(0)
            'In the event of no records being rendered, it is important to turn of repeating rows. 
            'This can be done by either deleting the repeating parts of the section, or simply the
            'row start and end tags. This code will not delete the rows, but rather replace them with
            'an empty string to allow for temporary disabling of repeating rows
            sRows = sSections(1).Split(sTokenEndRow, StringSplitOptions.None)
            '1 = Footer
            sFooter = sRows(1)
            '0 = Repeating part of section
            sTemplate = sRows(0)
        Else
            ' Without repetition the whole template is the row, with no header or footer.
            sHeader = ""
            sFooter = ""

        End If

        ' A fresh builder, so a second render starts from an empty buffer.
        mclsHTML = New System.Text.StringBuilder
        mclsHTML.Append(sHeader)

        lRowCount = 1
        bEOF = False

        ' With repeating on, bEOF is read before MoveNext, so the loop makes one pass more than
        ' there are records. For 2 records: pass 1 fills record 1, pass 2 fills record 2 and moves
        ' to EOF, pass 3 appends a row but skips every token under rs.EOF, so the buffer falls
        ' back to sHTML from pass 2 and the unfilled row is dropped, as long as the buffer held a
        ' token.
        While Not bEOF

            'loop through all rows in the recordset and generate html output:

            If ((lRowCount Mod 2) = 0) Then
                ' lRowCount starts at 1, so odd passes get class Row and even ones RowAlternate;
                ' only the exact lowercase <tr> is rewritten.
                mclsHTML.Append(Replace(sTemplate, "<tr>", "<tr class=RowAlternate>"))
            Else
                mclsHTML.Append(Replace(sTemplate, "<tr>", "<tr class=Row>"))
            End If

            i = InStr(mclsHTML.ToString, sTokenArray(0))

            ' The whole buffer is split on ^^, so odd indices are token names and even ones the
            ' text between; this relies on every ^^ being paired.
            sSections = mclsHTML.ToString.Split(sTokenArray, StringSplitOptions.None)

            ' Each Replace swaps every occurrence of a token at once, so a token used twice is
            ' filled by its first piece and the second piece finds nothing left to replace.
            For i = LBound(sSections) + 1 To UBound(sSections) Step 2

                sFieldValue = sSections(i)

                ' Command tokens are filled only while a record is current; bIsEmailToken, armed
                ' by an earlier field, wraps the next command result in a link and is then
                ' cleared.
                If Mid(sFieldValue, 1, 2) = DHTMLTOKEN Then 'filter out special commands:
                    If Not rs.EOF Then
                        sTokenName = System.Net.WebUtility.HtmlEncode(ProcessTokens(sFieldValue))

                        If bIsEmailToken Then
                            sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), "<a class=GeneralLink href='HTTP://Code/EMAIL|" & sTokenName & "'>" & sTokenName & "</a>")
                            'turn off email tokening
                            bIsEmailToken = False
                        Else
                            sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), sTokenName & "")
                        End If

                    End If
                Else
                    Dim sFieldList As String
                    ' Both the list and the token are wrapped in commas so only whole names match:
                    ' ",ZIP," is not found in ",NAME,ZIPPLUS4,".
                    sFieldList = "," & UCase(mrsProfile.Fields("FieldMapping").Value).ToString() & ","

                    If InStr(sFieldList, "," & UCase(sFieldValue) & ",") > 0 Then
                        If Not rs.EOF Then
                            f = rs.Fields(RecordsetField(sFieldValue))
                            ' Branches go by the token name's prefix, not the column name, so ZIP,
                            ' ZIPCODE and Zip4 all use FormatZip; DBNull & "" gives an empty
                            ' string, for which FormatZip returns Nothing and the + "" keeps a
                            ' string.
                            If Left(UCase(sFieldValue), 3) = "ZIP" Then
                                sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(FormatZip(f.Value & "", True) + "") + "")

                            ElseIf Left(UCase(sFieldValue), 3) = "SSN" Then
                                ' A null SSN is replaced by an empty string in the field itself
                                ' before the length checks.
                                If IsDBNull(f.Value) Then f.Value = ""
                                If Me.mbHideSSN Then
                                    ' An 11-character value, the dashed form, or a 9-character one,
                                    ' the digits alone, is masked, keeping the last four characters.
                                    ' For example, "123-45-6789" and "123456789" give "###-##-6789".
                                    ' Values of any other length are shown through Format unchanged.
                                    If Len(LTrim(RTrim(f.Value))) = 11 Or Len(LTrim(RTrim(f.Value))) = 9 Then
                                        sHTML = Replace(mclsHTML.ToString(), sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode("###-##-" & Right(LTrim(RTrim(f.Value)), 4)) + "")
                                    Else
                                        sHTML = Replace(mclsHTML.ToString(), sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(Format(f.Value, f.Value) + "") + "")
                                    End If
                                Else
                                    sHTML = Replace(mclsHTML.ToString(), sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(Format(f.Value, f.Value) + "") + "")
                                End If

                            ElseIf Left(UCase(sFieldValue), 5) = "PHONE" Then
                                ' Value mode formats the text alone and never adds an extension.
                                sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(FormatPhoneFax(f.Value & "", True) + "") + "")
                            ElseIf Not f.Value Is Nothing Then
                                ' Only a column literally named Type holding 'Other Email' arms
                                ' the flag; it stays set across tokens and rows until a command
                                ' token uses it.
                                If f.Value.ToString = "Other Email" And f.Name = "Type" Then
                                    'turn ON next token to be the email address
                                    bIsEmailToken = True
                                    sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString + "")
                                ElseIf UCase(sFieldValue) = "POLICYSTATUS" Then
                                    ' Compared after upper-casing, so both spellings in any case
                                    ' get the red wrapper; the value inside is still encoded.
                                    If UCase(f.Value.ToString) = "CANCELLED" Or UCase(f.Value.ToString) = "CANCELED" Then
                                        sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), "<font color=red>" & System.Net.WebUtility.HtmlEncode(f.Value.ToString) & "</font>")
                                    Else
                                        sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(f.Value.ToString) + "")
                                    End If
                                ElseIf UCase(sFieldValue) = "CLSCDDESC" Or UCase(sFieldValue) = "REMARKTEXT" Then
                                    ' EncodeValue also turns commas into &#44;, which HtmlEncode
                                    ' leaves alone.
                                    sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), EncodeValue(f.Value.ToString))
                                ElseIf f.Type = ADODB.DataTypeEnum.adDate Or f.Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                                    ' Date and timestamp fields drop their time part and render as
                                    ' month/day/year without leading zeros; a value IsDate rejects
                                    ' is shown as its encoded text.
                                    Dim dtTemp As Date
                                    Dim sTemp As String
                                    sTemp = f.Value & ""
                                    If IsDate(sTemp) Then
                                        dtTemp = sTemp
                                        sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), Format(dtTemp, "M/d/yyyy"))
                                    Else
                                        sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(f.Value.ToString) + "")
                                    End If
                                Else
                                    ' When the row template mentions OptionCd and the record's
                                    ' OptionCd column is empty, the field is blanked in the
                                    ' recordset and, for COVCD, text equal to this row's template
                                    ' with its row class is cut from the buffer; lRowCount drops
                                    ' so the next row keeps the alternation. OptionCd must be a
                                    ' mapped token or the lookup throws.
                                    If InStr(sTemplate, "OptionCd") > 0 Then
                                        'Continue if the OptionCd value is blank
                                        If rs.Fields(RecordsetField("OptionCd")).Value.ToString = "" Then
                                            f.Value = ""
                                            If UCase(sFieldValue) = "COVCD" Then
                                                If ((lRowCount Mod 2) = 0) Then
                                                    startRowTag = Replace(sTemplate, "<tr>", "<tr class=RowAlternate>")
                                                Else
                                                    startRowTag = Replace(sTemplate, "<tr>", "<tr class=Row>")
                                                End If

                                                'Removing the HTML Row 
                                                sHTML = Replace(mclsHTML.ToString, startRowTag, "")

                                                'Decrementing the Row counter, since we are deleting a row 
                                                lRowCount = lRowCount - 1
                                            End If
                                        Else
                                            sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(f.Value.ToString()) + "")
                                        End If
                                    Else
                                        sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(f.Value.ToString()) + "")
                                    End If
                                End If
                            Else
                                ' A Nothing value leaves an empty string where the token was.
                                sHTML = Replace(mclsHTML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), "")
                            End If
                        End If
                    End If
                End If
                ' Rebuilding the buffer after each token keeps the next Replace working on the
                ' updated text.
                mclsHTML = New System.Text.StringBuilder
                mclsHTML.Append(sHTML)
            Next i

            ' Without repetition the template is filled once from the current record and the
            ' recordset is not moved.
            If Not bRepeating Then
                bEOF = True
            Else
                bEOF = rs.EOF
                If Not rs.EOF Then rs.MoveNext()

            End If

            lRowCount = lRowCount + 1
        End While

        ' With no records the single pass appends header and row, skips every token and restores
        ' sHTML, still empty, so the header is put back and the output is header plus footer, with
        ' header tokens unfilled.
        If mclsHTML.ToString = "" Then mclsHTML.Append(sHeader)

        'assuming last row in table:
        mclsHTML.Append(ProcessFooter(rs, sFooter))

        ' Clears only the local variable; the recordset property keeps its reference, normally
        ' left on the first record by ProcessFooter.
        rs = Nothing

    End Sub

    ' Process the encoding
    Private Function EncodeValue(ByVal value As String) As String
        ' & is replaced first so the entities added for <, > and comma are not escaped again: A&B,
        ' <C> becomes A&amp;B&#44; &lt;C&gt;. Quotes are left as they are.
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(",", "&#44;")
    End Function

    ''' <summary>
    ''' Uses the same token scheme without fixed tokens, tbody split, row classes or @@ commands,
    ''' and writes values as plain text except CLSCDDESC, which goes through EncodeValue. Each token
    ''' is first looked up in Summaries; a match becomes a child section, otherwise the token is
    ''' filled from the current record. Summaries must be set, since its filter is cleared after the
    ''' Try on every token.
    ''' </summary>
    Private Sub RenderXML()

        Dim bRepeating As Boolean
        Dim bEOF As Boolean
        Dim lRowCount As Long
        Dim i, j As Long
        Dim rs As ADODB.Recordset
        Dim sTokenArray() As String = {"^^"}
        Dim sSections() As String
        Dim sFieldValue As String = ""
        Dim sTemplate As String
        Dim sFinalXML As String = ""
        Dim bIsEmailToken As Boolean
        Dim sChildXML As String
        Dim cPolicySummarizer As PhxPolenv.CPolicySummarizer
        Dim ex As Exception
        Dim sTempVIN As String = ""
        Dim sTempSymbol As String = ""
        Dim currentFilter As String
        Dim f As ADODB.Field
        ' Carry values from earlier tokens to later ones within this call and across rows:
        ' AFBLDLIMIT, AFBPPLIMIT, LOWESTFLOORELEVATION and BASEFLOODELEV must come before
        ' BLDGLIMIT, BPPLIMIT and ELEVDIFF in the template, and a row with an empty value keeps
        ' the previous row's.
        Dim lBldgLimit, lBPPLimit, lBaseFloodElev, lLowFloorElev As Long

        bIsEmailToken = False
        bRepeating = False
        bRepeating = Convert.ToBoolean(mrsProfile.Fields("RepeatingInd").Value)
        rs = recordset
        sTemplate = mrsProfile.Fields("TemplateHTML").Value.ToString()

        mXML = New System.Text.StringBuilder
        sChildXML = ""
        ' One summarizer serves every child section and CODE lookup of this render.
        cPolicySummarizer = New PhxPolenv.CPolicySummarizer
        lRowCount = 1

        bEOF = False

        While Not bEOF
            mXML.Append(sTemplate)
            i = InStr(mXML.ToString, sTokenArray(0))
            'loop through all rows in the recordset and generate html output:
            sSections = mXML.ToString.Split(sTokenArray, StringSplitOptions.None)
            For j = LBound(sSections) + 1 To UBound(sSections) Step 2

                sFieldValue = sSections(j)

                ' A token is matched against the summaries' Name column; an apostrophe in it, or
                ' any error while building the child, is caught, and the token then goes on to
                ' ordinary field handling.
                Try
                    'Filter for Multiple categories of Vehicles
                    mrsSummaries.Filter = "[Name] = '" & sFieldValue & "'"
                    If (mrsSummaries.RecordCount > 0) Then

                        Dim currentchildfilter As String
                        If mrsSummaries.RecordCount > 0 Then
                            currentchildfilter = ""
                            ' Profile's filter is saved and narrowed to the child's TemplateName
                            ' so ProcessTemplate sees that template's row; the saved filter is put
                            ' back after the substitution.
                            currentFilter = Profile.Filter

                            Profile.Filter = "[TemplateName] = '" & mrsSummaries.Fields("TemplateName").Value & "'"

                            ' The child rows are tied to the current row by the column named in
                            ' ParentXMark: with ParentXMark OpCd and a current OpCd of A1 the
                            ' filter is [OpCd] = 'A1'. A null or missing column, or rs at EOF,
                            ' leaves the filter empty.
                            Try
                                ' Following code was written for fields to be displayed on seperate report
                                ' in this case Field is on Multiple rows and links with Actual record with
                                ' the Commond XMark, for Example CxCd, XO, OpCd etc...

                                If Not IsDBNull(rs.Fields(CStr(mrsSummaries.Fields("ParentXMark").Value)).Value) Then
                                    currentchildfilter = "[" & mrsSummaries.Fields("ParentXMark").Value & "] = '" & rs.Fields(CStr(mrsSummaries.Fields("ParentXMark").Value)).Value & "'"
                                End If
                            Catch

                            End Try

                            Dim ChildTemplates As ADODB.Recordset
                            ' isfieldlistrecordset decides whether the XLinkRecordset result is
                            ' passed through FieldListRecordset first.
                            If mrsSummaries.Fields("isfieldlistrecordset").Value Then
                                ChildTemplates = cPolicySummarizer.FieldListRecordset(cPolicySummarizer.XLinkRecordset(mrsSummaries.Fields("RelationshipString").Value & "", _
                                        mrsSummaries.Fields("fielddefinition").Value & "", _
                                        currentchildfilter, mrsSummaries.Fields("LOBFilter").Value, _
                                        mclsLOBInfo, mclsXSet, mclsCodeLists, _
                                        mrsSummaries.Fields("Multiroot").Value))

                            Else
                                ChildTemplates = cPolicySummarizer.XLinkRecordset(mrsSummaries.Fields("RelationshipString").Value & "", _
                                        mrsSummaries.Fields("fielddefinition").Value & "", _
                                        currentchildfilter, mrsSummaries.Fields("LOBFilter").Value, _
                                        mclsLOBInfo, mclsXSet, mclsCodeLists, _
                                        mrsSummaries.Fields("Multiroot").Value)
                            End If

                            ' An empty child recordset replaces the token with an empty string,
                            ' removing the section.
                            If ChildTemplates.RecordCount > 0 Then
                                ' The child receives the narrowed Profile and the Summaries still
                                ' filtered to this name, along with this template's ReturnXML flag
                                ' and agency.
                                sChildXML = cPolicySummarizer.ProcessTemplate(Profile, mrsSummaries.Fields("sectionheader").Value, _
                                        CType(mrsSummaries.Fields("indentionlevel").Value, enumIndentionLevel), _
                                        ChildTemplates, _
                                        mrsSummaries, _
                                        mclsLOBInfo, mclsXSet, mclsCodeLists, _
                                        getXML, "", mclsAgency)

                            Else
                                sChildXML = ""
                            End If
                            sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), sChildXML)
                            mXML = New System.Text.StringBuilder
                            mXML.Append(sFinalXML)
                            Profile.Filter = currentFilter
                            ' Skips the filter reset below; the next token sets its own Summaries
                            ' filter at the top of the loop.
                            Continue For
                        End If
                        'Reset the filter for the Template Summary
                        mrsSummaries.Filter = ""
                        Continue While
                    End If
                Catch ex
                    'Reset the filter for the Template Summary
                    mrsSummaries.Filter = ""
                End Try
                'Reset the filter for the Template Summary
                mrsSummaries.Filter = ""

                Dim sFieldList As String
                ' Same whole-name membership test as in RenderHTML.
                sFieldList = "," & UCase(mrsProfile.Fields("FieldMapping").Value).ToString() & ","

                If InStr(sFieldList, "," & UCase(sFieldValue) & ",") > 0 Then
                    If Not rs.EOF Then
                        f = rs.Fields(RecordsetField(sFieldValue))

                        ' For these five indicator tokens any value other than N or empty becomes
                        ' Yes and N or empty becomes No, written back to the field; nulls are left
                        ' alone.
                        If ((Not IsDBNull(f.Value)) And (Not f.Value Is Nothing) And (UCase(sFieldValue) = "REPAIRSHOPIND" Or UCase(sFieldValue) = "MHOMETRAILERDEALERIND" Or UCase(sFieldValue) = "SERVICESTATIONIND" Or UCase(sFieldValue) = "COMMLTRAILERDEALERIND" Or UCase(sFieldValue) = "GARAGEPPIND")) Then
                            If Not (f.Value = "N" Or f.Value = "") Then
                                f.Value = "Yes"
                            Else
                                f.Value = "No"
                            End If
                        End If

                        If (Not IsDBNull(f.Value)) And (Not f.Value Is Nothing) Then
                            If f.Value.ToString = "" Then
                            Else
                                ' The four limit and elevation tokens are captured as Long for
                                ' later tokens; the inventory tokens replace any non-empty value
                                ' with a fixed label, so a CARINVENTORY of 3 renders as Car.
                                Select Case UCase(sFieldValue)
                                    Case "AFBLDLIMIT"
                                        lBldgLimit = CType(f.Value, Long)
                                    Case "AFBPPLIMIT"
                                        lBPPLimit = CType(f.Value, Long)
                                    Case "LOWESTFLOORELEVATION"
                                        lLowFloorElev = CType(f.Value, Long)
                                    Case "BASEFLOODELEV"
                                        lBaseFloodElev = CType(f.Value, Long)
                                    Case "CARINVENTORY"
                                        f.Value = "Car"
                                    Case "TRUCKINVENTORY"
                                        f.Value = "Truck-Tractor"
                                    Case "CYCLEINVENTORY"
                                        f.Value = "Motorcycle"
                                    Case "RECINVENTORY"
                                        f.Value = "Recreational Vehicle"
                                    Case "SNOWINVENTORY"
                                        f.Value = "Snowmobile"
                                End Select
                            End If
                        End If

                        ' BLDGLIMIT and BPPLIMIT add the captured amount and format as whole
                        ' currency: AFBLDLIMIT 50000 earlier and a BLDGLIMIT of 200000 give
                        ' 250000, shown as $250,000 under en-US. ELEVDIFF ignores its own value
                        ' and gives lowest floor minus base flood to one decimal: 12 and 10 give
                        ' 2.0.
                        Select Case UCase(sFieldValue)
                            Case "BLDGLIMIT"
                                f.Value = f.Value + lBldgLimit
                                f.Value = FormatCurrency(f.Value, 0)
                            Case "BPPLIMIT"
                                f.Value = f.Value + lBPPLimit
                                f.Value = FormatCurrency(f.Value, 0)
                            Case "ELEVDIFF"
                                f.Value = lLowFloorElev - lBaseFloodElev
                                f.Value = FormatNumber(f.Value, 1)
                        End Select

                        If Left(UCase(sFieldValue), 3) = "ZIP" Then
                            sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), FormatZip(f.Value & "", True) + "")
                        ElseIf Left(UCase(sFieldValue), 3) = "SSN" Then
                            If IsDBNull(f.Value) Then f.Value = ""
                            If Me.mbHideSSN Then
                                If Len(LTrim(RTrim(f.Value))) = 11 Or Len(LTrim(RTrim(f.Value))) = 9 Then
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), "###-##-" & Right(LTrim(RTrim(f.Value)), 4) + "")
                                Else
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), Format(f.Value, f.Value) + "")
                                End If
                            Else
                                sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), Format(f.Value, f.Value) + "")
                            End If

                        ElseIf Left(UCase(sFieldValue), 5) = "PHONE" Then
                            sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), FormatPhoneFax(f.Value & "", True) + "")
                        ElseIf Left(UCase(sFieldValue), 8) = "CODEDESC" Then
                            ' Tested before CODE, since both share that prefix. When the company
                            ' lookup for the latest CODE returned the same code, the description
                            ' is shown; otherwise the looked-up code replaces it, so CODE ABC
                            ' mapped to XYZ makes CODEDESC render XYZ. sTempVIN is then cleared,
                            ' so a second CODEDESC without a new CODE renders empty unless the
                            ' remembered code is also empty.
                            If sTempSymbol = sTempVIN Then
                                sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString())
                            Else
                                sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), sTempVIN.ToString())
                            End If
                            sTempVIN = ""
                        ElseIf Left(UCase(sFieldValue), 4) = "CODE" Then
                            ' An empty code skips the lookup, leaving sTempVIN as it was, normally
                            ' empty after the last CODEDESC.
                            sTempSymbol = f.Value.ToString()
                            If Not String.IsNullOrEmpty(sTempSymbol) Then
                                sTempVIN = cPolicySummarizer.GetCompanyUniqueCovCd(sTempSymbol, mclsAgency)
                            End If
                            sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString())
                        ElseIf Not f.Value Is Nothing Then
                            If f.Value.ToString = "Other Email" And f.Name = "Type" Then
                                'turn ON next token to be the email address
                                bIsEmailToken = True
                                sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString + "")
                            ElseIf (f.Type = ADODB.DataTypeEnum.adDate Or f.Type = ADODB.DataTypeEnum.adDBTimeStamp) Then
                                Dim dtTemp As Date
                                Dim sTemp1 As String
                                sTemp1 = f.Value & ""
                                If IsDate(sTemp1) Then
                                    dtTemp = sTemp1
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), Format(dtTemp, "M/d/yyyy"))
                                Else
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString)
                                End If
                            Else
                                If UCase(sFieldValue) = "CLSCDDESC" Then
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), EncodeValue(f.Value.ToString))
                                Else
                                    sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), f.Value.ToString())
                                End If
                            End If

                        Else
                            ' A Nothing value removes the token.
                            sFinalXML = Replace(mXML.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), "")
                        End If
                    End If
                End If
                ' The buffer is replaced by sFinalXML after each token so the next Replace works
                ' on the updated text.
                mXML = New System.Text.StringBuilder
                mXML.Append(sFinalXML)
            Next j

            ' Same loop end as RenderHTML: one extra pass runs with rs.EOF True, field tokens are
            ' skipped in it, and the buffer takes the latest sFinalXML.
            If Not bRepeating Then
                bEOF = True
            Else
                bEOF = rs.EOF
                If Not rs.EOF Then rs.MoveNext()
            End If

            lRowCount = lRowCount + 1

        End While

        rs = Nothing
    End Sub

    ''' <summary>
    ''' Fills the footer from the first record: the recordset is moved to its first row and each
    ''' token is substituted once. Any exception, such as MoveFirst on an empty recordset, returns
    ''' the footer unfilled; field tokens are not checked against FieldMapping first, so one unknown
    ''' name sends the whole footer back raw.
    ''' </summary>
    Private Function ProcessFooter(ByVal rs As ADODB.Recordset, ByVal sFooter As String) As String

        'no repetition allowed here:
        'always only have one row of data to process as headers

        Dim i As Integer
        Dim clsFooter As System.Text.StringBuilder
        Dim sReply As String
        Dim sTokenArray() As String = {"^^"}
        Dim sMsg As String = ""
        Dim Sections() As String
        Dim sFieldValue As String
        Dim f As ADODB.Field

        Try
            rs.MoveFirst()

            clsFooter = New System.Text.StringBuilder
            clsFooter = New System.Text.StringBuilder
            clsFooter.Append(sFooter)

            Sections = clsFooter.ToString.Split(sTokenArray, StringSplitOptions.None)
            For i = LBound(Sections) + 1 To UBound(Sections) Step 2
                sFieldValue = Sections(i)
                If Mid(sFieldValue, 1, 2) = DHTMLTOKEN Then 'filter out special commands:
                    ' Command tokens read the recordset's current row, which MoveFirst has just
                    ' set.
                    sMsg = Replace(clsFooter.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(ProcessTokens(sFieldValue)) & "")
                Else
                    If Not rs.EOF Then
                        f = rs.Fields(RecordsetField(sFieldValue))
                        sMsg = Replace(clsFooter.ToString, sTokenArray(0) & sFieldValue & sTokenArray(0), System.Net.WebUtility.HtmlEncode(f.Value.ToString) & "")
                    End If
                End If

                clsFooter = New System.Text.StringBuilder
                clsFooter.Append(sMsg)
            Next i

            sReply = clsFooter.ToString

        Catch e As Exception
            sReply = sFooter
        End Try

        ' Only the parameter is cleared; the caller's reference is unaffected.
        rs = Nothing

        Return sReply

    End Function

    ''' <summary>
    ''' Substituted for ^^_sectionheader^^ by RenderHTML only; set it before FieldNames.
    ''' </summary>
    Public Property SectionHeader() As String
        Get
            Return msSectionHeader
        End Get
        Set(ByVal Value As String)
            msSectionHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' Rows for token values. Both renderers start from its current row and call MoveNext, so it
    ''' should sit on the first record when FieldNames is assigned; FormatZip, FormatPhoneFax and
    ''' FormatCityStateZip read it directly.
    ''' </summary>
    Public Property recordset() As ADODB.Recordset

        Get
            Return mrsRecordset
        End Get
        Set(ByVal Value As ADODB.Recordset)
            mrsRecordset = Value
        End Set

    End Property

    ''' <summary>
    ''' Required by RenderXML, which sets and clears its Filter for every token.
    ''' </summary>
    Public Property Summaries() As ADODB.Recordset
        Get
            Return mrsSummaries
        End Get
        Set(ByVal Value As ADODB.Recordset)
            mrsSummaries = Value
        End Set

    End Property

    ''' <summary>
    ''' LOBInfo, XSet and CodeLists are not read in this class; RenderXML passes them unchanged to
    ''' CPolicySummarizer for child sections.
    ''' </summary>
    Public Property LOBInfo() As JaltaVo.CLOBInfo
        Get
            Return Me.mclsLOBInfo
        End Get
        Set(ByVal Value As JaltaVo.CLOBInfo)
            mclsLOBInfo = Value
        End Set
    End Property

    Public Property XSet() As TalleVo.CXSet
        Get
            Return mclsXSet
        End Get
        Set(ByVal Value As TalleVo.CXSet)
            mclsXSet = Value
        End Set
    End Property

    Public Property CodeLists() As CCodeList
        Get
            Return mclsCodeLists
        End Get
        Set(ByVal Value As CCodeList)
            mclsCodeLists = Value
        End Set
    End Property


    ''' <summary>
    ''' Supplies TemplateHTML, FieldMapping and RepeatingInd from its current row.
    ''' </summary>
    Public Property Profile() As ADODB.Recordset
        Get
            Return mrsProfile
        End Get
        Set(ByVal Value As ADODB.Recordset)
            mrsProfile = Value
        End Set
    End Property

    ''' <summary>
    ''' Also rebuilds the class name from the enum's integer value, so a level whose value is 2
    ''' gives Indent2, which RenderHTML puts in for ^^_indention^^.
    ''' </summary>
    Public Property Indention() As enumIndentionLevel
        Get
            Return miIndention
        End Get
        Set(ByVal Value As enumIndentionLevel)
            miIndention = Value
            msIndentionClass = "Indent" + CInt(miIndention).ToString()
        End Set
    End Property

    'Property through which the current Template's indention class can be set
    Private Property IndentionClass() As String
        Get
            Return msIndentionClass
        End Get
        Set(ByVal Value As String)
            ' Replaces the class text without changing miIndention, so Indention and the class
            ' name can then differ.
            msIndentionClass = Value
        End Set
    End Property

    ''' <summary>
    ''' Split keeps empty pieces, so a command starting with @@ gives an empty element 0, the
    ''' command name at 1 and its arguments after.
    ''' </summary>
    Private Function TokenizeDHTML(ByVal sInputString As String) As String()
        'Passing the real string (with special tokens) into this function tokenizes
        'the string without using underscores. This frees the developer/template owners
        'to embed underscores into tokens with no adverse affect. 
        TokenizeDHTML = Split(sInputString, DHTMLTOKEN)

    End Function

    Private Function ProcessTokens(ByVal sInputString As String) As String
        Dim sReply As String = ""
        Dim s_Token As String
        Dim ts() As String = TokenizeDHTML(sInputString)

        If UBound(ts, 1) > 1 Then
            'format of sToken = field name, followed by optional parameters
            s_Token = ts(1)

            Select Case s_Token
                Case DISPLAYURL
                    sReply = ProcessDisplayURL(recordset.Fields(RecordsetField(ts(2))).Value & "")
                Case CSZDISPLAY
                    ' The empty-text argument needs a fifth piece:
                    ' '@@#CityStateZip@@City,State,Zip@@N/A@@' has UBound 4, so N/A is used;
                    ' without the trailing @@ UBound is 3 and an empty string is passed.
                    If UBound(ts) > 3 Then
                        sReply = FormatCityStateZip(ts(2), ts(3))
                    Else
                        sReply = FormatCityStateZip(ts(2), "")
                    End If
                Case PHONEFAXDISPLAY
                    sReply = Me.FormatPhoneFax(ts(2))
                Case ZIPCODEDISPLAY
                    sReply = Me.FormatZip(ts(2))
                Case MONEYDISPLAY
                    sReply = Format(recordset.Fields(RecordsetField(ts(2))).Value, "###,##0.00")
                Case Else
                    sReply = sInputString
            End Select

        Else
            sReply = sInputString
        End If
        ProcessTokens = sReply

    End Function

    ''' <summary>
    ''' An argument starting with a double quote is a literal with every double quote removed, so
    ''' "Unknown" gives Unknown; anything else is a column read from rsCurrent, where a null gives
    ''' an empty string.
    ''' </summary>
    Public Function ArgFieldValue(ByVal sArg As String, ByVal rsCurrent As ADODB.Recordset) As String
        If Mid(sArg, 1, 1) = """" Then
            ArgFieldValue = Replace(sArg, """", "")
        Else
            ArgFieldValue = rsCurrent.Fields(sArg).Value.ToString()
        End If
    End Function

    ''' <summary>
    ''' Needs three comma-separated arguments, city, state and zip, each a column or quoted literal.
    ''' With city and state both present it builds 'City, ST 12345-6789', otherwise the parts are
    ''' joined by single spaces. Length is the three parts plus 2, so it is 2 only when all are
    ''' empty, and then sEmpty is returned.
    ''' </summary>
    Private Function FormatCityStateZip(ByVal FieldMapping As String, _
                                        ByVal sEmpty As String) As String
        Dim rs As ADODB.Recordset = Me.recordset()
        Dim sCSZ As String
        Dim sParms() As String = FieldMapping.Split(",")
        Dim sCity As String
        Dim sState As String
        Dim sZip As String
        sCSZ = sEmpty
        sCity = ArgFieldValue(sParms(0).ToString, rs)
        sState = ArgFieldValue(sParms(1).ToString, rs)
        sZip = ArgFieldValue(sParms(2).ToString, rs)

        If Len(sCity) > 0 And Len(sState) > 0 Then
            sCSZ = sCity & ", " & sState & " " & FormatZip(sZip, True)
        Else
            sCSZ = sCity & " " & sState & " " & FormatZip(sZip, True)
        End If
        If Len(sCSZ) = 2 Then
            sCSZ = sEmpty
        End If
        FormatCityStateZip = sCSZ

    End Function

    'Function to Format Phone / Fax numbers 
    Private Function FormatPhoneFax(ByVal FieldMapping As String, _
                           Optional ByVal bIsValue As Boolean = False) As String
        ' In column mode FieldMapping names the phone column then the extension column; with
        ' bIsValue it is the phone text itself and no extension is added. Punctuation is stripped
        ' only when the text is not already numeric.
        Dim rs As ADODB.Recordset = Me.recordset()
        Dim sNewPhone As String
        Dim sNewExtension As String
        Dim s_Type As String = "Phone"

        FormatPhoneFax = ""
        sNewExtension = ""
        Dim sParms() As String
        Dim sPhone As String
        If bIsValue = False Then
            sParms = FieldMapping.Split(",")
            sPhone = Trim(rs.Fields(sParms(0)).Value.ToString() + "")
            sNewExtension = Trim(rs.Fields(sParms(1)).Value.ToString() + "")
        Else
            sPhone = Trim(FieldMapping + "")
            sParms = s_Type.Split(",")
        End If

        If Len(sPhone) > 0 Then
            If Not IsNumeric(sPhone) Then
                sPhone = Trim(Replace(Replace(Replace(Replace(Replace(Replace(sPhone, "(", ""), ")", ""), "-", ""), ".", ""), " ", ""), "?", ""))
            End If
            If Not IsNumeric(sPhone) Then
                sNewPhone = If(bIsValue, Trim(FieldMapping + ""), Trim(rs.Fields(sParms(0)).Value.ToString() + ""))
                ' A value that is still not numeric is shown raw, as passed or from the first
                ' parameter's column; the jump also skips the extension.
                GoTo newphoneformatexit
            End If
            ' Eleven or more digits starting with 1 keep the 1 in front: 15551234567 gives 1(555)
            ' 123-4567, and digits after the eleventh are dropped.
            If Len(sPhone) > 10 And Left(sPhone, 1) = "1" Then
                If Len(sPhone) <= 11 Then
                    sPhone = Space(11 - Len(sPhone)) & sPhone
                End If
                sNewPhone = Left(sPhone, 1)
                If Trim(Mid(sPhone, 1, 3)) <> "" Then
                    sNewPhone = sNewPhone + "(" & Mid(sPhone, 2, 3) & ") "
                End If
                sNewPhone = sNewPhone + Mid(sPhone, 5, 3)
                If Trim(sNewPhone) <> "" Then
                    sNewPhone = sNewPhone & "-" & Mid(sPhone, 8, 4)
                Else
                    sNewPhone = sNewPhone + Mid(sPhone, 8, 4)
                End If
            Else
                ' Up to ten digits are left-padded with spaces so a short number has a blank area
                ' code: 5551234567 gives (555) 123-4567 and 1234567 gives 123-4567. Longer input
                ' without a leading 1 keeps only its first ten digits.
                If Len(sPhone) <= 10 Then
                    sPhone = Space(10 - Len(sPhone)) & sPhone
                End If
                If Trim(Left(sPhone, 3)) <> "" Then
                    sNewPhone = "(" + Left(sPhone, 3) + ") "
                End If
                sNewPhone = sNewPhone + Mid(sPhone, 4, 3)
                If Trim(sNewPhone) <> "" Then
                    sNewPhone = sNewPhone & "-" & Mid(sPhone, 7, 4)
                Else
                    sNewPhone = sNewPhone + Mid(sPhone, 7, 4)
                End If
            End If
        End If
        ' Appending 0 before CLng makes an empty extension convert to 0 and lets 0 or 00 be
        ' skipped, while 12 becomes 120 and is shown as x12; at most nine characters are kept, and
        ' a non-numeric extension makes CLng throw.
        If Not (Trim(sNewExtension) = "") And Not CLng(sNewExtension & 0) = 0 Then
            sNewPhone = sNewPhone + " x" + Left(Trim(sNewExtension), 9)
        End If
newphoneformatexit:
        FormatPhoneFax = sNewPhone

    End Function

    ''' <summary>
    ''' Takes a column name, or the ZIP text itself when bIsValue is True. Dashes are removed only
    ''' from non-numeric text, then anything longer than five characters is split after the fifth:
    ''' 123456789 and 12345-6789 both give 12345-6789. Empty input returns Nothing.
    ''' </summary>
    Private Function FormatZip(ByVal FieldMapping As String, _
                              Optional ByVal bIsValue As Boolean = False) As String
        Dim rs As ADODB.Recordset = Me.recordset()
        Dim sNewZip As String

        FormatZip = ""

        Dim zipcode As String
        If bIsValue = False Then
            zipcode = Trim(rs.Fields(FieldMapping).Value.ToString() + "")
        Else
            zipcode = Trim(FieldMapping + "")
        End If

        If Len(zipcode) > 0 Then
            If Not IsNumeric(zipcode) Then
                zipcode = zipcode.Replace("-", "").Trim()
            End If
            If Len(zipcode) > 5 Then
                sNewZip = Left(zipcode, 5) + "-" + Mid(zipcode, 6)
            Else
                sNewZip = zipcode
            End If
        End If
        FormatZip = sNewZip

    End Function

    Private Function ProcessDisplayURL(ByVal FieldMapping As String) As String
        If InStr(FieldMapping, "://") = 0 Then
            If Left(FieldMapping, 4).ToUpper = "FTP." Then
                FieldMapping = "FTP://" & FieldMapping
            Else
                FieldMapping = "HTTP://" & FieldMapping
            End If
        End If
        ProcessDisplayURL = FieldMapping
    End Function

End Class
