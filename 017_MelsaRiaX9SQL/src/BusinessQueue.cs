/*
 * Small configuration records: BusinessQueue holds a queue's name, item category, report and
 * adjustment options and per-group access flags, and gets its display name from the shared item
 * category cache. AccountProductDef and StringInt are plain holders with no behaviour of their
 * own.
 */
using System;
using System.Linq;

namespace MelsaRia.X9SQL
{
	public class AccountProductDef
	{
		public int From { get; set; }
		public int To { get; set; }
	}

	public class StringInt
	{
		public string s { get; set; }
		public int n { get; set; }
		public StringInt(string s, int n) { this.s = s; this.n = n; }
	}

	public class BusinessQueue
	{
		public string Name { get; set; }
		public int ItemCategoryID { get; set; }
		public bool ShowOnReport { get; set; }
		public EAdjustType Adjust { get; set; }
		public string CompletedText { get; set; }//text to go in 31st character of handled items in posting files
		public bool AllowBusinessUserGroup { get; set; }
		public bool AllowBusinessSuperUserGroup { get; set; }
		public bool AllowSystemSuperUserGroup { get; set; }
		public bool AllowSystemAdminUserGroup { get; set; }
		public bool AllowSavingsAndCheckingUserGroup { get; set; }
		public bool AllowSavingsAndCheckingSuperUserGroup { get; set; }
        /// <summary>
        /// Looks up ItemCategoryID in the shared category cache on every read and returns an empty
        /// string when that category is not loaded.
        /// </summary>
        public string FullName
        {
            get
            {
                if (XmlItemCategories.m_categories.Keys.Contains(ItemCategoryID))
                    return XmlItemCategories.m_categories[ItemCategoryID].FullName;
                return "";
            }
        }

		/// <summary>
		/// Only Adjust gets a value here; all six group flags stay false.
		/// </summary>
		public BusinessQueue()
		{
			Adjust = EAdjustType.None;
		}
		/// <summary>
		/// Copies the queue settings from q but not q's group flags: the first three groups are
		/// always allowed and the last three are always denied. A null q throws a
		/// NullReferenceException.
		/// </summary>
		public BusinessQueue(BusinessQueue q)
		{
			Name = q.Name;
			ItemCategoryID = q.ItemCategoryID;
			ShowOnReport = q.ShowOnReport;
			Adjust = q.Adjust;
			CompletedText = q.CompletedText;
			AllowBusinessUserGroup = true;
			AllowBusinessSuperUserGroup = true;
			AllowSystemSuperUserGroup = true;
			AllowSystemAdminUserGroup = false;
			AllowSavingsAndCheckingUserGroup = false;
			AllowSavingsAndCheckingSuperUserGroup = false;
		}
    }
}
