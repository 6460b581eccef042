/*
 * Holds one terminal's name, distance, vehicle count, sequence number, value figures and limit as
 * a data contract on XSetRow, tied to another row through RefXSETID.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// represents a row for the BaseTerminal set
    /// </summary>
    [DataContract()]
    public class BaseTerminalRow : XSetRow
    {
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string TerminalName { get; set; }
        [DataMember()]
        public Int32? DistFromGarage { get; set; }
        [DataMember()]
        public Int32? NumVeh { get; set; }
        [DataMember()]
        public Int32? SequenceNo { get; set; }
        /// <summary>
        /// AvgVal, MaxVal and LiabLimit are Int32, so amounts above 2,147,483,647 cannot be stored
        /// in them.
        /// </summary>
        [DataMember()]
        public Int32? AvgVal { get; set; }
        [DataMember()]
        public Int32? MaxVal { get; set; }
        [DataMember()]
        public Int32? LiabLimit { get; set; }
    }
}
