/*
 * Serializable ordered list of connector settings types, adding nothing to Collection.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class ConnectorSettingsTypeCollection : Collection<ConnectorSettingsType>
    {
    }
}
