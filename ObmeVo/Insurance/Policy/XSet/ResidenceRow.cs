using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Residence Xset (see also xsetRating.Residence X_Set enum code)
    /// </summary>
    [DataContract]
    public class ResidenceRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the another Xset.
        /// </summary>
        [DataMember]
        public int ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the residence type.
        /// </summary>
        [DataMember]
        public string ResdTcd { get; set; }

        /// <summary>
        /// Gets or sets the residence ownership code.
        /// </summary>
        [DataMember]
        public string ResdOwnLeaseCd { get; set; }

        /// <summary>
        /// Gets or sets the total number of vehicles.
        /// </summary>
        [DataMember]
        public int? TotalVeh { get; set; }

        /// <summary>
        /// Gets or sets the household income.
        /// </summary>
        [DataMember]
        public int? HouseHoldIncome { get; set; }
        
        /// <summary>
        /// Gets or sets the number of residences.
        /// </summary>
        [DataMember]
        public int? NumResd { get; set; }

        /// <summary>
        /// Gets or sets the number of years in the current residence.
        /// </summary>
        [DataMember]
        public int? CurResdYrs { get; set; }

        /// <summary>
        /// Gets or sets the number of years in the previous residence.
        /// </summary>
        [DataMember]
        public int? PrevResdYrs { get; set; }

        /// <summary>
        /// Gets or sets the start date of the current residence.
        /// </summary>
        [DataMember]
        public DateTime? CurResdDT { get; set; }

        /// <summary>
        /// Gets or sets the start date of the previous residence.
        /// </summary>
        [DataMember]
        public DateTime? PrevResdDT { get; set; }

        /// <summary>
        /// Gets or sets the auto club member indicator.
        /// </summary>
        [DataMember]
        public string AutoClubMemberInd { get; set; }

        /// <summary>
        /// Gets or sets the number of residence relatives.
        /// </summary>
        [DataMember]
        public int? NumResdRelatives { get; set; }

        /// <summary>
        /// Gets or sets the number of named individuals.
        /// </summary>
        [DataMember]
        public int? NumNamedIndividual { get; set; }

        /// <summary>
        /// Gets or sets the UMPD rejection indicator.
        /// </summary>
        [DataMember]
        public string UMPDRejectionInd { get; set; }

        /// <summary>
        /// Gets or sets the under-insured indicator.
        /// </summary>
        [DataMember]
        public string UnderInsMRInd { get; set; }
        #endregion
    }
}
