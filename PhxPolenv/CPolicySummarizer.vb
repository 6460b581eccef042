' Builds an HTML summary page for one policy, or XML when asked, from a tree of section
' definitions. Each definition row names a template, a data source and its parent section. Each
' top-level section's markup is written into a column of the parent page's one-row recordset, and
' the parent template is then rendered around those columns. Most section data comes from
' XLinkRecordset, which caches views per LOB filter and passes them through key matching,
' aggregation, formatting with code-list lookups, and optional comma joining of grouped values.
' ProcessSummary recurses into child sections, filtering each child's data on its parent row's
' key. GetPolicySummary has to run first, because it sets the header, agency and producer fields
' that ProcessTemplate and FormattedRecordset read.
Imports TalleVo
Imports PhxLibS
Imports ADODB
Imports MelviVan

<CLSCompliant(False)> Public Class CPolicySummarizer

    ''' <summary>
    ''' Markup added before the page only when HTML, not XML, is requested. It links a screen
    ''' stylesheet and a print stylesheet whose paths keep the %DataPath% token exactly as written,
    ''' because nothing in this class replaces it. PAGE_FOOTER closes the body and the document in
    ''' the same case.
    ''' </summary>
    Private Const PAGE_HEADER As String = "<HTML><HEAD>" & vbCrLf & "<TITLE></TITLE>" & vbCrLf & "<LINK REL='stylesheet' TYPE='text/css' HREF='%DataPath%\STYLES\Phoenix.css' media='screen'>" + vbCrLf & "<LINK REL='stylesheet' TYPE='text/css' HREF='%DataPath%\STYLES\PhoenixPrint.css' media='print'>" + vbCrLf + "</HEAD>" + vbCrLf + "<BODY>"
    Private Const PAGE_FOOTER As String = vbCrLf & "</body></html>"
    Private Const ADMIN_ROLES As Long = -255

    ''' <summary>
    ''' Output buffer. It is recreated at the start of each GetPolicySummary call, so text from an
    ''' earlier call never reaches the next result.
    ''' </summary>
    Private mclsHTML As System.Text.StringBuilder
    ''' <summary>
    ''' Policy header row saved by GetPolicySummary. ProcessTemplate and FormattedRecordset read
    ''' XSETHeaderID, StatusCode and PrevTrnEffTS from it, so they depend on GetPolicySummary having
    ''' run first on this instance.
    ''' </summary>
    Private mclsPolicyHeader As Recordset
    ''' <summary>
    ''' Template profiles, taken through CDatabase.GetUpdatableRecordSet. Its Filter is moved to one
    ''' TemplateName before each render, and ProcessSummary writes its repeatingind column, so the
    ''' current row is state shared by every render call.
    ''' </summary>
    Private mclsTemplates As Recordset
    ''' <summary>
    ''' Page-level template. Its one-row recordset holds one long text column per section name, and
    ''' each top-level section's markup is stored there before the page itself is rendered.
    ''' </summary>
    Private mclsParentTemplate As CHTMLTemplate
    Private mlPolicyID As Integer

    ''' <summary>
    ''' Header-derived values. FormattedRecordset substitutes msNAICCompanyName, msInsurerName and
    ''' msProducerName into columns typed naicd, insurer and producer. Producers 2 to 5 and the five
    ''' commission texts are substituted by name into the finished page. With no header row the
    ''' producer and commission fields are cleared, the company name comes from the company group
    ''' row when one exists, and the insurer is cleared only in that case; otherwise both keep what
    ''' an earlier call left.
    ''' </summary>
    Private msNAICCompanyName As String
    Private msInsurerName As String
    Private msProducerName As String
    Private msProducerName2 As String
    Private msProducerName3 As String
    Private msProducerName4 As String
    Private msProducerName5 As String
    Private msCommission1 As String
    Private msCommission2 As String
    Private msCommission3 As String
    Private msCommission4 As String
    Private msCommission5 As String

    Private miEmpID As Integer

    Private mclsAgency As CAgency

    Private Const ADDITIONAL_INTERESTS_HEADER As String = "Additional Interests"
    Private Const ADDITIONAL_INTEREST_HEADER As String = "Additional Interest"
    Private Const ADDITIONAL_INTEREST_BOPGL_HEADER As String = "Additional Interests - BOP - GL"
    Private Const ADDITIONAL_INTEREST_BOPPR_HEADER As String = "Additional Interests - BOP - Property"
    Private Const UNDERLYING_INSURANCE_HEADER As String = "Underlying Insurance"
    Private Const OTHRC_PAGE_HEADER As String = "Commercial Other"
    Private Const OTHRP_PAGE_HEADER As String = "Personal - Other"

    Private Const MAX_NATURE_OF_INTEREST_LENGTH As Integer = 30

    ''' <summary>
    ''' Caches of XLink objects and the recordsets built from them. Each key is the relationship
    ''' string, a pipe, then the field definitions. Multi-root and single-root views are kept in
    ''' separate dictionaries because they are created with different CreateXlink arguments.
    ''' XLinkRecordset empties all four whenever the LOB filter it receives changes.
    ''' </summary>
    Private dictXLINKMultiRoot As New Dictionary(Of String, CXLink)
    Private dictXLINK As New Dictionary(Of String, CXLink)
    Private dictRSMultiRoot As New Dictionary(Of String, Recordset)
    Private dictRS As New Dictionary(Of String, Recordset)
    ''' <summary>
    ''' LOB filter of the latest XLinkRecordset call, stored before any HOME to BOAT remapping. For
    ''' package policies, ProcessTemplate uses it as the LOB when building advanced-option code
    ''' names.
    ''' </summary>
    Private lastLOBFilter As String = String.Empty

    Public WriteOnly Property EmpID() As Integer
        Set(ByVal Value As Integer)
            miEmpID = Value
        End Set
    End Property

    ''' <summary>
    ''' Renders the whole summary in order: read the header into shared fields, pick the parent page
    ''' definition, render each child section into the parent's recordset, render the parent, then
    ''' patch placeholders. rsHTMLPolicySummary holds the section definitions (Name, ParentName,
    ''' TemplateName and the data source columns). It is filtered in place, so the caller's
    ''' recordset ends with a changed Filter. With returnXML, each section renders only its first
    ''' data pass and no page wrapper is added.
    ''' </summary>
    Public Function GetPolicySummary(ByVal clsXSet As CXSet _
                                    , ByVal rsPolicyHeader As ADODB.Recordset _
                                    , ByVal rsCompanyGroupIconInfo As ADODB.Recordset _
                                    , ByVal clsCodeLists As CCodeList _
                                    , ByVal clsLOBInfo As JaltaVo.CLOBInfo _
                                    , ByVal rsHTMLTemplate As ADODB.Recordset _
                                    , ByVal rsHTMLPolicySummary As ADODB.Recordset _
                                    , ByVal clsAgency As CAgency _
                                    , ByVal rsAgencyInfo As ADODB.Recordset _
                                    , ByVal iActBranchId As Integer _
                                    , Optional ByVal templateName As String = "" _
                                    , Optional ByVal returnXML As Boolean = False) As String

        Dim rsHTMLPolicySummary_Loc As ADODB.Recordset
        Dim sTemplate As String
        Dim rsPreProcessedRS_Loc As Recordset
        Dim sParentName As String
        Dim sFieldNames As String
        Dim sQuery As String
        Dim cmdChg As System.Data.IDbCommand
        Dim dsChgs As System.Data.DataSet
        Dim aryPolicychgs As List(Of String) = Nothing
        Dim rsPolicyChanges As Recordset

        Dim rsSplProcessed As Recordset
        Dim rsTemp As Recordset


        mclsHTML = New System.Text.StringBuilder
        mclsAgency = clsAgency

        mclsPolicyHeader = rsPolicyHeader

        rsHTMLPolicySummary_Loc = rsHTMLPolicySummary

        ' The profiles are taken through CDatabase.GetUpdatableRecordSet because ProcessSummary
        ' later writes repeatingind into the current profile row.
        mclsTemplates = CDatabase.GetUpdatableRecordSet(rsHTMLTemplate, True)

        ' Header values are read only when at least one header row exists. The five commission
        ' blocks below repeat one pattern for producers 1 to 5.
        If Not mclsPolicyHeader Is Nothing AndAlso mclsPolicyHeader.RecordCount > 0 Then


            msNAICCompanyName = mclsPolicyHeader.Fields("WritingCompanyName").Value
            msInsurerName = mclsPolicyHeader.Fields("CompanyName").Value

            ' NAIC Code can be blank for non-American carriers who write for American
            ' agencies

            If Not IsDBNull(mclsPolicyHeader.Fields("ProdName").Value) Then
                msProducerName = mclsPolicyHeader.Fields("ProdName").Value
            Else
                msProducerName = ""
            End If


            If Not IsDBNull(mclsPolicyHeader.Fields("ProdName2").Value) Then
                msProducerName2 = mclsPolicyHeader.Fields("ProdName2").Value
            Else
                msProducerName2 = ""
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("ProdName3").Value) Then
                msProducerName3 = mclsPolicyHeader.Fields("ProdName3").Value
            Else
                msProducerName3 = ""
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("ProdName4").Value) Then
                msProducerName4 = mclsPolicyHeader.Fields("ProdName4").Value
            Else
                msProducerName4 = ""
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("ProdName5").Value) Then
                msProducerName5 = mclsPolicyHeader.Fields("ProdName5").Value
            Else
                msProducerName5 = ""
            End If
            ' Commission text starts with the ==comm== marker whenever an amount exists. For type
            ' C or P, the amount gets two decimals plus a percent sign and the type letter, so
            ' 12.5 with type P gives ==comm==12.50%P. Type D gives culture currency with two
            ' decimals, such as ==comm==$12.50. Any other type, or a null type, gives the bare
            ' number ==comm==12.50. A null amount gives empty text whatever the type.
            If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission").Value) And Not IsDBNull(mclsPolicyHeader.Fields("Prod_CommType1").Value) Then
                If mclsPolicyHeader.Fields("Prod_CommType1").Value = "C" Or mclsPolicyHeader.Fields("Prod_CommType1").Value = "P" Then
                    msCommission1 = "==comm==" & (Format(CDec(mclsPolicyHeader.Fields("Prod_Commission").Value), "##0.00") + "%" + mclsPolicyHeader.Fields("Prod_CommType1").Value)
                Else
                    'if commission type is dollar, we need to format it as dollar.
                    If mclsPolicyHeader.Fields("Prod_CommType1").Value = "D" Then
                        msCommission1 = "==comm==" + FormatCurrency((mclsPolicyHeader.Fields("Prod_Commission").Value).ToString(), 2)
                    Else
                        msCommission1 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission").Value), "##0.00")
                    End If
                End If
            Else
                If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission").Value) Then
                    msCommission1 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission").Value), "##0.00")
                Else
                    msCommission1 = ""
                End If
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission2").Value) And Not IsDBNull(mclsPolicyHeader.Fields("Prod_CommType2").Value) Then
                If mclsPolicyHeader.Fields("Prod_CommType2").Value = "C" Or mclsPolicyHeader.Fields("Prod_CommType2").Value = "P" Then
                    msCommission2 = "==comm==" & (Format(CDec(mclsPolicyHeader.Fields("Prod_Commission2").Value), "##0.00") + "%" + mclsPolicyHeader.Fields("Prod_CommType2").Value)
                Else
                    If mclsPolicyHeader.Fields("Prod_CommType2").Value = "D" Then
                        msCommission2 = "==comm==" + FormatCurrency((mclsPolicyHeader.Fields("Prod_Commission2").Value).ToString(), 2)
                    Else
                        msCommission2 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission2").Value), "##0.00")
                    End If
                End If
            Else
                If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission2").Value) Then
                    msCommission2 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission2").Value), "##0.00")
                Else
                    msCommission2 = ""
                End If
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission3").Value) And Not IsDBNull(mclsPolicyHeader.Fields("Prod_CommType3").Value) Then
                If mclsPolicyHeader.Fields("Prod_CommType3").Value = "C" Or mclsPolicyHeader.Fields("Prod_CommType3").Value = "P" Then
                    msCommission3 = "==comm==" & (Format(CDec(mclsPolicyHeader.Fields("Prod_Commission3").Value), "##0.00") + "%" + mclsPolicyHeader.Fields("Prod_CommType3").Value)
                Else
                    If mclsPolicyHeader.Fields("Prod_CommType3").Value = "D" Then
                        msCommission3 = "==comm==" + FormatCurrency((mclsPolicyHeader.Fields("Prod_Commission3").Value).ToString(), 2)
                    Else
                        msCommission3 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission3").Value), "##0.00")
                    End If
                End If
            Else
                If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission3").Value) Then
                    msCommission3 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission3").Value), "##0.00")
                Else
                    msCommission3 = ""
                End If
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission4").Value) And Not IsDBNull(mclsPolicyHeader.Fields("Prod_CommType4").Value) Then
                If mclsPolicyHeader.Fields("Prod_CommType4").Value = "C" Or mclsPolicyHeader.Fields("Prod_CommType4").Value = "P" Then
                    msCommission4 = "==comm==" & (Format(CDec(mclsPolicyHeader.Fields("Prod_Commission4").Value), "##0.00") + "%" + mclsPolicyHeader.Fields("Prod_CommType4").Value)
                Else
                    If mclsPolicyHeader.Fields("Prod_CommType4").Value = "D" Then
                        msCommission4 = "==comm==" + FormatCurrency((mclsPolicyHeader.Fields("Prod_Commission4").Value).ToString(), 2)
                    Else
                        msCommission4 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission4").Value), "##0.00")
                    End If
                End If
            Else
                If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission4").Value) Then
                    msCommission4 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission4").Value), "##0.00")
                Else
                    msCommission4 = ""
                End If
            End If

            If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission5").Value) And Not IsDBNull(mclsPolicyHeader.Fields("Prod_CommType5").Value) Then
                If mclsPolicyHeader.Fields("Prod_CommType5").Value = "C" Or mclsPolicyHeader.Fields("Prod_CommType5").Value = "P" Then
                    msCommission5 = "==comm==" & (Format(CDec(mclsPolicyHeader.Fields("Prod_Commission5").Value), "##0.00") + "%" + mclsPolicyHeader.Fields("Prod_CommType5").Value)
                Else
                    If mclsPolicyHeader.Fields("Prod_CommType5").Value = "D" Then
                        msCommission5 = "==comm==" + FormatCurrency((mclsPolicyHeader.Fields("Prod_Commission5").Value).ToString(), 2)
                    Else
                        msCommission5 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission5").Value), "##0.00")
                    End If
                End If
            Else
                If Not IsDBNull(mclsPolicyHeader.Fields("Prod_Commission5").Value) Then
                    msCommission5 = "==comm==" + Format(CDec(mclsPolicyHeader.Fields("Prod_Commission5").Value), "##0.00")
                Else
                    msCommission5 = ""
                End If
            End If

        Else
            ' Without a header row, every producer and commission placeholder is later replaced by
            ' empty text in the final page.
            msProducerName = ""
            msProducerName2 = ""
            msProducerName3 = ""
            msProducerName4 = ""
            msProducerName5 = ""
            msCommission1 = ""
            msCommission2 = ""
            msCommission3 = ""
            msCommission4 = ""
            msCommission5 = ""
            ' The company group row, when present, supplies the company name that naicd columns
            ' show, and the insurer name is blanked.
            If Not rsCompanyGroupIconInfo Is Nothing AndAlso rsCompanyGroupIconInfo.RecordCount > 0 Then
                msNAICCompanyName = rsCompanyGroupIconInfo.Fields("CompanyName").Value
                msInsurerName = ""
            End If
        End If

        ' For package LOBs, the LOB codes of the package parts are collected. Each child section
        ' is later rendered only when its LOBFilter is one of them. Personal packages read the
        ' PackageInfo node and all others CommlPackageInfo. For every other LOB the list stays
        ' Nothing, and no section is skipped on this ground.
        If clsXSet.LOB = "PPKGE" Or clsXSet.LOB = "CPKGE" Or clsXSet.LOB = "BOP" Or clsXSet.LOB = "INMRC" Then
            aryPolicychgs = New List(Of String)()

            If clsXSet.LOBType = "P" Then
                rsPolicyChanges = clsXSet.Node("PackageInfo")
            Else
                rsPolicyChanges = clsXSet.Node("CommlPackageInfo")
            End If

            ' The node recordset is read from its current position to EOF and left there.
            While (Not rsPolicyChanges.EOF())

                aryPolicychgs.Add(rsPolicyChanges.Fields("LOBCd").Value & "")

                rsPolicyChanges.MoveNext()

            End While
        End If


        ' The parent page name is Summary plus a LOB code. With a base LOB code and no explicit
        ' template name, the base code is used, so base AUTOP gives SummaryAUTOP; a life policy
        ' keeps its own LOB. Otherwise an explicit templateName wins. With neither, the policy's
        ' own LOB is used.
        If clsLOBInfo.BaseLOBCd.Length > 0 And templateName.Length = 0 Then
            Select Case clsXSet.LOB.ToLowerInvariant()
                Case "life"
                    sParentName = "Summary" & clsXSet.LOB
                Case Else
                    sParentName = "Summary" & clsLOBInfo.BaseLOBCd
            End Select
        Else
            If (templateName.Length > 0) Then
                sParentName = templateName
            Else
                sParentName = "Summary" & clsXSet.LOB
            End If
        End If

        ' The EOF test runs on the definitions recordset as handed in, before any filter is set
        ' here. A recordset with no current row makes the name fall back to the generic personal
        ' or commercial page. Other LOB types keep the name chosen above.
        If rsHTMLPolicySummary_Loc.EOF Then
            ' Failed to find the policy summary template for the LOB. Check the LOB type
            Select Case clsXSet.LOBType
                Case "P"
                    sParentName = "Summary"
                Case "C"
                    sParentName = "SummaryCommercial"
            End Select
        End If

        ' Three filter steps follow. First select the parent row to learn its TemplateName, then
        ' point the profiles at that template, then switch the definitions to the parent's
        ' children, which the loop walks. The parent row must exist, since its TemplateName is
        ' read without a check.
        rsHTMLPolicySummary_Loc.Filter = "[Name] = '" & sParentName & "'"

        mclsTemplates.Filter = "[TemplateName] = '" & rsHTMLPolicySummary_Loc.Fields("TemplateName").Value & "'"


        rsHTMLPolicySummary_Loc.Filter = "[ParentName] = '" & sParentName & "'"

        mclsParentTemplate = New CHTMLTemplate(mclsAgency)
        ' The parent profile's FieldMapping is a comma list of column names. CreateRecordset makes
        ' one empty row with a column for each, and every child section's Name has to appear in
        ' that list, because its markup is stored in the column of that name.
        mclsParentTemplate.recordset = CreateRecordset(mclsTemplates.Fields("FieldMapping").Value)
        mclsParentTemplate.Profile = mclsTemplates

        While Not rsHTMLPolicySummary_Loc.EOF

            Dim HTMLsb As New System.Text.StringBuilder

            sTemplate = rsHTMLPolicySummary_Loc.Fields("Name").Value

            ' A read-only clone lets the loop filter the grandchildren, meaning the sections whose
            ' ParentName is this child, without moving the cursor of the outer definitions
            ' recordset. The sort runs under On Error Resume Next, so a sort that fails leaves the
            ' clone unsorted instead of stopping the page.
            rsSplProcessed = rsHTMLPolicySummary_Loc.Clone(LockTypeEnum.adLockReadOnly)

            'Sort on HTMLPolicySummaryID column to ensure proper
            'processing of policy summary templates
            On Error Resume Next
            rsSplProcessed.Sort = "[Seq] asc, [HTMLPolicySummaryID] asc"
            On Error GoTo 0

            rsSplProcessed.Filter = "[ParentName] = '" & rsHTMLPolicySummary_Loc.Fields("Name").Value & "'"

            ' The data source is picked in this order. A field-list section becomes Label/Value
            ' rows built from its first data row. A few named sections call a dedicated stored
            ' procedure with ids from the header. Everything else goes through XLinkRecordset.
            ' Sections whose LOBFilter is not among the package parts are skipped entirely, and
            ' their column is set to empty text.
            If aryPolicychgs Is Nothing OrElse aryPolicychgs.Contains(rsHTMLPolicySummary_Loc.Fields("LOBFilter").Value) Then
                If rsHTMLPolicySummary_Loc.Fields("isfieldlistrecordset").Value Then
                    rsPreProcessedRS_Loc = FieldListRecordset(XLinkRecordset(rsHTMLPolicySummary_Loc.Fields("RelationshipString").Value & "", rsHTMLPolicySummary_Loc.Fields("fielddefinition").Value & "", "", rsHTMLPolicySummary_Loc.Fields("LOBFilter").Value, clsLOBInfo, clsXSet, clsCodeLists, rsHTMLPolicySummary_Loc.Fields("Multiroot").Value))
                ElseIf sTemplate = "LocationHazardsCGL" Or sTemplate = "CGLLocationHazardsCPKGE" Then
                    sQuery = "sPOL_GetLocationHazards " & mclsPolicyHeader.Fields("XSETHeaderID").Value
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                ElseIf sTemplate = "ProposalXMLHazards" Then
                    sQuery = "sPOL_GetScheduleOfHazards " & mclsPolicyHeader.Fields("XSETHeaderID").Value
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                ElseIf sTemplate = "AgencyContact" Then
                    sQuery = "sADM_AgencyContact_GET " & mclsPolicyHeader.Fields("Entity_AgencyID").Value & ", " & iActBranchId
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                ElseIf sTemplate = "BranchSettings" Then
                    sQuery = "sPOL_GetBranchSettings " & mclsPolicyHeader.Fields("PolTrackingID").Value
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                ElseIf ((rsHTMLPolicySummary_Loc.Fields("TemplateName").Value).ToString().ToUpper()) = "ACCIDENTVIOLATIONS" Then
                    sQuery = "sPOL_GetAccidentViolations " & mclsPolicyHeader.Fields("XSETHeaderID").Value
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                ElseIf ((rsHTMLPolicySummary_Loc.Fields("TemplateName").Value).ToString().ToUpper()) = "INTERNALREMARKS" Then
                    sQuery = "sPOL_GetInternalRemarks " & mclsPolicyHeader.Fields("XSETHeaderID").Value
                    rsPreProcessedRS_Loc = mclsAgency.DatabaseProxy.OpenADORecordset(sQuery, True)
                Else
                    rsPreProcessedRS_Loc = XLinkRecordset(rsHTMLPolicySummary_Loc.Fields("RelationshipString").Value & "", rsHTMLPolicySummary_Loc.Fields("fielddefinition").Value & "", "", rsHTMLPolicySummary_Loc.Fields("LOBFilter").Value, clsLOBInfo, clsXSet, clsCodeLists, rsHTMLPolicySummary_Loc.Fields("Multiroot").Value)
                End If

                ' XLinkRecordset returns Nothing when the relationship string or field definitions
                ' are blank, and the template is still rendered. The page header is given the
                ' company group row, the agency logo gets the agency row, and any other template
                ' gets Nothing.
                If rsPreProcessedRS_Loc Is Nothing Then
                    mclsTemplates.Filter = "[TemplateName] = '" & rsHTMLPolicySummary_Loc.Fields("TemplateName").Value & "'"
                    If rsHTMLPolicySummary_Loc.Fields("TemplateName").Value = "PageHeader" Then
                        rsPreProcessedRS_Loc = rsCompanyGroupIconInfo
                    End If

                    If rsHTMLPolicySummary_Loc.Fields("TemplateName").Value = "AgencyLogo" Then
                        rsPreProcessedRS_Loc = rsAgencyInfo
                    End If

                    HTMLsb.Append(ProcessTemplate(mclsTemplates, rsHTMLPolicySummary_Loc.Fields("SectionHeader").Value, rsHTMLPolicySummary_Loc.Fields("IndentionLevel").Value, rsPreProcessedRS_Loc, rsHTMLPolicySummary_Loc, clsLOBInfo, clsXSet, clsCodeLists, returnXML, "", mclsAgency))
                Else
                    ' One pass per data row, although most sections end after the first pass. A
                    ' section with no grandchildren, a field-list section and any XML request all
                    ' leave the loop after rendering once.
                    While Not rsPreProcessedRS_Loc.EOF

                        ' Billing rows hold codes in their first two columns: the method in column
                        ' 0 and the plan in column 1. Each non-empty code is swapped for the first
                        ' value its lookup procedure returns, with apostrophes doubled inside the
                        ' quoted argument. Null and empty codes stay as they are. An updatable
                        ' copy is taken first because the values are written back.
                        If rsHTMLPolicySummary_Loc.Fields("TemplateName").Value.ToString = "BillingInformation" Then
                            rsPreProcessedRS_Loc = CDatabase.GetUpdatableRecordSet(rsPreProcessedRS_Loc, True)
                            If (Not rsPreProcessedRS_Loc.Fields(1).Value Is Nothing) Then
                                Dim strPaymentPlan As String = rsPreProcessedRS_Loc.Fields(1).Value.ToString
                                If Not strPaymentPlan Is Nothing And Not strPaymentPlan = "" Then
                                    sQuery = "sPOL_GetPaymentPlan '" & Replace(strPaymentPlan, "'", "''") & "'"

                                    cmdChg = New System.Data.SqlClient.SqlCommand(sQuery)
                                    dsChgs = mclsAgency.DatabaseProxy.ExecuteDataset(cmdChg)
                                    ' Rows(0) is read without a check, so a lookup that returns no
                                    ' row raises an error here.
                                    rsPreProcessedRS_Loc.Fields(1).Value = dsChgs.Tables(0).Rows(0).ItemArray(0).ToString

                                End If
                            End If
                            If (Not rsPreProcessedRS_Loc.Fields(0).Value Is Nothing) Then
                                Dim strPaymentMethod As String = rsPreProcessedRS_Loc.Fields(0).Value.ToString
                                If Not strPaymentMethod Is Nothing And Not strPaymentMethod = "" Then
                                    sQuery = "sPOL_GetBillingMethod '" & Replace(strPaymentMethod, "'", "''") & "'"
                                    cmdChg = New System.Data.SqlClient.SqlCommand(sQuery)
                                    dsChgs = mclsAgency.DatabaseProxy.ExecuteDataset(cmdChg)
                                    rsPreProcessedRS_Loc.Fields(0).Value = dsChgs.Tables(0).Rows(0).ItemArray(0).ToString
                                End If
                            End If

                        End If

                        ' The row position is saved as a bookmark, and the template gets its own
                        ' clone positioned on the same row. Cursor moves made while rendering
                        ' therefore leave this loop's cursor alone, and the bookmark is set again
                        ' afterwards.
                        Dim savedBookMark As Object
                        savedBookMark = rsPreProcessedRS_Loc.Bookmark

                        mclsTemplates.Filter = "[TemplateName] = '" & rsHTMLPolicySummary_Loc.Fields("TemplateName").Value & "'"
                        rsTemp = rsPreProcessedRS_Loc.Clone(LockTypeEnum.adLockUnspecified)
                        rsTemp.Bookmark = savedBookMark
                        ' The controlling state is trimmed before being passed on, because
                        ' AdvancedOptions uses it as a lookup key for option descriptions.
                        Dim sStateCd As String = Trim(clsXSet.ControllingState)
                        HTMLsb.Append(ProcessTemplate(mclsTemplates, rsHTMLPolicySummary_Loc.Fields("SectionHeader").Value, rsHTMLPolicySummary_Loc.Fields("IndentionLevel").Value, rsTemp, rsHTMLPolicySummary_Loc, clsLOBInfo, clsXSet, clsCodeLists, returnXML, sStateCd, mclsAgency))

                        If (returnXML) Then
                            Exit While
                        End If
                        rsPreProcessedRS_Loc.Bookmark = savedBookMark

                        ' With grandchildren present, the first one (lowest Seq, then lowest id)
                        ' names in ParentXMark the column that links the two levels. That column's
                        ' value on the current row becomes a filter such as [X] = '3' for
                        ' ProcessSummary, which renders every grandchild for this row. A null link
                        ' value renders nothing for the row. MoveFirst rewinds the grandchildren
                        ' because ProcessSummary reads them to EOF.
                        If Not rsSplProcessed.EOF Then
                            If Not IsDBNull(rsPreProcessedRS_Loc.Fields(CStr(rsSplProcessed.Fields("ParentXMark").Value)).Value) Then
                                ProcessSummary(rsSplProcessed, HTMLsb, "[" & rsSplProcessed.Fields("ParentXMark").Value & "] = '" & rsPreProcessedRS_Loc.Fields(CStr(rsSplProcessed.Fields("ParentXMark").Value)).Value & "'", rsPreProcessedRS_Loc, clsLOBInfo, clsXSet, clsCodeLists)
                            End If
                            rsSplProcessed.MoveFirst()
                        Else
                            Exit While
                        End If

                        ' A field-list recordset stops here after its first pass, since its rows
                        ' are the labelled columns of one record rather than separate records.
                        If rsPreProcessedRS_Loc.EOF Or rsHTMLPolicySummary_Loc.Fields("isfieldlistrecordset").Value Then
                            Exit While
                        Else
                            rsPreProcessedRS_Loc.MoveNext()
                        End If
                    End While
                End If
            End If

            ' The section's markup, possibly empty, is stored under the column named after the
            ' section.
            mclsParentTemplate.recordset.Fields(sTemplate).Value = HTMLsb.ToString

            rsHTMLPolicySummary_Loc.MoveNext()

        End While

        ' The parent row is selected again because the loop ended on the child filter; its profile
        ' supplies the field names used to render the page.
        rsHTMLPolicySummary_Loc.Filter = "[Name] = '" & sParentName & "'"

        mclsTemplates.Filter = "[TemplateName] = '" & rsHTMLPolicySummary_Loc.Fields("TemplateName").Value & "'"
        rsHTMLPolicySummary_Loc.Filter = "[ParentName] = '" & sParentName & "'"


        ' *** Note: Need to clean up the field names received from the FieldNames field. There are various
        ' *** errors in this field in the database, and we are missing all the single quotes.

        sFieldNames = mclsTemplates.Fields("FieldMapping").Value & ""

        ' Field names are set before HTML is read, so the parent template knows which section
        ' columns to place.
        mclsParentTemplate.FieldNames = sFieldNames

        Dim sHTML As String

        sHTML = mclsParentTemplate.HTML

        ' The page's columns hold its sections' HTML, which the template fills in encoded as text:
        ' each section goes back in as HTML.
        For Each fld As ADODB.Field In mclsParentTemplate.recordset.Fields
            If fld.Value & "" <> "" Then sHTML = sHTML.Replace(System.Net.WebUtility.HtmlEncode(fld.Value & ""), fld.Value & "")
        Next

        ' Placeholders are replaced as plain substrings across the whole page, so any text
        ' containing Commission1 or ProdName2 through ProdName5 is replaced too. ProdName itself
        ' is not replaced here; the first producer name reaches the page through columns typed
        ' producer in FormattedRecordset.
        sHTML = sHTML.Replace("Commission1", msCommission1)
        sHTML = sHTML.Replace("Commission2", msCommission2)
        sHTML = sHTML.Replace("Commission3", msCommission3)
        sHTML = sHTML.Replace("Commission4", msCommission4)
        sHTML = sHTML.Replace("Commission5", msCommission5)

        sHTML = sHTML.Replace("ProdName2", msProducerName2)
        sHTML = sHTML.Replace("ProdName3", msProducerName3)
        sHTML = sHTML.Replace("ProdName4", msProducerName4)
        sHTML = sHTML.Replace("ProdName5", msProducerName5)


        ' XML output is returned bare; only HTML gets the page header and footer.
        If Not returnXML Then
            mclsHTML.Append(PAGE_HEADER)
        End If
        mclsHTML.Append(sHTML)
        If Not returnXML Then
            mclsHTML.Append(PAGE_FOOTER)
        End If
        Return mclsHTML.ToString

    End Function

    ''' <summary>
    ''' Renders every section in rstSummaries, which the caller has filtered to the children of one
    ''' section, and recurses into each section's own children. sFilter limits each section's data
    ''' to the rows belonging to the parent row, for example [X] = '3'. rstSummaries is read to EOF,
    ''' so callers rewind or rebuild it afterwards.
    ''' </summary>
    Private Sub ProcessSummary(ByVal rstSummaries As Recordset, ByVal HTML As System.Text.StringBuilder, ByVal sFilter As String, ByVal ParentRecordset As Recordset, ByVal clsLOBInfo As JaltaVo.CLOBInfo, ByVal clsXSet As CXSet, ByVal clsCodeLists As CCodeList)

        Dim clsHTMLTemplate As CHTMLTemplate
        Dim rsData As Recordset
        Dim savedBookMark As Object
        Dim rsSort As Recordset
        Dim sStateCd As String

        While Not rstSummaries.EOF

            ' rsSort holds this section's own children. Both sorts run under On Error Resume Next,
            ' so when the second one fails, for instance when there is no Seq column, the id-only
            ' sort stays in force. With Seq present, children come in Seq order and ties go by
            ' HTMLPolicySummaryID.
            rsSort = rstSummaries.Clone(ADODB.LockTypeEnum.adLockReadOnly)
            rsSort.Filter = "[ParentName] = '" & rstSummaries.Fields("Name").Value & "'"

            'Sort on HTMLPolicySummaryID column to ensure proper
            'processing of policy summary templates
            On Error Resume Next
            rsSort.Sort = "[HTMLPolicySummaryID] asc"

            rsSort.Sort = "[Seq] asc, [HTMLPolicySummaryID] asc"
            On Error GoTo 0

            ' *** Process the details
            If rstSummaries.Fields("isfieldlistrecordset").Value Then
                ' Both branches pass sFilter to XLinkRecordset, so the data is already narrowed to
                ' the parent row before any template sees it.
                rsData = FieldListRecordset(XLinkRecordset(rstSummaries.Fields("RelationshipString").Value & "", rstSummaries.Fields("fielddefinition").Value & "", sFilter, rstSummaries.Fields("LOBFilter").Value, clsLOBInfo, clsXSet, clsCodeLists, rstSummaries.Fields("Multiroot").Value))
            Else
                ' *** Process the details
                rsData = XLinkRecordset(rstSummaries.Fields("RelationshipString").Value & "", rstSummaries.Fields("fielddefinition").Value & "", sFilter, rstSummaries.Fields("LOBFilter").Value, clsLOBInfo, clsXSet, clsCodeLists, rstSummaries.Fields("Multiroot").Value)
            End If

            ' These templates show the nature-of-interest description instead of the code; an
            ' updatable copy is needed to write it back. Apostrophes become &apos;.
            If rstSummaries.Fields("TemplateName").Value = "AdditionalInterests2" Or rstSummaries.Fields("TemplateName").Value = "AddressHorizontal2" Then
                rsData = CDatabase.GetUpdatableRecordSet(rsData, True)
                ' Each description costs one database call per non-empty code. The loop stops at
                ' either end of the recordset and leaves it on its first row for rendering.
                If Not rsData.EOF Or Not rsData.BOF Then
                    rsData.MoveFirst()
                    While Not (rsData.EOF Or rsData.BOF)
                        If Not IsDBNull(rsData.Fields("NatureInterestCd").Value) Then
                            If Not rsData.Fields("NatureInterestCd").Value = "" Then
                                rsData.Fields("NatureInterestCd").Value = GetNatureInterestDesc(rsData.Fields("NatureInterestCd").Value).Replace("'", "&apos;")
                            End If
                        End If
                        rsData.MoveNext()
                    End While
                    rsData.MoveFirst()
                End If
            ElseIf rstSummaries.Fields("TemplateName").Value = "AdditionalInterests3" Then
                ' The same swap as above, but on the InterestType column, which this template uses
                ' for the code.
                rsData = CDatabase.GetUpdatableRecordSet(rsData, True)
                If Not rsData.EOF Or Not rsData.BOF Then
                    rsData.MoveFirst()
                    While Not (rsData.EOF Or rsData.BOF)
                        If Not IsDBNull(rsData.Fields("InterestType").Value) Then
                            If Not rsData.Fields("InterestType").Value = "" Then
                                rsData.Fields("InterestType").Value = GetNatureInterestDesc(rsData.Fields("InterestType").Value).Replace("'", "&apos;")
                            End If
                        End If
                        rsData.MoveNext()
                    End While
                    rsData.MoveFirst()
                End If

            End If
            sStateCd = Trim(clsXSet.ControllingState)
            mclsTemplates.Filter = "[TemplateName] = '" & rstSummaries.Fields("TemplateName").Value & "'"
            ' A section with no children renders in one call. With data it goes through the full
            ' ProcessTemplate, so the per-template adjustments apply, always as HTML. When
            ' XLinkRecordset returned Nothing it renders as a bare template.
            If rsSort.EOF Then
                If Not rsData Is Nothing Then
                    HTML.Append(ProcessTemplate(mclsTemplates, rstSummaries.Fields("sectionheader").Value, rstSummaries.Fields("indentionlevel").Value, rsData, rstSummaries, clsLOBInfo, clsXSet, clsCodeLists, False, sStateCd, mclsAgency))
                Else
                    ' *** Process the template only. There is no data for this template
                    ProcessTemplate(mclsTemplates, rstSummaries.Fields("sectionheader").Value, rstSummaries.Fields("indentionlevel").Value, HTML)
                End If
            Else
                ' A section with children renders row by row, so each parent row is followed by
                ' its own child sections. The template works on a read-only clone of the data,
                ' narrowed to rows whose linking column, named by the first child's ParentXMark,
                ' is not empty. That condition is added to the data's current filter, and if the
                ' '' comparison raises an error, a null comparison is tried instead.
                clsHTMLTemplate = New CHTMLTemplate
                clsHTMLTemplate.Profile = mclsTemplates

                clsHTMLTemplate.recordset = rsData.Clone(ADODB.LockTypeEnum.adLockReadOnly)

                clsHTMLTemplate.SectionHeader = rstSummaries.Fields("SectionHeader").Value
                clsHTMLTemplate.Indention = rstSummaries.Fields("IndentionLevel").Value
                Dim rFilter As String = rsSort.Fields("ParentXMark").Value
                Dim sTmpFilter As String = rsData.Filter
                On Error Resume Next
                clsHTMLTemplate.recordset.Filter = sTmpFilter & " and [" & rFilter & "] <> ''"
                If (Err.Number <> 0) Then
                    clsHTMLTemplate.recordset.Filter = sTmpFilter & " and [" & rFilter & "] <> null"
                End If
                On Error GoTo 0
                If Not clsHTMLTemplate.recordset Is Nothing Then

                    ' repeatingind is set to 0 on the current profile row in mclsTemplates itself,
                    ' so the value stays for any later render of that template on this instance.
                    mclsTemplates.Fields("repeatingind").Value = 0
                    While Not clsHTMLTemplate.recordset.EOF
                        mclsTemplates.Filter = "[TemplateName] = '" & rstSummaries.Fields("TemplateName").Value & "'"
                        clsHTMLTemplate.Profile = mclsTemplates
                        ' FieldNames is reset from the clone's columns on every row. The bookmark
                        ' is restored around this and around the HTML call, so the row just
                        ' rendered is the same row whose link value filters the children.
                        savedBookMark = clsHTMLTemplate.recordset.Bookmark

                        Dim Flist As String() = FieldList(clsHTMLTemplate.recordset)
                        Dim fl As String = String.Join(",", Flist)
                        clsHTMLTemplate.FieldNames = fl

                        clsHTMLTemplate.recordset.Bookmark = savedBookMark
                        HTML.Append(clsHTMLTemplate.HTML)
                        clsHTMLTemplate.recordset.Bookmark = savedBookMark

                        If Not clsHTMLTemplate.recordset Is Nothing Then
                            ' rsSort is rebuilt for each parent row because the recursive call
                            ' reads it to EOF. For a parent row holding 3 in the linking column,
                            ' the children see [X] = '3'. A null value skips the children for that
                            ' row, but the loop still moves to the next row.
                            If Not clsHTMLTemplate.recordset.EOF Then
                                ' Added so Forms are properly retrieved for PL up under the Driver (When formid != null)
                                rsSort = rstSummaries.Clone(ADODB.LockTypeEnum.adLockReadOnly)
                                rsSort.Filter = "[ParentName] = '" & rstSummaries.Fields("Name").Value & "'"

                                'Sort on HTMLPolicySummaryID column to ensure proper
                                'processing of policy summary templates
                                On Error Resume Next
                                rsSort.Sort = "[HTMLPolicySummaryID] asc"

                                rsSort.Sort = "[Seq] asc, [HTMLPolicySummaryID] asc"
                                On Error GoTo 0

                                If Not IsDBNull(clsHTMLTemplate.recordset.Fields(rFilter).Value) Then
                                    savedBookMark = clsHTMLTemplate.recordset.Bookmark
                                    ProcessSummary(rsSort, HTML, "[" & rFilter & "] = '" & clsHTMLTemplate.recordset.Fields(rFilter).Value & "'", Nothing, clsLOBInfo, clsXSet, clsCodeLists)
                                    clsHTMLTemplate.recordset.Bookmark = savedBookMark
                                End If

                                clsHTMLTemplate.recordset.MoveNext()

                            End If
                        Else
                            Exit While
                        End If
                    End While
                End If
            End If
            rstSummaries.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Renders a template that has no data rows: only the profile, section header and indention are
    ''' set, and the markup is appended to the caller's builder.
    ''' </summary>
    Public Sub ProcessTemplate(ByVal newTemplate As Recordset, ByVal newSectionHeader As String, ByVal newIndention As CEnumerations.enumIndentionLevel, ByVal HTML As System.Text.StringBuilder)
        Dim clsTemplate As New CHTMLTemplate

        clsTemplate.Profile = newTemplate
        clsTemplate.SectionHeader = newSectionHeader
        clsTemplate.Indention = newIndention

        HTML.Append(clsTemplate.HTML)
    End Sub

    ''' <summary>
    ''' Renders one template over newRecordset and returns HTML, or XML when returnXML is set.
    ''' Before rendering, it rewrites fields of newRecordset in place for particular template names
    ''' and section headers, so clones sharing those rows see the changes. newSummary supplies the
    ''' template name, and a clone of it with no filter is handed to the template as the full set of
    ''' section definitions.
    ''' </summary>
    Public Function ProcessTemplate(ByVal newTemplate As Recordset, ByVal newSectionHeader As String, ByVal newIndention As CEnumerations.enumIndentionLevel, ByVal newRecordset As Recordset, ByVal newSummary As Recordset, ByVal newLOBInfo As JaltaVo.CLOBInfo, ByVal newXSet As CXSet, ByVal newCodeLists As CCodeList, Optional ByVal returnXML As Boolean = False, Optional ByVal sStateCd As String = "", Optional ByVal clsAgency As CAgency = Nothing) As String

        Dim clsHTMLTemplate As New CHTMLTemplate(clsAgency)
        Dim rsTmp As Recordset
        rsTmp = newSummary.Clone(ADODB.LockTypeEnum.adLockReadOnly)
        rsTmp.Filter = ""

        ' Each vehicle row gets DRVNUM from a procedure call keyed by the policy's header id and
        ' the row's XSETID. GetDriverNumber returns 0 when no row comes back, and 0 is stored as
        ' null.
        If newSummary.Fields("TemplateName").Value = "VehicleInformationPersonal" Then
            Dim iCompanyDrvNo As Integer
            Dim iPolicyID As Integer
            Dim sXSetID As String
            Dim clsRec As ADODB.Recordset
            iPolicyID = mclsPolicyHeader.Fields("XSETHeaderID").Value
            clsRec = newRecordset
            If Not clsRec.EOF And Not clsRec.BOF Then
                clsRec.MoveFirst()
                While Not (clsRec.EOF Or clsRec.BOF)
                    sXSetID = newRecordset.Fields("XSETID").Value.ToString
                    iCompanyDrvNo = GetDriverNumber(iPolicyID, sXSetID)

                    If iCompanyDrvNo = 0 Then
                        newRecordset.Fields("DRVNUM").Value = System.DBNull.Value
                    Else
                        newRecordset.Fields("DRVNUM").Value = iCompanyDrvNo
                    End If

                    If Not clsRec.EOF Or clsRec.BOF Then
                        clsRec.MoveNext()
                    End If
                End While
                clsRec.MoveFirst()
            End If
        End If

        ' The code name for the option lookup joins the coverage code, the LOB and OptionCd, so
        ' PIP on AUTOP gives PIPAUTOPOptionCd. Package policies use lastLOBFilter as the LOB, that
        ' is, the filter of the latest XLinkRecordset call. Only the listed coverage codes under
        ' the listed LOBs are looked up, and Description is replaced only when the lookup returns
        ' text.
        If newSummary.Fields("TemplateName").Value = "AdvancedOptions" Then
            Dim sCommln As String
            Dim sOptCd As String
            Dim sCovCd As String
            Dim sSISCd As String
            Dim sOptDesc As String
            Dim clsRec As ADODB.Recordset

            sCommln = newLOBInfo.LOBCd

            If sCommln = "CPKGE" Or sCommln = "PPKGE" Then

                sCommln = lastLOBFilter

            End If

            If Not newRecordset Is Nothing Then
                clsRec = newRecordset
                If Not clsRec.EOF Or Not clsRec.BOF Then
                    clsRec.MoveFirst()
                    While Not (clsRec.EOF Or clsRec.BOF)
                        sCovCd = newRecordset.Fields("CovCd").Value.ToString
                        sSISCd = sCovCd & sCommln & "OptionCd"
                        sOptCd = newRecordset.Fields("OptionCd").Value.ToString

                        If (((sCovCd = "PIP") Or (sCovCd = "APIP") Or (sCovCd = "EPIP") Or (sCovCd = "COLL") Or (sCovCd = "COMP") Or (sCovCd = "TORT")) And ((sCommln = "AUTOP") Or (sCommln = "AUTOB") Or (sCommln = "CYCLE"))) Then
                            sOptDesc = GetAdvOptionDesc(sStateCd, sCovCd, sOptCd, sSISCd)
                            If (sOptDesc <> "") Then
                                newRecordset.Fields("Description").Value = sOptDesc
                            End If
                        ElseIf (((sCovCd = "MEDPM") Or (sCovCd = "PL")) And ((sCommln = "DFIRE") Or (sCommln = "HOME") Or (sCommln = "MHOME"))) Then
                            sOptDesc = GetAdvOptionDesc(sStateCd, sCovCd, sOptCd, sSISCd)
                            If (sOptDesc <> "") Then
                                newRecordset.Fields("Description").Value = sOptDesc
                            End If
                        End If

                        If Not clsRec.EOF Or clsRec.BOF Then
                            clsRec.MoveNext()
                        End If
                    End While
                    clsRec.MoveFirst()
                End If
            End If
        End If

        ' The three coverage headers start rendering from the first row. The two other-LOB headers
        ' are replaced by the description of the policy's LOB, read through policyid on the
        ' current row.
        If newSectionHeader = "General Liability Coverages" Or newSectionHeader = "Business Owners / Additional Policy Coverage" Or newSectionHeader = "Coverage Information" Then
            newRecordset.MoveFirst()
        ElseIf newSectionHeader = OTHRC_PAGE_HEADER Or newSectionHeader = OTHRP_PAGE_HEADER Then

            newSectionHeader = GetLOBDescription(newRecordset.Fields("policyid").Value)
        End If

        ' A cancelled policy (StatusCode C) gets an extra red row after the page header, naming
        ' the previous transaction date in MM/dd/yyyy form. A null or unconvertible date leaves
        ' just the word Cancelled. XML output and an empty header skip this row.
        If (Not returnXML AndAlso (newSummary.Fields("TemplateName").Value = "PageHeader" AndAlso mclsPolicyHeader.RecordCount > 0 AndAlso mclsPolicyHeader.Fields("StatusCode").Value = "C")) Then
            Dim Fieldname As String = ""
            Try
                If Not IsDBNull(mclsPolicyHeader.Fields("PrevTrnEffTS").Value) Then
                    Fieldname = Convert.ToDateTime(mclsPolicyHeader.Fields("PrevTrnEffTS").Value).ToString("MM/dd/yyyy")
                End If
            Catch
            End Try
            newSectionHeader = newSectionHeader + "<tr><td colspan=""2""><h1><font color=""red"">Cancelled " & Fieldname & "</font></h1></td></tr>"

        End If

        ' ElevDiff is lowest floor minus base flood elevation: 12.5 and 10 give 2.5. A value that
        ' fails to parse counts as 0, so a lowest floor of 12 with no base elevation gives 12, and
        ' both missing give 0.
        If newSummary.Fields("TemplateName").Value = "FloodRating" Then
            Dim LowestFloorElevation As Decimal
            Dim BaseFloodElevation As Decimal
            Decimal.TryParse(newRecordset.Fields("LowestFloorElevation").Value, LowestFloorElevation)
            Decimal.TryParse(newRecordset.Fields("BaseFloodElev").Value, BaseFloodElevation)
            If BaseFloodElevation = 0 And LowestFloorElevation = 0 Then
                newRecordset.Fields("ElevDiff").Value = 0
            Else
                newRecordset.Fields("ElevDiff").Value = LowestFloorElevation - BaseFloodElevation
            End If
        ElseIf newSummary.Fields("TemplateName").Value = "TotalAmountFLOOD" Then
            ' Limits are cleaned to integers before adding: "$" and "," are removed and
            ' parentheses become a leading minus, so "$(1,500)" reads as -1500. Text with
            ' decimals, such as "$1,500.00", fails Integer.TryParse and counts as 0. Building
            ' limits of 250,000 and 100,000 are written back as "$350,000", using the current
            ' culture's group separator.
            Dim FLBLDGLimit As Integer = 0
            Dim FLBPPLimit As Integer = 0
            Dim AFBLDGLimit As Integer = 0
            Dim AFBPPLimit As Integer = 0
            Dim TotalBLDGLimit As Integer = 0
            Dim TotalBPPLimit As Integer = 0

            If Not newRecordset.Fields("BLDGLimit").Value Is Nothing Then
                Integer.TryParse(newRecordset.Fields("BLDGLimit").Value.ToString.Replace("$", "").Replace(",", "").Replace("(", "-").Replace(")", ""), FLBLDGLimit)
            End If

            If Not newRecordset.Fields("BPPLimit").Value Is Nothing Then
                Integer.TryParse(newRecordset.Fields("BPPLimit").Value.ToString.Replace("$", "").Replace(",", "").Replace("(", "-").Replace(")", ""), FLBPPLimit)
            End If

            If Not newRecordset.Fields("AFBLDLimit").Value Is Nothing Then
                Integer.TryParse(newRecordset.Fields("AFBLDLimit").Value.ToString.Replace("$", "").Replace(",", "").Replace("(", "-").Replace(")", ""), AFBLDGLimit)
            End If

            If Not newRecordset.Fields("AFBPPLimit").Value Is Nothing Then
                Integer.TryParse(newRecordset.Fields("AFBPPLimit").Value.ToString.Replace("$", "").Replace(",", "").Replace("(", "-").Replace(")", ""), AFBPPLimit)
            End If
            TotalBLDGLimit = FLBLDGLimit + AFBLDGLimit
            TotalBPPLimit = FLBPPLimit + AFBPPLimit
            newRecordset.Fields("BLDGLimit").Value = "$" & TotalBLDGLimit.ToString("N0")
            newRecordset.Fields("BPPLimit").Value = "$" & TotalBPPLimit.ToString("N0")

        ElseIf newSummary.Fields("TemplateName").Value = "BusinessInfo" Then
            ' Flag columns become labels: Y gives the activity name and anything else gives empty
            ' text. The inventory columns become their vehicle type whenever they hold any text at
            ' all, so even "0" yields the label.
            If newRecordset.Fields("RepairshopInd").Value.ToString = "Y" Then
                newRecordset.Fields("RepairshopInd").Value = "Repair Shop"
            Else
                newRecordset.Fields("RepairshopInd").Value = ""
            End If
            If newRecordset.Fields("MHomeTrailerDealerInd").Value.ToString = "Y" Then
                newRecordset.Fields("MHomeTrailerDealerInd").Value = "Mobile Home Trailer Dealer"
            Else
                newRecordset.Fields("MHomeTrailerDealerInd").Value = ""
            End If

            If newRecordset.Fields("ServiceStationInd").Value.ToString = "Y" Then
                newRecordset.Fields("ServiceStationInd").Value = "Service Station"
            Else
                newRecordset.Fields("ServiceStationInd").Value = ""
            End If

            If newRecordset.Fields("CommlTrailerDealerInd").Value.ToString = "Y" Then
                newRecordset.Fields("CommlTrailerDealerInd").Value = "Commercial Trailer Dealer"
            Else
                newRecordset.Fields("CommlTrailerDealerInd").Value = ""
            End If

            If newRecordset.Fields("GaragePPInd").Value.ToString = "Y" Then
                newRecordset.Fields("GaragePPInd").Value = "Storage/Garage/Public Parking"
            Else
                newRecordset.Fields("GaragePPInd").Value = ""
            End If

            If Not String.IsNullOrEmpty(newRecordset.Fields("CarInventory").Value.ToString) Then
                newRecordset.Fields("CarInventory").Value = "Car"
            Else
                newRecordset.Fields("CarInventory").Value = ""
            End If

            If Not String.IsNullOrEmpty(newRecordset.Fields("TruckInventory").Value.ToString) Then
                newRecordset.Fields("TruckInventory").Value = "Truck-Tractor"
            Else
                newRecordset.Fields("TruckInventory").Value = ""
            End If

            If Not String.IsNullOrEmpty(newRecordset.Fields("CycleInventory").Value.ToString) Then
                newRecordset.Fields("CycleInventory").Value = "Motorcycle"
            Else
                newRecordset.Fields("CycleInventory").Value = ""
            End If

            If Not String.IsNullOrEmpty(newRecordset.Fields("RecInventory").Value.ToString) Then
                newRecordset.Fields("RecInventory").Value = "Recreational Vehicle"
            Else
                newRecordset.Fields("RecInventory").Value = ""
            End If

            If Not String.IsNullOrEmpty(newRecordset.Fields("SnowInventory").Value.ToString) Then
                newRecordset.Fields("SnowInventory").Value = "Snowmobile"
            Else
                newRecordset.Fields("SnowInventory").Value = ""
            End If
        End If

        ' This check reads the profile's TemplateName (newTemplate), not the section's, and fills
        ' LOBDescription from the LOB info.
        If newTemplate.Fields("TemplateName").Value = "ProposalPolicyInfoXMLOTHRC" Then
            Dim sOTHRCLOBDesc As String
            sOTHRCLOBDesc = newLOBInfo.Description
            newRecordset.Fields("LOBDescription").Value = sOTHRCLOBDesc
        End If

        ' The template's properties are set after all the rewriting above, so it sees the adjusted
        ' values and the possibly replaced section header.
        clsHTMLTemplate.Summaries = rsTmp
        clsHTMLTemplate.LOBInfo = newLOBInfo
        clsHTMLTemplate.XSet = newXSet
        clsHTMLTemplate.CodeLists = newCodeLists
        clsHTMLTemplate.recordset = newRecordset
        clsHTMLTemplate.Profile = newTemplate
        clsHTMLTemplate.SectionHeader = newSectionHeader
        clsHTMLTemplate.Indention = newIndention

        If Not newRecordset Is Nothing Then
            ' For underlying insurance in HTML, rows with no current-term amount and an empty
            ' RtgMod are deleted, but only while RecordCount is above 1. The cursor is rewound
            ' afterwards. XML output keeps every row.
            If newSectionHeader = UNDERLYING_INSURANCE_HEADER And Not returnXML Then
                With newRecordset
                    .MoveFirst()
                    Do Until .EOF Or .BOF
                        If ((newRecordset.Fields("CurTermAmt").Value & "") = "") And newRecordset.Fields("RtgMod").Value = "" Then
                            If .RecordCount > 1 Then
                                .Delete(ADODB.AffectEnum.adAffectCurrent)
                            End If
                        End If
                        If Not .EOF Or .BOF Then
                            .MoveNext()
                        End If
                    Loop
                    .MoveFirst()
                End With
            ElseIf newSectionHeader = ADDITIONAL_INTEREST_HEADER Or newSectionHeader = ADDITIONAL_INTERESTS_HEADER Or newSectionHeader = ADDITIONAL_INTEREST_BOPGL_HEADER Or newSectionHeader = ADDITIONAL_INTEREST_BOPPR_HEADER Then
                With newRecordset
                    If Not .EOF Or Not .BOF Then
                        .MoveFirst()
                        Do Until .EOF Or .BOF
                            ' Codes are swapped for descriptions with one database call each; null
                            ' and empty codes stay as they are.
                            If Not IsDBNull(newRecordset.Fields("NatureInterestCd").Value) Then
                                If Not newRecordset.Fields("NatureInterestCd").Value = "" Then
                                    Dim sInterestCdDesc As String
                                    sInterestCdDesc = Me.GetNatureInterestDesc(newRecordset.Fields("NatureInterestCd").Value)
                                    ' BOP descriptions are cut to MAX_NATURE_OF_INTEREST_LENGTH
                                    ' characters after the &apos; substitution, so each &apos;
                                    ' counts as six characters.
                                    If sInterestCdDesc.Length > MAX_NATURE_OF_INTEREST_LENGTH And (newSectionHeader = ADDITIONAL_INTEREST_BOPGL_HEADER Or newSectionHeader = ADDITIONAL_INTEREST_BOPPR_HEADER) Then
                                        .Fields("NatureInterestCd").Value = sInterestCdDesc.Replace("'", "&apos;").Substring(0, MAX_NATURE_OF_INTEREST_LENGTH)
                                    Else
                                        .Fields("NatureInterestCd").Value = sInterestCdDesc.Replace("'", "&apos;")
                                    End If
                                End If
                            End If
                            .MoveNext()
                        Loop
                        .MoveFirst()
                    End If
                End With
            End If

            ' Field names come from the data's columns only when a row is current. Data with no
            ' current row leaves FieldNames and ReturnXML unset, and no data at all sets
            ' FieldNames to an empty list.
            If Not clsHTMLTemplate.recordset.EOF Then
                clsHTMLTemplate.ReturnXML = returnXML
                Dim fields As String() = FieldList(clsHTMLTemplate.recordset)
                Dim fieldnamelist As String = String.Join(",", fields)
                clsHTMLTemplate.FieldNames = fieldnamelist
            End If
        Else
            clsHTMLTemplate.FieldNames = ""
        End If

        If returnXML = True Then
            Return clsHTMLTemplate.XML
        Else
            Return clsHTMLTemplate.HTML
        End If

    End Function

    ''' <summary>
    ''' Builds a disconnected one-row recordset from a comma list of names, each becoming a long
    ''' text column, with the new row current. "A,B" gives columns A and B. Names are used exactly
    ''' as split, so a space after a comma becomes part of the next name.
    ''' </summary>
    Private Function CreateRecordset(ByVal sFieldNames As String) As Recordset
        Dim rsTemp As Recordset
        Dim lLoopCounter As Integer
        Dim saFieldNames() As String


        rsTemp = New ADODB.Recordset

        saFieldNames = sFieldNames.Split(","c)
        For lLoopCounter = 0 To (saFieldNames.Length - 1)
            rsTemp.Fields.Append(saFieldNames(lLoopCounter), DataTypeEnum.adLongVarChar, 2000000)
        Next

        rsTemp.Open()

        rsTemp.AddNew()
        rsTemp.MoveFirst()

        Return rsTemp
    End Function

    ''' <summary>
    ''' Returns the prepared data for one section. It sets the XSet's LOB filter, reuses or builds
    ''' an XLink and its recordset, applies sFilter, then sends the result through the matching,
    ''' aggregation and formatting chain. A blank relationship string or blank field definitions
    ''' give Nothing, which callers render as a section with no data.
    ''' </summary>
    Public Function XLinkRecordset(ByVal sRelationshipString As String _
                                    , ByVal sFieldDefinitions As String _
                                    , ByVal sFilter As String _
                                    , ByVal sLOBFilter As String _
                                    , ByVal clsLOBInfo As JaltaVo.CLOBInfo _
                                    , ByVal clsXSet As CXSet _
                                    , ByVal clsCodeLists As CCodeList _
                                    , ByVal bMultiRoot As Boolean) As Recordset

        Dim rsData As Recordset = Nothing
        Dim clsLink As CXLink
        Dim clsView As CXView
        Dim retValue As Recordset

        ' Clear cached recordsets/XLINKs if the LOBFilter changes    
        If Not sLOBFilter = lastLOBFilter Then
            ' Cached views depend on the XSet's LOB filter, so a new section filter throws away
            ' every cached link and recordset.
            lastLOBFilter = sLOBFilter
            dictXLINKMultiRoot.Clear()
            dictRSMultiRoot.Clear()
            dictXLINK.Clear()
            dictRS.Clear()
        End If

        ' **** Temporary patch to fix CSL project addition of PL to HO (CSL project)
        If (sLOBFilter = "HOME" AndAlso sRelationshipString.ToLowerInvariant().Contains("watercraft")) Then
            ' The remap happens after lastLOBFilter is stored, so the cache check and
            ' AdvancedOptions still see HOME.
            sLOBFilter = "BOAT"
        End If

        If sRelationshipString.Trim().Length > 0 AndAlso sFieldDefinitions.Trim().Length > 0 Then

            ' A base LOB code clears the XSet's LOB filter. Otherwise the section's own filter is
            ' used, falling back to the policy's LOB. If the XSet raises an error on the filter,
            ' the error is ignored and its previous value stays.
            If (clsLOBInfo.BaseLOBCd.Length > 0) Then
                clsXSet.LOBFilter = ""
            Else
                If sLOBFilter.Length > 0 Then
                    On Error Resume Next
                    clsXSet.LOBFilter = sLOBFilter
                    On Error GoTo 0
                Else
                    clsXSet.LOBFilter = clsXSet.LOB
                End If
            End If

            'Object not set to an instance here. Handling it in the code.
            On Error Resume Next

            ' A cache hit returns the same recordset object each time, so a filter set on it below
            ' stays in place for a later call that passes no filter. The third CreateXlink
            ' argument is False for multi-root views and True for single-root ones.
            If (bMultiRoot) Then
                If (dictXLINKMultiRoot.ContainsKey(sRelationshipString & "|" & sFieldDefinitions)) Then
                    clsLink = dictXLINKMultiRoot(sRelationshipString & "|" & sFieldDefinitions)
                    rsData = dictRSMultiRoot(sRelationshipString & "|" & sFieldDefinitions)
                Else
                    clsLink = clsXSet.CreateXlink(sRelationshipString, sFieldDefinitions, False, bMultiRoot)
                    dictXLINKMultiRoot.Add(sRelationshipString & "|" & sFieldDefinitions, clsLink)
                End If
            Else
                If (dictXLINK.ContainsKey(sRelationshipString & "|" & sFieldDefinitions)) Then
                    clsLink = dictXLINK(sRelationshipString & "|" & sFieldDefinitions)
                    rsData = dictRS(sRelationshipString & "|" & sFieldDefinitions)
                Else
                    clsLink = clsXSet.CreateXlink(sRelationshipString, sFieldDefinitions, True, bMultiRoot)
                    dictXLINK.Add(sRelationshipString & "|" & sFieldDefinitions, clsLink)
                End If
            End If

            ' Errors from the lookup or from link creation are cleared, so the code below runs
            ' with whatever clsLink holds.
            If (Err.Number <> 0) Then
                Err.Clear()
            End If

            On Error GoTo 0
            ' A recordset is built and cached only on a miss, under the same key as its link.
            If rsData Is Nothing Then
                clsView = New CXView
                rsData = clsView.CreateRS(clsLink, True)
                If bMultiRoot Then
                    dictRSMultiRoot.Add(sRelationshipString & "|" & sFieldDefinitions, rsData)
                Else
                    dictRS.Add(sRelationshipString & "|" & sFieldDefinitions, rsData)
                End If
            End If

            ' An empty or missing filter leaves the recordset's current Filter unchanged.
            If Not sFilter Is Nothing AndAlso sFilter.Length > 0 Then
                rsData.Filter = sFilter
            End If

            ' Apply Phoenix business rules to recordset here
            retValue = PreProcessedRecordset(rsData, clsXSet, clsCodeLists)

        Else
            retValue = Nothing
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Column names in ordinal order, joined by callers into the comma list that a template's
    ''' FieldNames expects.
    ''' </summary>
    Private Function FieldList(ByVal rst As Recordset) As String()
        Dim fld As ADODB.Field
        Dim list As String()
        Dim i As Integer

        ReDim list(rst.Fields.Count - 1)

        For Each fld In rst.Fields
            list(i) = fld.Name
            i = i + 1
        Next
        Return list
    End Function

    ''' <summary>
    ''' Turns the current row of rst into one Label/Value row per column, for sections that show a
    ''' single record as a two-column list. A column Policy_Number holding 5 becomes the label
    ''' "Policy Number:" with the value "5". Null values become empty text. The result is left on
    ''' its first row.
    ''' </summary>
    Public Function FieldListRecordset(ByVal rst As Recordset)
        Dim fld As ADODB.Field
        Dim ret As Recordset
        ret = New ADODB.Recordset

        ret.Fields.Append("Label", ADODB.DataTypeEnum.adVarChar, 512)
        ret.Fields.Append("Value", ADODB.DataTypeEnum.adVarChar, 512)

        ' *** Note that the value passed as a field value is concatenated with an empty string to
        ' *** avoid odd application behavior when adding a null value to a field in a recordset
        ret.Open()
        For Each fld In rst.Fields
            ret.AddNew()
            ret.Fields("Label").Value = Replace(fld.Name, "_", " ") & ":"
            ret.Fields("Value").Value = fld.Value & ""
            ret.Update()
        Next

        ret.MoveFirst()
        Return ret
    End Function

    ''' <summary>
    ''' Runs the matching chain, then puts the input's Filter back on the result, so a parent-row
    ''' filter set in XLinkRecordset survives the copying done at each stage. Nothing in gives
    ''' Nothing out.
    ''' </summary>
    Private Function PreProcessedRecordset(ByVal clsPolicy As Recordset _
                                                , ByVal clsXSet As CXSet _
                                                , ByVal clsCodeLists As CCodeList) As Recordset
        Dim rsPointer As Recordset
        Dim clsRecordset As Recordset

        rsPointer = clsPolicy

        If Not rsPointer Is Nothing Then
            clsRecordset = MatchedRecordset(rsPointer, clsXSet, clsCodeLists)
            clsRecordset.Filter = rsPointer.Filter
            Return clsRecordset
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keeps only the rows whose key pairs agree, then passes them on to aggregation. Columns named
    ''' with _Key and ending in 0 or 1 form a pair. Kept rows are copied as text into 256-character
    ''' columns, and the input's Filter is applied to the copy. With no key columns, the input is
    ''' cloned unchanged.
    ''' </summary>
    Private Function MatchedRecordset(ByVal UnMatchedRecordset As Recordset _
                                        , ByVal clsXSet As CXSet _
                                            , ByVal clsCodeLists As CCodeList) As Recordset

        Dim fld As ADODB.Field
        Dim fldCSL As ADODB.Field
        Dim rsMatched As Recordset
        Dim lFieldCount As Integer
        Dim iIndex As Integer
        Dim iKeyCount As Integer
        Dim sField As String
        ' Each column name carries its settings after pipes: name, format, type, then arguments.
        ' "Premium|$|sum" is column Premium in currency format, summed. The parts are indexed by
        ' column position, and later stages rely on this because every copy appends columns in the
        ' same order.
        Dim saFieldProperties(UnMatchedRecordset.Fields.Count - 1)() As String

        rsMatched = New ADODB.Recordset

        For Each fld In UnMatchedRecordset.Fields
            rsMatched.Fields.Append(fld.Name, ADODB.DataTypeEnum.adVarChar, 256)
            If fld.Name.StartsWith("_Key") Then
                iKeyCount = iKeyCount + 1
            End If

            ' *** Note that I am splitting the field structure at this point to avoid the need to do this
            ' *** each time I access the structure
            saFieldProperties(lFieldCount) = fld.Name.Split("|"c)
            lFieldCount = lFieldCount + 1
        Next

        rsMatched.Open()

        If iKeyCount > 0 Then
            While Not UnMatchedRecordset.EOF
                iIndex = 0

                For Each fld In UnMatchedRecordset.Fields
                    If fld.Name.StartsWith("_Key") Then
                        If fld.Name.EndsWith("0") Then
                            ' The trailing 0 is cut off to find the pair, so _KeyVeh0 is compared
                            ' with _KeyVeh1. iKeyCount counts every key column, and each pair with
                            ' equal non-null values adds 2. With pairs A (5, 5) and B (7, 8), the
                            ' total is 2 against 4, and the row is dropped.
                            sField = fld.Name.Substring(0, (fld.Name.Length - 1))
                            If Not UnMatchedRecordset.Fields(sField & "0").Value Is System.DBNull.Value AndAlso Not UnMatchedRecordset.Fields(sField & "1").Value Is System.DBNull.Value Then
                                If UnMatchedRecordset.Fields(sField & "0").Value = UnMatchedRecordset.Fields(sField & "1").Value Then
                                    iIndex = iIndex + 2
                                End If
                            End If
                        End If
                    End If
                Next
                If iIndex = iKeyCount Then
                    rsMatched.AddNew()
                    For Each fld In UnMatchedRecordset.Fields
                        fldCSL = rsMatched.Fields(fld.Name)
                        fldCSL.Value = fld.Value & ""
                    Next
                    rsMatched.Update()
                End If
                UnMatchedRecordset.MoveNext()
            End While
            If rsMatched.RecordCount > 0 Then rsMatched.MoveFirst()
        Else
            rsMatched = UnMatchedRecordset.Clone(LockTypeEnum.adLockUnspecified)
        End If

        rsMatched.Filter = UnMatchedRecordset.Filter

        Return AggregatedRecordset(rsMatched, saFieldProperties, clsXSet, clsCodeLists)
    End Function

    ''' <summary>
    ''' Per-column aggregate kinds. A column with no aggregate type is treated as Max when rows
    ''' collapse.
    ''' </summary>
    Private Enum enumAggregateType
        Max
        Min
        Sum
        Average
    End Enum

    ''' <summary>
    ''' Running state for one column: total and count for sum and average, smallest and largest
    ''' value seen for min and max.
    ''' </summary>
    Private Structure typAggregate
        Dim Type As enumAggregateType
        Dim Total As Double
        Dim Count As Integer
        Dim Min As Object
        Dim Max As Object
    End Structure

    ''' <summary>
    ''' When any column's third setting is sum, min, max or avg, all rows collapse into one. Sum and
    ''' average add only the numeric values, but average divides by the count of every non-null
    ''' value, numeric or not. Every other column keeps its largest value. Values 100, 250 and null
    ''' sum to 350, while 100 and "abc" average to 50. Otherwise the rows are cloned unchanged.
    ''' </summary>
    Private Function AggregatedRecordset(ByVal UnAggregatedRecordset As Recordset _
                                            , ByVal saaFieldProperties()() As String _
                                                , ByVal clsXSet As CXSet _
                                                , ByVal clsCodeLists As CCodeList) As Recordset
        ' ***
        ' *** This procedure does not perform any aggregation. It only sets values for the typFields structure.
        ' *** The method ValueAggregationRecordset is not dependent on the format specified in the control file,
        ' *** whereas the FormattedRecordset is dependent.
        ' ***
        Dim fld As ADODB.Field
        Dim rsAggregated As Recordset
        Dim sFieldProperties As String()
        Dim sAggregationType As String
        Dim typFields(UnAggregatedRecordset.Fields.Count - 1) As typAggregate
        Dim iIndex As Integer
        Dim blnAggregate As Boolean

        rsAggregated = New ADODB.Recordset

        For Each fld In UnAggregatedRecordset.Fields
            rsAggregated.Fields.Append(fld.Name, ADODB.DataTypeEnum.adVarChar, 256)
            sFieldProperties = saaFieldProperties(iIndex)
            If sFieldProperties.Length > 2 Then
                sAggregationType = sFieldProperties(2).ToLowerInvariant()
                Select Case sAggregationType
                    Case "sum"
                        typFields(iIndex).Type = enumAggregateType.Sum
                        blnAggregate = True
                    Case "min"
                        typFields(iIndex).Type = enumAggregateType.Min
                        blnAggregate = True
                    Case "max"
                        typFields(iIndex).Type = enumAggregateType.Max
                        blnAggregate = True
                    Case "avg"
                        typFields(iIndex).Type = enumAggregateType.Average
                        blnAggregate = True
                    Case Else ' *** No aggregation defined
                        typFields(iIndex).Type = enumAggregateType.Max
                End Select
            Else
                typFields(iIndex).Type = enumAggregateType.Max
            End If
            iIndex = iIndex + 1
        Next

        rsAggregated.Open()

        If blnAggregate Then
            While Not UnAggregatedRecordset.EOF
                iIndex = 0
                For Each fld In UnAggregatedRecordset.Fields
                    If Not IsDBNull(UnAggregatedRecordset.Fields(iIndex).Value) Then
                        If typFields(iIndex).Type = enumAggregateType.Average OrElse typFields(iIndex).Type = enumAggregateType.Sum Then
                            typFields(iIndex).Count = typFields(iIndex).Count + 1
                            If IsNumeric(UnAggregatedRecordset.Fields(iIndex).Value) Then
                                typFields(iIndex).Total = typFields(iIndex).Total + UnAggregatedRecordset.Fields(iIndex).Value
                            End If
                        End If
                        If typFields(iIndex).Type = enumAggregateType.Max Then
                            ' The comparison is late-bound on the stored values, so text values,
                            ' as left by key matching, compare as text and "9" ranks above "10".
                            If typFields(iIndex).Max < UnAggregatedRecordset.Fields(iIndex).Value Then typFields(iIndex).Max = UnAggregatedRecordset.Fields(iIndex).Value
                        ElseIf typFields(iIndex).Type = enumAggregateType.Min Then
                            If typFields(iIndex).Min Is Nothing OrElse typFields(iIndex).Min > UnAggregatedRecordset.Fields(iIndex).Value Then typFields(iIndex).Min = UnAggregatedRecordset.Fields(iIndex).Value
                        End If
                    End If
                    iIndex = iIndex + 1
                Next
                UnAggregatedRecordset.MoveNext()
            End While

            rsAggregated.AddNew()
            iIndex = 0
            For Each fld In UnAggregatedRecordset.Fields
                Select Case typFields(iIndex).Type
                    Case enumAggregateType.Sum
                        rsAggregated.Fields(iIndex).Value = typFields(iIndex).Total & ""
                    Case enumAggregateType.Min
                        rsAggregated.Fields(iIndex).Value = typFields(iIndex).Min & ""
                    Case enumAggregateType.Max
                        rsAggregated.Fields(iIndex).Value = typFields(iIndex).Max & ""
                    Case enumAggregateType.Average
                        rsAggregated.Fields(iIndex).Value = (typFields(iIndex).Total / typFields(iIndex).Count) & ""
                End Select
                iIndex = iIndex + 1
            Next
            rsAggregated.Update()
            rsAggregated.MoveFirst()
        Else
            rsAggregated = UnAggregatedRecordset.Clone(LockTypeEnum.adLockUnspecified)
        End If
        rsAggregated.Filter = UnAggregatedRecordset.Filter

        Return FormattedRecordset(rsAggregated, saaFieldProperties, clsXSet, clsCodeLists)
    End Function

    ''' <summary>
    ''' Builds the final section data. Columns take the plain name before the first pipe, and code
    ''' and header placeholders are replaced. Each value is formatted by its format setting, and
    ''' rows are ordered by code-list sequence when a code list was loaded. A csl setting hands the
    ''' result to CSLRecordset. When no column carries a format setting, the input is cloned with
    ''' nothing changed.
    ''' </summary>
    Private Function FormattedRecordset(ByVal UnFormattedRecordset As Recordset _
                                            , ByVal saaFieldProperties()() As String _
                                                , ByVal clsXSet As CXSet _
                                                , ByVal clsCodeLists As CCodeList) As Recordset
        Dim fldFormatted As ADODB.Field
        Dim fldUnFormatted As ADODB.Field
        Dim rsCodeList As Recordset = Nothing
        Dim rsCodeListTemp As Recordset = Nothing
        Dim rsFormatted As Recordset
        Dim sFieldProperties() As String
        Dim sParentReference As String = ""
        Dim bCodeList As Boolean
        Dim sLOBCd As String
        Dim iFieldCount As Integer
        Dim iIndex As Integer
        Dim rsCodeLists As Dictionary(Of String, Recordset) = New Dictionary(Of String, Recordset)
        Dim sCSLField As String = Nothing
        Dim SeqCol As Boolean = False
        Dim sCovCd As String
        Dim iPolicyID As Integer
        Dim bSeqUpdate As Boolean = False
        Dim sFieldVal As String
        rsFormatted = New ADODB.Recordset

        For Each fldUnFormatted In UnFormattedRecordset.Fields
            ' *** Note that I am splitting the field structure at this point to avoid the need to do this
            ' *** each time I access the structure

            sFieldProperties = saaFieldProperties(iIndex)
            ' Seq is kept as an integer, so the final sort by Seq is numeric rather than textual.
            If sFieldProperties(0) = "Seq" Then
                rsFormatted.Fields.Append(sFieldProperties(0), ADODB.DataTypeEnum.adInteger)
                SeqCol = True
            Else
                rsFormatted.Fields.Append(sFieldProperties(0), ADODB.DataTypeEnum.adVarChar, 256)
            End If

            If sFieldProperties.Length > 1 Then
                iFieldCount = iFieldCount + 1
            End If
            If sFieldProperties.Length > 2 Then
                Select Case sFieldProperties(2).ToLowerInvariant()
                    ' A codelist column names its list in the fourth part and may give a LOB in
                    ' the fifth; otherwise the XSet's LOB filter, or its LOB, is used. The list is
                    ' stored under the column's full name. naicd, insurer and producer columns are
                    ' registered with no list so that the row loop recognises them. csl records
                    ' the group column and the column to join.
                    Case "codelist"
                        On Error Resume Next
                        rsCodeList = rsCodeLists.Item(sFieldProperties(3))
                        On Error GoTo 0
                        If clsXSet.LOBFilter.Length > 0 Then
                            sLOBCd = clsXSet.LOBFilter
                        Else
                            sLOBCd = clsXSet.LOB
                        End If
                        If sFieldProperties.Length > 4 Then
                            If sFieldProperties(4).Length > 0 Then
                                sLOBCd = sFieldProperties(4)
                            End If
                        End If
                        rsCodeListTemp = GetCodeList(sLOBCd, Trim(clsXSet.ControllingState), sFieldProperties(3), clsCodeLists)
                        If Not rsCodeListTemp Is Nothing Then
                            rsCodeList = rsCodeListTemp
                            rsCodeLists.Add(fldUnFormatted.Name, rsCodeList)
                        End If
                    Case "naicd"
                        rsCodeLists.Add(fldUnFormatted.Name, Nothing)
                    Case "insurer"
                        rsCodeLists.Add(fldUnFormatted.Name, Nothing)
                    Case "producer"
                        rsCodeLists.Add(fldUnFormatted.Name, Nothing)
                    Case "csl"
                        sParentReference = sFieldProperties(3)
                        sCSLField = sFieldProperties(4)
                End Select
            End If
            iIndex = iIndex + 1
        Next

        ' When any code list was loaded, a Seq column is added if absent, and the rows are sorted
        ' by the list's order after formatting.
        If Not rsCodeList Is Nothing Then
            If SeqCol = False Then
                rsFormatted.Fields.Append("Seq", ADODB.DataTypeEnum.adInteger)
            End If
            bSeqUpdate = True
        End If
        ' Rows are copied and formatted one by one into the new recordset, so the output follows
        ' the input's order and filter until the Seq sort below.
        If iFieldCount > 0 Then
            rsFormatted.Open()

            While Not UnFormattedRecordset.EOF
                rsFormatted.AddNew()
                iIndex = 0
                For Each fldUnFormatted In UnFormattedRecordset.Fields

                    ' *** Note that I am splitting the field structure at this point to avoid the need to do this
                    ' *** each time I access the structure
                    sFieldProperties = saaFieldProperties(iIndex)

                    fldFormatted = rsFormatted.Fields(sFieldProperties(0))
                    sFieldVal = fldUnFormatted.Value & ""

                    ' *** Check if field has a property
                    If sFieldProperties.Length > 2 Then

                        ' *** Check if property is for a code list
                        bCodeList = rsCodeLists.ContainsKey((fldUnFormatted.Name))
                        If (bCodeList) Then

                            'To retrieve correct CodeList to use in Filter.
                            If rsCodeLists((fldUnFormatted.Name)) IsNot Nothing Then rsCodeList = rsCodeLists((fldUnFormatted.Name))

                            Dim sCovCode As String

                            ' *** Empty code
                            Select Case sFieldProperties(2).ToLowerInvariant()
                                ' A codelist column filters its list on the raw code. A match
                                ' gives the list's description, and a non-empty code without a
                                ' match gives No Description. For such a column whose name
                                ' contains CoverageCd, the coverage lookup is then tried with the
                                ' policy's header id, and a description that differs from the code
                                ' is shown inside a span.
                                Case "codelist"
                                    sCovCode = sFieldVal
                                    rsCodeList.Filter = "[code] = '" & sFieldVal & "'"
                                    If (sFieldVal & "").Length > 0 Then
                                        sFieldVal = "No Description"
                                    End If
                                    On Error Resume Next
                                    If Not rsCodeList.EOF Or Not rsCodeList.BOF Then
                                        sFieldVal = rsCodeList.Fields("description").Value
                                    Else
                                        'Added code to match the FloodCovCd mapped with XSetID's when there are multiple FloodCoverages.
                                        If (fldUnFormatted.Name.Contains("CoverageCd") And Not String.IsNullOrEmpty(sCovCode)) Then
                                            iPolicyID = mclsPolicyHeader.Fields("XSETHeaderID").Value
                                            sCovCd = LookupCovDesc(sCovCode, iPolicyID)
                                            If sCovCd <> sCovCode Then
                                                sFieldVal = "<span>" & sCovCd & "</span>"
                                            End If

                                        End If

                                    End If
                                    On Error GoTo 0
                                Case "naicd"
                                    ' These columns ignore their own content and show the values
                                    ' read from the policy header.
                                    sFieldVal = msNAICCompanyName
                                Case "insurer"
                                    sFieldVal = msInsurerName
                                Case "producer"
                                    sFieldVal = msProducerName
                            End Select
                        End If
                    End If

                    ' The second setting picks the format, and any text after a * is an argument.
                    ' In the current culture, $ on 1234 gives $1,234 and $00 gives $1,234.00; #,
                    ' #0 and #00 give 0, 1 or 2 decimals. % on 0.25 gives 25%, and %% divides by
                    ' 100 first, so 25 gives 25%. An empty format copies the value and an unknown
                    ' one shows ***. A format call that throws, such as # on text, is skipped by
                    ' On Error Resume Next, leaving the new field unset.
                    On Error Resume Next
                    If sFieldProperties.Length > 1 Then
                        Dim sFormat As String()
                        sFormat = sFieldProperties(1).Split("*"c)
                        Select Case (sFormat(0))
                            Case "$"
                                If IsNumeric(sFieldVal) Then
                                    fldFormatted.Value = FormatCurrency(sFieldVal, 0)
                                Else
                                    fldFormatted.Value = sFieldVal
                                End If
                            Case "#"
                                fldFormatted.Value = FormatNumber(sFieldVal, 0)
                            Case "%"
                                fldFormatted.Value = FormatPercent(sFieldVal, 0)
                            Case "%%"
                                fldFormatted.Value = FormatPercent(CType(sFieldVal, Double) / 100, 0)
                            Case "$00"
                                If IsNumeric(sFieldVal) Then
                                    fldFormatted.Value = FormatCurrency(sFieldVal, 2)
                                Else
                                    fldFormatted.Value = sFieldVal
                                End If
                            Case "#0"
                                fldFormatted.Value = FormatNumber(sFieldVal, 1)
                            Case "#00"
                                fldFormatted.Value = FormatNumber(sFieldVal, 2)
                            Case "%00"
                                fldFormatted.Value = FormatPercent(sFieldVal, 2)
                            Case "%%00"
                                fldFormatted.Value = FormatPercent(CType(sFieldVal, Double) / 100, 2)
                            ' The value is read as a deductible. When DeductibleTcd, plus the part
                            ' after *, such as 2 in %$*2, is PC or P, the value is divided by
                            ' 10000 and shown as a percent, so 500 becomes 5.00%. Other types and
                            ' non-numeric values are copied as they are.
                            Case "%$"
                                If IsNumeric(sFieldVal) Then
                                    Dim sDeductibleTCd As String = ""
                                    Dim sPart As String
                                    sPart = ""
                                    If sFormat.Length > 1 Then

                                        sPart = sFormat(1)
                                    End If
                                    sDeductibleTCd = UnFormattedRecordset.Fields("DeductibleTcd" & sPart).Value
                                    If sDeductibleTCd = "PC" Or sDeductibleTCd = "P" Then
                                        fldFormatted.Value = FormatPercent((CType(sFieldVal, Double) / 10000), 2)
                                    Else
                                        fldFormatted.Value = sFieldVal
                                    End If
                                Else
                                    fldFormatted.Value = sFieldVal
                                End If
                                'Added - Additional DeductibleTCd
                            Case "%%$"
                                If IsNumeric(sFieldVal) Then
                                    Dim sDeductibleTCd As String = ""
                                    sDeductibleTCd = UnFormattedRecordset.Fields("DeductibleTcd").Value

                                    If sDeductibleTCd = "PC" Then
                                        fldFormatted.Value = FormatPercent((CType(sFieldVal, Double) / 100000), 2)
                                    Else
                                        fldFormatted.Value = sFieldVal
                                    End If
                                Else
                                    fldFormatted.Value = FormatCurrency(sFieldVal, 0)
                                End If
                            Case ""
                                fldFormatted.Value = sFieldVal
                            Case Else
                                fldFormatted.Value = "***"
                        End Select
                    Else
                        fldFormatted.Value = sFieldVal
                    End If

                    On Error GoTo 0

                    iIndex = iIndex + 1

                Next

                rsFormatted.Update()
                UnFormattedRecordset.MoveNext()
            End While

            If rsFormatted.RecordCount > 0 Then rsFormatted.MoveFirst()
        Else
            rsFormatted = UnFormattedRecordset.Clone(LockTypeEnum.adLockUnspecified)
        End If

        ' Each row starts at Seq 9999 and takes the Seq of the list entry whose Code equals the
        ' row's Code column, or its CovCd column when there is no Code column, so unmatched rows
        ' sort last. The list used is whichever code list was loaded last for this recordset. The
        ' list is rewound after every row.
        If bSeqUpdate And rsFormatted.RecordCount > 0 Then


            rsCodeList.Filter = ""
            rsFormatted.MoveFirst()
            While Not rsFormatted.EOF

                rsFormatted.Fields("Seq").Value = 9999
                While Not rsCodeList.EOF

                    On Error Resume Next
                    Dim fldCode As Field = Nothing

                    fldCode = rsFormatted.Fields("Code")

                    If fldCode Is Nothing Then
                        fldCode = rsFormatted.Fields("CovCd")
                    End If

                    If fldCode IsNot Nothing Then
                        If rsCodeList.Fields("Code").Value = fldCode.Value Then
                            rsFormatted.Fields("Seq").Value = rsCodeList.Fields("Seq").Value
                            Exit While
                        End If
                    End If
                    On Error GoTo 0

                    rsCodeList.MoveNext()
                End While

                rsCodeList.MoveFirst()
                rsFormatted.MoveNext()
            End While
            rsFormatted.Sort = "Seq"
        End If

        rsFormatted.Filter = UnFormattedRecordset.Filter

        ' A csl setting makes the grouped joining the last step; without one, the formatted rows
        ' are returned as they are.
        If sParentReference.Length = 0 Then
            Return rsFormatted
        Else
            Return CSLRecordset(rsFormatted, sParentReference, sCSLField)
        End If
    End Function

    ''' <summary>
    ''' Merges rows that share a group value, joining their values in the CSL column with commas.
    ''' Rows (1, A), (1, B) and (2, C) give group 1 with "A,B" and group 2 with "C". Other columns
    ''' keep the values of each group's first row after sorting.
    ''' </summary>
    Private Function CSLRecordset(ByVal NonCSLRecordset As Recordset _
                                        , ByVal GroupField As String _
                                            , ByVal CSLField As String) As Recordset

        Dim fld As ADODB.Field
        Dim rsCSL As Recordset
        Dim rsCopyFrom As Recordset
        Dim sPreviousKeyValue As String

        rsCSL = New ADODB.Recordset

        ' *** Copy in non-CSL recordset. Need to update the reference key field though
        rsCopyFrom = NonCSLRecordset.Clone(LockTypeEnum.adLockReadOnly)

        ' Sorting by group, then by CSL value, puts each group's rows together and joins their
        ' values in ascending order.
        rsCopyFrom.Sort = GroupField & "," & CSLField

        For Each fld In NonCSLRecordset.Fields
            rsCSL.Fields.Append(fld.Name, ADODB.DataTypeEnum.adVarChar, 256)
        Next

        sPreviousKeyValue = ""

        If Not (rsCopyFrom.EOF And rsCopyFrom.BOF) Then rsCopyFrom.MoveFirst()
        rsCSL.Open()
        While Not rsCopyFrom.EOF
            ' The previous key starts empty, so rows whose group value is empty and which sort
            ' first find no row to append to, and they are left out.
            If (sPreviousKeyValue <> rsCopyFrom.Fields(GroupField).Value) Then
                rsCSL.AddNew()
                For Each fld In rsCSL.Fields
                    fld.Value = rsCopyFrom.Fields(fld.Name).Value & ""
                Next
            Else
                If Not rsCSL.EOF Then rsCSL.Fields(CSLField).Value = rsCSL.Fields(CSLField).Value & "," & rsCopyFrom.Fields(CSLField).Value
            End If
            sPreviousKeyValue = rsCopyFrom.Fields(GroupField).Value
            rsCopyFrom.MoveNext()
        End While

        ' The result is returned with its cursor on the last row added and without the input's
        ' filter.
        Return rsCSL

    End Function

    ''' <summary>
    ''' Fetches one named code list for a LOB and state. Lists whose name contains coveragecd or
    ''' questioncd are sorted by seq, which is the order FormattedRecordset then gives to matched
    ''' rows.
    ''' </summary>
    Private Function GetCodeList(ByVal sLOBCd As String _
                                    , ByVal sStateCd As String _
                                        , ByVal sSISCdName As String _
                                            , ByVal clsCodeLists As CCodeList) As Recordset
        Dim rsTemp As Recordset


        rsTemp = clsCodeLists.GetCodeList(sLOBCd, sStateCd, sSISCdName)
        If Not rsTemp Is Nothing Then
            If sSISCdName.ToLowerInvariant().Contains("coveragecd") OrElse sSISCdName.ToLowerInvariant().Contains("questioncd") Then
                rsTemp.Sort = "seq"
            End If
        End If

        Return rsTemp
    End Function

    ''' <summary>
    ''' Returns the first value of the first row from sPOL_GetNatureOfInterest, with apostrophes in
    ''' the code doubled inside the quoted argument. A result with no rows raises an error instead
    ''' of returning empty text.
    ''' </summary>
    Private Function GetNatureInterestDesc(ByVal natureInterestCd As String) As String
        Dim sQuery As String
        Dim state_cmd As System.Data.IDbCommand
        Dim ds As System.Data.DataSet
        Dim sNatureInterestDesc As String

        sQuery = "sPOL_GetNatureOfInterest '" & Replace(natureInterestCd, "'", "''") & "'"

        state_cmd = New System.Data.SqlClient.SqlCommand(sQuery)
        ds = mclsAgency.DatabaseProxy.ExecuteDataset(state_cmd)
        sNatureInterestDesc = ds.Tables(0).Rows(0).ItemArray(0).ToString

        Return sNatureInterestDesc

    End Function

    ''' <summary>
    ''' Returns the code itself when no row comes back, so callers can tell a found description by
    ''' comparing it with the code. The header id is sent only when it is positive, so 0 looks up by
    ''' code alone.
    ''' </summary>
    Private Function LookupCovDesc(ByVal sCovCd As String, Optional ByVal xsetheaderID As Integer = 0) As String
        Dim cmdGetCov As SqlClient.SqlCommand
        Dim sCovDesc As String

        sCovDesc = sCovCd

        cmdGetCov = New SqlClient.SqlCommand
        cmdGetCov.CommandText = "sPOL_LookupCovDesc"
        cmdGetCov.CommandType = CommandType.StoredProcedure
        cmdGetCov.Parameters.Add("@CovCd", SqlDbType.VarChar)
        cmdGetCov.Parameters("@CovCd").Value = sCovCd
        If xsetheaderID > 0 Then
            cmdGetCov.Parameters.Add("@XSETHeaderID", SqlDbType.Int)
            cmdGetCov.Parameters("@XSETHeaderID").Value = xsetheaderID
        End If
        Using sdrGetCov As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetCov)
            If sdrGetCov.Read Then
                sCovDesc = sdrGetCov.Item("Description").ToString
            End If
        End Using
        Return sCovDesc
    End Function

    ''' <summary>
    ''' Returns the Description of the first row for the policy id, or empty text when there is
    ''' none.
    ''' </summary>
    Private Function GetLOBDescription(ByVal iPolicyID As Integer) As String
        Dim cmdGetLOB As SqlClient.SqlCommand
        Dim sLOBDesc As String


        sLOBDesc = ""

        cmdGetLOB = New SqlClient.SqlCommand
        cmdGetLOB.CommandText = "sPOL_GetLOBDesc"
        cmdGetLOB.CommandType = CommandType.StoredProcedure
        cmdGetLOB.Parameters.Add("@PolicyID", SqlDbType.VarChar)
        cmdGetLOB.Parameters("@PolicyID").Value = iPolicyID
        Using sdrGetLOB As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetLOB)
            If sdrGetLOB.Read Then
                sLOBDesc = sdrGetLOB.Item("Description").ToString
            End If
        End Using

        Return sLOBDesc
    End Function

    ''' <summary>
    ''' Returns CompanyDrvNo from the first row, or 0 when no row comes back, which ProcessTemplate
    ''' stores as null.
    ''' </summary>
    Private Function GetDriverNumber(ByVal rHeader As Integer, ByVal rXSetID As String) As Integer
        Dim cmdGetDrv As SqlClient.SqlCommand
        Dim iDrv As Integer

        cmdGetDrv = New SqlClient.SqlCommand
        cmdGetDrv.CommandText = "sPOL_GetDriverNumber"
        cmdGetDrv.CommandType = CommandType.StoredProcedure
        cmdGetDrv.Parameters.Add("@XSETHeader", SqlDbType.VarChar)
        cmdGetDrv.Parameters("@XSETHeader").Value = rHeader
        cmdGetDrv.Parameters.Add("@XSETID", SqlDbType.VarChar)
        cmdGetDrv.Parameters("@XSETID").Value = rXSetID
        Using sdrGetDrv As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetDrv)
            If sdrGetDrv.Read Then
                iDrv = CInt(sdrGetDrv.Item("CompanyDrvNo"))
            End If
        End Using
        Return iDrv
    End Function

    ''' <summary>
    ''' Returns the option description for a state, coverage, option code and code name, or empty
    ''' text when there is none; ProcessTemplate keeps the old Description in that case.
    ''' </summary>
    Private Function GetAdvOptionDesc(ByVal sStateCd As String, ByVal sCovCd As String, ByVal sAdvOptCd As String, ByVal sSISCdName As String) As String
        Dim cmdGetAdvOptDesc As SqlClient.SqlCommand
        Dim sAdvOptDesc As String

        sAdvOptDesc = ""

        cmdGetAdvOptDesc = New SqlClient.SqlCommand
        cmdGetAdvOptDesc.CommandText = "sPOL_GetAdvOptionDesc"
        cmdGetAdvOptDesc.CommandType = CommandType.StoredProcedure
        cmdGetAdvOptDesc.Parameters.Add("@StateCd", SqlDbType.VarChar)
        cmdGetAdvOptDesc.Parameters("@StateCd").Value = sStateCd
        cmdGetAdvOptDesc.Parameters.Add("@CovCd", SqlDbType.VarChar)
        cmdGetAdvOptDesc.Parameters("@CovCd").Value = sCovCd
        cmdGetAdvOptDesc.Parameters.Add("@AdvOptCd", SqlDbType.VarChar)
        cmdGetAdvOptDesc.Parameters("@AdvOptCd").Value = sAdvOptCd
        cmdGetAdvOptDesc.Parameters.Add("@SISCdName", SqlDbType.VarChar)
        cmdGetAdvOptDesc.Parameters("@SISCdName").Value = sSISCdName
        Using sdrGetAdvOptDesc As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetAdvOptDesc)
            If sdrGetAdvOptDesc.Read Then
                sAdvOptDesc = sdrGetAdvOptDesc.Item("Description").ToString
            End If
        End Using

        Return sAdvOptDesc
    End Function

    ''' <summary>
    ''' Looks up a coverage description by code alone and returns empty text when no row comes back,
    ''' unlike LookupCovDesc, which returns the code. It also replaces mclsAgency, so later calls on
    ''' this instance use the given agency's database proxy. Errors are rethrown as a new exception
    ''' whose message is prefixed with the method name.
    ''' </summary>
    Public Function GetCompanyUniqueCovCd(ByVal code As String, ByVal clsAgency As CAgency) As String

        Dim cmdGetCov As SqlClient.SqlCommand
        Dim sCovDesc As String

        sCovDesc = ""
        mclsAgency = clsAgency

        cmdGetCov = New SqlClient.SqlCommand
        cmdGetCov.CommandText = "sPOL_LookupCovDesc"
        cmdGetCov.CommandType = CommandType.StoredProcedure
        cmdGetCov.Parameters.Add("@CovCd", SqlDbType.VarChar)
        cmdGetCov.Parameters("@CovCd").Value = code

        Try

            Using sdrGetCov As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGetCov)

                If sdrGetCov.Read Then

                    sCovDesc = sdrGetCov.Item("Description").ToString

                End If

            End Using

        Catch ex As Exception

            Throw New System.Exception("CPolicySummarizer.GetCompanyUniqueCovCd - " & ex.Message)

        End Try

        Return sCovDesc

    End Function


End Class
