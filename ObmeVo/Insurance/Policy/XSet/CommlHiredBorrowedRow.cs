/*
 * Holds only LinkInd, ParentXSETID and PKGRefXSETID as nullable int data members, with no other
 * data or logic.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlHiredBorrowedRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public Nullable<int> PKGRefXSETID { get; set; }
	}
}
