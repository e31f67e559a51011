/*
 * Keeps a static map of item categories by ID and answers name and category lookups from it. The
 * map is filled either from the database or from a validated ItemCategories file whose categories
 * are also written to the database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
    internal static class XmlItemCategories
    {
        /// <summary>
        /// Stays null until a load runs, and the lookup methods throw until then.
        /// </summary>
        internal static Dictionary<int, ItemCategory> m_categories;

        /// <summary>
        /// Hides every stored category first, then adds each category in the file, so categories
        /// absent from the file stay hidden. The new map is built separately and swapped in only at
        /// the end.
        /// </summary>
        private static void LoadCategories(XDocument doc, bool dbUpdate)
        {
            Dictionary<int, ItemCategory> categories = new Dictionary<int, ItemCategory>();

            var codes = doc.Element("ItemCategories").Descendants("ItemCategory").Select(code => code);

            DBLogger log = new DBLogger();
            SqlOptions options = new SqlOptions(X9Settings.ConnectionString, log);
            DbItemCategory.HideAllCategories(options);

            foreach (var code in codes)
            {
                // A missing id, name or shortname attribute throws here and ends the loop;
                // SaveToDb rewraps that exception.
                int itemCategoryID = Convert.ToInt32(code.Attribute("id").Value);

                ItemCategory item = new ItemCategory();
                item.ItemCategoryID = itemCategoryID;
                item.FullName = code.Attribute("name").Value;
                item.ShortName = code.Attribute("shortname").Value;
                DbItemCategory.AddItemCategory(options, item);

                // Uses indexer assignment, so a repeated id replaces the earlier entry in the map.
                categories[itemCategoryID] = item;
            }

            m_categories = categories;
        }

        public static void SaveToDb(string value)
        {
            try
            {
                XDocument doc = XmlCommon.LoadFile(value, "ItemCategories");
                LoadCategories(doc, true);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to load item categories from file. " + ex.Message);
            }
        }

        /// <summary>
        /// A null id gives null, and an id not in the map gives an empty string.
        /// </summary>
        public static string GetItemCategoryFullName(int? id)
        {
            if (id == null)
            {
                return null;
            }

            if (m_categories == null)
            {
                throw new Exception("Item categories not set");
            }

            string catName = "";

            if (m_categories.ContainsKey(id.Value))
            {
                catName = m_categories[id.Value].FullName;
            }

            return catName;
        }

        /// <summary>
        /// Same rules as GetItemCategoryFullName, but returns the short name.
        /// </summary>
        public static string GetItemCategoryShortName(int? id)
        {
            if (id == null)
            {
                return null;
            }

            if (m_categories == null)
            {
                throw new Exception("Item categories not set");
            }

            string catName = "";

            if (m_categories.ContainsKey(id.Value))
            {
                catName = m_categories[id.Value].ShortName;
            }

            return catName;
        }

        /// <summary>
        /// Returns null for either a null id or an id not in the map.
        /// </summary>
        public static ItemCategory GetItemCategory(int? id)
        {
            if (id == null)
            {
                return null;
            }

            if (m_categories == null)
            {
                throw new Exception("Item categories not set");
            }

            ItemCategory category = null;

            if (m_categories.ContainsKey(id.Value))
            {
                category = m_categories[id.Value];
            }

            return category;
        }

        /// <summary>
        /// Replaces the map with the categories read from the database. A repeated ItemCategoryID
        /// makes Add throw, and the error is rewrapped.
        /// </summary>
        public static void LoadFromDb()
        {
            try
            {
                DBLogger log = new DBLogger();
                List<ItemCategory> categories = DbItemCategory.GetItemCategories(new SqlOptions(X9Settings.ConnectionString, log));

                m_categories = new Dictionary<int, ItemCategory>();
                foreach (ItemCategory item in categories)
                {
                    m_categories.Add(item.ItemCategoryID, item);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to load the categories from the database. " + ex.Message);
            }
        }
    }
}
