/*
 * Reads, updates and deletes categories scoped to a business unit, and checks that a category name
 * is unique within its unit before saving. Rows are mapped field by field inline.
 */
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;
using System;
using System.Data.Common;

namespace Cybevex.Controller
{
	public class CategoryController
	{
		/// <summary>
		/// Both the id and the unit guid are passed to the query. Returns null when no row matches.
		/// </summary>
		public static Category GetCategory(Int32 id, Guid businessUnitGuid)
		{
			Category output = null;

            using (DbDataReader dr = DataService.Instance().GetCategory(DbUtils.Conn(), businessUnitGuid, id))
			{
				if (dr.Read())
				{
					output = new Category();

					output.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
					output.CategoryId = DbUtils.ToInt(dr["Category_Id"]);
					output.Name = dr["Name"].ToString();
				}
			}

			return output;
		}

		public static CategoryCollection GetCategories(Guid businessUnitGuid)
		{
			// An empty collection comes back when the unit has no categories.
			CategoryCollection output = new CategoryCollection();

			using(DbDataReader dr = DataService.Instance().GetCategories(DbUtils.Conn(), businessUnitGuid))
			{
				while (dr.Read())
				{
					Category td = new Category();
					td.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
					td.CategoryId = DbUtils.ToInt(dr["Category_Id"]);
					td.Name = dr["Name"].ToString();
					output.Add(td);
				}
			}

			return output;
		}

		public static void Update(Category categoryInfo)
		{
            // Identifies the row by unit guid and category id and writes only Name.
            DataService.Instance().UpdateCategory(
                DbUtils.Conn(), 
                categoryInfo.BusinessUnitGuid, 
                categoryInfo.CategoryId, 
                categoryInfo.Name);
		}

		public static void Delete(Int32 id)
		{
            // Takes only the category id, with no business unit guid.
            DataService.Instance().DeleteCategory(DbUtils.Conn(), id);
		}

        /// <summary>
        /// Loads the unit's full category list on every call and skips the category's own id, so
        /// renaming it by case alone passes. For example, with "Finance" stored as id 3, saving
        /// "finance" as id 5 returns false, and as id 3 returns true.
        /// </summary>
        public static bool ConfirmUniqueName(Category content)
        {
            //Confirm the name is unique before updating.
            foreach (var existingContent in GetCategories(content.BusinessUnitGuid))
            {
                if ((existingContent.CategoryId != content.CategoryId)
                    && (string.Equals(existingContent.Name, content.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
