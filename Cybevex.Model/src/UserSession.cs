/*
 * Session record whose expiry, if never set, becomes one year after ModifiedDateUtc the first time
 * it is read.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class UserSession
    {
        private DateTime m_ExpiryDateUtc;
        public Guid SessionGuid { get; set; }
        public Guid UserGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public DateTime ModifiedDateUtc { get; set; }
        public int AnswerFileId { get; set; }
        public int UserId { get; set; }
        public Guid LogGuid { get; set; }

        public DateTime ExpiryDateUtc 
        { 
            get
            {
                // DateTime.MinValue marks an unset expiry. The first read stores the derived
                // value, so later changes to ModifiedDateUtc do not move it: a session modified at
                // time T reads back as expiring at T plus one year.
                if (m_ExpiryDateUtc == DateTime.MinValue)
                {
                    m_ExpiryDateUtc = ModifiedDateUtc.AddYears(1);
                }

                return m_ExpiryDateUtc; 
            }
            set
            {
                m_ExpiryDateUtc = value;
            }
        }
    }
}
