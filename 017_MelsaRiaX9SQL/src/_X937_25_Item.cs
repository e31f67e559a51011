/*
 * Maps one row of the dbo.[_X937_25_Item] table to an object that LINQ to SQL can load, track and
 * save, with each column held in a private field and exposed through a property. Every column
 * setter follows one path: skip if the value is unchanged, call a partial Changing hook, raise
 * PropertyChanging, write the field, raise PropertyChanged with the property name, then call a
 * partial Changed hook. Three associations link the row to a parent _X937_20_Bundle through
 * BundleID and to two child collections keyed by ItemID. The bundle reference and BundleID share
 * state: once the reference is loaded or assigned, BundleID can only change through it.
 */
namespace MelsaRia.X9SQL {
	using System.Data.Linq;
	using System.Data.Linq.Mapping;
	using System.Data;
	using System.Collections.Generic;
	using System.Linq.Expressions;
	using System.ComponentModel;
	using System;

	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_25_Item]")]
	public partial class _X937_25_Item : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		/// <summary>
		/// One shared instance with an empty property name is passed on every PropertyChanging
		/// event, so listeners learn that this object is about to change but not which property;
		/// the property name only arrives with the later PropertyChanged event.
		/// </summary>
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		/// <summary>
		/// Written directly by LINQ to SQL through the Storage mapping when rows are read and when
		/// the identity value is synced back after insert, so those writes bypass the ItemID setter
		/// and raise no events.
		/// </summary>
		private long _ItemID;
		
		/// <summary>
		/// Must agree with the key of the entity held in __X937_20_Bundle; the _X937_20_Bundle
		/// setter overwrites it, and a new item starts at 0 until either BundleID or the bundle
		/// reference is set.
		/// </summary>
		private long _BundleID;
		
		/// <summary>
		/// Like the other non-nullable value columns, a new item holds the type's default, 0 here,
		/// and that is what gets inserted unless a value is assigned first.
		/// </summary>
		private int _UserID;
		
		private System.Nullable<int> _ItemCategoryID;
		
		private byte _ItemStatus;
		
		private System.Nullable<byte> _IngestedItemStatus;
		
		private System.Nullable<long> _PickListRef;
		
		private string _AuxOnUs;
		
		private string _EPC;
		
		private string _RoutingNum;
		
		private string _CheckDigit;
		
		private string _OnUs;
		
		private System.Nullable<decimal> _ItemAmt;
		
		private string _SequenceNum;
		
		private string _DocTypeIndicator;
		
		private string _ReturnAcceptIndicator;
		
		private string _MICRValidIndicator;
		
		private string _BOFDIndicator;
		
		private System.Nullable<byte> _RecAddendumCount;
		
		private string _CorrectionIndicator;
		
		private string _ArchiveTypeIndicator;
		
		private string _OnUsField1;
		
		private string _OnUsField2;
		
		private string _OnUsField3;
		
		private string _OnUsField4;
		
		private string _OnUsField5;
		
		private string _OnUsField6;
		
		private string _MarkedForReturnReason;
		
		private string _AccountNum;
		
		private string _CheckNum;
		
		private System.Nullable<bool> _IsImageDuplicate;
		
		private System.Nullable<bool> _IsMicrDuplicate;
		
		private string _ManualReturnRoutingNum;
		
		private System.Nullable<byte> _ReturnError;
		
		private System.Nullable<long> _IXRoutingNum;
		
		private System.Nullable<long> _IXAccountNum;
		
		private System.Nullable<long> _IXCheckNum;
		
		private System.Nullable<long> _IXAuxOnUs;
		
		private System.Nullable<long> _IXOnUs;
		
		private System.Nullable<long> _IXSequenceNum;
		
		private System.Nullable<long> _FrontImageDataIndex;
		
		private System.Nullable<int> _FrontImageDataLength;
		
		private System.Nullable<long> _RearImageDataIndex;
		
		private System.Nullable<int> _RearImageDataLength;
		
		private System.Nullable<System.DateTime> _LastUpdated;
		
		/// <summary>
		/// Child rows whose ItemID equals this item's ItemID; the EntitySet is created once in the
		/// constructor and kept for the object's life, with its contents replaced through Assign
		/// rather than the field being swapped.
		/// </summary>
		private EntitySet<_X937_28_AddendumC> __X937_28_AddendumCs;
		
		private EntitySet<_X937_26_AddendumA> __X937_26_AddendumAs;
		
		/// <summary>
		/// Holds the parent bundle; its HasLoadedOrAssignedValue flag decides whether BundleID may
		/// still be set directly.
		/// </summary>
		private EntityRef<_X937_20_Bundle> __X937_20_Bundle;

		public _X937_25_Item()
		{
			// Each set is given this item's attach and detach callbacks, which the EntitySet runs
			// whenever an entity is added to or removed from it, so adding a child here also
			// points that child back at this item.
			this.__X937_28_AddendumCs = new EntitySet<_X937_28_AddendumC>(new Action<_X937_28_AddendumC>(this.attach__X937_28_AddendumCs), new Action<_X937_28_AddendumC>(this.detach__X937_28_AddendumCs));
			this.__X937_26_AddendumAs = new EntitySet<_X937_26_AddendumA>(new Action<_X937_26_AddendumA>(this.attach__X937_26_AddendumAs), new Action<_X937_26_AddendumA>(this.detach__X937_26_AddendumAs));
			// A default EntityRef has no source and no value, so HasLoadedOrAssignedValue is false
			// and BundleID stays freely settable until a bundle is assigned or loaded.
			this.__X937_20_Bundle = default(EntityRef<_X937_20_Bundle>);
			// Runs after the collections and the reference exist, so an OnCreated implementation
			// in another part of this partial class can already use them; with no implementation
			// the call does nothing.
			OnCreated();
		}

		/// <summary>
		/// The database assigns this identity key on insert; AutoSync.OnInsert makes LINQ to SQL
		/// read the new value back into _ItemID after SubmitChanges, so a new item shows 0 here
		/// until it has been inserted.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long ItemID
		{
			get
			{
				return this._ItemID;
			}
			set
			{
				// Assigning the current value is a no-op: no hooks run and no events fire, so the
				// row is not marked as modified. The same guard opens every column setter below.
				if ((this._ItemID != value))
				{
					// The Changing hook runs before PropertyChanging and before the field is
					// written, so an implementation sees the old field value beside the new
					// argument and can throw to cancel the change before anyone is notified; the
					// Changed hook runs last, after listeners have seen the new value.
					this.OnItemIDChanging(value);
					// PropertyChanging fires before the field changes so a change tracker
					// subscribed to it can record the row as dirty while the old state is still in
					// place.
					this.SendPropertyChanging();
					this._ItemID = value;
					this.SendPropertyChanged("ItemID");
					this.OnItemIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BundleID", DbType="BigInt NOT NULL")]
		public long BundleID
		{
			get
			{
				return this._BundleID;
			}
			set
			{
				if ((this._BundleID != value))
				{
					// Once the bundle reference has been loaded or assigned, changing the key
					// directly would leave it naming a different bundle than the reference, so
					// this throws; for example, after reading _X937_20_Bundle on a loaded item,
					// setting BundleID to a new number throws and the bundle must be changed
					// through the _X937_20_Bundle property instead. Assigning the same key value
					// never reaches this check.
					if (this.__X937_20_Bundle.HasLoadedOrAssignedValue)
					{
						throw new System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.OnBundleIDChanging(value);
					this.SendPropertyChanging();
					this._BundleID = value;
					this.SendPropertyChanged("BundleID");
					this.OnBundleIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserID", DbType="Int NOT NULL")]
		public int UserID
		{
			get
			{
				return this._UserID;
			}
			set
			{
				if ((this._UserID != value))
				{
					this.OnUserIDChanging(value);
					this.SendPropertyChanging();
					this._UserID = value;
					this.SendPropertyChanged("UserID");
					this.OnUserIDChanged();
				}
			}
		}
		
		/// <summary>
		/// Nullable values compare with lifted !=: null against null counts as equal and skips the
		/// update, while null against 5, or 5 against 6, counts as a change.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemCategoryID", DbType="Int")]
		public System.Nullable<int> ItemCategoryID
		{
			get
			{
				return this._ItemCategoryID;
			}
			set
			{
				if ((this._ItemCategoryID != value))
				{
					this.OnItemCategoryIDChanging(value);
					this.SendPropertyChanging();
					this._ItemCategoryID = value;
					this.SendPropertyChanged("ItemCategoryID");
					this.OnItemCategoryIDChanged();
				}
			}
		}
		
		/// <summary>
		/// The column is TinyInt NOT NULL and the field a byte, so values run 0 to 255 and a new
		/// item carries 0 unless set.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemStatus", DbType="TinyInt NOT NULL")]
		public byte ItemStatus
		{
			get
			{
				return this._ItemStatus;
			}
			set
			{
				if ((this._ItemStatus != value))
				{
					this.OnItemStatusChanging(value);
					this.SendPropertyChanging();
					this._ItemStatus = value;
					this.SendPropertyChanged("ItemStatus");
					this.OnItemStatusChanged();
				}
			}
		}
		
		/// <summary>
		/// Unlike ItemStatus this column may be null; nothing in this class copies one status into
		/// the other.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IngestedItemStatus", DbType="TinyInt")]
		public System.Nullable<byte> IngestedItemStatus
		{
			get
			{
				return this._IngestedItemStatus;
			}
			set
			{
				if ((this._IngestedItemStatus != value))
				{
					this.OnIngestedItemStatusChanging(value);
					this.SendPropertyChanging();
					this._IngestedItemStatus = value;
					this.SendPropertyChanged("IngestedItemStatus");
					this.OnIngestedItemStatusChanged();
				}
			}
		}
		
		/// <summary>
		/// Held as a plain nullable value; no association is declared on it here, so no related
		/// object is loaded from it.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_PickListRef", DbType="BigInt")]
		public System.Nullable<long> PickListRef
		{
			get
			{
				return this._PickListRef;
			}
			set
			{
				if ((this._PickListRef != value))
				{
					this.OnPickListRefChanging(value);
					this.SendPropertyChanging();
					this._PickListRef = value;
					this.SendPropertyChanged("PickListRef");
					this.OnPickListRefChanged();
				}
			}
		}
		
		/// <summary>
		/// Strings compare by value with !=, so assigning a different string instance with the same
		/// characters is ignored. The setter does not check length; the VarChar(15) limit exists
		/// only in the mapping and the database column.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AuxOnUs", DbType="VarChar(15)")]
		public string AuxOnUs
		{
			get
			{
				return this._AuxOnUs;
			}
			set
			{
				if ((this._AuxOnUs != value))
				{
					this.OnAuxOnUsChanging(value);
					this.SendPropertyChanging();
					this._AuxOnUs = value;
					this.SendPropertyChanged("AuxOnUs");
					this.OnAuxOnUsChanged();
				}
			}
		}
		
		/// <summary>
		/// Declared as VarChar(1) yet typed as string, so the property accepts text of any length
		/// or null; only one character fits the column.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EPC", DbType="VarChar(1)")]
		public string EPC
		{
			get
			{
				return this._EPC;
			}
			set
			{
				if ((this._EPC != value))
				{
					this.OnEPCChanging(value);
					this.SendPropertyChanging();
					this._EPC = value;
					this.SendPropertyChanged("EPC");
					this.OnEPCChanged();
				}
			}
		}
		
		/// <summary>
		/// Mapped as VarChar(8), one character narrower than ManualReturnRoutingNum's VarChar(9);
		/// the two are separate columns and neither setter touches the other.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RoutingNum", DbType="VarChar(8)")]
		public string RoutingNum
		{
			get
			{
				return this._RoutingNum;
			}
			set
			{
				if ((this._RoutingNum != value))
				{
					this.OnRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._RoutingNum = value;
					this.SendPropertyChanged("RoutingNum");
					this.OnRoutingNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CheckDigit", DbType="VarChar(1)")]
		public string CheckDigit
		{
			get
			{
				return this._CheckDigit;
			}
			set
			{
				if ((this._CheckDigit != value))
				{
					this.OnCheckDigitChanging(value);
					this.SendPropertyChanging();
					this._CheckDigit = value;
					this.SendPropertyChanged("CheckDigit");
					this.OnCheckDigitChanged();
				}
			}
		}
		
		/// <summary>
		/// OnUs is its own VarChar(20) column; the six OnUsField columns below are stored
		/// separately and nothing in this class splits OnUs into them or joins them back.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUs", DbType="VarChar(20)")]
		public string OnUs
		{
			get
			{
				return this._OnUs;
			}
			set
			{
				if ((this._OnUs != value))
				{
					this.OnOnUsChanging(value);
					this.SendPropertyChanging();
					this._OnUs = value;
					this.SendPropertyChanged("OnUs");
					this.OnOnUsChanged();
				}
			}
		}
		
		/// <summary>
		/// Maps a nullable decimal to a Money column; null means no amount is stored, which differs
		/// from an amount of 0 and is treated as a change when replaced by 0.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemAmt", DbType="Money")]
		public System.Nullable<decimal> ItemAmt
		{
			get
			{
				return this._ItemAmt;
			}
			set
			{
				if ((this._ItemAmt != value))
				{
					this.OnItemAmtChanging(value);
					this.SendPropertyChanging();
					this._ItemAmt = value;
					this.SendPropertyChanged("ItemAmt");
					this.OnItemAmtChanged();
				}
			}
		}
		
		/// <summary>
		/// SequenceNum is text, and IXSequenceNum further down is a separate nullable BigInt;
		/// setting one does not change the other.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_SequenceNum", DbType="VarChar(15)")]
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
					this.OnSequenceNumChanging(value);
					this.SendPropertyChanging();
					this._SequenceNum = value;
					this.SendPropertyChanged("SequenceNum");
					this.OnSequenceNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DocTypeIndicator", DbType="VarChar(1)")]
		public string DocTypeIndicator
		{
			get
			{
				return this._DocTypeIndicator;
			}
			set
			{
				if ((this._DocTypeIndicator != value))
				{
					this.OnDocTypeIndicatorChanging(value);
					this.SendPropertyChanging();
					this._DocTypeIndicator = value;
					this.SendPropertyChanged("DocTypeIndicator");
					this.OnDocTypeIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnAcceptIndicator", DbType="VarChar(1)")]
		public string ReturnAcceptIndicator
		{
			get
			{
				return this._ReturnAcceptIndicator;
			}
			set
			{
				if ((this._ReturnAcceptIndicator != value))
				{
					this.OnReturnAcceptIndicatorChanging(value);
					this.SendPropertyChanging();
					this._ReturnAcceptIndicator = value;
					this.SendPropertyChanged("ReturnAcceptIndicator");
					this.OnReturnAcceptIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_MICRValidIndicator", DbType="VarChar(1)")]
		public string MICRValidIndicator
		{
			get
			{
				return this._MICRValidIndicator;
			}
			set
			{
				if ((this._MICRValidIndicator != value))
				{
					this.OnMICRValidIndicatorChanging(value);
					this.SendPropertyChanging();
					this._MICRValidIndicator = value;
					this.SendPropertyChanged("MICRValidIndicator");
					this.OnMICRValidIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDIndicator", DbType="VarChar(1)")]
		public string BOFDIndicator
		{
			get
			{
				return this._BOFDIndicator;
			}
			set
			{
				if ((this._BOFDIndicator != value))
				{
					this.OnBOFDIndicatorChanging(value);
					this.SendPropertyChanging();
					this._BOFDIndicator = value;
					this.SendPropertyChanged("BOFDIndicator");
					this.OnBOFDIndicatorChanged();
				}
			}
		}
		
		/// <summary>
		/// Stored exactly as assigned: nothing here keeps it in step with how many entries
		/// _X937_28_AddendumCs or _X937_26_AddendumAs hold, and the byte type caps it at 255.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RecAddendumCount", DbType="TinyInt")]
		public System.Nullable<byte> RecAddendumCount
		{
			get
			{
				return this._RecAddendumCount;
			}
			set
			{
				if ((this._RecAddendumCount != value))
				{
					this.OnRecAddendumCountChanging(value);
					this.SendPropertyChanging();
					this._RecAddendumCount = value;
					this.SendPropertyChanged("RecAddendumCount");
					this.OnRecAddendumCountChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CorrectionIndicator", DbType="VarChar(1)")]
		public string CorrectionIndicator
		{
			get
			{
				return this._CorrectionIndicator;
			}
			set
			{
				if ((this._CorrectionIndicator != value))
				{
					this.OnCorrectionIndicatorChanging(value);
					this.SendPropertyChanging();
					this._CorrectionIndicator = value;
					this.SendPropertyChanged("CorrectionIndicator");
					this.OnCorrectionIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ArchiveTypeIndicator", DbType="VarChar(1)")]
		public string ArchiveTypeIndicator
		{
			get
			{
				return this._ArchiveTypeIndicator;
			}
			set
			{
				if ((this._ArchiveTypeIndicator != value))
				{
					this.OnArchiveTypeIndicatorChanging(value);
					this.SendPropertyChanging();
					this._ArchiveTypeIndicator = value;
					this.SendPropertyChanged("ArchiveTypeIndicator");
					this.OnArchiveTypeIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField1", DbType="VarChar(20)")]
		public string OnUsField1
		{
			get
			{
				return this._OnUsField1;
			}
			set
			{
				if ((this._OnUsField1 != value))
				{
					this.OnOnUsField1Changing(value);
					this.SendPropertyChanging();
					this._OnUsField1 = value;
					this.SendPropertyChanged("OnUsField1");
					this.OnOnUsField1Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField2", DbType="VarChar(20)")]
		public string OnUsField2
		{
			get
			{
				return this._OnUsField2;
			}
			set
			{
				if ((this._OnUsField2 != value))
				{
					this.OnOnUsField2Changing(value);
					this.SendPropertyChanging();
					this._OnUsField2 = value;
					this.SendPropertyChanged("OnUsField2");
					this.OnOnUsField2Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField3", DbType="VarChar(20)")]
		public string OnUsField3
		{
			get
			{
				return this._OnUsField3;
			}
			set
			{
				if ((this._OnUsField3 != value))
				{
					this.OnOnUsField3Changing(value);
					this.SendPropertyChanging();
					this._OnUsField3 = value;
					this.SendPropertyChanged("OnUsField3");
					this.OnOnUsField3Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField4", DbType="VarChar(20)")]
		public string OnUsField4
		{
			get
			{
				return this._OnUsField4;
			}
			set
			{
				if ((this._OnUsField4 != value))
				{
					this.OnOnUsField4Changing(value);
					this.SendPropertyChanging();
					this._OnUsField4 = value;
					this.SendPropertyChanged("OnUsField4");
					this.OnOnUsField4Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField5", DbType="VarChar(20)")]
		public string OnUsField5
		{
			get
			{
				return this._OnUsField5;
			}
			set
			{
				if ((this._OnUsField5 != value))
				{
					this.OnOnUsField5Changing(value);
					this.SendPropertyChanging();
					this._OnUsField5 = value;
					this.SendPropertyChanged("OnUsField5");
					this.OnOnUsField5Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_OnUsField6", DbType="VarChar(20)")]
		public string OnUsField6
		{
			get
			{
				return this._OnUsField6;
			}
			set
			{
				if ((this._OnUsField6 != value))
				{
					this.OnOnUsField6Changing(value);
					this.SendPropertyChanging();
					this._OnUsField6 = value;
					this.SendPropertyChanged("OnUsField6");
					this.OnOnUsField6Changed();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_MarkedForReturnReason", DbType="VarChar(1)")]
		public string MarkedForReturnReason
		{
			get
			{
				return this._MarkedForReturnReason;
			}
			set
			{
				if ((this._MarkedForReturnReason != value))
				{
					this.OnMarkedForReturnReasonChanging(value);
					this.SendPropertyChanging();
					this._MarkedForReturnReason = value;
					this.SendPropertyChanged("MarkedForReturnReason");
					this.OnMarkedForReturnReasonChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AccountNum", DbType="VarChar(20)")]
		public string AccountNum
		{
			get
			{
				return this._AccountNum;
			}
			set
			{
				if ((this._AccountNum != value))
				{
					this.OnAccountNumChanging(value);
					this.SendPropertyChanging();
					this._AccountNum = value;
					this.SendPropertyChanged("AccountNum");
					this.OnAccountNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CheckNum", DbType="VarChar(15)")]
		public string CheckNum
		{
			get
			{
				return this._CheckNum;
			}
			set
			{
				if ((this._CheckNum != value))
				{
					this.OnCheckNumChanging(value);
					this.SendPropertyChanging();
					this._CheckNum = value;
					this.SendPropertyChanged("CheckNum");
					this.OnCheckNumChanged();
				}
			}
		}
		
		/// <summary>
		/// A Bit column read as bool?, so it has three states: true, false and null, where null
		/// means no value was recorded rather than false.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsImageDuplicate", DbType="Bit")]
		public System.Nullable<bool> IsImageDuplicate
		{
			get
			{
				return this._IsImageDuplicate;
			}
			set
			{
				if ((this._IsImageDuplicate != value))
				{
					this.OnIsImageDuplicateChanging(value);
					this.SendPropertyChanging();
					this._IsImageDuplicate = value;
					this.SendPropertyChanged("IsImageDuplicate");
					this.OnIsImageDuplicateChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsMicrDuplicate", DbType="Bit")]
		public System.Nullable<bool> IsMicrDuplicate
		{
			get
			{
				return this._IsMicrDuplicate;
			}
			set
			{
				if ((this._IsMicrDuplicate != value))
				{
					this.OnIsMicrDuplicateChanging(value);
					this.SendPropertyChanging();
					this._IsMicrDuplicate = value;
					this.SendPropertyChanged("IsMicrDuplicate");
					this.OnIsMicrDuplicateChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ManualReturnRoutingNum", DbType="VarChar(9)")]
		public string ManualReturnRoutingNum
		{
			get
			{
				return this._ManualReturnRoutingNum;
			}
			set
			{
				if ((this._ManualReturnRoutingNum != value))
				{
					this.OnManualReturnRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._ManualReturnRoutingNum = value;
					this.SendPropertyChanged("ManualReturnRoutingNum");
					this.OnManualReturnRoutingNumChanged();
				}
			}
		}
		
		/// <summary>
		/// Null and 0 are distinct values here, and the lifted comparison treats a move between
		/// them as a real change that raises both events.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnError", DbType="TinyInt")]
		public System.Nullable<byte> ReturnError
		{
			get
			{
				return this._ReturnError;
			}
			set
			{
				if ((this._ReturnError != value))
				{
					this.OnReturnErrorChanging(value);
					this.SendPropertyChanging();
					this._ReturnError = value;
					this.SendPropertyChanged("ReturnError");
					this.OnReturnErrorChanged();
				}
			}
		}
		
		/// <summary>
		/// The IX columns are nullable BigInt values set on their own; nothing in this class
		/// derives IXRoutingNum from RoutingNum or any other IX value from its text counterpart.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXRoutingNum", DbType="BigInt")]
		public System.Nullable<long> IXRoutingNum
		{
			get
			{
				return this._IXRoutingNum;
			}
			set
			{
				if ((this._IXRoutingNum != value))
				{
					this.OnIXRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._IXRoutingNum = value;
					this.SendPropertyChanged("IXRoutingNum");
					this.OnIXRoutingNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXAccountNum", DbType="BigInt")]
		public System.Nullable<long> IXAccountNum
		{
			get
			{
				return this._IXAccountNum;
			}
			set
			{
				if ((this._IXAccountNum != value))
				{
					this.OnIXAccountNumChanging(value);
					this.SendPropertyChanging();
					this._IXAccountNum = value;
					this.SendPropertyChanged("IXAccountNum");
					this.OnIXAccountNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXCheckNum", DbType="BigInt")]
		public System.Nullable<long> IXCheckNum
		{
			get
			{
				return this._IXCheckNum;
			}
			set
			{
				if ((this._IXCheckNum != value))
				{
					this.OnIXCheckNumChanging(value);
					this.SendPropertyChanging();
					this._IXCheckNum = value;
					this.SendPropertyChanged("IXCheckNum");
					this.OnIXCheckNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXAuxOnUs", DbType="BigInt")]
		public System.Nullable<long> IXAuxOnUs
		{
			get
			{
				return this._IXAuxOnUs;
			}
			set
			{
				if ((this._IXAuxOnUs != value))
				{
					this.OnIXAuxOnUsChanging(value);
					this.SendPropertyChanging();
					this._IXAuxOnUs = value;
					this.SendPropertyChanged("IXAuxOnUs");
					this.OnIXAuxOnUsChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXOnUs", DbType="BigInt")]
		public System.Nullable<long> IXOnUs
		{
			get
			{
				return this._IXOnUs;
			}
			set
			{
				if ((this._IXOnUs != value))
				{
					this.OnIXOnUsChanging(value);
					this.SendPropertyChanging();
					this._IXOnUs = value;
					this.SendPropertyChanged("IXOnUs");
					this.OnIXOnUsChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IXSequenceNum", DbType="BigInt")]
		public System.Nullable<long> IXSequenceNum
		{
			get
			{
				return this._IXSequenceNum;
			}
			set
			{
				if ((this._IXSequenceNum != value))
				{
					this.OnIXSequenceNumChanging(value);
					this.SendPropertyChanging();
					this._IXSequenceNum = value;
					this.SendPropertyChanged("IXSequenceNum");
					this.OnIXSequenceNumChanged();
				}
			}
		}
		
		/// <summary>
		/// Front and rear image data are each described by an index and a length in separate
		/// columns; the setters accept them independently, so nothing here requires both of a pair
		/// to be set or checks that a length is positive.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FrontImageDataIndex", DbType="BigInt")]
		public System.Nullable<long> FrontImageDataIndex
		{
			get
			{
				return this._FrontImageDataIndex;
			}
			set
			{
				if ((this._FrontImageDataIndex != value))
				{
					this.OnFrontImageDataIndexChanging(value);
					this.SendPropertyChanging();
					this._FrontImageDataIndex = value;
					this.SendPropertyChanged("FrontImageDataIndex");
					this.OnFrontImageDataIndexChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FrontImageDataLength", DbType="Int")]
		public System.Nullable<int> FrontImageDataLength
		{
			get
			{
				return this._FrontImageDataLength;
			}
			set
			{
				if ((this._FrontImageDataLength != value))
				{
					this.OnFrontImageDataLengthChanging(value);
					this.SendPropertyChanging();
					this._FrontImageDataLength = value;
					this.SendPropertyChanged("FrontImageDataLength");
					this.OnFrontImageDataLengthChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RearImageDataIndex", DbType="BigInt")]
		public System.Nullable<long> RearImageDataIndex
		{
			get
			{
				return this._RearImageDataIndex;
			}
			set
			{
				if ((this._RearImageDataIndex != value))
				{
					this.OnRearImageDataIndexChanging(value);
					this.SendPropertyChanging();
					this._RearImageDataIndex = value;
					this.SendPropertyChanged("RearImageDataIndex");
					this.OnRearImageDataIndexChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RearImageDataLength", DbType="Int")]
		public System.Nullable<int> RearImageDataLength
		{
			get
			{
				return this._RearImageDataLength;
			}
			set
			{
				if ((this._RearImageDataLength != value))
				{
					this.OnRearImageDataLengthChanging(value);
					this.SendPropertyChanging();
					this._RearImageDataLength = value;
					this.SendPropertyChanged("RearImageDataLength");
					this.OnRearImageDataLengthChanged();
				}
			}
		}
		
		/// <summary>
		/// LastUpdated only changes when assigned; neither the column setters nor the association
		/// setters in this class update it.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_LastUpdated", DbType="DateTime")]
		public System.Nullable<System.DateTime> LastUpdated
		{
			get
			{
				return this._LastUpdated;
			}
			set
			{
				if ((this._LastUpdated != value))
				{
					this.OnLastUpdatedChanging(value);
					this.SendPropertyChanging();
					this._LastUpdated = value;
					this.SendPropertyChanged("LastUpdated");
					this.OnLastUpdatedChanged();
				}
			}
		}
		
		/// <summary>
		/// A one-to-many link where this item is the parent: child _X937_28_AddendumC rows are
		/// matched on their ItemID equal to this item's ItemID, and since IsForeignKey is not set
		/// the key lives on the child side.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_25_Item__X937_28_AddendumC", Storage="__X937_28_AddendumCs", ThisKey="ItemID", OtherKey="ItemID")]
		public EntitySet<_X937_28_AddendumC> _X937_28_AddendumCs
		{
			get
			{
				return this.__X937_28_AddendumCs;
			}
			set
			{
				// Assign keeps the same EntitySet and replaces its contents with the given
				// entities, so the detach callback runs for entities removed and the attach
				// callback for entities added.
				this.__X937_28_AddendumCs.Assign(value);
			}
		}
		
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_25_Item__X937_26_AddendumA", Storage="__X937_26_AddendumAs", ThisKey="ItemID", OtherKey="ItemID")]
		public EntitySet<_X937_26_AddendumA> _X937_26_AddendumAs
		{
			get
			{
				return this.__X937_26_AddendumAs;
			}
			set
			{
				// Same replacement path as the other collection, using the _X937_26_AddendumA
				// attach and detach callbacks.
				this.__X937_26_AddendumAs.Assign(value);
			}
		}
		
		/// <summary>
		/// The foreign-key side of the bundle relationship: this item's BundleID must match the
		/// bundle's BundleID, and setting this property is the way to change the bundle once the
		/// reference has a value.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_20_Bundle__X937_25_Item", Storage="__X937_20_Bundle", ThisKey="BundleID", OtherKey="BundleID", IsForeignKey=true)]
		public _X937_20_Bundle _X937_20_Bundle
		{
			get
			{
				// Reading Entity may load the bundle on demand when a DataContext has supplied a
				// deferred source, after which HasLoadedOrAssignedValue is true and BundleID can
				// no longer be set directly.
				return this.__X937_20_Bundle.Entity;
			}
			set
			{
				_X937_20_Bundle previousValue = this.__X937_20_Bundle.Entity;
				// The second test lets an assignment through even when the new value equals the
				// current one, as long as nothing was loaded or assigned yet; for a new item with
				// BundleID 5 and no reference, assigning null still runs the body, sets BundleID
				// to 0 and marks the reference as assigned.
				if (((previousValue != value) 
							|| (this.__X937_20_Bundle.HasLoadedOrAssignedValue == false)))
				{
					this.SendPropertyChanging();
					if ((previousValue != null))
					{
						// The reference is cleared before the item is removed from the old
						// bundle's collection, so if that removal re-enters this setter with null
						// it finds nothing left to change and the two sides do not recurse.
						this.__X937_20_Bundle.Entity = null;
						previousValue._X937_25_Items.Remove(this);
					}
					// The new bundle is stored before this item is added to its collection, so a
					// re-entrant call with the same bundle sees previousValue equal to value and,
					// with the reference now marked assigned, does nothing.
					this.__X937_20_Bundle.Entity = value;
					if ((value != null))
					{
						value._X937_25_Items.Add(this);
						// The key is written to the field, not through BundleID, because that
						// setter would throw now that the reference holds a value; as a result no
						// BundleID events fire, only the _X937_20_Bundle ones. For a bundle whose
						// BundleID is 42, this item's BundleID becomes 42.
						this._BundleID = value.BundleID;
					}
					else
					{
						// Clearing the bundle sets BundleID to 0, the default for long, since the
						// column is non-nullable and there is no null key to store.
						this._BundleID = default(long);
					}
					this.SendPropertyChanged("_X937_20_Bundle");
				}
			}
		}
		
		/// <summary>
		/// Raised before any column, association or collection change, always with an empty
		/// property name taken from emptyChangingEventArgs.
		/// </summary>
		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// Being protected virtual, a subclass can override it; when nothing subscribes the method
		/// does nothing.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		/// <summary>
		/// Unlike the changing event, each call allocates fresh arguments carrying the name of the
		/// property that changed, such as "ItemID" or "_X937_20_Bundle".
		/// </summary>
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		
		/// <summary>
		/// Run by the EntitySet when an AddendumC is added; raising PropertyChanging first lets
		/// tracking register this item as changing, then the child's own reference is pointed at
		/// this item so both sides agree.
		/// </summary>
		private void attach__X937_28_AddendumCs(_X937_28_AddendumC entity)
		{
			this.SendPropertyChanging();
			entity._X937_25_Item = this;
		}
		
		/// <summary>
		/// Run by the EntitySet when an AddendumC is removed; the child's item reference is set to
		/// null so it no longer points at this item.
		/// </summary>
		private void detach__X937_28_AddendumCs(_X937_28_AddendumC entity)
		{
			this.SendPropertyChanging();
			entity._X937_25_Item = null;
		}
		
		/// <summary>
		/// The same pair of steps for AddendumA entries, run by the other EntitySet.
		/// </summary>
		private void attach__X937_26_AddendumAs(_X937_26_AddendumA entity)
		{
			this.SendPropertyChanging();
			entity._X937_25_Item = this;
		}
		
		private void detach__X937_26_AddendumAs(_X937_26_AddendumA entity)
		{
			this.SendPropertyChanging();
			entity._X937_25_Item = null;
		}

		/// <summary>
		/// Partial hooks: any part of this partial class may implement them, and when none does,
		/// every call to them in this file has no effect.
		/// </summary>
		partial void OnCreated();

		/// <summary>
		/// Each column has a Changing hook that receives the proposed value before it is stored and
		/// an argument-free Changed hook that runs after PropertyChanged; a Changing hook that
		/// throws leaves the field unchanged and raises no events.
		/// </summary>
		partial void OnItemIDChanging(long value);
		partial void OnItemIDChanged();
		partial void OnBundleIDChanging(long value);
		partial void OnBundleIDChanged();
		partial void OnUserIDChanging(int value);
		partial void OnUserIDChanged();
		partial void OnItemCategoryIDChanging(int? value);
		partial void OnItemCategoryIDChanged();
		partial void OnItemStatusChanging(byte value);
		partial void OnItemStatusChanged();
		partial void OnIngestedItemStatusChanging(byte? value);
		partial void OnIngestedItemStatusChanged();
		partial void OnPickListRefChanging(long? value);
		partial void OnPickListRefChanged();
		partial void OnAuxOnUsChanging(string value);
		partial void OnAuxOnUsChanged();
		partial void OnEPCChanging(string value);
		partial void OnEPCChanged();
		partial void OnRoutingNumChanging(string value);
		partial void OnRoutingNumChanged();
		partial void OnCheckDigitChanging(string value);
		partial void OnCheckDigitChanged();
		partial void OnOnUsChanging(string value);
		partial void OnOnUsChanged();
		partial void OnItemAmtChanging(decimal? value);
		partial void OnItemAmtChanged();
		partial void OnSequenceNumChanging(string value);
		partial void OnSequenceNumChanged();
		partial void OnDocTypeIndicatorChanging(string value);
		partial void OnDocTypeIndicatorChanged();
		partial void OnReturnAcceptIndicatorChanging(string value);
		partial void OnReturnAcceptIndicatorChanged();
		partial void OnMICRValidIndicatorChanging(string value);
		partial void OnMICRValidIndicatorChanged();
		partial void OnBOFDIndicatorChanging(string value);
		partial void OnBOFDIndicatorChanged();
		partial void OnRecAddendumCountChanging(byte? value);
		partial void OnRecAddendumCountChanged();
		partial void OnCorrectionIndicatorChanging(string value);
		partial void OnCorrectionIndicatorChanged();
		partial void OnArchiveTypeIndicatorChanging(string value);
		partial void OnArchiveTypeIndicatorChanged();
		partial void OnOnUsField1Changing(string value);
		partial void OnOnUsField1Changed();
		partial void OnOnUsField2Changing(string value);
		partial void OnOnUsField2Changed();
		partial void OnOnUsField3Changing(string value);
		partial void OnOnUsField3Changed();
		partial void OnOnUsField4Changing(string value);
		partial void OnOnUsField4Changed();
		partial void OnOnUsField5Changing(string value);
		partial void OnOnUsField5Changed();
		partial void OnOnUsField6Changing(string value);
		partial void OnOnUsField6Changed();
		partial void OnMarkedForReturnReasonChanging(string value);
		partial void OnMarkedForReturnReasonChanged();
		partial void OnAccountNumChanging(string value);
		partial void OnAccountNumChanged();
		partial void OnCheckNumChanging(string value);
		partial void OnCheckNumChanged();
		partial void OnIsImageDuplicateChanging(bool? value);
		partial void OnIsImageDuplicateChanged();
		partial void OnIsMicrDuplicateChanging(bool? value);
		partial void OnIsMicrDuplicateChanged();
		partial void OnManualReturnRoutingNumChanging(string value);
		partial void OnManualReturnRoutingNumChanged();
		partial void OnReturnErrorChanging(byte? value);
		partial void OnReturnErrorChanged();
		partial void OnIXRoutingNumChanging(long? value);
		partial void OnIXRoutingNumChanged();
		partial void OnIXAccountNumChanging(long? value);
		partial void OnIXAccountNumChanged();
		partial void OnIXCheckNumChanging(long? value);
		partial void OnIXCheckNumChanged();
		partial void OnIXAuxOnUsChanging(long? value);
		partial void OnIXAuxOnUsChanged();
		partial void OnIXOnUsChanging(long? value);
		partial void OnIXOnUsChanged();
		partial void OnIXSequenceNumChanging(long? value);
		partial void OnIXSequenceNumChanged();
		partial void OnFrontImageDataIndexChanging(long? value);
		partial void OnFrontImageDataIndexChanged();
		partial void OnFrontImageDataLengthChanging(int? value);
		partial void OnFrontImageDataLengthChanged();
		partial void OnRearImageDataIndexChanging(long? value);
		partial void OnRearImageDataIndexChanged();
		partial void OnRearImageDataLengthChanging(int? value);
		partial void OnRearImageDataLengthChanged();
		/// <summary>
		/// The LastUpdated hook takes System.Nullable&lt;System.DateTime&gt;, the same type as the
		/// DateTime? held by the property.
		/// </summary>
		partial void OnLastUpdatedChanging(System.Nullable<System.DateTime> value);
		partial void OnLastUpdatedChanged();
	}
}
#pragma warning restore 1591
