/*
 * Records a stored set of answers with its owner, project group, run and launch times, and an
 * optional location, serialized by data contract.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class AnswerFile
    {
        /// <summary>
        /// Upper length for Description; nothing in this class checks it, so longer text has to be
        /// handled where values are set.
        /// </summary>
        public const int DescriptionMaxLength = 255;

        [DataMember]
        public int AnswerFileId { get; set; }

        [DataMember]
        public Guid AnswerFileGuid { get; set; }

        [DataMember]
        public Guid UserGuid { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public DateTime RunDateUtc { get; set; }

        [DataMember]
        public string AnswerString { get; set; }

        [DataMember]
        public bool InProgress { get; set; }

        [DataMember]
        public string ProjectGroupName { get; set; }

        [DataMember]
        public Guid ProjectGroupGuid { get; set; }

        [DataMember]
        public DateTime FirstLaunchTimeUtc { get; set; }

        [DataMember]
        public bool MatchProjectVersion { get; set; }

        [DataMember]
        public Guid RunID { get; set; }

        [DataMember]
        public DateTime? LoginTimeUtc { get; set; }

        /// <summary>
        /// Latitude and Longitude have no DataMember, so data contract serialization leaves them
        /// out; both default to null.
        /// </summary>
        public decimal? Latitude { get; set; }

        public decimal? Longitude { get; set; }
    }
}
