''' -----------------------------------------------------------------------------
''' Project	 : CLS_SEC
''' Class	 : CACL
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 	General class to load and access access (ACL) information.
''' </summary>
''' <remarks>
'''     Negative permissions (roles) must have bitwise "AND" applied to them.
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class CPermission
    ''' <summary>
    ''' Packed permission string saved by Load. Each character's code holds four 2-bit permission
    ''' values, which GetPermission reads by position, so it must be loaded before any positive
    ''' permission is checked.
    ''' </summary>
    Private msACList As String    'Holds ACL information
    ''' <summary>
    ''' Role bits saved by Load. Only the absolute value is used: for example -12 and 12 both carry
    ''' the roles -4 and -8.
    ''' </summary>
    Private miRoleList As Integer
    Private mrsPermList As ADODB.Recordset

#Region " Enums "
    ''' <summary>
    ''' Picks how HasPermissionTo combines several permissions: 0 requires every one to be granted,
    ''' and 1 requires at least one.
    ''' </summary>
    Public Enum ePermissionCheckType
        eHasAllPermissions = 0
        eHasAnyPermission = 1
        ''' <summary>
        ''' pctSpecificRights and eContinueIfFail both equal 0, so passing either one behaves
        ''' exactly like eHasAllPermissions.
        ''' </summary>
        pctSpecificRights = eHasAllPermissions
        eContinueIfFail = eHasAllPermissions
    End Enum

    ''' <summary>
    ''' Read rights on the producer's profile: the producer's own address is used.
    ''' </summary>
    Public Enum ePermissionRightsType
        ''' <summary>
        ''' Equals 224, so GetPermission reads character 56, slot 3 (mask 192) of the ACL string for
        ''' it.
        ''' </summary>
        prReadRights = ACLEnum.eACL_ProducerCSR_Use_Employee_Address
    End Enum

    ''' <summary>
    ''' The letter editor's permission-check code for a write (any other code checks read access).
    ''' </summary>
    Public Const PERM_WRITE_CHECK As Integer = 1

    ''' <summary>
    ''' The 2-bit values GetPermission returns for a positive permission. A stored 3 has no name
    ''' here but still has the Granted bit set, so HasPermissionTo counts it as granted.
    ''' </summary>
    Public Enum ACLReturns
        ePerm_Unassigned = 0    'This permission has not been assigned
        ePerm_Denied = 1        'Permission Denied
        ePerm_Granted = 2       'Permission Granted
        ''' <summary>
        ''' Alias of ePerm_Granted (2), so comparisons against either name behave the same.
        ''' </summary>
        accAllowed = ePerm_Granted
    End Enum

    ''' Roles
    Public Enum ACLEnum
        ''' <summary>
        ''' Negative members are roles, not ACL string slots. Each is minus a distinct power of two
        ''' (1 through 256), so its absolute value is a single bit tested against the role list. For
        ''' example, -4 is granted when bit 4 is set in Abs(miRoleList).
        ''' </summary>
        eACL_RoleAssignment_IsCRM = -256
        eACL_RoleAssignment_IsNotesToDoListsManager = -128
        eACL_RoleAssignment_IsDownloadManager = -64
        eACL_RoleAssignment_IsAdministrator = -32
        eACL_RoleAssignment_IsAccountant = -16
        eACL_RoleAssignment_IsPrincipal = -8
        eACL_RoleAssignment_IsCSR = -4
        eACL_RoleAssignment_IsProducer = -2
        eACL_RoleAssignment_IsTemp = -1

        ''' <summary>
        ''' Positive members index the ACL string. Four consecutive values share one character, so 5
        ''' through 8 share character 2 in slots 0 through 3. The slot depends only on the number,
        ''' not on where the member appears in this list.
        ''' </summary>
        eACL_Calendar_Appointment_Add_Update = 5
        eACL_Calendar_Appointment_Delete = 7
        eACL_Calendar_OthersToAppointment_Add_Update = 8
        eACL_Calendar_OthersToAppointment_Delete = 10
        eACL_Calendar_Meetings_Add_Update = 11
        eACL_Calendar_Meetings_Delete = 13
        eACL_Calendar_OthersToMeetings_Add_Update = 14
        eACL_Calendar_OtherToMeetings_Delete = 16

        eACL_DailyProcessing_Invoices_Needing_Printed_List = 17
        eACL_DailyProcessing_Issued_Checks_Needing_Printed_List = 18
        eACL_DailyProcessing_Daily_Commission_Download_List = 19
        eACL_DailyProcessing_Vendor_Accounts_Payable_List = 20
        eACL_DailyProcessing_Direct_Advances_Payable_List = 21
        eACL_DailyProcessing_Receipts_Needing_Deposited_List = 22

        eACL_AccountingTools_Accounting_Periods_Edit = 23
        eACL_AccountingTools_General_Defaults_Edit = 24
        eACL_AccountingTools_Sales_Edit = 25
        eACL_AccountingTools_Financials_Edit = 26
        eACL_AccountingTools_Automated_Entries_Add_Edit = 27
        eACL_AccountingTools_Automated_Entries_Delete = 29
        eACL_AccountingTools_GL_Beginning_Balances_Add = 30
        eACL_AccountingTools_Transaction_Codes_Add_Edit = 31
        eACL_AccountingTools_Transaction_Codes_Activate_Inactivate = 33
        eACL_AccountingTools_Payment_Terms_Add_Edit = 34
        eACL_AccountingTools_Payment_Terms_Activate_Inactivate = 36
        eACL_AccountingTools_Payment_Types_Add_Edit = 37
        eACL_AccountingTools_Payment_Types_Activate_Inactivate = 39

        eACL_AccountTransactions_COA = 40
        eACL_AccountTransactions_COA_Transactions_View = 41
        eACL_AccountTransactions_COA_Account_Add_Edit = 42
        eACL_AccountTransactions_COA_Account_Activate_Inactivate = 44
        eACL_AccountTransactions_Display_Balances = 45
        eACL_AccountTransactions_Budget = 46
        eACL_AccountTransactions_Journal_Entries = 47
        eACL_AccountTransactions_Journal_Entries_Add = 48
        eACL_AccountTransactions_Journal_Entries_Unpost = 50
        eACL_AccountTransactions_General_Journals_View = 51
        eACL_AccountTransactions_Closing_Month_End = 52
        eACL_AccountTransactions_Closing_Year_End = 53

        eACL_Company_Accounting_Setup = 54
        eACL_Company_Account_Current_Reconciliation = 55
        eACL_Company_Issue_Account_Current_Check = 56
        eACL_Company_Issue_Direct_Advance_Check = 57
        eACL_Company_Direct_Bill_Reconciliation = 58
        eACL_Company_Commission_Return_Issue = 59
        eACL_Company_Company_Payment_Receive = 60
        eACL_Company_Direct_Bill_Entry_Batch_Add_Edit = 61
        eACL_Company_Direct_Bill_Entry_Bulk_Add_Edit = 62
        eACL_Company_Direct_Bill_Transaction_Copy = 63
        eACL_Company_Company_Receipts_NSF = 64
        eACL_Company_Company_Checks_Void = 65

        eACL_Vendor_Accounting_Setup = 66
        eACL_Vendor_Bill_Add = 67
        eACL_Vendor_Bill_Edit = 68
        eACL_Vendor_Bill_Delete = 69
        eACL_Vendor_Bill_Copy = 70
        eACL_Vendor_Check_Issue = 71
        eACL_Vendor_Check_Edit = 72
        eACL_Vendor_Check_Delete = 73
        eACL_Vendor_Check_Void = 74
        eACL_Vendor_Receipt_Issue = 75
        eACL_Vendor_Receipt_Edit = 76
        eACL_Vendor_Receipt_Delete = 77
        eACL_Vendor_Note_Payable_Add = 78
        eACL_Vendor_Note_Payable_Edit = 79
        eACL_Vendor_Note_Payable_End = 80

        eACL_BankAccounts_Accounting_Setup = 81
        eACL_BankAccounts_Post_Deposit = 82
        eACL_BankAccounts_UnPost_Deposit = 83
        eACL_BankAccounts_Bank_Register_View = 84
        eACL_BankAccounts_Reconcile_Bank_Statement = 85
        eACL_BankAccounts_Bank_Transaction_Add_Edit = 86
        eACL_BankAccounts_Bank_Transaction_Unpost = 88

        eACL_Employees_Accounting_Setup = 89
        eACL_Employees_Producer_Reconciliation = 90
        eACL_Employees_Check_Delete = 93
        eACL_Employees_Check_Void = 94

        eACL_ClientLedger_View = 95
        eACL_ClientLedger_Beginning_Balance_Add_Edit = 96
        eACL_ClientLedger_Beginning_Balance_Delete = 98
        eACL_ClientLedger_Invoice_Add = 99
        eACL_ClientLedger_Invoice_Edit = 100
        eACL_ClientLedger_Invoice_Delete = 101
        eACL_ClientLedger_Direct_Advance_Add = 102
        eACL_ClientLedger_DB_Entry_Add = 105
        eACL_ClientLedger_DB_Entry_Edit = 106
        eACL_ClientLedger_DB_Entry_Delete = 107
        eACL_ClientLedger_Journal_Entry_Add = 108
        eACL_ClientLedger_Journal_Entry_Edit = 109
        eACL_ClientLedger_Journal_Entry_Delete = 110
        eACL_ClientLedger_Payments_Receive = 111
        eACL_ClientLedger_Payments_Edit = 112
        eACL_ClientLedger_Payments_Delete = 113
        eACL_ClientLedger_Payments_NSF = 114
        eACL_ClientLedger_Refund_Check_Issue = 115
        eACL_ClientLedger_Refund_Check_Edit = 116
        eACL_ClientLedger_Refund_Check_Delete = 117
        eACL_ClientLedger_Refund_Check_Void = 118

        eACL_Misc_Source_Check_Issue = 119
        eACL_Misc_Source_Check_Edit = 120
        eACL_Misc_Source_Check_Delete = 121
        eACL_Misc_Source_Check_Void = 122
        eACL_Misc_Source_Payment_Receive = 123
        eACL_Misc_Source_Payment_Edit = 124
        eACL_Misc_Source_Payment_Delete = 125
        eACL_Misc_Source_Payment_NSF = 126

        eACL_Other_System_Date_Change = 127
        eACL_Other_Accounting_Reports_Access = 129
        ''' <summary>
        ''' 283 sits out of order in this list. Its position still comes only from its value:
        ''' character 71, slot 2.
        ''' </summary>
        eACL_Other_MultiEntity_Accounting_Reports_Access = 283

        eACL_Policy_Policy_Add_Edit = 130
        eACL_Policy_Policy_Delete = 132
        eACL_Policy_Notes_ToDo_List_Add_Edit = 133
        eACL_Policy_Document_Assign = 135
        eACL_Policy_Document_Unassign = 137
        eACL_Policy_Comment_Add_Edit = 138
        eACL_Policy_Comment_Delete = 140
        eACL_Policy_Coverage_Template_Add_Edit = 141
        eACL_Policy_Edit_Commissions = 297
        eACL_Policy_View_Commissions = 298

        eACL_Clients_Add_Edit = 143
        eACL_Clients_Delete = 145
        eACL_Clients_Inactivate = 146
        eACL_Clients_Note_ToDo_List_Add_Edit = 147
        eACL_Clients_Document_Assign = 149
        eACL_Clients_Document_Unassign = 151
        eACL_Clients_Comment_Add_Edit = 152
        eACL_Clients_Comment_Delete = 154
        eACL_Clients_Unique_Data_Add_Edit = 155
        eACL_Clients_Unique_Data_Delete = 157

        eACL_Claims_Add_Edit = 158
        eACL_Claims_Delete = 160
        eACL_Claims_Note_ToDo_List_Add_Edit = 161
        eACL_Claims_Document_Assign = 163
        eACL_Claims_Document_Unassign = 165
        eACL_Claims_Comment_Add_Edit = 166
        eACL_Claims_Comment_Delete = 168

        eACL_LetterEditor_Access = 169
        eACL_LetterEditor_Letter_Add = 170
        eACL_LetterEditor_Letter_Edit = 171
        eACL_LetterEditor_Letter_Delete = 172

        eACL_Search_Results_Merge = 176
        eACL_Search_Notes = 177
        eACL_Search_Clients = 178
        eACL_Search_Policies = 179
        eACL_Search_Claims = 180
        eACL_Search_Contacts = 181
        eACL_Search_Documents = 182
        eACL_Search_Individuals = 183
        eACL_Search_Search_All_Entities = 303

        eACL_PartnerForms_Add_Edit = 184
        eACL_PartnerForms_Delete = 186

        eACL_Communications_Download = 187
        eACL_Communications_Import_AL3 = 188
        eACL_Communications_Export_AL3 = 189
        eACL_Communications_Pending_Company_Message_Access = 190

        eACL_ImportUtility_Client_Profile = 191
        eACL_ImportUtility_Contact_Profile = 192
        eACL_ImportUtility_Individual_Profile = 193

        eACL_ImportUtility_Marketing_List_Mass_Delete = 194

        eACL_ShareQuickList_Quick_List_Share = 195

        eACL_Utilities_Contacts_Load = 196
        eACL_Utilities_Policy_Maintenance_Access = 198

        eACL_Marketing_Access = 200
        eACL_Marketing_Campaign_Create = 202
        eACL_Marketing_Campaign_Edit = 318
        eACL_Marketing_Program_Create = 316
        eACL_Marketing_Program_Edit = 317

        eACL_CRM_View_Agency_Dashboard = 308
        eACL_CRM_Add_Edit_Prospect = 309
        eACL_CRM_Delete_Prospect = 310
        eACL_CRM_Add_Edit_Submission = 311
        eACL_CRM_Delete_Submission = 312
        eACL_CRM_Add_Prospect_Document = 313
        eACL_CRM_Add_Submission_Document = 314
        eACL_CRM_View_Document_List = 315

        eACL_HomeScreen_View_BookOfBusiness_Dashboard = 319

        eACL_Reports_Access = 203
        eACL_Reports_Run_Queries = 286
        eACL_Reports_Manage_Queries = 287

        eACL_Contacts_Add_Edit = 204
        eACL_Contacts_Delete = 206
        eACL_Contacts_Note_ToDo_List_Add_Edit = 207
        eACL_Contacts_Document_Assign = 209
        eACL_Contacts_Document_Unassign = 211
        eACL_Contacts_Comment_Add_Edit = 212
        eACL_Contacts_Comment_Delete = 214

        eACL_Messages_Add = 215
        eACL_Messages_Edit = 216
        eACL_Messages_Delete = 217
        eACL_DocBox_Add = 218
        eACL_DocBox_Edit = 219
        eACL_DocBox_Delete = 220
        eACL_Individuals_Add_Edit = 221
        eACL_Individuals_Delete = 223
        ''' <summary>
        ''' Also exposed as ePermissionRightsType.prReadRights. Both names resolve to the same slot.
        ''' </summary>
        eACL_ProducerCSR_Use_Employee_Address = 224

        eACL_ServerManagementConsole_Access = 225

        eACL_ActivityLogging_View_Self_Activities = 226
        eACL_ActivityLogging_View_All_Users_Activities = 227
        eACL_ActivityLogging_View_System_Activities = 228

        eACL_Calendar_View_Others_Calendar = 229
        eACL_Communications_View_Communications_History = 230

        eACL_Policy_Coverage_Template_Delete = 231

        eACL_Company_Document_Assign = 232
        eACL_Company_Document_Unassign = 233
        eACL_Company_Comment_Add_Edit = 234
        eACL_Company_Notes_ToDo_List_Add_Edit = 236

        eACL_Vendor_Document_Assign = 237
        eACL_Vendor_Document_Unassign = 238
        eACL_Vendor_Comment_Add_Edit = 239
        eACL_Vendor_Notes_ToDo_List_Add_Edit = 241

        eACL_BankAccounts_Document_Assign = 242
        eACL_BankAccounts_Document_Unassign = 243
        eACL_BankAccounts_Comment_Add_Edit = 244
        eACL_BankAccounts_Notes_ToDo_List_Add_Edit = 246

        eACL_Individuals_Note_ToDo_List_Add_Edit = 247
        eACL_Individuals_Document_Assign = 248
        eACL_Individuals_Document_Unassign = 249
        eACL_Individuals_Comment_Add_Edit = 250
        eACL_Individuals_Comment_Delete = 251

        eACL_Company_Company_Add_Edit = 252
        eACL_Company_Company_Delete = 253

        eACL_Vendor_Vendor_Add_Edit = 254
        eACL_Vendor_Vendor_Delete = 255

        eACL_BankAccounts_Bank_Add_Edit = 256
        eACL_BankAccounts_Bank_Delete = 257

        eACL_Clients_ProducerCSR_Edit = 299

        eACL_Reassignment_Employee_Reassign = 258

        eACL_AccessPermission_Edit_CSR = 304
        eACL_AccessPermission_Edit_Producer = 305

        eACL_AccountingTools_Agency_Setup_View = 259
        eACL_AccountingTools_Table_Setup_View = 260

        eACL_AccountTransactions_COA_Account_Delete = 261

        eACL_Company_Company_Receipts_Delete = 262
        eACL_Company_Company_Checks_Delete = 263

        eACL_Vendor_Receipt_NSF = 264

        eACL_Employees_Employee_Check_Issue = 265
        eACL_Employees_Employee_Check_Edit = 266

        eACL_ClientLedger_Invoice_Copy = 267

        eACL_Clients_Client_Accounting_Add_Edit = 268

        eACL_Print_Checks_Print = 269
        eACL_Print_Invoices_Print = 270
        eACL_Print_Chart_of_Accounts_Print = 271

        eACL_DailyProcessing_Daily_Processing_Screen_View = 272
        eACL_AccountingTools_Accounting_Tools_Screen_View = 273
        eACL_AccountTransactions_Account_Transactions_Screen_View = 274
        eACL_Company_Company_Screen_View = 275
        eACL_Vendor_Vendor_Screen_View = 276
        eACL_BankAccounts_Bank_Account_Screen_View = 277
        eACL_Employees_Employee_Screen_View = 278
        eACL_Misc_Source_Misc_Source_Screen_View = 279
        eACL_Other_Check_List_Screen_View = 280
        eACL_Other_Receipt_List_Screen_View = 281

        eACL_ClientLedger_Client_DB_Entry_Copy = 282

        eACL_Documents_Hide_Documents = 284
        eACL_Documents_Edit_Description = 285

        eACL_AccountTransactions_COA_Account_Lock_Unlock = 288
        eACL_AccountingTransactions_Other_View_Bank_Balances = 289

        eACL_Mobile_Allow_Login = 290

        eACL_Communications_View_DBill_Commissions = 291

        eACL_ProducerCSR_Not_Allow_System_Search_List = 292
        eACL_ProducerCSR_Not_Allow_Advanced_Search = 293

        eACL_ProducerCSR_Not_Allow_Grid_Export = 295

        eACL_Desktop_Add_Unique_Codes = 300
        eACL_Desktop_Delete_Unique_Codes = 301
        eACL_Desktop_Unlock_Policy = 302

        eACL_ProducerCSR_Hide_SSN = 306

        ' Names the handlers use
        viewCommissions = eACL_Policy_View_Commissions
        ''' <summary>
        ''' viewSSN and mskAccFIN both equal 306 (character 77, slot 1), so they always report the
        ''' same result.
        ''' </summary>
        viewSSN = eACL_ProducerCSR_Hide_SSN
        mskAccFIN = eACL_ProducerCSR_Hide_SSN
        ''' <summary>
        ''' BU_LET (171) and BU_LET_READ (169) fall in the same character, 43, in slots 2 and 0.
        ''' </summary>
        BU_LET = eACL_LetterEditor_Letter_Edit
        BU_LET_READ = eACL_LetterEditor_Access
    End Enum
#End Region

    ''' <summary>
    ''' Stores the two values that every later GetPermission call reads. It always returns True and
    ''' does no validation. Both arguments are declared ByRef but are not changed.
    ''' </summary>
    Public Function Load(ByRef Permissions As String, ByRef RoleList As Integer) As Boolean
        msACList = Permissions        'Save this data for future use
        miRoleList = RoleList
        Return True
    End Function

    ''' <summary>
    ''' Checks each listed permission with GetPermission and folds the results with And (all) or Or
    ''' (any). With no permissions listed, the all mode returns True and the any mode returns False.
    ''' Example: in any mode, for 169 granted and 172 denied, the result starts False, then False Or
    ''' True gives True, then True Or False stays True.
    ''' </summary>
    Public Function HasPermissionTo(checkType As ePermissionCheckType, ParamArray Permissions() As VariantType) As Boolean

        ' Any error raised while reading a permission, such as an ACL string too short for the
        ' requested character, jumps to the handler, and the whole check returns False.
        On Error GoTo HasPermissionToErr

        Dim bGranted As Boolean
        Dim permission As Object
        Dim bIsGranted As Boolean
        Dim strDeniedPermissions As String
        Dim strErrorString As String

        strDeniedPermissions = ""
        strErrorString = ""
        ' All mode starts True so that And can only clear it. Any mode starts False so that Or can
        ' only set it.
        If checkType = ePermissionCheckType.eHasAllPermissions Then
            bIsGranted = True
        Else
            bIsGranted = False
        End If

        For Each permission In Permissions
            ' Only bit 2 is tested, so stored values 2 and 3 count as granted, while 0
            ' (unassigned) and 1 (denied) do not.
            bGranted = (GetPermission(CInt(permission)) And ACLReturns.ePerm_Granted) = ACLReturns.ePerm_Granted
            If Not bGranted Then
                ' Negative values are roles and positive values are ACL slots. Each kind is
                ' collected into its own text list.
                If permission < 0 Then
                    If Not strDeniedPermissions = "" Then strDeniedPermissions = strDeniedPermissions & ", "
                    On Error Resume Next
                    If Err.Number <> 0 Then
                        strDeniedPermissions = strDeniedPermissions & "Unknown role #" & permission
                    End If
                Else
                    If Not strErrorString = "" Then strErrorString = strErrorString & ", "
                    On Error Resume Next
                    If Err.Number <> 0 Then
                        strErrorString = strErrorString & "Unknown permission #" & permission
                    End If
                End If

                ' Re-arms the error handler after the Resume Next blocks above. Without this, a
                ' later GetPermission error in the loop would be skipped, and the stale bGranted
                ' from the previous item would be used instead.
                On Error GoTo HasPermissionToErr
            End If

            ' The all mode does not stop at the first failure; every permission is still read
            ' before the result is returned.
            If checkType = ePermissionCheckType.eHasAllPermissions Then
                bIsGranted = bIsGranted And bGranted
            Else
                bIsGranted = bIsGranted Or bGranted
            End If
        Next permission

        HasPermissionTo = bIsGranted
        Exit Function

' Reached only through an error, so a failed lookup is treated as not granted in both modes.
HasPermissionToErr:
        HasPermissionTo = False
    End Function

    ''' <summary>
    ''' Returns the stored 2-bit value for a positive permission, or Granted/Denied for a role.
    ''' There is no error handler here, so a Mid past the end of the ACL string yields an empty
    ''' string, and the Asc call raises the error to the caller.
    ''' </summary>
    Public Function GetPermission(ByVal Permission As ACLEnum) As ACLReturns

        Dim iACLByte As Short
        Dim iACLByteNum As Short
        Dim iMask As Short
        Dim iBitLocation As Short

        'Check if positive/negative and handle negative permission differently
        If (Permission < 0) Then
            'first negative range is within the byte position before the last byte position that holds the actual system permissions
            'The user has the negative permission if it has been granted.
            If ((Math.Abs(Permission) And Math.Abs(miRoleList)) = Math.Abs(Permission)) Then
                ' Granted only when every bit of the role is present. For example, role -8 with a
                ' role list of -12: 8 And 12 = 8, so it is granted. Role -2 with the same list
                ' gives 2 And 12 = 0, so it is denied.
                GetPermission = ACLReturns.ePerm_Granted
            Else
                GetPermission = ACLReturns.ePerm_Denied
            End If
            ' Roles end here. Positive values go on to the ACL string: the character is
            ' Int((P-1)/4)+1, the slot is (P-1) Mod 4, and the result is (code And 3*4^slot) /
            ' 4^slot. For P = 170 that gives character 43, slot 1 and mask 12, so a character code
            ' of 8 yields 8 And 12 = 8, and 8 / 4 = 2, which is Granted.
            Exit Function
        End If

        'Figure out the byte within the ACL string for this option
        iACLByteNum = CShort(Int(((Permission - 1) / 4) + 1))

        'Figure out the bit# within the byte for this permission
        '  Since there are usually 4 permissions in each byte, this number will
        '  be 0, 1, 2, or 3. It is now the left bit that holds the actual permission
        iBitLocation = (Permission - 1) Mod 4

        'Build a bit pattern such as '00111100' that can be masked with the binary coded
        '  permissions within the ACL string for this entry. The compare is done after
        '  the ACL string is masked.  This way, higher permissions are checked as well.
        iMask = CShort(3 * (4 ^ iBitLocation))

        'Get the individual byte mask from the ACL string
        iACLByte = Asc(Mid(msACList, iACLByteNum, 1))

        ' Check how high in order the user can go (IE why if you have Edit then you have View), but don' include the first negative region of enum
        GetPermission = CInt((iACLByte And iMask) / (4 ^ iBitLocation))
    End Function

    ''' <summary>
    ''' Runs the stored procedure through the agency's database proxy and returns the open recordset
    ''' to the caller. The result is not kept in this object or parsed into msACList and miRoleList,
    ''' so the caller must pass the needed values to Load.
    ''' </summary>
    Public Function GetACLs(BranchID As Integer, UserID As Integer, clsAgency As CAgency) As ADODB.Recordset
        ' The two placeholders take the branch and user IDs in that order. Both are Integers, so
        ' the formatted command holds only digits and a sign.
        Dim sCmd As String = "EXEC sSEC_EmployeeBranchPermissions_Get {0}, {1}"

        Try
            sCmd = String.Format(sCmd, BranchID, UserID)
            ' The False argument is passed through to OpenADORecordset unchanged. Its meaning is
            ' defined by the proxy.
            Return clsAgency.DatabaseProxy.OpenADORecordset(sCmd, False)
        Catch ex As Exception
            ' Rethrows as a plain Exception. The original exception is not attached as
            ' InnerException; only its text, from ToString, is embedded after a line break, so
            ' callers cannot catch the original exception type.
            Throw New Exception("CACL.sSEC_EmployeeBranchPermissions_Get: Problem in calling :" & vbCrLf & ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Holds the same name that GetACLs writes by hand at the start of its error message.
    ''' </summary>
    Private Const CLASS_NAME = "CACL"
End Class
