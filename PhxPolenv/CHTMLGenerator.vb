''' <summary>
''' Builds HTML summary pages for profiles, policies, claims, notes, comments and loss runs by
''' feeding ADODB recordsets into one shared CHTMLBuilder. GenerateHTML is the only entry point that
''' renders: it hands the template recordset to the builder, picks the private section writers by
''' HTML type and profile class, and returns the builder's HTML. Each section writer either adds a
''' templated section, or adds a heading plus a "No ... Data" line through SectionHeaderOnly when
''' its recordset is Nothing or empty. Policy sections first rewrite company name and logo fields
''' into GUID tokens and record them in CompanyIconNames, so that property is only meaningful after
''' a page with policies is built.
''' </summary>
Public Class CHTMLGenerator
    Const CLASS_NAME As String = "CHTMLGenerator"
    Private msHTML As String = ""
    Private meHTMLType As enumHTML
    Private meProfileClassType As enumProfileClassType
    ''' <summary>
    ''' One builder per generator instance; every section writer appends to this object, and
    ''' GenerateHTML reads its HTML once all sections for the request are added.
    ''' </summary>
    Private clshtml As New CHTMLBuilder
    ''' <summary>
    ''' Pipe-separated list of "guid~logo file~company name" entries. Only GetCompanyIconPath
    ''' appends to it, and nothing shown clears it, so entries from earlier policy sections on the
    ''' same instance stay in front of later ones.
    ''' </summary>
    Private msCompanyIconNames As String = ""

    '*************************************************************************
    '* NOTES: Property CompanyIconNames - returns the icon names set in     *
    '*        the GetCompanyIconPath procedure                              *
    '*************************************************************************
    Public ReadOnly Property CompanyIconNames() As String
        Get
            CompanyIconNames = msCompanyIconNames
        End Get

    End Property

    'Category 23 Long Running Queries & Scripts
    'ADES 3.0.2 PDF  2011
    Public Function GenerateDummyHTML() As String
        Dim sSummary As String

        ' A blank page holding two non-breaking spaces, so a viewer has valid HTML to show when
        ' there is nothing to render.
        sSummary = "<HTML><BODY>&nbsp;&nbsp;</BODY></HTML>"
        GenerateDummyHTML = sSummary
    End Function

    ''' <summary>
    ''' vSource is indexed late-bound from 1 upward, and the slot holding each recordset depends on
    ''' eType and sClassType (see each Case). sParam has a different meaning per type: the active
    ''' policy filter for eSnapshot, an extra field name for eComment, and the pipe-separated header
    ''' values for eLossRunReport. bHideSSN is used only by eIndividual.
    ''' </summary>
    Public Function GenerateHTML(ByVal eType As enumHTML, ByVal rsHTMLTemplates As ADODB.Recordset, ByVal vSource As Object, Optional ByVal sClassType As String = "", Optional ByVal sParam As String = "", Optional ByVal bHideSSN As Boolean = False) As String
        Const STR_PROCEDURE As String = CLASS_NAME & "GenerateHTML"


        Try
            ' Checked before the builder is touched, so a missing source never changes the
            ' template recordset the builder holds.
            If vSource Is Nothing Then
                Throw New Exception("CHTMLGenerator: Recordset source is nothing")
            End If

            ' The builder needs its templates before any AddSection call below, because each
            ' section is named by a template key such as "Contacts4A" or "Policies2".
            clshtml.rsHTMLTemplates = rsHTMLTemplates


            ' eDesktop, and enum values with no Case here (eClientProfile, ePolicy, eAccounting,
            ' eContacts, ePreViewPolicy), add no sections; the builder's HTML is still returned.
            Select Case eType
                Case enumHTML.eDesktop

                    ' One summary will replace the previous functions
                Case enumHTML.eSummary
                    ' Both the one-letter code and the full word are accepted, in any case. For
                    ' example "client" becomes "CLIENT" and takes the same branch as "c". A class
                    ' type that matches no Case adds nothing.
                    Select Case sClassType.ToUpper()
                        Case "C", "CLIENT"

                            ' Client layout reads eight slots: 1 profile (used twice, for contact
                            ' data and branch settings), 2 accounting, 3 notes, 4 claims, 5
                            ' policies, 6 rollodex, 7 sub-contacts, 8 cross references. Sections
                            ' appear in the order of these calls, not in slot order.
                            ClientSummary(clshtml, vSource(1), "", "Client")
                            RollodexList(clshtml, vSource(6), "Additional Contact Info")
                            AccountingSummary(clshtml, vSource(2), "Account Information")
                            CrossReference(clshtml, vSource(8), "Cross Reference")
                            BranchSettings(clshtml, vSource(1), "Branch Settings")
                            NotesList(clshtml, vSource(3), "Pending Notes & To Do Lists")
                            PoliciesSummary(clshtml, vSource(5), "Policies")
                            ClaimSummaryList(clshtml, vSource(4), "Claims")
                            SubContactsList(clshtml, vSource(7), "CI") 'Individual SubContacts

                        ' Contact layout reads slots 1 profile, 2 sub-contacts, 3 rollodex, 4
                        ' notes, 5 company contracts. Slot 2 is filtered twice by SubContactsList,
                        ' once per profile type.
                        Case "K", "CONTACT"

                            ClientSummary(clshtml, vSource(1), "", "Contact")
                            RollodexList(clshtml, vSource(3), "Additional Contact Info")
                            NotesList(clshtml, vSource(4), "Pending Notes & To Do Lists")
                            CompanyContractList(clshtml, vSource(5), "Company Contract")
                            ' The same recordset serves both calls because SubContactsList clears
                            ' and re-applies its ProfileType filter each time, so the "SK" filter
                            ' does not carry over into the "KI" listing.
                            SubContactsList(clshtml, vSource(2), "SK")
                            SubContactsList(clshtml, vSource(2), "KI")

                        ' Company group and NAIC profiles share the contact layout, but list
                        ' sub-contacts of types "KI" and "O" instead of "SK" and "KI".
                        Case "G", "COMPANYGROUP", "O", "COMPANYNAIC"
                            ClientSummary(clshtml, vSource(1), "", "Contact")
                            RollodexList(clshtml, vSource(3), "Additional Contact Info")
                            NotesList(clshtml, vSource(4), "Pending Notes & To Do Lists")
                            CompanyContractList(clshtml, vSource(5), "Company Contract")
                            SubContactsList(clshtml, vSource(2), "KI")
                            SubContactsList(clshtml, vSource(2), "O")

                        ' Individuals get only the contact block and rollodex, from slots 1 and 2.
                        Case "I", "INDIVIDUAL"

                            ClientSummary(clshtml, vSource(1), "", "Contact")
                            RollodexList(clshtml, vSource(2), "Additional Contact Info")

                    End Select

                ' The whole vSource goes through, not one slot, because the snapshot nests notes
                ' and claims under each policy from three recordsets.
                Case enumHTML.eSnapshot
                    SnapshotSummary(clshtml, vSource, sParam)

                ' Unlike the summary path, this uses IndividualSummary, which adds a second
                ' section with personal fields and honours bHideSSN.
                Case enumHTML.eIndividual
                    IndividualSummary(clshtml, vSource(1), "", , bHideSSN)
                    RollodexList(clshtml, vSource(2), "Additional Contact Info")
                Case enumHTML.eNotes
                    NotesSummary(clshtml, vSource, "")
                Case enumHTML.eComment
                    ' sParam becomes an extra column name inside the CommentOnly field list.
                    CommentHTML(clshtml, vSource, "", , sParam)
                Case enumHTML.eClaim
                    ClaimSummary(clshtml, vSource, "")
                Case enumHTML.eLossRunReport
                    LossRunReport(clshtml, vSource, "", sParam)
                Case enumHTML.eSubContact
                    SubContactSummary(clshtml, vSource, "", "SubContact")

            End Select

            ' The boolean results of the section writers are not checked here; an empty or failed
            ' section shows only as its absence or its empty-state text in this HTML.
            Return clshtml.HTML

        Catch ex As Exception
            ' Only the message is carried over, prefixed with the method name; the section writers
            ' already prefix their own names, so messages read like "CHTMLGenerator: GenerateHTML
            ' - CHTMLGenerator: ClientSummary - ...".
            Throw New Exception("CHTMLGenerator: GenerateHTML - " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Shared empty-state writer: the heading goes in as its own section, and the optional
    ''' "WhiteSpace" section uses sSpaceHeading as its heading text, which is how the "No ... Data"
    ''' messages reach the page.
    ''' </summary>
    Private Sub SectionHeaderOnly(ByRef htm As CHTMLBuilder, ByVal sHeading As String, ByVal bWhiteSpace As Boolean, Optional ByVal sSpaceHeading As String = "", Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0)
        htm.AddSection("SectionHeaderOnly", "", sHeading, Nothing, eIndention)
        If bWhiteSpace Then
            htm.AddSection("WhiteSpace", "", sSpaceHeading, Nothing, eIndention)
        End If

    End Sub
    ''' <summary>
    ''' Returns True only when the Contacts4A section was added. A Nothing or zero-row recordset
    ''' instead yields the heading plus "No &lt;type&gt; Data", e.g. "No Client Data &lt;BR&gt;".
    ''' </summary>
    Private Function ClientSummary(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, ByVal sSummaryType As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "ClientSummary"

        Try
            If rs Is Nothing Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSummaryType & " Data <BR>", eIndention)
            ElseIf rs.RecordCount = 0 Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSummaryType & " Data <BR>", eIndention)
            Else
                ' The field list ends in ProfileID, where the individual and sub-contact versions
                ' of this section end in OwnerID.
                htm.AddSection("Contacts4A", "FullName,Addr1,Addr2,City,State,Zip,Phone,Fax,Web,Email,ProfileID,CommentLogo,ProfileType,PhoneExt,FaxExt,ProfileID", sSectionHeader, rs, eIndention)
                ClientSummary = True
            End If

            ' rs is passed ByVal, so this clears only the local reference; the caller's recordset
            ' stays open and usable.
            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: ClientSummary - " & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Writes nothing at all, not even a heading, when there are no rollodex rows, so an empty
    ''' rollodex leaves no trace on the page.
    ''' </summary>
    Private Function RollodexList(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal sSummaryType As String = "", Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "RollodexList"


        Try
            If rs Is Nothing Then Exit Function
            If rs.RecordCount = 0 Then Exit Function
            ' Each row is rendered as a Type/Value/Ext/Description entry under the shared heading.
            htm.AddSection("RollodexList", "Type,Value,Ext,Description", sSectionHeader, rs, eIndention)
            RollodexList = True

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: RollodexList - " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empty or missing accounting data still shows the heading with "No Accounting Data" so the
    ''' section position is kept.
    ''' </summary>
    Private Function AccountingSummary(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "AccountingSummary"


        Try
            If rs Is Nothing Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Accounting Data", eIndention)
            ElseIf rs.RecordCount = 0 Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Accounting Data", eIndention)
            Else
                ' The field list names the aging buckets, both as values (ACBal30..ACBal90+,
                ' Class0..Class90Plus) and as label columns; the template decides how they pair
                ' up.
                htm.AddSection("AccountingAccountInfo", "Producer,CSR,AccountingContact,YTDAgencyBill,YTDDirectBill,YTDTotal,CurrBalance,FIAgencyBill,FIDirectBill,FITotal,ACBal30,ACBal60,ACBal90,TotalBalance,ACBal90+,Class0,Class30,Class60,Class90,Class90Plus,ClientType,ClientStatus,ClientSince,ClassTotal,Terms,FinanceCharges,Statements,BalCurrentLabel,Bal30Label,Bal60Label,Bal90Label,Bal90PlusLabel", sSectionHeader, rs, eIndention)
                AccountingSummary = True
            End If

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: AccountingSummary - " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Reads the same profile recordset as ClientSummary, taking only the branch, division and
    ''' department columns. Writes nothing when there are no rows.
    ''' </summary>
    Private Function BranchSettings(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal sSummaryType As String = "", Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "BranchSettings"


        Try
            ' OrElse short-circuits, so RecordCount is never read on a Nothing recordset.
            If rs Is Nothing OrElse rs.RecordCount = 0 Then Exit Function
            htm.AddSection("ClientBranchSettings2", "BranchName,DivisionName,DepartmentName", sSectionHeader, rs, eIndention)
            BranchSettings = True
            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: BranchSettings - " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Chooses the template by the shape of the recordset rather than by its row count.
    ''' </summary>
    Private Function CrossReference(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal sSummaryType As String = "", Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal bRepeate As Boolean = True) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "CrossReference"


        Try

            ' A one-column recordset selects the reduced "_null" template with only ProfileID; any
            ' wider recordset gets the full ClientCrossReference2 layout, e.g. 11 columns bind all
            ' reference fields and ReferenceCount.
            If rs.Fields.Count = 1 Then
                htm.AddSection("ClientCrossReference_null", "ProfileID", sSectionHeader, rs, eIndention, bRepeate)
            Else
                htm.AddSection("ClientCrossReference2", "ProfileID,RelationID,ClientRefName,ClientRefAddr1,ClientRefAddr2,ClientRefCity,ClientRefState,ClientRefZIP,ClientRefPhone,ClientRefEMail,ReferenceCount", sSectionHeader, rs, eIndention, bRepeate)
            End If

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: CrossReference - " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' With no filter the caller's recordset is rendered as is. With a filter a clone is filtered
    ''' instead, so the caller's own Filter and current row are left alone; SnapshotSummary relies
    ''' on this when it passes "NoteType='C'".
    ''' </summary>
    Private Function NotesList(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "") As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "NotesList"

        Try
            If sFilter = "" Then

                If rs Is Nothing Then
                    SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSectionHeader & " Data <BR> <BR>", eIndention)
                    Exit Function
                End If
            Else
                ' The clone gets its own cursor and Filter, so narrowing it here does not narrow
                ' the caller's recordset.
                rs = rs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                rs.Filter = sFilter
            End If

            ' Counts rows after the filter, so a filter matching nothing gives the "No <heading>
            ' Data" message, e.g. "No Client Notes Data <BR> <BR>".
            If rs.RecordCount = 0 Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSectionHeader & " Data <BR> <BR>", eIndention)
            Else
                htm.AddSection("NotesList", "'Notes',ReminderDate,NoteID,NoteTitle,RefType,EditorType,LastUpdated,RefDisplayName,AssignedTo", sSectionHeader, rs, eIndention)
                NotesList = True
            End If

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: NotesList - " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same filter-on-a-clone pattern as NotesList. bRepeate goes straight to AddSection, and the
    ''' snapshot passes False when a policy is shown on its own.
    ''' </summary>
    Private Function ClaimSummaryList(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "", Optional ByVal bRepeate As Boolean = True) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "ClaimSummaryList"

        Try
            If sFilter = "" Then

                If rs Is Nothing Then
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
                    Exit Function
                End If
            Else
                ' Filtering a clone leaves the caller's cursor and Filter unchanged.
                rs = rs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                rs.Filter = sFilter
            End If

            If rs.RecordCount = 0 Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
            Else
                ' Used for the client summary claims list; the snapshot uses ClaimSummaryList2 and
                ' the "Claims2" template instead.
                htm.AddSection("Claims", "PolClaimID,ClaimCode,Status,LossDt,PolicyNo,ProfileID,ProfileID,CommentLogo", sSectionHeader, rs, eIndention, bRepeate)
                ClaimSummaryList = True
            End If

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: ClaimSummaryList - " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Filters a clone when sFilter is given. SnapshotSummary passes "PolicyID = n" to render one
    ''' policy at a time while it loops over the original recordset.
    ''' </summary>
    Private Function PoliciesSummary(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "", Optional ByVal bRepeate As Boolean = True) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "PoliciesSummary"

        Try
            If sFilter = "" Then

                If rs Is Nothing Then
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Policy Data <BR> <BR>", eIndention)
                    Exit Function
                End If
            Else
                ' The clone's cursor is separate, so SnapshotSummary's loop over the original
                ' rsPolicies keeps its position.
                rs = rs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                rs.Filter = sFilter
            End If

            If rs.RecordCount = 0 Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Policy Data <BR> <BR>", eIndention)
            Else
                ' Must run before AddSection, because it rewrites CompanyName, CompanyLogo and
                ' Display in the rows that the Policies2 template binds, and it leaves the cursor
                ' back on the first row.
                GetCompanyIconPath(rs)
                htm.AddSection("Policies2", "PolicyID,PolicyNo,Premium,Status,EffDt,LOBCode,ProfileID,CommentLogo,Display,CompanyLogo,CompanyName,Producer,CSR,TSImagePath,ICompanyName,POLDescription,BillingMethod,ExpDt", sSectionHeader, rs, eIndention, bRepeate)
                PoliciesSummary = True
            End If

            ' Clears only the local reference; a clone made above is released here, while an
            ' unfiltered caller recordset stays open.
            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: PoliciesSummary - " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Walks every policy row and replaces the company name and logo with GUID-based tokens. Each
    ''' token's GUID is appended to msCompanyIconNames next to the logo file name and company name,
    ''' so code reading CompanyIconNames can match tokens in the HTML to logos. The recordset must
    ''' allow writes to CompanyName, CompanyLogo and Display.
    ''' </summary>
    Private Sub GetCompanyIconPath(ByRef rsPolicy As ADODB.Recordset)

        Dim lCount As Integer = 0
        Dim sGuid As String
        Dim sTemp As String

        If rsPolicy Is Nothing Then Exit Sub

        With rsPolicy

            If .RecordCount > 0 Then
                ' Starts from the first row whatever position the caller left, so every row is
                ' rewritten.
                .MoveFirst()
                Do While Not .EOF
                    sGuid = Guid.NewGuid.ToString

                    lCount = lCount + 1
                    'determine if CompanyLogo is empty then assign a default logo
                    If .Fields("CompanyLogo").Value & "" <> "" Then
                        ' The logo file name is the text after the last backslash. For
                        ' "C:\logos\acme.bmp" InStrRev gives 9, and Mid from 10 gives "acme.bmp".
                        ' With no backslash InStrRev gives 0, so the whole value is kept.
                        sTemp = Mid(.Fields("CompanyLogo").Value, InStrRev(.Fields("CompanyLogo").Value, "\") + 1)
                        ' Every entry begins with "|", including the first, so starting from an
                        ' empty list the result looks like "|<guid>~acme.bmp~Acme Ins".
                        msCompanyIconNames = String.Format("{0}|{1}~{2}~{3}", msCompanyIconNames, sGuid, sTemp, .Fields("CompanyName").Value.ToString)
                        .Fields("CompanyName").Value = sGuid & "CMPNAME"
                        .Fields("CompanyLogo").Value = sGuid & "CMPLOGO" 'The company log is stored in a separate dictionary of the COM control
                    Else
                        ' Rows without a logo still get an entry, with "DEFAULT LOGO" as the file
                        ' and an empty name, keeping one entry per row.
                        msCompanyIconNames = String.Format("{0}|{1}~{2}~{3}", msCompanyIconNames, sGuid, "DEFAULT LOGO", "")
                        .Fields("CompanyName").Value = .Fields("CompanyName").Value.ToString.Trim & " (Default Logo)"
                        .Fields("CompanyLogo").Value = sGuid & "DEFAULTLOGO"
                    End If

                    ' Set on every row, with or without a logo, so the template sees the same
                    ' Display value for all policies.
                    .Fields("Display").Value = "display"

                    .MoveNext()
                Loop
                ' Puts the cursor back on the first row so AddSection renders the recordset from
                ' the top.
                .MoveFirst()
            End If

        End With

    End Sub
    ''' <summary>
    ''' sType is both the ProfileType filter value and the switch for the wording: "KI" and "CI" are
    ''' listed as "Individuals", every other type as "Sub Contacts".
    ''' </summary>
    Private Function SubContactsList(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sType As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Dim sSectionHeader As String
        Const STR_PROCEDURE As String = CLASS_NAME & "SubContactsList"

        Try
            'Create sub contact list only if not EOF

            If sType = "KI" Or sType = "CI" Then
                sSectionHeader = "Individuals"
            Else
                sSectionHeader = "Sub Contacts"
            End If

            If rs Is Nothing Then
                If sType = "KI" Or sType = "CI" Then
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Individuals <BR> <BR>", eIndention)
                Else
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Sub Contacts <BR> <BR>", eIndention)
                End If
                Exit Function
            End If

            ' The filter is applied to the caller's recordset itself, not to a clone. Clearing it
            ' first means an earlier call's filter never limits this one.
            rs.Filter = ""
            ' The filter stays on the caller's recordset after this method returns; setting rs to
            ' Nothing below does not remove it.
            rs.Filter = "ProfileType = '" & sType & "'"

            If rs.RecordCount = 0 Then
                If sType = "KI" Or sType = "CI" Then
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Individuals <BR> <BR>", eIndention)
                Else
                    SectionHeaderOnly(htm, sSectionHeader, True, "No Sub Contacts <BR> <BR>", eIndention)
                End If
            Else
                ' Rows are limited to the requested ProfileType, e.g. "SK" lists only those
                ' sub-contacts.
                htm.AddSection("SubContacts", "ProfileID,FullName,ProfileType,CommentLogo,OwnerID,Phone,PhoneExt,Email,Title,Relation", sSectionHeader, rs, eIndention)
                SubContactsList = True
            End If

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: SubContactsList - " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a contract section only when rows exist. Unlike most writers here, an empty or missing
    ''' recordset produces no heading and no message.
    ''' </summary>
    Private Function CompanyContractList(ByRef htm As CHTMLBuilder, ByVal rs As ADODB.Recordset, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "") As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "CompanyContractList"

        Try
            ' Without a filter a Nothing recordset ends the method at once; with a filter the
            ' recordset is cloned first, so the caller's Filter is untouched.
            If sFilter = "" Then
                If rs Is Nothing Then Exit Function
            Else
                rs = rs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
                rs.Filter = sFilter
            End If


            ' Zero rows falls through with the result left False and nothing added.
            If rs.RecordCount = 0 Then
            Else
                htm.AddSection("CompanyContractNo", "ContractNo,SubCode", sSectionHeader, rs, eIndention, True)
                CompanyContractList = True
            End If

            rs = Nothing

        Catch ex As Exception
            Throw New Exception("CHTMLGenerator: CompanyContractNo - " & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Builds a nested snapshot: client notes, then for each policy its section (Level1), its
    ''' policy notes, each of its claims (Level2) and each claim's notes (Level3). vSource slots are
    ''' 1 notes, 2 policies, 3 claims. sActiveFilter is applied straight to the caller's policies
    ''' recordset. For example, policy 7 with claims 42 and 43 renders in the order policy 7,
    ''' P-notes of 7, claim 42, L-notes of 42, claim 43, L-notes of 43.
    ''' </summary>
    Private Sub SnapshotSummary(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sActiveFilter As String)

        Dim lPolicyID As String = "0"
        Dim lClaimID As String = "0"
        Dim rsClientNotes As ADODB.Recordset
        Dim rsPolicies As ADODB.Recordset
        Dim rsClaims As ADODB.Recordset


        ' The single notes recordset holds client, policy and claim notes; NoteType 'C', 'P' or
        ' 'L' together with RefID picks each group below.
        rsClientNotes = vSource(1)
        rsPolicies = vSource(2)
        rsClaims = vSource(3)

        '***** Client Notes *****
        NotesList(htm, rsClientNotes, "Client Notes", , "NoteType='C'")

        With rsPolicies

            If Not rsPolicies Is Nothing Then
                ' Stays on the caller's recordset, so the loop below only visits policies that
                ' match the active filter.
                rsPolicies.Filter = sActiveFilter

                If .RecordCount > 0 Then
                    '***** Policy Notes *****
                    .MoveFirst()
                    Do While Not .EOF

                        'Get policy ID
                        lPolicyID = .Fields("PolicyID").Value.ToString
                        ' The row is rendered through a clone filtered to this PolicyID, with
                        ' bRepeate False, so only one policy appears here while the outer cursor
                        ' on rsPolicies keeps its place.
                        PoliciesSummary(htm, rsPolicies, "Policies", CEnumerations.enumIndentionLevel.Level1, "PolicyID = " & lPolicyID, False)
                        'Display the policy notes
                        NotesList2(htm, rsClientNotes, "Notes", , "(NoteType = 'P') and (RefID = " & lPolicyID & ")")


                        If Not rsClaims Is Nothing Then
                            'filter out the claims for this policy
                            rsClaims.Filter = "PolicyID=" & lPolicyID

                            'While there are claims
                            If rsClaims.RecordCount > 0 Then
                                ' rsClaims now holds only this policy's claims (its Filter was set
                                ' just above), so this loop visits exactly those rows.
                                rsClaims.MoveFirst()
                                'Loop the claims for the policy
                                Do While Not rsClaims.EOF
                                    'Get ClaimID
                                    lClaimID = rsClaims.Fields("PolClaimID").Value.ToString
                                    'Display the claim summary
                                    ClaimSummaryList2(htm, rsClaims, "Claims", CEnumerations.enumIndentionLevel.Level2, "(PolicyID = " & lPolicyID & ") AND (PolClaimID = " & lClaimID & ")", False)
                                    'Display the claim notes
                                    NotesList3(htm, rsClientNotes, "Notes", CEnumerations.enumIndentionLevel.Level3, "(NoteType = 'L') AND (RefID = " & lClaimID & ")")

                                    ' ClaimSummaryList2 and NotesList3 work on clones, so the only
                                    ' thing that moves this cursor is this call.
                                    rsClaims.MoveNext()
                                Loop

                            Else
                                'else print No Claims to display
                                ClaimSummaryList2(htm, rsClaims, "Claims", CEnumerations.enumIndentionLevel.Level2, "PolicyID=" & lPolicyID, False)
                            End If
                        Else
                            'else print No Claims to display
                            ClaimSummaryList2(htm, vSource(3), "Claims", CEnumerations.enumIndentionLevel.Level2, "", True)
                        End If


                        'goto next row
                        .MoveNext()
                    Loop

                Else
                    ' No policy matches the active filter. This call passes no filter, so it sees
                    ' the same filtered-empty recordset and writes "No Policy Data".
                    PoliciesSummary(htm, vSource(2), "Policies", CEnumerations.enumIndentionLevel.Level1)
                    'Display No Claim Info under Level 2 under the current policy heading

                    If Not rsClaims Is Nothing Then
                        ' lPolicyID is still "0" here because the policy loop never ran, so the
                        ' claims are filtered to PolicyID 0 before the claims heading is written
                        ' at Level2.
                        rsClaims.Filter = "PolicyID=" & lPolicyID
                        ClaimSummaryList2(htm, rsClaims, "Claims", CEnumerations.enumIndentionLevel.Level2, "PolClaimID = 0", False)
                    Else
                        ' rsClaims is Nothing here, so an empty filter with Nothing gives the "No
                        ' Claim Data" heading under the empty policies section.
                        ClaimSummaryList2(htm, vSource(3), "Claims", CEnumerations.enumIndentionLevel.Level2, "", True)
                    End If

                End If
            Else
                ' The policies slot is Nothing; PoliciesSummary writes the Policies heading with
                ' "No Policy Data", and no claims heading follows.
                PoliciesSummary(htm, vSource(2), "Policies", CEnumerations.enumIndentionLevel.Level1)
            End If
        End With

    End Sub


    ''' <summary>
    ''' Always renders from a clone, so the caller's claims cursor and Filter never change, which
    ''' keeps SnapshotSummary's claim loop intact. A filter such as "(PolicyID = 7) AND (PolClaimID
    ''' = 42)" narrows the clone to one claim row.
    ''' </summary>
    Private Function ClaimSummaryList2(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "", Optional ByVal bRepeate As Boolean = True) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "ClaimSummaryList2"
        Dim rsClone As ADODB.Recordset

        If sFilter = "" Then
            If vSource Is Nothing Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
                Exit Function
            End If
            ' Cloning even with no filter gives AddSection its own cursor to walk, leaving the
            ' caller's row position alone.
            rsClone = vSource.Clone
        Else
            rsClone = vSource.Clone
            ' The filter is applied to the clone only. A filter matching nothing leads to the "No
            ' Claim Data" message below.
            rsClone.Filter = sFilter
        End If

        If rsClone.RecordCount = 0 Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
        Else
            htm.AddSection("Claims2", "PolClaimID,ClaimCode,Status,LossDt,PolicyNo,ProfileID,ProfileID,CommentLogo", sSectionHeader, rsClone, eIndention, bRepeate)
            ClaimSummaryList2 = True
        End If

        rsClone = Nothing

    End Function
    ''' <summary>
    ''' Lists notes under a policy through a filtered clone. It returns True whether or not any note
    ''' matched.
    ''' </summary>
    Private Function NotesList2(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "") As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "NotesList2"
        Dim rsClone As ADODB.Recordset

        If sFilter = "" Then
            rsClone = vSource.Clone
            If rsClone Is Nothing Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Notes Data <BR> <BR>", eIndention)
                Exit Function
            End If
        Else
            rsClone = vSource.Clone
            rsClone.Filter = sFilter
        End If

        ' When no note matches, nothing is written: no heading and no empty message, so policies
        ' without notes show no notes block.
        If rsClone.RecordCount <> 0 Then
            htm.AddSection("NotesList2", "ReminderDate,NoteID,NoteTitle,RefType,EditorType,LastUpdated", sSectionHeader, rsClone, eIndention)
        End If

        ' Set on every path that gets this far, so True does not mean a section was added.
        NotesList2 = True

        rsClone = Nothing

    End Function
    ''' <summary>
    ''' Same as NotesList2 but with the NotesList3 template and fewer columns; used for claim notes
    ''' at Level3 in the snapshot. It writes nothing when no note matches.
    ''' </summary>
    Private Function NotesList3(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFilter As String = "") As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "NotesList3"
        Dim rsClone As ADODB.Recordset

        If sFilter = "" Then
            rsClone = vSource.Clone
            If rsClone Is Nothing Then
                SectionHeaderOnly(htm, sSectionHeader, True, "No Notes Data <BR> <BR>", eIndention)
                Exit Function
            End If
        Else
            rsClone = vSource.Clone
            rsClone.Filter = sFilter
        End If

        ' Skipping empty results keeps claims without notes from showing an empty notes heading.
        If rsClone.RecordCount <> 0 Then
            htm.AddSection("NotesList3", "LastUpdated,NoteID,NoteTitle,RefType,EditorType", sSectionHeader, rsClone, eIndention)
        End If

        NotesList3 = True

        rsClone = Nothing

    End Function

    'Category 23 Long Running Queries & Scripts
    'ADES 3.0.2 PDF  2011
    Private Function IndividualSummary(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal bHideSSN As Boolean = False) As Boolean

        Const STR_PROCEDURE As String = CLASS_NAME & "IndividualSummary"
        Dim rsContactInfo As ADODB.Recordset
        ' The late-bound source is taken as a recordset; with "Individual" in the empty-state text
        ' the message reads "No Individual Data".
        rsContactInfo = vSource

        If rsContactInfo Is Nothing Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No Individual Data", eIndention)
        ElseIf rsContactInfo.RecordCount = 0 Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No Individual Data", eIndention)
        Else

            htm.AddSection("Contacts4A", "FullName,Addr1,Addr2,City,State,Zip,Phone,Fax,Web,Email,ProfileID,CommentLogo,ProfileType,PhoneExt,FaxExt,OwnerID", sSectionHeader, rsContactInfo, eIndention)
            ' A second section from the same recordset carries the personal fields. bHideSSN goes
            ' only to this section, whose field list includes TaxID, and bRepeate is False here.
            htm.AddSection("IndividualSummary", "Salutation,Title,DOB,TaxID,Relation,LicenseNo,ProfileID", sSectionHeader, rsContactInfo, eIndention, False, bHideSSN)
            IndividualSummary = True
        End If
        rsContactInfo = Nothing
    End Function
    'Category 23 Long Running Queries & Scripts
    'ADES 3.0.2 PDF  2011
    Private Function NotesSummary(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        'not being used currently
    End Function

    ''' <summary>
    ''' Renders one claim's detail block from the recordset passed as the whole vSource, or "No
    ''' Claim Data" when it is Nothing or empty.
    ''' </summary>
    Private Function ClaimSummary(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "ClaimSummary"
        Dim rsClaimInfo As ADODB.Recordset

        rsClaimInfo = vSource

        If rsClaimInfo Is Nothing Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
        ElseIf rsClaimInfo.RecordCount = 0 Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No Claim Data <BR> <BR>", eIndention)
        Else
            ' Field names are passed as written, including the lower-case "polclaimid".
            htm.AddSection("ClaimInformation", "LossDt,ClaimCode,Status,LossDesc,LossDetail,PolicyNo,EffDt,LOBCode,ReportDt,UpdateDt,Update_Employee,ProbableLossAmt,CoReserveAmt,CauseOfLoss,Catastrophe,Comments,polclaimid,ProfileID", sSectionHeader, rsClaimInfo, eIndention)
            ClaimSummary = True
        End If

        rsClaimInfo = Nothing
    End Function


    ''' <summary>
    ''' Adds the comment section only when rows exist; an empty or missing recordset leaves nothing,
    ''' not even a heading.
    ''' </summary>
    Private Function CommentHTML(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0, Optional ByVal sFieldName As String = "") As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "CommentHTML"
        Dim rsComment As ADODB.Recordset = vSource

        If (Not rsComment Is Nothing AndAlso rsComment.RecordCount > 0) Then
            ' sFieldName is spliced into the list between Comments and CommentType. For example
            ' "PolicyNo" gives "Comments,PolicyNo,CommentType,CommentLogo".
            htm.AddSection("CommentOnly", "Comments," & sFieldName & ",CommentType,CommentLogo", sSectionHeader, rsComment, eIndention)
        End If
        rsComment = Nothing
    End Function

    'Category 23 Long Running Queries & Scripts
    'ADES 3.0.2 PDF  2011
    Private Function LossRunReport(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String, ByVal sFieldValues As String) As Boolean
        ' sFieldValues must hold at least five pipe-separated parts; fewer makes the sFilter(n)
        ' lookups below throw, and the passed sSectionHeader is replaced.
        Dim rsLoss As ADODB.Recordset = vSource
        Dim sFilter() As String
        Const STR_PROCEDURE As String = CLASS_NAME & "LossRunReport"


        Dim valueSeparator As Char = "|"c

        'Added for future use filter by status info
        sFilter = sFieldValues.Split(valueSeparator)
        ' Builds the heading from the parts in order. "ClientA|RunDate|3|1|0" gives "<h1>LOSS RUN
        ' for ClientA</h1><BR>Run Date: RunDate<BR>O-3  C-1  S-0".
        sSectionHeader = "<h1>LOSS RUN for " & sFilter(0) & "</h1><BR>"
        sSectionHeader = sSectionHeader & "Run Date: " & sFilter(1) & "<BR>"
        sSectionHeader = sSectionHeader & "O-" & sFilter(2) & "  C-" & sFilter(3) & "  S-" & sFilter(4)

        ' This table wrapper is used only for the no-data case below.
        Dim sHTML As String = "<table border='0' width='100%'> <tr>      <th>" & sSectionHeader & "</th></tr> </table>"

        If rsLoss Is Nothing Then
            ' With no loss rows, the heading alone is emitted through the whitespace template so
            ' the report header still appears.
            htm.AddSection("Whitespace", "", sHTML, Nothing)
        Else
            ' With data, the raw heading (without the table wrapper) goes to the LossRun section
            ' at Level0 with bRepeate True.
            htm.AddSection("LossRun", "LossDt,ClaimCode,ClaimStatus,TotalPymtAmt,LossDesc,CoReserveAmt,ClientName,PolicyNo,LOBCode,NAICCode", sSectionHeader, rsLoss, CEnumerations.enumIndentionLevel.Level0, True)

        End If
        rsLoss = Nothing
    End Function

    ''' <summary>
    ''' Renders one sub-contact's contact block using the Contacts4A template; the message becomes
    ''' "No SubContact Data &lt;BR&gt;" when called from GenerateHTML.
    ''' </summary>
    Private Function SubContactSummary(ByRef htm As CHTMLBuilder, ByRef vSource As Object, ByVal sSectionHeader As String _
    , ByVal sSummaryType As String, Optional ByVal eIndention As CEnumerations.enumIndentionLevel = CEnumerations.enumIndentionLevel.Level0) As Boolean
        Const STR_PROCEDURE As String = CLASS_NAME & "SubContactSummary"
        Dim rs As ADODB.Recordset
        rs = vSource

        If rs Is Nothing Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSummaryType & " Data <BR>", eIndention)
        ElseIf rs.RecordCount = 0 Then
            SectionHeaderOnly(htm, sSectionHeader, True, "No " & sSummaryType & " Data <BR>", eIndention)
        Else
            ' Same field list as IndividualSummary's contact section, ending in OwnerID rather
            ' than ProfileID.
            htm.AddSection("Contacts4A", "FullName,Addr1,Addr2,City,State,Zip,Phone,Fax,Web,Email,ProfileID,CommentLogo,ProfileType,PhoneExt,FaxExt,OwnerID", sSectionHeader, rs, eIndention)
            SubContactSummary = True
        End If

        rs = Nothing
    End Function


    ''' <summary>
    ''' Values are fixed integers, so they can be stored or passed as numbers.
    ''' </summary>
    Public Enum enumHTML
        eClientProfile = 0
        eIndividual = 1
        ePolicy = 2
        eClaim = 3
        eAccounting = 4
        eDesktop = 5
        eContacts = 6
        ePreViewPolicy = 7
        eSnapshot = 8
        eNotes = 9
        eComment = 10
        eLossRunReport = 11
        eSubContact = 12
        eSummary = 13 'one single summary type for all profile classes
        ''' <summary>
        ''' Alias names share their targets' values (13, 8 and 1), so either name reaches the same
        ''' Case in GenerateHTML.
        ''' </summary>
        HTML_PROFILE_SUMMARY = eSummary
        HTML_CLIENT_SNAPSHOT = eSnapshot
        HTML_INDIVIDUAL = eIndividual
    End Enum
    ''' <summary>
    ''' Declared here but not read by any method in this class; GenerateHTML picks profile layouts
    ''' from the sClassType string instead.
    ''' </summary>
    Public Enum enumProfileClassType
        pctNone = 0
        pctClient = 1
        pctContact = 2
        pctIndividual = 3
        pctVendor = 4
        pctBank = 5
        pctCompanyGroup = 6
        pctEmployee = 7
        pctContactIndividual = 8
        pctClientIndividual = 9
        pctBranch = 10
        pctEntity = 11
        pctEnterprise = 12
        pctCompanyNAIC = 13
        pctSubContact = 14
    End Enum
End Class
