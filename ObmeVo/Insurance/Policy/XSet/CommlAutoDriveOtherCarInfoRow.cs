/*
 * Holds one row of drive-other-car data: a class code string, an indicator string and two nullable
 * int counts, serialized as given with no validation.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAutoDriveOtherCarInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String DOCClsCd { get; set; }

		[DataMember]
		public String FinRespDOCCertInd { get; set; }

		[DataMember]
		public Nullable<int> NumIndividualsCovered { get; set; }

		[DataMember]
		public Nullable<int> NumEmp { get; set; }
	}
}
