/*
 * Serializable ordered list of connector setting elements, adding nothing to Collection.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class ConnectorSettingsElementTypeCollection : Collection<ConnectorSettingsElementType>
    {
    }
}
