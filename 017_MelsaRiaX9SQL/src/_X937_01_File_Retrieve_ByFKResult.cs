/*
 * Holds one row of a file-retrieval query result, with one property per column of a file header
 * record. The LINQ to SQL ColumnAttribute on each property names its backing field through
 * Storage, so materialization writes the fields directly and skips the setters. Each setter
 * assigns only when the new value differs, and it raises no change notification.
 */
using System;
using System.Data.Linq.Mapping;
using System.Data;
using System.Linq.Expressions;

namespace MelsaRia.X9SQL
{
	public class _X937_01_File_Retrieve_ByFKResult
	{


		/// <summary>
		/// A BigInt NOT NULL column, so it maps to a non-nullable long.
		/// </summary>
		private long _FileID;

		private string _FileName;

		private string _FileURL;

		private string _Encoding;

		private string _Endian;

		/// <summary>
		/// SmallDateTime columns are nullable in the database and map to Nullable&lt;DateTime&gt;.
		/// A database NULL arrives as a null value, not as DateTime.MinValue.
		/// </summary>
		private System.Nullable<System.DateTime> _RecdDttm;

		private string _RecordType;

		private string _StandardLevel;

		private string _TestFileIndicator;

		private string _DestRoutingNum;

		private string _OriginRoutingNum;

		private System.Nullable<System.DateTime> _FileCreationDt;

		/// <summary>
		/// A nullable Int column.
		/// </summary>
		private System.Nullable<int> _FileCreationTime;

		private string _ResendIndicator;

		private string _DestName;

		private string _OriginName;

		private string _FileIDModify;

		private string _CountryCode;

		private string _UserField;

		private string _CompanionDocIndicator;

		private string _FileHash;

		private string _VendorIdentifier;

		/// <summary>
		/// A Bit NOT NULL column, so it maps to a plain bool with no null state.
		/// </summary>
		private bool _IsIncoming;

