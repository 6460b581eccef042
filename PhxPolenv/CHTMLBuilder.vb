' Assembles an HTML page from report sections. AddSection pairs each named template with a data
' recordset and options, and queues it in order. The template is looked up in the recordset
' assigned through rsHTMLTemplates, so that must be set first. HTML then joins an optional page
' header, each queued section's own HTML and an optional footer. The recordset helpers reshape
' data by column-name conventions: 'Name|Format|Aggregate' headers drive single-row totals and
' value formatting, and FieldListRecordset turns one record into Label/Value rows.
Imports System.Text
Imports PhxPolenv.CHTMLTemplate

Public Class CHTMLBuilder

    ''' <summary>
    ''' Running totals for one column during aggregation: Count is the number of non-null values
    ''' seen, while Total, Min and Max take numeric values only.
    ''' </summary>
    Public Structure typAggregate
        Dim Name As String
        Dim Count As Integer
        Dim Min As Double
        Dim Max As Double
        Dim Total As Double
    End Structure
    ''' <summary>
    ''' Sections in the order AddSection queued them; HTML renders them in this same order.
    ''' </summary>
    Dim mcolProfiles As New Collection
    Dim mbIncludeHeaderFooter As Boolean = True
    Dim mclsHTMLBuffer As New StringBuilder
    ''' <summary>
    ''' Template definitions; getProfile narrows this by TemplateName, so it must be assigned before
    ''' the first AddSection.
    ''' </summary>
    Dim mrsHTMLTemplates As ADODB.Recordset
    Dim mclsnewProfile As CHTMLTemplate
    ''' <summary>
    ''' Each section gets this same instance, not a copy; replacing it through the NVP setter
    ''' affects only sections added afterwards.
    ''' </summary>
    Dim mclsNVP As New CNameValuePairCollection

    Public WriteOnly Property rsHTMLTemplates() As ADODB.Recordset
        Set(ByVal Value As ADODB.Recordset)
            mrsHTMLTemplates = Value
        End Set
    End Property

    Public Sub AddSection(ByVal SectionName As String, _
            ByVal FieldNames As Object, _
            Optional ByVal SectionHeader As String = "", _
            Optional ByRef Recordset As ADODB.Recordset = Nothing, _
            Optional ByVal Indention As CEnumerations.enumIndentionLevel = 0, _
            Optional ByVal Repeating As Boolean = False, _
            Optional ByVal bHideSSN As Boolean = False)

        ' A fresh template object per call, so sections never share their settings.
        mclsnewProfile = New CHTMLTemplate
        ' Populate a new section with details
        With mclsnewProfile
            .NVP = NVP
            .recordset = Recordset
            ' getProfile hands back the shared template recordset itself with its filter set to
            ' this section; a later AddSection re-filters that same object.
            .Profile = getProfile(SectionName)
            ' An empty header argument skips the assignment, leaving whatever SectionHeader the
            ' template already holds.
            If SectionHeader <> vbNullString Then .SectionHeader = SectionHeader
            .Indention = Indention
            ' Writes into the matching template record's RepeatingInd only when True; False leaves
            ' the stored value unchanged.
            If Repeating = True Then .Profile.Fields("RepeatingInd").Value = Repeating
            .mbHideSSN = bHideSSN
            ' FieldNames is typed Object and stored as its ToString text, so passing Nothing
            ' raises here.
            .FieldNames = FieldNames.ToString
        End With
        ' Nothing is used as a key, so the same section name may be added more than once and each
        ' copy renders.
        mcolProfiles.Add(mclsnewProfile)
        mclsnewProfile = Nothing
    End Sub

    Public Property NVP() As CNameValuePairCollection
        Get
            Return mclsNVP
        End Get
        Set(ByVal Value As CNameValuePairCollection)
            mclsNVP = Value
        End Set
    End Property

    Public ReadOnly Property HTML() As String
        Get
            ' Using this variable rather than the global to prevent changes
            ' in one thread from affecting others
            Dim mclsHTMLBuffer As New StringBuilder
            Dim objHTML As CHTMLTemplate

            ' Header and footer are governed by the same flag, so the opening and closing page
            ' tags are either both present or both absent.
            If mbIncludeHeaderFooter = True Then
                mclsHTMLBuffer.Append(PageHeader)
            End If
            For Each objHTML In mcolProfiles
                mclsHTMLBuffer.Append(objHTML.HTML)
            Next objHTML
            If mbIncludeHeaderFooter = True Then
                mclsHTMLBuffer.Append(PageFooter)
            End If

            Dim strHTML As String = mclsHTMLBuffer.ToString
            mclsHTMLBuffer = Nothing
            Return strHTML
        End Get
    End Property

    Public Property IncludeHeaderFooter() As Boolean
        Get
            Return mbIncludeHeaderFooter
        End Get
        Set(ByVal Value As Boolean)
            mbIncludeHeaderFooter = Value
        End Set
    End Property

    Public ReadOnly Property PageHeader() As String
        Get
            Dim bld As New StringBuilder
            With bld
                .Append("<HTML><HEAD>")
                .Append(vbNewLine & "<TITLE></TITLE>")
                ' Relative stylesheet link, resolved against the location the page is served or
                ' saved from.
                .Append(vbNewLine & "<LINK REL='stylesheet' TYPE='text/css' HREF='Phoenix.css'>")
                .Append(vbNewLine & "</HEAD>")
                .Append(vbNewLine & "<BODY>")
            End With
            Return bld.ToString
        End Get
    End Property

    Public ReadOnly Property PageFooter() As String
        Get
            ' Closes the BODY and HTML elements opened by PageHeader.
            Return vbNewLine & "</body></html>"
        End Get
    End Property

    Private Function getProfile(ByVal SectionName As String) As ADODB.Recordset
        With mrsHTMLTemplates
            ' Setting Filter also moves the cursor to the first matching record, which is the one
            ' the section reads.
            .Filter = "[TemplateName] = '" & SectionName & "'"
            ' EOF right after filtering means no template has that name; the error raised here
            ' reaches the AddSection caller.
            If .EOF Then
                Err.Raise(-1, "CHTMLBuilder_getProfile", "HTML Template named """ & SectionName & """ not found.")
            End If
            Return mrsHTMLTemplates
        End With
    End Function

    ''' <summary>
    ''' Pivots the current record of rst into one row per column; only the record at the cursor is
    ''' read. Example: a record with Policy_Number = 123 and Paid_Date = Null gives rows ('Policy
    ''' Number:', '123') and ('Paid Date:', '').
    ''' </summary>
    Public Function FieldListRecordset(ByVal rst As ADODB.Recordset)
        '  Create a new recordset with a Label and Value column
        Dim rstNew As New ADODB.Recordset

        rstNew.Fields.Append("Label", ADODB.DataTypeEnum.adVarChar, 512)
        rstNew.Fields.Append("Value", ADODB.DataTypeEnum.adVarChar, 512)

        ' Opening with appended fields and no source yields an in-memory recordset that accepts
        ' AddNew.
        rstNew.Open()

        '  Populate the recordset with one record for each field in the original
        '  With Label = Column header and Value = Field value
        For Each fld As ADODB.Field In rst.Fields
            ' Add a new record
            rstNew.AddNew()
            rstNew.Fields(0).Value = fld.Name.Replace("_", " ") & ":"
            ' Appending "" turns a DBNull value into an empty string.
            rstNew.Fields(1).Value = fld.Value & ""
            rstNew.Update()
        Next

        rstNew.MoveFirst()

        Return rstNew
    End Function

    ''' <summary>
    ''' Collapses a recordset into one totals row when any column header names an aggregate in its
    ''' third '|' segment, then passes the result to FormattedRecordset so format codes apply.
    ''' Example: 'Premium|$|SUM' over 100, Null, 250 gives one row with Premium '$350' in a US
    ''' culture. The source is read to EOF and left there.
    ''' </summary>
    Private Function AggregatedRecordset(ByVal UnAggregatedRecordset As ADODB.Recordset) As ADODB.Recordset
        Dim nAggregates As Integer

        ' Intialize for aggregates

        Dim rstAggregated As New ADODB.Recordset
        ' One accumulator per column, indexed like the recordset's 0-based fields.
        Dim aryAggregate(UnAggregatedRecordset.Fields.Count - 1) As typAggregate

        ' Scan the incoming recordset for aggregates,
        ' establish a separate recordset if there are, and
        ' initialize the array

        For Each fld As ADODB.Field In UnAggregatedRecordset.Fields

            ' Create an identical structure to copy values to

            rstAggregated.Fields.Append(fld.Name, ADODB.DataTypeEnum.adVarChar, 256)

            ' If there's an aggregation indicator in the column header, bump the count

            Dim flds() As String = fld.Name.Split("|")
            ' At least three segments are needed before flds(2) can be read; 'Premium|$' has only
            ' two.
            If UBound(flds) > 1 Then
                Select Case UCase(flds(2))
                    Case "SUM", "MIN", "MAX", "AVG"
                        nAggregates += 1
                End Select
            End If
        Next

        ' Opened only after every column is appended, since fields are added to the recordset
        ' before it is opened.
        rstAggregated.Open()

        ' Sum through the records if there are aggregates
        If nAggregates > 0 Then
            ' Accumulates every column, not only aggregated ones, because non-aggregated columns
            ' are later filled with their maximum.
            While Not UnAggregatedRecordset.EOF

                For nField As Integer = LBound(aryAggregate) To UBound(aryAggregate)
                    Dim bFirstTimeThrough As Boolean = True
                    ' If not null, increment the record count for AVG function
                    If Not IsDBNull(UnAggregatedRecordset.Fields(nField).Value) Then
                        ' Count includes non-numeric, non-null values, so AVG divides by them too;
                        ' for example 10, 'n/a', 30 averages to 40 / 3.
                        aryAggregate(nField).Count = aryAggregate(nField).Count + 1
                        bFirstTimeThrough = False
                    End If
                    ' If the value is numeric, add it to the total
                    If IsNumeric(UnAggregatedRecordset.Fields(nField).Value) Then
                        aryAggregate(nField).Total = aryAggregate(nField).Total + Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)
                        bFirstTimeThrough = False
                    End If
                    ' if the value is >, reset the Max
                    If IsNumeric(UnAggregatedRecordset.Fields(nField).Value) AndAlso (aryAggregate(nField).Count = 1 OrElse aryAggregate(nField).Max < Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)) Then
                        aryAggregate(nField).Max = Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)
                        bFirstTimeThrough = False
                    End If
                    ' if the value is <, reset the Min
                    If IsNumeric(UnAggregatedRecordset.Fields(nField).Value) AndAlso (aryAggregate(nField).Count = 1 OrElse aryAggregate(nField).Min > Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)) Then
                        aryAggregate(nField).Min = Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)
                        bFirstTimeThrough = False
                    End If
                    ' If we've processed every possibility we initialize any empty Max values
                    ' with the first value

                    If bFirstTimeThrough AndAlso IsNumeric(UnAggregatedRecordset.Fields(nField).Value) Then aryAggregate(nField).Max = Convert.ToDouble(UnAggregatedRecordset.Fields(nField).Value)
                Next
                UnAggregatedRecordset.MoveNext()
            End While

            ' Add a new record with the aggregated values

            rstAggregated.AddNew()
            ' Writes the single result row as strings, choosing for each column the statistic
            ' named in its header.
            For nField As Integer = LBound(aryAggregate) To UBound(aryAggregate)
                Dim flds() As String = rstAggregated.Fields(nField).Name.Split("|")
                If UBound(flds) > 1 Then
                    Select Case UCase(flds(2))
                        Case "SUM"
                            rstAggregated.Fields(nField).Value = aryAggregate(nField).Total & ""
                        Case "MIN"
                            rstAggregated.Fields(nField).Value = aryAggregate(nField).Min & ""
                        Case "MAX"
                            rstAggregated.Fields(nField).Value = aryAggregate(nField).Max & ""
                        Case "AVG"
                            ' Total / Count is floating-point division, so values 10 and 25 give
                            ' '17.5'.
                            rstAggregated.Fields(nField).Value = (aryAggregate(nField).Total / aryAggregate(nField).Count) & ""
                        Case Else
                            rstAggregated.Fields(nField).Value = aryAggregate(nField).Max & ""
                    End Select
                Else
                    ' Columns with no aggregate segment show their largest numeric value, or 0
                    ' when none was numeric.
                    rstAggregated.Fields(nField).Value = aryAggregate(nField).Max & ""
                End If
            Next
            rstAggregated.Update()
            rstAggregated.MoveFirst()
        Else
            ' With no aggregates the clone exposes the source rows unchanged, keeping the full
            ' header names for FormattedRecordset.
            rstAggregated = UnAggregatedRecordset.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        End If

        ' Copy the original filter

        rstAggregated.Filter = UnAggregatedRecordset.Filter

        Return FormattedRecordset(rstAggregated)

    End Function

    ''' <summary>
    ''' Returns a recordset whose column names keep only the part before the first '|'. Values are
    ''' formatted by the second segment's code: $, # and % round to whole units, while $00, #00 and
    ''' %00 give two decimals. An empty code copies the text, an unknown code shows '***', and
    ''' non-numeric values are copied as text. Example: 'Rate|%00' holding 0.125 becomes column Rate
    ''' with '12.50%'.
    ''' </summary>
    Private Function FormattedRecordset(ByVal UnFormattedRecordset As ADODB.Recordset) As ADODB.Recordset
        Dim nFormatCount As Integer
        Dim rstFormatted As New ADODB.Recordset

        For Each fld As ADODB.Field In UnFormattedRecordset.Fields
            Dim flds() As String = fld.Name.Split("|")
            rstFormatted.Fields.Append(flds(0), ADODB.DataTypeEnum.adVarChar, 256)
            ' Count the fields that carry a format specifier
            If UBound(flds) > 0 Then
                nFormatCount += 1
            End If
        Next

        If nFormatCount > 0 Then

            Dim colXREFValues As New Collection
            Dim blnXRef As Boolean

            ' Declare a couple of helper fields
            Dim fldField As ADODB.Field
            Dim fldFormatted As ADODB.Field

            rstFormatted.Open()

            While Not UnFormattedRecordset.EOF

                ' One output row per source row, carrying every source column.
                rstFormatted.AddNew()

                For Each fldField In UnFormattedRecordset.Fields

                    ' Parse out the field name

                    Dim flds() As String = fldField.Name.Split("|")

                    ' Reference the field to be updated

                    fldFormatted = rstFormatted.Fields(fldField.Name.Split("|")(0))

                    ' Null values become empty strings before formatting.
                    Dim sValue As String = fldField.Value & ""

                    ' XRef setup
                    If UBound(flds) > 1 Then
                        Dim vntTest As Object
                        blnXRef = False
                        On Error Resume Next
                        ' Uses the fourth segment as a key. A missing key, or a header with only
                        ' three segments, raises an error that Resume Next turns into blnXRef =
                        ' False.
                        vntTest = colXREFValues(flds(3))
                        blnXRef = Err.Number = 0
                    End If

                    ' Format specifiers
                    On Error Resume Next
                    ' Select Case True takes the first case whose test holds: headers containing
                    ' '|' are formatted by code, others are copied as text.
                    Select Case True
                        Case InStr(fldField.Name, "|") > 0
                            Select Case flds(1)
                                Case "$" ' Dollars
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatCurrency(sValue, 0)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                Case "#"  ' Numbers
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatNumber(sValue, 0)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                Case "%"  ' Percentages
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatPercent(sValue, 0)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                Case "$00" ' Dollars
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatCurrency(sValue, 2)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                Case "#00" ' Numbers
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatNumber(sValue, 2)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                Case "%00" ' Percentages
                                    If IsNumeric(sValue) Then
                                        fldFormatted.Value = FormatPercent(sValue, 2)
                                    Else
                                        fldFormatted.Value = sValue
                                    End If
                                ' A header such as 'Name||SUM' has an empty format segment, so its
                                ' value is copied as text.
                                Case "" ' For any field in the XREF collection
                                    fldFormatted.Value = sValue
                                Case Else
                                    fldFormatted.Value = "***"
                            End Select
                        Case Else
                            fldFormatted.Value = sValue
                    End Select
                    ' Restores normal error handling so errors outside the formatting step are
                    ' raised again.
                    On Error GoTo 0

                Next
                ' Proceed to the next record
                rstFormatted.Update()
                UnFormattedRecordset.MoveNext()
            End While

            ' Guards MoveFirst, which raises on an empty recordset.
            If rstFormatted.RecordCount > 0 Then
                rstFormatted.MoveFirst()
            End If

        Else
            ' With no format codes the source is cloned as is, keeping its original column names.
            rstFormatted = UnFormattedRecordset.Clone(ADODB.LockTypeEnum.adLockUnspecified)

        End If

        ' Copy the original filter

        rstFormatted.Filter = UnFormattedRecordset.Filter

        Return rstFormatted

    End Function

End Class
