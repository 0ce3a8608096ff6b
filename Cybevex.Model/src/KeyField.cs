/*
 * One key field of a data object: its names, display and required-in-filter flags, id and
 * hierarchy parent name.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
  [Serializable]
  public class KeyField
  {
    public Guid DataObjectGuid { get; set; }
    public String DisplayName { get; set; }
    public Boolean IsDisplay { get; set; }
    public Boolean IsRequiredInFilter { get; set; }
    public Int32 KeyFieldId { get; set; }
    public String Name { get; set; }
    public string HierarchyParentName { get; set; }

    public override String ToString()
    {
      // Returns Name, which is null while unset.
      return Name;
    }
  }
}
