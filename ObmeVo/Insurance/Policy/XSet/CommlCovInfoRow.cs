/*
 * Provides a generic row on XSetRow made of numbered slots: type strings, misc factors, industry
 * codes and numeric values, whose meaning is set by whoever fills them. All fields are nullable
 * data members, and nothing here interprets them.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlCovInfoRow : XSetRow
	{
		/// <summary>
		/// Spelled ParentXSetID, unlike ParentXSETID in other rows. With no DataMember Name set,
		/// the serialized element uses this exact casing.
		/// </summary>
		[DataMember]
		public Nullable<int> ParentXSetID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String TypeOf1 { get; set; }

		[DataMember]
		public String TypeOf2 { get; set; }

		[DataMember]
		public String TypeOf3 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor1 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor2 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor3 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor4 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor5 { get; set; }

		[DataMember]
		public Nullable<decimal> MiscFactor6 { get; set; }

		[DataMember]
		public String IndustryCd1 { get; set; }

		[DataMember]
		public String IndustryCd2 { get; set; }

		[DataMember]
		public String IndustryCd3 { get; set; }

		[DataMember]
		public Nullable<int> SeqNo { get; set; }

		[DataMember]
		public Nullable<DateTime> GenericDt { get; set; }

		[DataMember]
		public String DateTCd { get; set; }

		[DataMember]
		public String YesNoInd1 { get; set; }

		[DataMember]
		public String YesNoInd2 { get; set; }

		/// <summary>
		/// Each NumValN pairs with the NumValNFmtCd declared beside it, but no code here applies
		/// the format to the value.
		/// </summary>
		[DataMember]
		public String NumVal1FmtCd { get; set; }

		[DataMember]
		public Nullable<decimal> NumVal1 { get; set; }

		[DataMember]
		public String NumVal2FmtCd { get; set; }

		[DataMember]
		public Nullable<decimal> NumVal2 { get; set; }

		[DataMember]
		public String NumVal3FmtCd { get; set; }

		[DataMember]
		public Nullable<decimal> NumVal3 { get; set; }

		/// <summary>
		/// Declared after NumVal3, yet default alphabetical ordering still serializes IndustryCd4
		/// right after IndustryCd3.
		/// </summary>
		[DataMember]
		public String IndustryCd4 { get; set; }

		[DataMember]
		public String ReportingFormCd { get; set; }

		[DataMember]
		public String NumVal4FmtCd { get; set; }

		[DataMember]
		public Nullable<decimal> NumVal4 { get; set; }

		/// <summary>
		/// An int, unlike the decimal MiscFactor slots, so it cannot hold fractional values.
		/// </summary>
		[DataMember]
		public Nullable<int> BMRate { get; set; }
	}
}