		/// <summary>
		/// The parameterless constructor lets LINQ to SQL create an instance before filling its
		/// fields.
		/// </summary>
		public _X937_01_File_Retrieve_ByFKResult()
		{
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileID", DbType = "BigInt NOT NULL")]
		public long FileID
		{
			get
			{
				return this._FileID;
			}
			set
			{
				// Equal values leave the field untouched, so setting the same value twice has no
				// effect.
				if ((this._FileID != value))
				{
					this._FileID = value;
				}
			}
		}

		/// <summary>
		/// The VarChar widths in these attributes describe the database columns only. The setters
		/// do not check length, so a value longer than 400 characters is accepted here.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileName", DbType = "VarChar(400)")]
		public string FileName
		{
			get
			{
				return this._FileName;
			}
			set
			{
				if ((this._FileName != value))
				{
					this._FileName = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileURL", DbType = "VarChar(500)")]
		public string FileURL
		{
			get
			{
				return this._FileURL;
			}
			set
			{
				if ((this._FileURL != value))
				{
					this._FileURL = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_Encoding", DbType = "VarChar(25)")]
		public string Encoding
		{
			get
			{
				return this._Encoding;
			}
			set
			{
				if ((this._Encoding != value))
				{
					this._Encoding = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_Endian", DbType = "VarChar(50)")]
		public string Endian
		{
			get
			{
				return this._Endian;
			}
			set
			{
				if ((this._Endian != value))
				{
					this._Endian = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_RecdDttm", DbType = "SmallDateTime")]
		public System.Nullable<System.DateTime> RecdDttm
		{
			get
			{
				return this._RecdDttm;
			}
			set
			{
				// Nullable comparison is lifted: null compared with null counts as equal, and null
				// compared with any date counts as different.
				if ((this._RecdDttm != value))
				{
					this._RecdDttm = value;
				}
			}
		}

		/// <summary>
		/// CanBeNull = false marks this VarChar(2) NOT NULL column as required, unlike the other
		/// string columns, which may be null.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_RecordType", DbType = "VarChar(2) NOT NULL", CanBeNull = false)]
		public string RecordType
		{
			get
			{
				return this._RecordType;
			}
			set
			{
				if ((this._RecordType != value))
				{
					this._RecordType = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_StandardLevel", DbType = "VarChar(2)")]
		public string StandardLevel
		{
			get
			{
				return this._StandardLevel;
			}
			set
			{
				if ((this._StandardLevel != value))
				{
					this._StandardLevel = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_TestFileIndicator", DbType = "VarChar(1)")]
		public string TestFileIndicator
		{
			get
			{
				return this._TestFileIndicator;
			}
			set
			{
				if ((this._TestFileIndicator != value))
				{
					this._TestFileIndicator = value;
				}
			}
		}

		/// <summary>
		/// Nine-character VarChar column. The value is a string, so leading zeros are kept.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_DestRoutingNum", DbType = "VarChar(9)")]
		public string DestRoutingNum
		{
			get
			{
				return this._DestRoutingNum;
			}
			set
			{
				if ((this._DestRoutingNum != value))
				{
					this._DestRoutingNum = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_OriginRoutingNum", DbType = "VarChar(9)")]
		public string OriginRoutingNum
		{
			get
			{
				return this._OriginRoutingNum;
			}
			set
			{
				if ((this._OriginRoutingNum != value))
				{
					this._OriginRoutingNum = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileCreationDt", DbType = "SmallDateTime")]
		public System.Nullable<System.DateTime> FileCreationDt
		{
			get
			{
				return this._FileCreationDt;
			}
			set
			{
				if ((this._FileCreationDt != value))
				{
					this._FileCreationDt = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileCreationTime", DbType = "Int")]
		public System.Nullable<int> FileCreationTime
		{
			get
			{
				return this._FileCreationTime;
			}
			set
			{
				// The lifted != works as for the date fields: null equals null, and null differs
				// from any number.
				if ((this._FileCreationTime != value))
				{
					this._FileCreationTime = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_ResendIndicator", DbType = "VarChar(1)")]
		public string ResendIndicator
		{
			get
			{
				return this._ResendIndicator;
			}
			set
			{
				if ((this._ResendIndicator != value))
				{
					this._ResendIndicator = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_DestName", DbType = "VarChar(18)")]
		public string DestName
		{
			get
			{
				return this._DestName;
			}
			set
			{
				if ((this._DestName != value))
				{
					this._DestName = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_OriginName", DbType = "VarChar(18)")]
		public string OriginName
		{
			get
			{
				return this._OriginName;
			}
			set
			{
				if ((this._OriginName != value))
				{
					this._OriginName = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileIDModify", DbType = "VarChar(1)")]
		public string FileIDModify
		{
			get
			{
				return this._FileIDModify;
			}
			set
			{
				if ((this._FileIDModify != value))
				{
					this._FileIDModify = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_CountryCode", DbType = "VarChar(2)")]
		public string CountryCode
		{
			get
			{
				return this._CountryCode;
			}
			set
			{
				if ((this._CountryCode != value))
				{
					this._CountryCode = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_UserField", DbType = "VarChar(4)")]
		public string UserField
		{
			get
			{
				return this._UserField;
			}
			set
			{
				if ((this._UserField != value))
				{
					this._UserField = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_CompanionDocIndicator", DbType = "VarChar(1)")]
		public string CompanionDocIndicator
		{
			get
			{
				return this._CompanionDocIndicator;
			}
			set
			{
				if ((this._CompanionDocIndicator != value))
				{
					this._CompanionDocIndicator = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_FileHash", DbType = "VarChar(50)")]
		public string FileHash
		{
			get
			{
				return this._FileHash;
			}
			set
			{
				if ((this._FileHash != value))
				{
					this._FileHash = value;
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_VendorIdentifier", DbType = "VarChar(4)")]
		public string VendorIdentifier
		{
			get
			{
				return this._VendorIdentifier;
			}
			set
			{
				if ((this._VendorIdentifier != value))
				{
					this._VendorIdentifier = value;
				}
			}
		}

		/// <summary>
		/// Bit NOT NULL maps straight to bool, so a row can never carry an unknown direction flag.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage = "_IsIncoming", DbType = "Bit NOT NULL")]
		public bool IsIncoming
		{
			get
			{
				return this._IsIncoming;
			}
			set
			{
				if ((this._IsIncoming != value))
				{
					this._IsIncoming = value;
				}
			}
		}
	}
}
