/*
 * Holds three indicator strings for one non-owned auto row under ParentXSETID and LinkInd, with no
 * logic; each indicator accepts any text.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAutoNonOwnedInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String IndividualLFEInd { get; set; }

		[DataMember]
		public String IndividualLFVInd { get; set; }

		[DataMember]
		public String SocialServiceAgencyInd { get; set; }
	}
}
