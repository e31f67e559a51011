/*
 * Looks up image location data for one item, return item or credit item by building raw SQL, and
 * exposes it as an ImageDetail. GetImageDetail picks which ID to filter on, sets the Parms flags,
 * and joins the select list from GetSelectFields with the private GetFromClause. Columns that do
 * not apply to the chosen kind are filled with -1, so every variant returns the same columns.
 * ImageDetail then derives the full path, the front and rear file names and the image presence
 * flags from those columns.
 */
using System;
using System.Collections.Generic;
using MelsaRia.X9SQL.ICL;

namespace MelsaRia.X9SQL.Query
{
	public class ImageDetail
	{
		public string FileURL { get; set; }
		public string FileName { get; set; }

		/// <summary>
		/// Path.Combine of URL and name, or null when either is missing; the empty setter discards
		/// assigned values.
		/// </summary>
		public string FullFileName
		{
			get
			{
				if (FileURL != null && FileName != null)
					return System.IO.Path.Combine(FileURL, FileName);
				return null;
			}
			set {}
		}

		public Int64? FrontImageDataIndex { get; set; }
		public Int32? FrontImageDataLength { get; set; }
		public Int64? RearImageDataIndex { get; set; }
		public Int32? RearImageDataLength { get; set; }

		public String SequenceNum { get; set; }
		public DateTime? BusinessDate { get; set; }

		public String FrontImageFileNameDB { get; set; }

		/// <summary>
		/// The stored name wins when present. Otherwise a positive ReturnRef names the file, and if
		/// not, SequenceNum does. Non-return lookups select ReturnRef as -1, so they fall through
		/// to SequenceNum. This getter passes true and RearImageFileName passes false.
		/// </summary>
		public String FrontImageFileName
		{
			get
			{
				if (string.IsNullOrEmpty(FrontImageFileNameDB) == false)
				{
					return FrontImageFileNameDB;
				}

				var ret = ReturnRef;
				if (ret > 0)
				{
					return ElleDexClient.ImageFileName(ReturnRef, true);
				}

				return ElleDexClient.ImageFileName(SequenceNum, true);
			}
			set {}
		}

		public String RearImageFileNameDB { get; set; }

		public String RearImageFileName
		{
			get
			{
				if (string.IsNullOrEmpty(RearImageFileNameDB) == false)
				{
					return RearImageFileNameDB;
				}

				var ret = ReturnRef;
				if (ret > 0)
				{
					return ElleDexClient.ImageFileName(ReturnRef, false);
				}

				return ElleDexClient.ImageFileName(SequenceNum, false);
			}
			set {}
		}

		public Boolean? IsPaperCapture { get; set; }
		public Int64? ReturnRef { get; set; }

		/// <summary>
		/// An image counts as present only when both its data index and its length were returned.
		/// </summary>
		public bool HasFrontImage
		{
			get { return FrontImageDataIndex != null && FrontImageDataLength != null; }
			internal set { }
		}
		public bool HasRearImage
		{
			get { return RearImageDataIndex != null && RearImageDataLength != null; }
			internal set { }
		}
		public bool HasImages
		{
			get { return this.HasFrontImage || this.HasRearImage; }
			internal set { }
		}
	}

	internal class ImageDetailQuery : BaseQueryWithCriteria<ImageDetail, EmptyFieldTag>
	{
		protected override bool IsGrouped
		{
			get { return false; }
		}

		protected override bool IsDistinct
		{
			get { return false; }
		}

		public ImageDetailQuery()
		{
			this.QueryOptions = new QueryOptions();
		}

		/// <summary>
		/// options must be a Parms, since it is cast directly. Returns and credits select ItemID as
		/// -1, and only the matching kind selects its real ReturnItemID or CreditItemID, which
		/// keeps the column list identical across the three variants.
		/// </summary>
		protected override string GetSelectFields(Object options)
		{
			var parms = (Parms)options;

			var sbNames = new System.Text.StringBuilder();

			if (parms.IsForReturns == true || parms.IsForCredit == true)
			{
				m_SQL.AppendWithComma("CAST(-1 as bigint) AS ItemID", ref sbNames);
			}
			else
			{
				m_SQL.AppendWithComma("I.ItemID", ref sbNames);
			}

			if (parms.IsForReturns == true)
			{
				m_SQL.AppendWithComma("I.ReturnItemID AS ReturnItemID", ref sbNames);
			}
			else
			{
				m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnItemID", ref sbNames);
			}

			if (parms.IsForCredit == true)
			{
				m_SQL.AppendWithComma("I.CreditItemID AS CreditItemID", ref sbNames);
			}
			else
			{
				m_SQL.AppendWithComma("CAST(-1 as bigint) AS CreditItemID", ref sbNames);
			}

			// Both file columns test F.FileURL, so URL and name always come from the same source:
			// F when its URL is present, otherwise FImage.
			m_SQL.AppendWithComma("(CASE WHEN F.FileURL IS NULL THEN FImage.FileURL ELSE F.FileURL END) AS FileUrl", ref sbNames);
			m_SQL.AppendWithComma("(CASE WHEN F.FileURL IS NULL THEN FImage.FileName ELSE F.FileName END) AS FileName", ref sbNames);
			// A null IsPaperCapture becomes 0 and is cast to bit, so this column is never null.
			m_SQL.AppendWithComma("CAST(COALESCE(IsPaperCapture, 0) as bit) AS IsPaperCapture", ref sbNames);

			if (parms.IsForReturns == true)
			{
				m_SQL.AppendWithComma("ReturnRef", ref sbNames);
			}
			else
			{
				m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnRef", ref sbNames);
			}

			m_SQL.AppendWithComma("I.SequenceNum", ref sbNames);

			m_SQL.AppendWithComma("B.BusinessDt as BusinessDate", ref sbNames);
			m_SQL.AppendWithComma("X.FrontImageFileName as FrontImageFileNameDB", ref sbNames);
			m_SQL.AppendWithComma("X.RearImageFileName as RearImageFileNameDB", ref sbNames);

			m_SQL.AppendWithComma("FrontImageDataIndex", ref sbNames);
			m_SQL.AppendWithComma("FrontImageDataLength", ref sbNames);
			m_SQL.AppendWithComma("RearImageDataIndex", ref sbNames);
			m_SQL.AppendWithNoComma("RearImageDataLength", ref sbNames);

			return sbNames.ToString();
		}

