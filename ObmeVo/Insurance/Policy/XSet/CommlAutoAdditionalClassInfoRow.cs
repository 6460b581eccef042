/*
 * A small XSetRow data contract holding one additional class code with day, individual and vehicle
 * counts as nullable ints. None of the counts is range-checked or derived from another.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAutoAdditionalClassInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String AddClsCd { get; set; }

		[DataMember]
		public Nullable<int> NumDays { get; set; }

		[DataMember]
		public Nullable<int> NumIndividualsCovered { get; set; }

		[DataMember]
		public Nullable<int> NumVeh { get; set; }
	}
}
