/*
 * Holds one test result row, a SpecificTestCd code with its TestResult text plus nullable int link
 * columns, for data contract serialization with no logic of its own.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class TestResultRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string SpecificTestCd { get; set; }

        [DataMember]
        public string TestResult { get; set; }

        #endregion Public Properties
    }
}
