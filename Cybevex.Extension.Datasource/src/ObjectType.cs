/*
 * Describes one kind of data object a connector exposes, by Guid and name, with the Multiline,
 * CanCache and SelectableSchemaFields flags.
 */
using System;

namespace Cybevex.Extension.Datasource
{
    public class ObjectType
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public bool Multiline { get; set; }

        public bool CanCache { get; set; }

        public bool SelectableSchemaFields { get; set; }

        /// <summary>
        /// The shorter constructors chain to the full one and set each omitted flag to false; for
        /// example, new ObjectType(id, name, true) leaves CanCache and SelectableSchemaFields
        /// false.
        /// </summary>
        public ObjectType(Guid id, string name, bool multiline) :
            this(id, name, multiline, false, false)
        {
        }

        public ObjectType(Guid id, string name, bool multiline, 
            bool canCache) :
            this(id, name, multiline, canCache, false)
        {
        }

        public ObjectType(Guid id, string name, bool multiline, bool canCache, 
            bool selectableSchemaFields)
        {
            Id = id;
            Name = name;
            Multiline = multiline;
            CanCache = canCache;
            SelectableSchemaFields = selectableSchemaFields;
        }
    }
}
