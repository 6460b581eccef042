''' <summary>
''' Column names in the policy header. Callers match on the string values, so a value must not
''' change even if the constant is renamed.
''' </summary>
Public Class PolicyHeaderFields
  ''' <summary>
  ''' The constant is PolicyId, but its value is spelled PolicyID.
  ''' </summary>
  Public Const PolicyId As String = "PolicyID"
  ''' <summary>
  ''' The value puts an underscore after Entity, which the constant name lacks. Term_PolicyID,
  ''' Branch_AgencyID and Branch_AgencyName follow the same pattern, so a column string cannot be
  ''' built from a constant's name.
  ''' </summary>
  Public Const EntityAgencyID As String = "Entity_AgencyID"
  Public Const TermPolicyID As String = "Term_PolicyID"
  Public Const BranchAgencyID As String = "Branch_AgencyID"
  Public Const BranchAgencyName As String = "Branch_AgencyName"

  Public Const Status As String = "Status"
  ''' <summary>
  ''' Here too the value adds an underscore (Client_ProfileID) that the constant name does not have.
  ''' </summary>
  Public Const ClientProfileID As String = "Client_ProfileID"
  Public Const CompanyNAICID As String = "CompanyNAICID"
  ''' <summary>
  ''' The value writes LOB in capitals (PolLOBID), while the constant is spelled PolLobID.
  ''' </summary>
  Public Const PolLobID As String = "PolLOBID"
  Public Const PolTrackingID As String = "PolTrackingID"
  Public Const CanPurgeInd As String = "CanPurgeInd"
  Public Const PolState As String = "PolState"
  Public Const EffDt As String = "EffDt"
  Public Const ExpDt As String = "ExpDt"
  Public Const InceptionDt As String = "InceptionDt"
  ''' <summary>
  ''' Prod_EmployeeID and CSR_EmployeeID share the EmployeeID ending but differ in prefix. The
  ''' numbered slots that extend Prod_EmployeeID come after XSETHeaderID.
  ''' </summary>
  Public Const Prod_EmployeeID As String = "Prod_EmployeeID"
  Public Const CSR_EmployeeID As String = "CSR_EmployeeID"
  Public Const PolicyNo As String = "PolicyNo"
  Public Const LOBSubCode As String = "LOBSubCode"
  Public Const CoProductCode As String = "CoProductCode"
  Public Const BillTypeCode As String = "BillTypeCode"
  Public Const ContractID As String = "ContractID"
  Public Const ContractNo As String = "ContractNo"
  Public Const ProdSubCode As String = "ProdSubCode"
  Public Const Comments As String = "Comments"
  ''' <summary>
  ''' ClientID has no underscore, unlike Client_ProfileID above, so the two client columns do not
  ''' share a prefix form.
  ''' </summary>
  Public Const ClientID As String = "ClientID"
  ''' <summary>
  ''' GroupProfileID and the obsolete Company both name the Company column, so either one reads the
  ''' same field.
  ''' </summary>
  Public Const GroupProfileID As String = "Company"
  <Obsolete("Use GroupProfileID field instead.")> _
  Public Const Company As String = "Company"
  Public Const CompanyName As String = "CompanyName"
  Public Const TrnStatus As String = "TrnStatus"
  ''' <summary>
  ''' TrnEffTs ends in a lower-case s, while PrevTrnEffTS on the next line ends in TS. Copy each
  ''' value exactly rather than deriving one from the other.
  ''' </summary>
  Public Const TrnEffTs As String = "TrnEffTs"
  Public Const PrevTrnEffTS As String = "PrevTrnEffTS"
  Public Const Premium As String = "Premium"
  Public Const PolActivityID As String = "PolActivityID"
  Public Const PolActivityStatus As String = "PolActivityStatus"
  Public Const ActivityDesc As String = "ActivityDesc"
  Public Const XSETHeaderID As String = "XSETHeaderID"
  ''' <summary>
  ''' For producer 1, EmployeeID and Commission have no suffix, but CommType and CommLockInd use
  ''' suffix 1. There is no Prod_LockInd1.
  ''' </summary>
  Public Const Prod_EmployeeID2 As String = "Prod_EmployeeID2"
  Public Const Prod_EmployeeID3 As String = "Prod_EmployeeID3"
  Public Const Prod_EmployeeID4 As String = "Prod_EmployeeID4"
  Public Const Prod_EmployeeID5 As String = "Prod_EmployeeID5"
  ''' <summary>
  ''' The lock flags run only from 2 to 5. A loop over producers 1 to 5 that appends the number to
  ''' Prod_LockInd finds no constant in this class for 1.
  ''' </summary>
  Public Const Prod_LockInd2 As String = "Prod_LockInd2"
  Public Const Prod_LockInd3 As String = "Prod_LockInd3"
  Public Const Prod_LockInd4 As String = "Prod_LockInd4"
  Public Const Prod_LockInd5 As String = "Prod_LockInd5"
  Public Const Prod_Commission As String = "Prod_Commission"
  Public Const Prod_Commission2 As String = "Prod_Commission2"
  Public Const Prod_Commission3 As String = "Prod_Commission3"
  Public Const Prod_Commission4 As String = "Prod_Commission4"
  Public Const Prod_Commission5 As String = "Prod_Commission5"
  ''' <summary>
  ''' CommType and CommLockInd are the only producer groups with a numbered constant for every slot
  ''' from 1 to 5.
  ''' </summary>
  Public Const Prod_CommType1 As String = "Prod_CommType1"
  Public Const Prod_CommType2 As String = "Prod_CommType2"
  Public Const Prod_CommType3 As String = "Prod_CommType3"
  Public Const Prod_CommType4 As String = "Prod_CommType4"
  Public Const Prod_CommType5 As String = "Prod_CommType5"
  Public Const Prod_CommLockInd1 As String = "Prod_CommLockInd1"
  Public Const Prod_CommLockInd2 As String = "Prod_CommLockInd2"
  Public Const Prod_CommLockInd3 As String = "Prod_CommLockInd3"
  Public Const Prod_CommLockInd4 As String = "Prod_CommLockInd4"
  Public Const Prod_CommLockInd5 As String = "Prod_CommLockInd5"
  Public Const ActBranchID As String = "ActBranchID"
  Public Const ActDivisionID As String = "ActDivisionID"
  Public Const ActDepartmentID As String = "ActDepartmentID"
  ''' <summary>
  ''' These three keep the upper-case POL prefix, unlike PolLOBID and PolState above.
  ''' </summary>
  Public Const POLDescription As String = "POLDescription"
  Public Const POLDescriptionID As String = "POLDescriptionID"
  Public Const POLDescRenewalInd As String = "POLDescRenewalInd"
  Public Const SubmissionID As String = "SubmissionID"
  Public Const SalesStageID As String = "SalesStageID"
  ''' <summary>
  ''' SubmissionDescriptionID and SubmissionDescription mirror the POLDescriptionID and
  ''' POLDescription pair in name form.
  ''' </summary>
  Public Const SubmissionDescriptionID As String = "SubmissionDescriptionID"
  Public Const CloseDt As String = "CloseDt"
  Public Const SubmittedDt As String = "SubmittedDt"
  Public Const PipelineInd As String = "PipelineInd"
  Public Const DetailsInd As String = "DetailsInd"
  Public Const SubmissionDescription As String = "SubmissionDescription"
  ''' <summary>
  ''' This is the only constant ending in Lock. It names its own column, apart from InceptionDt.
  ''' </summary>
  Public Const InceptionDtLock As String = "InceptionDtLock"
End Class