		#region Supporting Structures
		/// <summary>
		/// Selects the variant: neither flag for ordinary items, IsForReturns for return items,
		/// IsForCredit for credit items. GetImageDetail never sets both.
		/// </summary>
		private class Parms
		{
			public Boolean IsForReturns { get; set; }
			public Boolean IsForCredit { get; set; }

			public Parms()
			{
				IsForReturns = false;
				IsForCredit = false;
			}
		}
		#endregion

		/// <summary>
		/// The left outer join keeps rows whose ImageFileID has no matching _X937_01_File row; the
		/// FImage columns are then null.
		/// </summary>
		private String GetFromClause(Parms parms)
		{
			System.Text.StringBuilder sbFrom = new System.Text.StringBuilder("FROM ");
			m_SQL.AppendItemTableAndInnerJoins(parms.IsForReturns, parms.IsForCredit, false, false, 0, false, ref sbFrom);

			// Note: for un-updated labels and images, however it came about, the FileURL may not be proper, but snoop the
			// additional Image properties anyway and discover later where the file is actually located
			m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT FileID, FileName, FileURL FROM _X937_01_File) AS FImage ON FImage.FileID = I.ImageFileID", ref sbFrom);
			return sbFrom.ToString();
		}

		/// <summary>
		/// -1 means no ID of that kind and becomes null. Assigning ConnectionString also creates
		/// Conn when needed.
		/// </summary>
		public ImageDetail GetImageDetail(String strConnection, Int64 nItemID, Int64 nReturnItemID, Int64 nCreditItemID)
		{
			ConnectionString = strConnection;

			Int64? nullItemID = null;
			Int64? nullReturnItemID = null;
			Int64? nullCreditItemID = null;

			if (nItemID != -1)
			{
				nullItemID = nItemID;
			}
			if (nReturnItemID != -1)
			{
				nullReturnItemID = nReturnItemID;
			}
			if (nCreditItemID != -1)
			{
				nullCreditItemID = nCreditItemID;
			}

			return GetImageDetail(nullItemID, nullReturnItemID, nullCreditItemID);
		}

		/// <summary>
		/// The first positive ID wins, checked as item, then return, then credit: (null, 7, 9)
		/// filters on I.ReturnItemID = 7. Only the first returned row is used, and null is returned
		/// when nothing matches.
		/// </summary>
		public ImageDetail GetImageDetail(Int64? nItemID, Int64? nReturnItemID, Int64? nCreditItemID)
		{
			System.Text.StringBuilder sbSQL = new System.Text.StringBuilder();

			Parms parms = new Parms();

			if (nItemID != null && nItemID > 0)
			{
				parms.IsForReturns = false;
				parms.IsForCredit = false;
				sbSQL.Append(GetSelectClause(parms));
				sbSQL.Append("\n");
				sbSQL.Append(this.GetFromClause(parms));
				sbSQL.Append("\n");
				sbSQL.AppendFormat("WHERE I.ItemID = {0}", nItemID);
			}
			else if (nReturnItemID != null && nReturnItemID > 0)
			{
				parms.IsForReturns = true;
				parms.IsForCredit = false;
				sbSQL.Append(GetSelectClause(parms));
				sbSQL.Append("\n");
				sbSQL.Append(this.GetFromClause(parms));
				sbSQL.Append("\n");
				sbSQL.AppendFormat("WHERE I.ReturnItemID = {0}", nReturnItemID);
			}
			else if (nCreditItemID != null && nCreditItemID > 0)
			{
				parms.IsForReturns = false;
				parms.IsForCredit = true;
				sbSQL.Append(GetSelectClause(parms));
				sbSQL.Append("\n");
				sbSQL.Append(this.GetFromClause(parms));
				sbSQL.Append("\n");
				sbSQL.AppendFormat("WHERE I.CreditItemID = {0}", nCreditItemID);
			}

			var res = ExecuteQuery(sbSQL.ToString(), "GetImageDetail");
			if (res.Count > 0)
			{
				return res[0];
			}

			return null;
		}

		#region BaseQueryWithCriteria overrides

		/// <summary>
		/// GetImageDetail builds its SQL with the private GetFromClause and never goes through
		/// these criteria overrides, which throw NotSupportedException if called.
		/// </summary>
		protected override string GetFromClause(List<BaseCriteria<EmptyFieldTag>> criteria, object parms) { throw new NotSupportedException(); }
		protected override void Validate(List<BaseCriteria<EmptyFieldTag>> criteria) { throw new NotSupportedException(); }
		#endregion BaseQueryWithCriteria overrides
	}
}
