/*
 * Holds one location's financial and staffing figures as a data contract. AnnPayrollAmt is an int
 * while both sales amounts are decimals, so payroll such as 1500.75 cannot be stored exactly, but
 * sales amounts can.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ExcessLocationInfoRow : XSetRow
	{
       
		[DataMember]
        public int? RefXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        [DataMember]
        public int? AnnPayrollAmt { get; set; }
        [DataMember]
        public decimal? AnnGrsSalesAmt { get; set; }
        [DataMember]
        public decimal? AnnForeignGrsSalesAmt { get; set; }
        [DataMember]
        public int? NumEmp { get; set; }
        [DataMember]
        public String OperationsDesc { get; set; }
		
	}

}
