/*
 * Carries search criteria for content items. The constructor sets the text fields to empty, the
 * guids to Guid.Empty and ContentTypeID to -1.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class ContentItemSearchOptions
	{
		public string Name { get; set; }
		public string Description { get; set; }
		public int ContentTypeID { get; set; }
		public int CategoryId { get; set; }
		public string FullText { get; set; }
        public Guid FolderGuid { get; set; }
        public bool NoFolder { get; set; }
        public Guid UserId { get; set; }

		public ContentItemSearchOptions()
		{
			// Unlike CategoryId, which stays 0, ContentTypeID starts at -1.
			ContentTypeID = -1;
			Name = "";
			Description = "";

			FullText  = "";
            FolderGuid = Guid.Empty;
            NoFolder = false;
            UserId = Guid.Empty;
		}
	}
}
