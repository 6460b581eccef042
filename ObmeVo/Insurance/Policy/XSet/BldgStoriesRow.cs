using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgStories XSet
    /// </summary>
    [DataContract()]
    public class BldgStoriesRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public Int32? StoryNo { get; set; }
        /// <summary>
        /// StoryPct is decimal, so fractional shares are allowed; nothing here makes the rows add
        /// up to any total.
        /// </summary>
        [DataMember()]
        public decimal? StoryPct { get; set; }
    }
}
