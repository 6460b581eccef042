/*
 * Holds one row of answers and amounts as a data contract: mostly string Ind flags, a few codes
 * and three decimal amounts under RefXSETID, LinkInd and PKGRefXSETID. Nothing here checks one
 * answer against another, so the flags can be set in any combination. Values pass through
 * unchanged to whatever reads the serialized row.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class GlassSignInfoRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Every Ind member in this class is a String and only LinkInd is numeric, so any text,
        /// empty or null, is accepted for the flags.
        /// </summary>
        [DataMember]
        public String PaintedPlatesCd { get; set; }

        [DataMember]
        public String FixedGASPInd { get; set; }

        [DataMember]
        public String ObstructionsUSInd { get; set; }

        /// <summary>
        /// UnusualSettingsAmt, TapeAmt and LetteringAmt are decimal? and stand apart from their
        /// matching Ind flags; an amount can be set while its flag is null.
        /// </summary>
        [DataMember]
        public decimal? UnusualSettingsAmt { get; set; }

        [DataMember]
        public String InsForTOGInd { get; set; }

        [DataMember]
        public decimal? TapeAmt { get; set; }

        [DataMember]
        public String InsForLOGInd { get; set; }

        [DataMember]
        public decimal? LetteringAmt { get; set; }

        [DataMember]
        public String UnderConstInd { get; set; }

        [DataMember]
        public String GlassSignDefectiveInd { get; set; }

        [DataMember]
        public String AgentInspectInd { get; set; }

        [DataMember]
        public String PremisesVacantInd { get; set; }

        [DataMember]
        public String SignOPNAInd { get; set; }

        [DataMember]
        public String AllExteriorASFInd { get; set; }

        [DataMember]
        public String AllExteriorInsInd { get; set; }

        [DataMember]
        public String AnyGlassStructuralInd { get; set; }

        [DataMember]
        public String GlassPBMULGInd { get; set; }

        [DataMember]
        public String AllInteriorGlassInsInd { get; set; }

        [DataMember]
        public String FactoryBIGInd { get; set; }

        [DataMember]
        public String BldgUseCd { get; set; }

        /// <summary>
        /// ScheduleTcd also appears on GlassSignScheduleRow, but nothing in either class ties the
        /// two values together.
        /// </summary>
        [DataMember]
        public String ScheduleTcd { get; set; }

    }
}
