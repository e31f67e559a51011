/*
 * Maps three database tables to LINQ to SQL entity classes whose properties report edits so that a
 * DataContext can track them and write them back. Each setter compares the new value with the
 * stored one; if they differ it raises PropertyChanging, stores the value, then raises
 * PropertyChanged with the property name, and an equal value raises nothing. The bundle class
 * keeps both sides of two relationships in step: its item collection sets each item's
 * back-reference through attach and detach handlers, and its cash-letter reference updates that
 * parent's bundle collection and copies the parent key into CLID. The addendum C class does the
 * same for one parent item, while the return addendum A class has no association and treats
 * ReturnItemID as an ordinary column.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// Row of the bundle table, sitting between a parent _X937_10_CashLetter (joined on CLID) and a
	/// set of child _X937_25_Item rows (joined on BundleID).
	/// </summary>
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_20_Bundle]")]
	public class _X937_20_Bundle : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		/// <summary>
		/// One shared, immutable argument object with an empty property name, reused by every
		/// PropertyChanging call so no allocation happens per edit.
		/// </summary>
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		/// <summary>
		/// Primary key filled in by the database identity column; it stays 0 on a new object until
		/// the row is inserted and synced back.
		/// </summary>
		private long _BundleID;
		
		/// <summary>
		/// Foreign-key copy of the parent's CLID; once the parent reference is loaded or assigned,
		/// this field is kept up to date by the reference setter instead of the CLID property.
		/// </summary>
		private long _CLID;
		
		private string _CollectionTypeIndicator;
		
		private string _DestRoutingNum;
		
		private string _InstRoutingNum;
		
		private System.Nullable<System.DateTime> _BusinessDt;
		
		private System.Nullable<System.DateTime> _CreationDt;
		
		private string _X937BundleID;
		
		private string _SequenceNum;
		
		private string _CycleNum;
		
		private string _ReturnRoutingNum;
		
		private string _UserField;
		
		private string _Reserved;
		
		/// <summary>
		/// Child collection, lazily loaded or filled by the caller; its add and remove callbacks
		/// are wired in the constructor.
		/// </summary>
		private EntitySet<_X937_25_Item> __X937_25_Items;
		
		/// <summary>
		/// Parent reference; a default EntityRef holds no entity and reports
		/// HasLoadedOrAssignedValue as false until it is loaded or set.
		/// </summary>
		private EntityRef<_X937_10_CashLetter> __X937_10_CashLetter;

		public _X937_20_Bundle()
		{
			// Registers attach and detach callbacks so that adding an item to this set, or
			// removing one from it, also sets or clears that item's reference back to this bundle.
			this.__X937_25_Items = new EntitySet<_X937_25_Item>(new Action<_X937_25_Item>(this.attach__X937_25_Items), new Action<_X937_25_Item>(this.detach__X937_25_Items));
			this.__X937_10_CashLetter = default(EntityRef<_X937_10_CashLetter>);
		}
		
		/// <summary>
		/// AutoSync.OnInsert makes LINQ to SQL read the identity value back into this property
		/// after the insert, so BundleID is only meaningful after SubmitChanges.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BundleID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long BundleID
		{
			get
			{
				return this._BundleID;
			}
			set
			{
				// Equal values return early, so assigning the current value neither marks the
				// entity as changed nor raises events.
				if ((this._BundleID != value))
				{
					// PropertyChanging fires before the field changes, which lets the change
					// tracker copy the original state before it is overwritten.
					this.SendPropertyChanging();
					this._BundleID = value;
					this.SendPropertyChanged("BundleID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CLID", DbType="BigInt NOT NULL")]
		public long CLID
		{
			get
			{
				return this._CLID;
			}
			set
			{
				if ((this._CLID != value))
				{
					// Once the parent reference has been loaded or assigned, changing the raw key
					// here would make it disagree with that reference, so the setter throws; in
					// that case change the parent through the _X937_10_CashLetter property.
					if (this.__X937_10_CashLetter.HasLoadedOrAssignedValue)
					{
						throw new System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.SendPropertyChanging();
					this._CLID = value;
					this.SendPropertyChanged("CLID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CollectionTypeIndicator", DbType="VarChar(2)")]
		public string CollectionTypeIndicator
		{
			get
			{
				return this._CollectionTypeIndicator;
			}
			set
			{
				// String != compares by value and treats null and an empty string as different, so
				// switching between them counts as a change and is written back.
				if ((this._CollectionTypeIndicator != value))
				{
					this.SendPropertyChanging();
					this._CollectionTypeIndicator = value;
					this.SendPropertyChanged("CollectionTypeIndicator");
				}
			}
		}
		
		/// <summary>
		/// The setter does not check length against the mapped VarChar size; it only stores the
		/// string and raises events.
		/// </summary>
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
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_InstRoutingNum", DbType="VarChar(9)")]
		public string InstRoutingNum
		{
			get
			{
				return this._InstRoutingNum;
			}
			set
			{
				if ((this._InstRoutingNum != value))
				{
					this.SendPropertyChanging();
					this._InstRoutingNum = value;
					this.SendPropertyChanged("InstRoutingNum");
				}
			}
		}
		
		/// <summary>
		/// The lifted != on nullable dates treats two nulls as equal and null versus any date as
		/// unequal.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BusinessDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> BusinessDt
		{
			get
			{
				return this._BusinessDt;
			}
			set
			{
				if ((this._BusinessDt != value))
				{
					this.SendPropertyChanging();
					this._BusinessDt = value;
					this.SendPropertyChanged("BusinessDt");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CreationDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> CreationDt
		{
			get
			{
				return this._CreationDt;
			}
			set
			{
				if ((this._CreationDt != value))
				{
					this.SendPropertyChanging();
					this._CreationDt = value;
					this.SendPropertyChanged("CreationDt");
				}
			}
		}
		
		/// <summary>
		/// A separate string column from the numeric BundleID key; nothing here keeps the two
		/// related.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_X937BundleID", DbType="VarChar(10)")]
		public string X937BundleID
		{
			get
			{
				return this._X937BundleID;
			}
			set
			{
				if ((this._X937BundleID != value))
				{
					this.SendPropertyChanging();
					this._X937BundleID = value;
					this.SendPropertyChanged("X937BundleID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_SequenceNum", DbType="VarChar(4)")]
		public string SequenceNum
		{
			get
			{
				return this._SequenceNum;
			}
			set
			{
				if ((this._SequenceNum != value))
				{
					this.SendPropertyChanging();
					this._SequenceNum = value;
					this.SendPropertyChanged("SequenceNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CycleNum", DbType="VarChar(2)")]
		public string CycleNum
		{
			get
			{
				return this._CycleNum;
			}
			set
			{
				if ((this._CycleNum != value))
				{
					this.SendPropertyChanging();
					this._CycleNum = value;
					this.SendPropertyChanged("CycleNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnRoutingNum", DbType="VarChar(9)")]
		public string ReturnRoutingNum
		{
			get
			{
				return this._ReturnRoutingNum;
			}
			set
			{
				if ((this._ReturnRoutingNum != value))
				{
					this.SendPropertyChanging();
					this._ReturnRoutingNum = value;
					this.SendPropertyChanged("ReturnRoutingNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(5)")]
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
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(12)")]
		public string Reserved
		{
			get
			{
				return this._Reserved;
			}
			set
			{
				if ((this._Reserved != value))
				{
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
				}
			}
		}
		
		/// <summary>
		/// One-to-many link: items whose BundleID equals this bundle's BundleID.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_20_Bundle__X937_25_Item", Storage="__X937_25_Items", ThisKey="BundleID", OtherKey="BundleID")]
		public EntitySet<_X937_25_Item> _X937_25_Items
		{
			get
			{
				return this.__X937_25_Items;
			}
			set
			{
				// Assign loads the given entries into the existing EntitySet instead of replacing
				// the field, so the attach and detach callbacks registered in the constructor stay
				// in place.
				this.__X937_25_Items.Assign(value);
			}
		}
		
		/// <summary>
		/// DeleteOnNull means that clearing this reference schedules the bundle row for deletion on
		/// the next submit, rather than leaving it orphaned; DeleteRule only records the database
		/// cascade rule.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_10_CashLetter__X937_20_Bundle", Storage="__X937_10_CashLetter", ThisKey="CLID", OtherKey="CLID", IsForeignKey=true, DeleteOnNull=true, DeleteRule="CASCADE")]
		public _X937_10_CashLetter _X937_10_CashLetter
		{
			get
			{
				return this.__X937_10_CashLetter.Entity;
			}
			set
			{
				_X937_10_CashLetter previousValue = this.__X937_10_CashLetter.Entity;
				// The second test lets the first assignment go through even when it equals the
				// current unloaded value (such as null), so the reference becomes marked as
				// assigned.
				if (((previousValue != value) 
							|| (this.__X937_10_CashLetter.HasLoadedOrAssignedValue == false)))
				{
					this.SendPropertyChanging();
					if ((previousValue != null))
					{
						// The reference is cleared before removing this bundle from the old
						// parent's collection, so if that removal sets this property back to null,
						// the nested call sees no change and returns at once.
						this.__X937_10_CashLetter.Entity = null;
						previousValue._X937_20_Bundles.Remove(this);
					}
					// The new entity is stored before joining its collection, so if the parent's
					// add callback assigns this property again, the nested call finds the same
					// value and stops.
					this.__X937_10_CashLetter.Entity = value;
					if ((value != null))
					{
						value._X937_20_Bundles.Add(this);
						// Writes the field directly: the CLID setter would throw now that the
						// reference is assigned. For example, a parent whose CLID is 7 leaves
						// _CLID at 7.
						this._CLID = value.CLID;
					}
					else
					{
						// Clearing the parent sets the key to 0, and no separate CLID change event
						// is raised.
						this._CLID = default(long);
					}
					this.SendPropertyChanged("_X937_10_CashLetter");
				}
			}
		}

		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// Virtual so that subclasses can intercept change notifications; when there are no
		/// subscribers the call does nothing.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		/// <summary>
		/// Unlike the changing event, this builds a new argument object for each call because it
		/// carries the property name.
		/// </summary>
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		
		/// <summary>
		/// Runs when an item is added to __X937_25_Items; it raises this bundle's changing event
		/// and points the item at this bundle, which lets the item's own setter update its key.
		/// </summary>
		private void attach__X937_25_Items(_X937_25_Item entity)
		{
			this.SendPropertyChanging();
			entity._X937_20_Bundle = this;
		}
		
		/// <summary>
		/// Runs when an item is removed from the set and clears that item's reference to this
		/// bundle.
		/// </summary>
		private void detach__X937_25_Items(_X937_25_Item entity)
		{
			this.SendPropertyChanging();
			entity._X937_20_Bundle = null;
		}
	}
	
	/// <summary>
	/// Row of the addendum C table, child of one _X937_25_Item joined on ItemID.
	/// </summary>
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_28_AddendumC]")]
	public class _X937_28_AddendumC : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		private long _AddendCID;
		
		/// <summary>
		/// Foreign-key copy of the parent item's ItemID; it is guarded in the same way as CLID on
		/// the bundle.
		/// </summary>
		private long _ItemID;
		
		/// <summary>
		/// Nullable byte that matches the TinyInt column, so it only holds 0 to 255 or null.
		/// </summary>
		private System.Nullable<byte> _AddendRecordNum;
		
		private string _EndorsingRoutingNum;
		
		private System.Nullable<System.DateTime> _EndorsingBankDt;
		
		private string _EndorsingSeqNum;
		
		/// <summary>
		/// A nullable char mapped to a one-character VarChar column; null stands for an empty
		/// database value.
		/// </summary>
		private System.Nullable<char> _TruncationIndicator;
		
		private System.Nullable<char> _EndorsingConversionIndicator;
		
		private System.Nullable<char> _EndorsingCorrectionIndicator;
		
		private string _ReturnReason;
		
		private string _UserField;
		
		private string _Reserved;
		
		/// <summary>
		/// Non-nullable column, so a new object writes false unless it is set.
		/// </summary>
		private bool _IsInternal;
		
		/// <summary>
		/// Starts empty with no loaded or assigned value; this class has no child collections, so
		/// nothing else is wired in the constructor.
		/// </summary>
		private EntityRef<_X937_25_Item> __X937_25_Item;

		public _X937_28_AddendumC()
		{
			this.__X937_25_Item = default(EntityRef<_X937_25_Item>);
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AddendCID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long AddendCID
		{
			get
			{
				return this._AddendCID;
			}
			set
			{
				if ((this._AddendCID != value))
				{
					this.SendPropertyChanging();
					this._AddendCID = value;
					this.SendPropertyChanged("AddendCID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemID", DbType="BigInt NOT NULL")]
		public long ItemID
		{
			get
			{
				return this._ItemID;
			}
			set
			{
				if ((this._ItemID != value))
				{
					// Throws once the parent item is loaded or assigned, so the key cannot drift
					// from the reference; change the parent through _X937_25_Item instead.
					if (this.__X937_25_Item.HasLoadedOrAssignedValue)
					{
						throw new System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.SendPropertyChanging();
					this._ItemID = value;
					this.SendPropertyChanged("ItemID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AddendRecordNum", DbType="TinyInt")]
		public System.Nullable<byte> AddendRecordNum
		{
			get
			{
				return this._AddendRecordNum;
			}
			set
			{
				if ((this._AddendRecordNum != value))
				{
					this.SendPropertyChanging();
					this._AddendRecordNum = value;
					this.SendPropertyChanged("AddendRecordNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingRoutingNum", DbType="VarChar(9)")]
		public string EndorsingRoutingNum
		{
			get
			{
				return this._EndorsingRoutingNum;
			}
			set
			{
				if ((this._EndorsingRoutingNum != value))
				{
					this.SendPropertyChanging();
					this._EndorsingRoutingNum = value;
					this.SendPropertyChanged("EndorsingRoutingNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingBankDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> EndorsingBankDt
		{
			get
			{
				return this._EndorsingBankDt;
			}
			set
			{
				if ((this._EndorsingBankDt != value))
				{
					this.SendPropertyChanging();
					this._EndorsingBankDt = value;
					this.SendPropertyChanged("EndorsingBankDt");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingSeqNum", DbType="VarChar(15)")]
		public string EndorsingSeqNum
		{
			get
			{
				return this._EndorsingSeqNum;
			}
			set
			{
				if ((this._EndorsingSeqNum != value))
				{
					this.SendPropertyChanging();
					this._EndorsingSeqNum = value;
					this.SendPropertyChanged("EndorsingSeqNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TruncationIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> TruncationIndicator
		{
			get
			{
				return this._TruncationIndicator;
			}
			set
			{
				if ((this._TruncationIndicator != value))
				{
					this.SendPropertyChanging();
					this._TruncationIndicator = value;
					this.SendPropertyChanged("TruncationIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingConversionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> EndorsingConversionIndicator
		{
			get
			{
				return this._EndorsingConversionIndicator;
			}
			set
			{
				if ((this._EndorsingConversionIndicator != value))
				{
					this.SendPropertyChanging();
					this._EndorsingConversionIndicator = value;
					this.SendPropertyChanged("EndorsingConversionIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingCorrectionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> EndorsingCorrectionIndicator
		{
			get
			{
				return this._EndorsingCorrectionIndicator;
			}
			set
			{
				if ((this._EndorsingCorrectionIndicator != value))
				{
					this.SendPropertyChanging();
					this._EndorsingCorrectionIndicator = value;
					this.SendPropertyChanged("EndorsingCorrectionIndicator");
				}
			}
		}
		
		/// <summary>
		/// Held as a string although the column is one character wide, unlike the char-typed
		/// indicator columns beside it.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnReason", DbType="VarChar(1)")]
		public string ReturnReason
		{
			get
			{
				return this._ReturnReason;
			}
			set
			{
				if ((this._ReturnReason != value))
				{
					this.SendPropertyChanging();
					this._ReturnReason = value;
					this.SendPropertyChanged("ReturnReason");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(15)")]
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
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(25)")]
		public string Reserved
		{
			get
			{
				return this._Reserved;
			}
			set
			{
				if ((this._Reserved != value))
				{
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsInternal", DbType="Bit NOT NULL")]
		public bool IsInternal
		{
			get
			{
				return this._IsInternal;
			}
			set
			{
				if ((this._IsInternal != value))
				{
					this.SendPropertyChanging();
					this._IsInternal = value;
					this.SendPropertyChanged("IsInternal");
				}
			}
		}
		
		/// <summary>
		/// DeleteOnNull means that setting this reference to null marks the addendum row for
		/// deletion on submit.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_25_Item__X937_28_AddendumC", Storage="__X937_25_Item", ThisKey="ItemID", OtherKey="ItemID", IsForeignKey=true, DeleteOnNull=true, DeleteRule="CASCADE")]
		public _X937_25_Item _X937_25_Item
		{
			get
			{
				return this.__X937_25_Item.Entity;
			}
			set
			{
				_X937_25_Item previousValue = this.__X937_25_Item.Entity;
				// As on the bundle, an unloaded reference always passes, so even a first null
				// assignment is recorded.
				if (((previousValue != value) 
							|| (this.__X937_25_Item.HasLoadedOrAssignedValue == false)))
				{
					this.SendPropertyChanging();
					if ((previousValue != null))
					{
						// The order matches the bundle's parent setter: clear first, then leave
						// the old item's collection, so a nested call back into this setter finds
						// nothing to do.
						this.__X937_25_Item.Entity = null;
						previousValue._X937_28_AddendumCs.Remove(this);
					}
					this.__X937_25_Item.Entity = value;
					if ((value != null))
					{
						value._X937_28_AddendumCs.Add(this);
						// Copies the key straight into the field, because the ItemID setter would
						// now throw; assigning null resets it to 0.
						this._ItemID = value.ItemID;
					}
					else
					{
						this._ItemID = default(long);
					}
					this.SendPropertyChanged("_X937_25_Item");
				}
			}
		}

		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// Same notification pattern as the bundle: a shared empty-name argument, with no effect
		/// when there are no subscribers.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
	}
	
	/// <summary>
	/// Row of the return addendum A table; it declares no association, so LINQ to SQL loads no
	/// related objects for it.
	/// </summary>
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_32_ReturnAddendumA]")]
	public class _X937_32_ReturnAddendumA : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		private long _RetAddendAID;
		
		/// <summary>
		/// Plain column with no reference guard: any value can be set at any time, and nothing
		/// checks that a matching row exists before submit.
		/// </summary>
		private long _ReturnItemID;
		
		private System.Nullable<byte> _RetAddendARecordNum;
		
		private string _BOFDRoutingNum;
		
		/// <summary>
		/// The business date is stored as an eight-character string, not as a date like the
		/// SmallDateTime columns of the other classes, so its format is not checked here.
		/// </summary>
		private string _BOFDBusinessDate;
		
		private string _BOFDSequenceNum;
		
		private string _BOFDDepAccountNum;
		
		private string _BOFDDepBranch;
		
		private string _PayeeName;
		
		private System.Nullable<char> _TruncationIndicator;
		
		private System.Nullable<char> _BOFDConversionIndicator;
		
		private System.Nullable<char> _BOFDCorrectionIndicator;
		
		private string _UserField;
		
		private string _Reserved;
		
		/// <summary>
		/// The constructor is empty because there are no EntityRef or EntitySet fields to set up.
		/// </summary>
		public _X937_32_ReturnAddendumA()
		{
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RetAddendAID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long RetAddendAID
		{
			get
			{
				return this._RetAddendAID;
			}
			set
			{
				if ((this._RetAddendAID != value))
				{
					this.SendPropertyChanging();
					this._RetAddendAID = value;
					this.SendPropertyChanged("RetAddendAID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnItemID", DbType="BigInt NOT NULL")]
		public long ReturnItemID
		{
			get
			{
				return this._ReturnItemID;
			}
			set
			{
				if ((this._ReturnItemID != value))
				{
					this.SendPropertyChanging();
					this._ReturnItemID = value;
					this.SendPropertyChanged("ReturnItemID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RetAddendARecordNum", DbType="TinyInt")]
		public System.Nullable<byte> RetAddendARecordNum
		{
			get
			{
				return this._RetAddendARecordNum;
			}
			set
			{
				if ((this._RetAddendARecordNum != value))
				{
					this.SendPropertyChanging();
					this._RetAddendARecordNum = value;
					this.SendPropertyChanged("RetAddendARecordNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDRoutingNum", DbType="VarChar(9)")]
		public string BOFDRoutingNum
		{
			get
			{
				return this._BOFDRoutingNum;
			}
			set
			{
				if ((this._BOFDRoutingNum != value))
				{
					this.SendPropertyChanging();
					this._BOFDRoutingNum = value;
					this.SendPropertyChanged("BOFDRoutingNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDBusinessDate", DbType="VarChar(8)")]
		public string BOFDBusinessDate
		{
			get
			{
				return this._BOFDBusinessDate;
			}
			set
			{
				if ((this._BOFDBusinessDate != value))
				{
					this.SendPropertyChanging();
					this._BOFDBusinessDate = value;
					this.SendPropertyChanged("BOFDBusinessDate");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDSequenceNum", DbType="VarChar(15)")]
		public string BOFDSequenceNum
		{
			get
			{
				return this._BOFDSequenceNum;
			}
			set
			{
				if ((this._BOFDSequenceNum != value))
				{
					this.SendPropertyChanging();
					this._BOFDSequenceNum = value;
					this.SendPropertyChanged("BOFDSequenceNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDDepAccountNum", DbType="VarChar(18)")]
		public string BOFDDepAccountNum
		{
			get
			{
				return this._BOFDDepAccountNum;
			}
			set
			{
				if ((this._BOFDDepAccountNum != value))
				{
					this.SendPropertyChanging();
					this._BOFDDepAccountNum = value;
					this.SendPropertyChanged("BOFDDepAccountNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDDepBranch", DbType="VarChar(5)")]
		public string BOFDDepBranch
		{
			get
			{
				return this._BOFDDepBranch;
			}
			set
			{
				if ((this._BOFDDepBranch != value))
				{
					this.SendPropertyChanging();
					this._BOFDDepBranch = value;
					this.SendPropertyChanged("BOFDDepBranch");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_PayeeName", DbType="VarChar(15)")]
		public string PayeeName
		{
			get
			{
				return this._PayeeName;
			}
			set
			{
				if ((this._PayeeName != value))
				{
					this.SendPropertyChanging();
					this._PayeeName = value;
					this.SendPropertyChanged("PayeeName");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TruncationIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> TruncationIndicator
		{
			get
			{
				return this._TruncationIndicator;
			}
			set
			{
				if ((this._TruncationIndicator != value))
				{
					this.SendPropertyChanging();
					this._TruncationIndicator = value;
					this.SendPropertyChanged("TruncationIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDConversionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> BOFDConversionIndicator
		{
			get
			{
				return this._BOFDConversionIndicator;
			}
			set
			{
				if ((this._BOFDConversionIndicator != value))
				{
					this.SendPropertyChanging();
					this._BOFDConversionIndicator = value;
					this.SendPropertyChanged("BOFDConversionIndicator");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDCorrectionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> BOFDCorrectionIndicator
		{
			get
			{
				return this._BOFDCorrectionIndicator;
			}
			set
			{
				if ((this._BOFDCorrectionIndicator != value))
				{
					this.SendPropertyChanging();
					this._BOFDCorrectionIndicator = value;
					this.SendPropertyChanged("BOFDCorrectionIndicator");
				}
			}
		}
		
		/// <summary>
		/// Same property name as in the other classes, but here mapped to a one-character column.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(1)")]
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
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(3)")]
		public string Reserved
		{
			get
			{
				return this._Reserved;
			}
			set
			{
				if ((this._Reserved != value))
				{
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
				}
			}
		}

		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// The notification pair follows the other classes: a changing event with an empty name
		/// before the write and a named changed event after it.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
	}
}
