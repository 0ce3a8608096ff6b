/*
 * Pairs a file name, set by the constructor, with a Guid that stays Guid.Empty until assigned.
 */
using System;

namespace Cybevex.Model
{
    public class JsonDoc
    {
        public string FileName { get; set; }
        public Guid DocGuid { get; set; }

        public JsonDoc(string file)
        {
            FileName = file;
        }
    }
}
