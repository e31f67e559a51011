/*
 * Maps one row of dbo.[_X937_01_File] to an object LINQ to SQL can track. Each column property
 * stores into the private field named by its Storage argument. A setter that really changes a
 * value raises PropertyChanging before the write and PropertyChanged after it, so the change
 * tracker can snapshot the old state. A file row is the parent of _ItemSummary and
 * _X937_10_CashLetter rows, linked through FileID, and the child of one _Channel, linked through
 * ChannelID. EntitySet callbacks and the _Channel setter keep both sides of each link pointing at
 * each other, and once _Channel is loaded or assigned, ChannelID can only change through _Channel.
 */
namespace MelsaRia.X9SQL
{
	using System.Data.Linq;
	using System.Data.Linq.Mapping;
	using System.Data;
	using System.Collections.Generic;
	using System.Linq.Expressions;
	using System.ComponentModel;
	using System;

	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_01_File]")]
	public class _X937_01_File : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		/// <summary>
		/// One shared instance with an empty property name is sent on every PropertyChanging, so no
		/// event-args object is allocated per change; the tracker only needs to know the entity is
		/// about to change, not which property.
		/// </summary>
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		/// <summary>
		/// Identity key: stays 0 on a new object until the insert is submitted and the value
		/// generated by the database is read back.
		/// </summary>
		private long _FileID;
		
		private string _FileName;
		
		private string _FileURL;
		
		private string _Encoding;
		
		private string _Endian;
		
		/// <summary>
		/// Columns mapped as SmallDateTime keep minute precision in the database, so seconds set on
		/// the object do not survive a save and reload.
		/// </summary>
		private System.Nullable<System.DateTime> _RecdDttm;
		
		private string _StandardLevel;
		
		private string _TestFileIndicator;
		
		private string _DestRoutingNum;
		
		private string _OriginRoutingNum;
		
		private System.Nullable<System.DateTime> _FileCreationDt;
		
		private System.Nullable<int> _FileCreationTime;
		
		private string _ResendIndicator;
		
		private string _DestName;
		
		private string _OriginName;
		
		private string _FileIDModify;
		
		private string _CountryCode;
		
		private string _UserField;
		
		private string _CompanionDocIndicator;
		
		private string _FileHash;
		
		private System.Nullable<bool> _FileExists;
		
		private System.Nullable<System.DateTime> _LastUpdatedDttm;
		
		/// <summary>
		/// Non-nullable bool fields map to NOT NULL bit columns and start as false on a new object,
		/// so an insert writes false unless they are set.
		/// </summary>
		private bool _IsProcessing;
		
		private System.Nullable<bool> _FileExported;
		
		private string _ExportFileName;
		
		private System.Nullable<System.DateTime> _ExportDttm;
		
		private System.Nullable<bool> _ImagesExported;
		
		private System.Nullable<System.DateTime> _ImageExportDttm;
		
		private string _VendorIdentifier;
		
		private bool _IsIncoming;
		
		private System.Nullable<int> _ChannelID;
		
		private bool _FileReleased;
		
		private System.Nullable<int> _FileReleaseUserID;
		
		private System.Nullable<System.DateTime> _FileReleaseDateTime;
		
		private System.Nullable<long> _FileRef;
		
		/// <summary>
		/// Child collections for the two one-to-many links keyed on FileID; their contents are
		/// fetched from the database when first enumerated on an attached entity.
		/// </summary>
		private EntitySet<_ItemSummary> __ItemSummaries;
		
		private EntitySet<_X937_10_CashLetter> __X937_10_CashLetters;
		
		/// <summary>
		/// Holds the parent _Channel. Its HasLoadedOrAssignedValue flag is what stops direct writes
		/// to ChannelID once the reference is in use.
		/// </summary>
		private EntityRef<_Channel> __Channel;

		public _X937_01_File()
		{
			// The attach and detach callbacks fire when an entity is added to or removed from a
			// set, so adding an _ItemSummary here also makes that summary point back at this file.
			this.__ItemSummaries = new EntitySet<_ItemSummary>(new Action<_ItemSummary>(this.attach__ItemSummaries), new Action<_ItemSummary>(this.detach__ItemSummaries));
			this.__X937_10_CashLetters = new EntitySet<_X937_10_CashLetter>(new Action<_X937_10_CashLetter>(this.attach__X937_10_CashLetters), new Action<_X937_10_CashLetter>(this.detach__X937_10_CashLetters));
			// A default EntityRef has nothing loaded or assigned, so ChannelID may be set directly
			// until _Channel is read or written.
			this.__Channel = default(EntityRef<_Channel>);
		}
		
		/// <summary>
		/// IsDbGenerated keeps FileID out of the INSERT, and AutoSync.OnInsert copies the generated
		/// identity back into _FileID after SubmitChanges; a new file holding 0 holds its new key
		/// afterwards.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long FileID
		{
			get
			{
				return this._FileID;
			}
			set
			{
				// The equality check means that assigning the current value raises no events, so
				// the entity is not reported as changed.
				if ((this._FileID != value))
				{
					// PropertyChanging must come before the write so the tracker can capture the
					// original value; raising it after the write would lose that value.
					this.SendPropertyChanging();
					this._FileID = value;
					this.SendPropertyChanged("FileID");
				}
			}
		}
		
		/// <summary>
		/// The setter does not check length against VarChar(400); the database applies the column
		/// limit when changes are submitted.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileName", DbType="VarChar(400)")]
		public string FileName
		{
			get
			{
				return this._FileName;
			}
			set
			{
				// For strings, != compares by value and ordinally, so assigning an equal string is
				// no change, while a string differing only in case counts as a change.
				if ((this._FileName != value))
				{
					this.SendPropertyChanging();
					this._FileName = value;
					this.SendPropertyChanged("FileName");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileURL", DbType="VarChar(500)")]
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
					this.SendPropertyChanging();
					this._FileURL = value;
					this.SendPropertyChanged("FileURL");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Encoding", DbType="VarChar(25)")]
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
					this.SendPropertyChanging();
					this._Encoding = value;
					this.SendPropertyChanged("Encoding");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Endian", DbType="VarChar(50)")]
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
					this.SendPropertyChanging();
					this._Endian = value;
					this.SendPropertyChanged("Endian");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RecdDttm", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> RecdDttm
		{
			get
			{
				return this._RecdDttm;
			}
			set
			{
				// Lifted comparison on nullable values: null to a value, or a value to null,
				// counts as a change, while null to null does not.
				if ((this._RecdDttm != value))
				{
					this.SendPropertyChanging();
					this._RecdDttm = value;
					this.SendPropertyChanged("RecdDttm");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_StandardLevel", DbType="VarChar(2)")]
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
					this.SendPropertyChanging();
					this._StandardLevel = value;
					this.SendPropertyChanged("StandardLevel");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TestFileIndicator", DbType="VarChar(1)")]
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
					this.SendPropertyChanging();
					this._TestFileIndicator = value;
					this.SendPropertyChanged("TestFileIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DestRoutingNum", DbType="VarChar(9)")]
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
					this.SendPropertyChanging();
					this._DestRoutingNum = value;
					this.SendPropertyChanged("DestRoutingNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OriginRoutingNum", DbType="VarChar(9)")]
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
					this.SendPropertyChanging();
					this._OriginRoutingNum = value;
					this.SendPropertyChanged("OriginRoutingNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileCreationDt", DbType="SmallDateTime")]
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
					this.SendPropertyChanging();
					this._FileCreationDt = value;
					this.SendPropertyChanged("FileCreationDt");
				}
			}
		}
		
		/// <summary>
		/// Mapped to a nullable Int column rather than a date or time type, so the setter stores
		/// whatever integer it is given.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileCreationTime", DbType="Int")]
		public System.Nullable<int> FileCreationTime
		{
			get
			{
				return this._FileCreationTime;
			}
			set
			{
				if ((this._FileCreationTime != value))
				{
					this.SendPropertyChanging();
					this._FileCreationTime = value;
					this.SendPropertyChanged("FileCreationTime");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ResendIndicator", DbType="VarChar(1)")]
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
					this.SendPropertyChanging();
					this._ResendIndicator = value;
					this.SendPropertyChanged("ResendIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DestName", DbType="VarChar(18)")]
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
					this.SendPropertyChanging();
					this._DestName = value;
					this.SendPropertyChanged("DestName");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OriginName", DbType="VarChar(18)")]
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
					this.SendPropertyChanging();
					this._OriginName = value;
					this.SendPropertyChanged("OriginName");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileIDModify", DbType="VarChar(1)")]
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
					this.SendPropertyChanging();
					this._FileIDModify = value;
					this.SendPropertyChanged("FileIDModify");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CountryCode", DbType="VarChar(2)")]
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
					this.SendPropertyChanging();
					this._CountryCode = value;
					this.SendPropertyChanged("CountryCode");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(4)")]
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
					this.SendPropertyChanging();
					this._UserField = value;
					this.SendPropertyChanged("UserField");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CompanionDocIndicator", DbType="VarChar(1)")]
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
					this.SendPropertyChanging();
					this._CompanionDocIndicator = value;
					this.SendPropertyChanged("CompanionDocIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileHash", DbType="VarChar(50)")]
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
					this.SendPropertyChanging();
					this._FileHash = value;
					this.SendPropertyChanged("FileHash");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileExists", DbType="Bit")]
		public System.Nullable<bool> FileExists
		{
			get
			{
				return this._FileExists;
			}
			set
			{
				if ((this._FileExists != value))
				{
					this.SendPropertyChanging();
					this._FileExists = value;
					this.SendPropertyChanged("FileExists");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_LastUpdatedDttm", DbType="DateTime")]
		public System.Nullable<System.DateTime> LastUpdatedDttm
		{
			get
			{
				return this._LastUpdatedDttm;
			}
			set
			{
				if ((this._LastUpdatedDttm != value))
				{
					this.SendPropertyChanging();
					this._LastUpdatedDttm = value;
					this.SendPropertyChanged("LastUpdatedDttm");
				}
			}
		}
		
		/// <summary>
		/// IsProcessing is a plain bool mapped to Bit NOT NULL, so unlike the nullable flags around
		/// it, it cannot hold an unknown state.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsProcessing", DbType="Bit NOT NULL")]
		public bool IsProcessing
		{
			get
			{
				return this._IsProcessing;
			}
			set
			{
				if ((this._IsProcessing != value))
				{
					this.SendPropertyChanging();
					this._IsProcessing = value;
					this.SendPropertyChanged("IsProcessing");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileExported", DbType="Bit")]
		public System.Nullable<bool> FileExported
		{
			get
			{
				return this._FileExported;
			}
			set
			{
				if ((this._FileExported != value))
				{
					this.SendPropertyChanging();
					this._FileExported = value;
					this.SendPropertyChanged("FileExported");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ExportFileName", DbType="VarChar(1024)")]
		public string ExportFileName
		{
			get
			{
				return this._ExportFileName;
			}
			set
			{
				if ((this._ExportFileName != value))
				{
					this.SendPropertyChanging();
					this._ExportFileName = value;
					this.SendPropertyChanged("ExportFileName");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ExportDttm", DbType="DateTime")]
		public System.Nullable<System.DateTime> ExportDttm
		{
			get
			{
				return this._ExportDttm;
			}
			set
			{
				if ((this._ExportDttm != value))
				{
					this.SendPropertyChanging();
					this._ExportDttm = value;
					this.SendPropertyChanged("ExportDttm");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ImagesExported", DbType="Bit")]
		public System.Nullable<bool> ImagesExported
		{
			get
			{
				return this._ImagesExported;
			}
			set
			{
				if ((this._ImagesExported != value))
				{
					this.SendPropertyChanging();
					this._ImagesExported = value;
					this.SendPropertyChanged("ImagesExported");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ImageExportDttm", DbType="DateTime")]
		public System.Nullable<System.DateTime> ImageExportDttm
		{
			get
			{
				return this._ImageExportDttm;
			}
			set
			{
				if ((this._ImageExportDttm != value))
				{
					this.SendPropertyChanging();
					this._ImageExportDttm = value;
					this.SendPropertyChanged("ImageExportDttm");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_VendorIdentifier", DbType="VarChar(4)")]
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
					this.SendPropertyChanging();
					this._VendorIdentifier = value;
					this.SendPropertyChanged("VendorIdentifier");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsIncoming", DbType="Bit NOT NULL")]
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
					this.SendPropertyChanging();
					this._IsIncoming = value;
					this.SendPropertyChanged("IsIncoming");
				}
			}
		}
		
		/// <summary>
		/// Foreign key to _Channel. Writing it directly is allowed only while the _Channel
		/// reference is untouched.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ChannelID", DbType="Int")]
		public System.Nullable<int> ChannelID
		{
			get
			{
				return this._ChannelID;
			}
			set
			{
				if ((this._ChannelID != value))
				{
					// With a channel loaded or assigned, a new key would disagree with the
					// referenced entity, so the write is refused with
					// ForeignKeyReferenceAlreadyHasValueException; assign _Channel instead.
					if (this.__Channel.HasLoadedOrAssignedValue)
					{
						throw new System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.SendPropertyChanging();
					this._ChannelID = value;
					this.SendPropertyChanged("ChannelID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileReleased", DbType="Bit NOT NULL")]
		public bool FileReleased
		{
			get
			{
				return this._FileReleased;
			}
			set
			{
				if ((this._FileReleased != value))
				{
					this.SendPropertyChanging();
					this._FileReleased = value;
					this.SendPropertyChanged("FileReleased");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileReleaseUserID", DbType="Int")]
		public System.Nullable<int> FileReleaseUserID
		{
			get
			{
				return this._FileReleaseUserID;
			}
			set
			{
				if ((this._FileReleaseUserID != value))
				{
					this.SendPropertyChanging();
					this._FileReleaseUserID = value;
					this.SendPropertyChanged("FileReleaseUserID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileReleaseDateTime", DbType="DateTime")]
		public System.Nullable<System.DateTime> FileReleaseDateTime
		{
			get
			{
				return this._FileReleaseDateTime;
			}
			set
			{
				if ((this._FileReleaseDateTime != value))
				{
					this.SendPropertyChanging();
					this._FileReleaseDateTime = value;
					this.SendPropertyChanged("FileReleaseDateTime");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileRef", DbType="BigInt")]
		public System.Nullable<long> FileRef
		{
			get
			{
				return this._FileRef;
			}
			set
			{
				if ((this._FileRef != value))
				{
					this.SendPropertyChanging();
					this._FileRef = value;
					this.SendPropertyChanged("FileRef");
				}
			}
		}
		
		/// <summary>
		/// ThisKey and OtherKey match this row's FileID to each summary's FileID; the set is filled
		/// from those rows.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_01_File__ItemSummary", Storage="__ItemSummaries", ThisKey="FileID", OtherKey="FileID")]
		public EntitySet<_ItemSummary> _ItemSummaries
		{
			get
			{
				return this.__ItemSummaries;
			}
			set
			{
				// Assign replaces the contents of the existing set rather than swapping the
				// instance, so the attach and detach callbacks run for the entities put in and
				// taken out, and the tracked set object stays the same.
				this.__ItemSummaries.Assign(value);
			}
		}
		
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_01_File__X937_10_CashLetter", Storage="__X937_10_CashLetters", ThisKey="FileID", OtherKey="FileID")]
		public EntitySet<_X937_10_CashLetter> _X937_10_CashLetters
		{
			get
			{
				return this.__X937_10_CashLetters;
			}
			set
			{
				this.__X937_10_CashLetters.Assign(value);
			}
		}
		
		/// <summary>
		/// IsForeignKey marks this side as holding the key, so ChannelID on this row is what gets
		/// saved.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_Channel__X937_01_File", Storage="__Channel", ThisKey="ChannelID", OtherKey="ChannelID", IsForeignKey=true)]
		public _Channel _Channel
		{
			get
			{
				return this.__Channel.Entity;
			}
			set
			{
				_Channel previousValue = this.__Channel.Entity;
				// The block also runs when nothing is loaded or assigned yet. Even assigning null
				// to an unloaded reference then marks it assigned and clears ChannelID.
				if (((previousValue != value) 
							|| (this.__Channel.HasLoadedOrAssignedValue == false)))
				{
					this.SendPropertyChanging();
					if ((previousValue != null))
					{
						// The reference is cleared before the file is removed from the old
						// channel's list, so any call back into this setter during Remove finds no
						// change and returns.
						this.__Channel.Entity = null;
						previousValue._X937_01_Files.Remove(this);
					}
					// The new entity is stored before Add for the same reason: a callback that
					// sets _Channel to this same value sees no difference.
					this.__Channel.Entity = value;
					if ((value != null))
					{
						value._X937_01_Files.Add(this);
						// Writes the backing field rather than the ChannelID property, whose
						// setter would throw now that the reference holds a value.
						this._ChannelID = value.ChannelID;
					}
					else
					{
						// A null channel also nulls the key, so the row is saved with no
						// ChannelID.
						this._ChannelID = default(Nullable<int>);
					}
					this.SendPropertyChanged("_Channel");
				}
			}
		}
		
		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// The null check covers an object with no subscriber, such as one not attached to a
		/// context.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		/// <summary>
		/// Unlike SendPropertyChanging, this builds new args carrying the property name, so
		/// listeners can tell which property changed.
		/// </summary>
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		
		/// <summary>
		/// Called when a summary is added to __ItemSummaries. Pointing the summary back at this
		/// file keeps both ends of the FileID link in step, and PropertyChanging is raised first so
		/// the tracker records this parent as changing.
		/// </summary>
		private void attach__ItemSummaries(_ItemSummary entity)
		{
			this.SendPropertyChanging();
			entity._X937_01_File = this;
		}
		
		/// <summary>
		/// Called on removal; clearing the summary's parent reference detaches it from this file.
		/// </summary>
		private void detach__ItemSummaries(_ItemSummary entity)
		{
			this.SendPropertyChanging();
			entity._X937_01_File = null;
		}
		
		/// <summary>
		/// Same pattern for cash letters: add sets their parent to this file, and removal at detach
		/// sets it to null.
		/// </summary>
		private void attach__X937_10_CashLetters(_X937_10_CashLetter entity)
		{
			this.SendPropertyChanging();
			entity._X937_01_File = this;
		}
		
		private void detach__X937_10_CashLetters(_X937_10_CashLetter entity)
		{
			this.SendPropertyChanging();
			entity._X937_01_File = null;
		}
	}
}
