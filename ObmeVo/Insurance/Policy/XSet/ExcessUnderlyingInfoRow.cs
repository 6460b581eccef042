/*
 * Holds one row of values as a DataContractSerializer contract on top of XSetRow, with no logic of
 * its own. Each [DataMember] property is written under its exact property name, so renaming one
 * changes the serialized form for every reader and any stored data. Because the value-type fields
 * are nullable and strings default to null, a null means the value was never set rather than zero
 * or empty.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ExcessUnderlyingInfoRow : XSetRow
    {
        /// <summary>
        /// LinkInd is an int? here, while every other Ind property in this class is a String, so
        /// copying flags between them needs a conversion, not an assignment.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// The Cd and Ind properties are plain strings with auto-property setters, so any text,
        /// including empty or null, is kept as given with no validation.
        /// </summary>
        [DataMember]
        public String DefenseCostCd { get; set; }

        [DataMember]
        public String PrevCovExclusionInd { get; set; }

        [DataMember]
        public String TailCovInd { get; set; }

        [DataMember]
        public String AutoSymbol1Ind { get; set; }

        [DataMember]
        public String GLPolicyFormatCd { get; set; }

        [DataMember]
        public String AircraftLiabCd { get; set; }

        [DataMember]
        public String AirPassengerLiabCd { get; set; }
        
        [DataMember]
        public String AddInterestCd { get; set; }
        
        [DataMember]
        public String CareCustodyControlCd { get; set; }
        
        [DataMember]
        public String EmpBenefitLiabCd { get; set; }
        
        [DataMember]
        public String ForeignLiabTravelCd { get; set; }
        
        [DataMember]
        public String GarageKeepersLiabCd { get; set; }
       
        [DataMember]
        public String IncidentalMMCd { get; set; }
        
        [DataMember]
        public String LiquorLiabCd { get; set; }
        
        [DataMember]
        public String PollutionLiabCd { get; set; }
        
        [DataMember]
        public String ProfLiabCd { get; set; }
       
        [DataMember]
        public String VendorsLiabCd { get; set; }
        
        [DataMember]
        public String WatercraftLiabCd { get; set; }

        /// <summary>
        /// The four DateTime? members do no time-zone conversion, so the serializer writes whatever
        /// Kind the caller supplied.
        /// </summary>
        [DataMember]
        public DateTime? GLFrmEditionDt { get; set; }
      
        [DataMember]
        public DateTime? CurRetroDt { get; set; }
       
        [DataMember]
        public DateTime? UCMEntryDt { get; set; }
      
        [DataMember]
        public DateTime? TailEffDt { get; set; }
        
    }
}
