using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a RecVehicleInfo XSET (Convert XSET, see also xsetBasic.RecVehicleInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class RecVehicleInfoRow : XSetRow
    {
        #region PROPERTIES

        /// <summary>
        /// Reference to former RecVehicleInfo customer data, needed for conversion only 
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former RecVehicleInfo XSET, needed for conversion only 
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the company vehicle number
        /// </summary>
        [DataMember]
        public int? CompanyVehNo { get; set; }

        /// <summary>
        /// Gets or sets the REC vehicle's make.
        /// </summary>
        [DataMember]
        public string Make { get; set; }

        /// <summary>
        /// Gets or sets the REC vehicle's model.
        /// </summary>
        [DataMember]
        public string Model { get; set; }

        /// <summary>
        /// Gets or sets the REC vehicle's model year.
        /// </summary>
        [DataMember]
        public int? ModelYr { get; set; }

        /// <summary>
        /// Gets or sets the REC vehicle's type code.
        /// </summary>
        [DataMember]
        public string VehBodyTCd { get; set; }

        #endregion
    }
}
