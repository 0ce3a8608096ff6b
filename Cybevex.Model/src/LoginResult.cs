/*
 * Carries the session id, user id and Guid, business unit, user name and module ids of a login, in
 * a shape XmlSerializer writes mostly as attributes.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class LoginResult
    {
        private Guid m_SessionID;
        private int m_UserId;
        private Guid m_UserGuid;
        private Guid m_BusinessUnitGuid;
        private string m_UserName;
        /// <summary>
        /// Starts as an empty list, so Modules is non-null unless a caller sets it to null; the
        /// setter replaces the list rather than copying into it.
        /// </summary>
        private List<int> m_Modules = new List<int>();

        /// <summary>
        /// Each scalar value becomes an XML attribute of the element; Modules, a list, is written
        /// as child elements instead.
        /// </summary>
        [XmlAttribute]
        public Guid SessionID
        {
            get { return m_SessionID; }
            set { m_SessionID = value; }
        }

        [XmlAttribute]
        public int UserId
        {
            get { return m_UserId; }
            set { m_UserId = value; }
        }

        [XmlAttribute]
        public Guid UserGuid
        {
            get { return m_UserGuid; }
            set { m_UserGuid = value; }
        }

        [XmlAttribute]
        public Guid BusinessUnitGuid
        {
            get { return m_BusinessUnitGuid; }
            set { m_BusinessUnitGuid = value; }
        }

        [XmlAttribute]
        public string UserName
        {
            get { return m_UserName; }
            set { m_UserName = value; }
        }

        public List<int> Modules
        {
            get { return m_Modules; }
            set { m_Modules = value; }
        }
    }
}
