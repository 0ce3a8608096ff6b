/*
 * SOAP header that carries a session Guid with each web service call; if never set, it holds
 * Guid.Empty.
 */
using System;
using System.Web.Services.Protocols;

namespace Cybevex.Common.Web
{
    public class SessionHeader : SoapHeader
    {
        private Guid m_SessionId;

        public Guid SessionId
        {
            get { return m_SessionId; }
            set { m_SessionId = value; }
        }
    }
}
