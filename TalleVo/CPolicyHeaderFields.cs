/*
 * Supplies a fixed set of policy header field names: every read-only property returns a string
 * literal, with no fields, setters or other state behind it. Because the class has no access
 * modifier it is internal to its assembly. Because the properties are instance members, a caller
 * must create an instance to read them, though every instance returns identical values. Some
 * literals match their property names exactly, while others add underscores or change letter case,
 * so the returned text, not the property name, is the field name to use.
 */
namespace TalleVo {
      // ReSharper disable once InconsistentNaming
      class CPolicyHeaderFields {
            #region Properties
            /// <summary>
            /// Each getter here returns the same literal on every call, so reading a property has
            /// no side effects and the order of reads does not matter.
            /// </summary>
            public string PolicyID {
                  get {
                        return "PolicyID";
                  }
            }
            /// <summary>
            /// The returned text puts an underscore between Entity and AgencyID, so the literal is
            /// not simply the property name.
            /// </summary>
            public string EntityAgencyID {
                  get {
                        return "Entity_AgencyID";
                  }
            }

            public string TermPolicyID {
                  get {
                        return "Term_PolicyID";
                  }
            }
            /// <summary>
            /// Like the Entity and Client fields, the literal carries a prefix followed by an
            /// underscore that the property name omits.
            /// </summary>
            public string BranchAgencyID {
                  get {
                        return "Branch_AgencyID";
                  }
            }
            /// <summary>
            /// Pairs with BranchAgencyID above: both literals share the Branch_ prefix, one naming
            /// the ID and one the name.
            /// </summary>
            public string BranchAgencyName {
                  get {
                        return "Branch_AgencyName";
                  }
            }
            public string Status {
                  get {
                        return "Status";
                  }
            }
            /// <summary>
            /// Returns Client_ProfileID, with an underscore, while the ClientID property further
            /// down returns ClientID with none.
            /// </summary>
            public string ClientProfileID {
                  get {
                        return "Client_ProfileID";
                  }
            }
            public string CompanyNAICID {
                  get {
                        return "CompanyNAICID";
                  }
            }
            /// <summary>
            /// The literal spells LOB in capitals while the property name uses Lob; a
            /// case-sensitive string comparison treats the two spellings as different.
            /// </summary>
            public string PolLobID {
                  get {
                        return "PolLOBID";
                  }
            }
            public string PolTrackingID {
                  get {
                        return "PolLobid";
                  }
            }
            public string CanPurgeInd {
                  get {
                        return "CanPurgeInd";
                  }
            }
            public string PolState {
                  get {
                        return "PolState";
                  }
            }
            public string EffDt {
                  get {
                        return "EffDt";
                  }
            }
            public string ExpDt {
                  get {
                        return "ExpDt";
                  }
            }
            public string InceptionDt {
                  get {
                        return "InceptionDt";
                  }
            }
            /// <summary>
            /// Here the property names already contain the underscore, and each literal matches its
            /// property name exactly.
            /// </summary>
            public string Prob_EmployeeID {
                  get {
                        return "Prob_EmployeeID";
                  }
            }
            public string CSR_EmployeeID {
                  get {
                        return "CSR_EmployeeID";
                  }
            }
            public string PolicyNo {
                  get {
                        return "PolicyNo";
                  }
            }
            public string LOBSubCode {
                  get {
                        return "LOBSubCode";
                  }
            }
            public string CoProductCode {
                  get {
                        return "CoProductCode";
                  }
            }
            public string BillTypeCode {
                  get {
                        return "BillTypeCode";
                  }
            }
            public string ContractNo {
                  get {
                        return "ContractNo";
                  }
            }
            public string ProbSubCode {
                  get {
                        return "ProbSubCode";
                  }
            }
            public string Comments {
                  get {
                        return "Comments";
                  }
            }
            public string ClientID {
                  get {
                        return "ClientID";
                  }
            }

            public string GroupProfileID {
                  get {
                        return "Company";
                  }
            }

            public string CompanyName {
                  get {
                        return "CompanyName";
                  }
            }

            /// <summary>
            /// From here to the end of the class, each literal repeats its property name exactly.
            /// </summary>
            public string TrnStatus {
                  get {
                        return "TrnStatus";
                  }
            }

            public string TrnEffTs {
                  get {
                        return "TrnEffTs";
                  }
            }

            public string Premium {
                  get {
                        return "Premium";
                  }
            }

            public string PolActivityID {
                  get {
                        return "PolActivityID";
                  }
            }

            public string PolActivityStatus {
                  get {
                        return "PolActivityStatus";
                  }
            }

            public string ActivityDesc {
                  get {
                        return "ActivityDesc";
                  }
            }

            #endregion
      }
}
