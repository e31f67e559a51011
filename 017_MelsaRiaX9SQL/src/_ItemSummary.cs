/*
 * Maps one row of the _ItemSummary table to an object that LINQ to SQL can read, track and write
 * back: item counts and money totals, plus a link to a parent _X937_01_File row. Every column
 * property uses the same setter pattern: it does nothing when the value is unchanged; otherwise it
 * raises PropertyChanging, stores the field and raises PropertyChanged with the property name,
 * which is how a DataContext learns the row is dirty. FileID and the _X937_01_File association
 * share the _FileID field, and the association setter keeps both sides of the parent-child link in
 * step. No member here computes the counts or totals; they come from the database or from callers.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Data;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.ComponentModel;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// DataContext reads this mapping to target dbo.[_ItemSummary]. Both change-notification
	/// interfaces are implemented so the context can copy a row's original values only when a
	/// change is announced, rather than keeping a copy of every loaded row.
	/// </summary>
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_ItemSummary]")]
	public class _ItemSummary : INotifyPropertyChanging, INotifyPropertyChanged
	{
		
		/// <summary>
		/// One static instance is shared by every object and every property. The changing event
		/// carries no property name, so one args object avoids an allocation per set, and listeners
		/// must not rely on its PropertyName, which is empty.
		/// </summary>
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		/// <summary>
		/// Filled by the database on insert; see the SummaryID mapping.
		/// </summary>
		private long _SummaryID;
		
		/// <summary>
		/// Holds the parent file key. It is written by the FileID setter and by the _X937_01_File
		/// association setter, which copies the parent's FileID or resets it to 0.
		/// </summary>
		private long _FileID;
		
		private short _GroupBy;
		
		private long _GroupID;
		
		/// <summary>
		/// The only reference-typed column field; null stands for NULL in the nullable VarChar(20)
		/// column.
		/// </summary>
		private string _GroupAltID;
		
		private short _CalcStatus;
		
		/// <summary>
		/// Starts as DateTime.MinValue, which lies below the SmallDateTime range that begins in
		/// 1900, so a value has to be assigned before the row is inserted.
		/// </summary>
		private System.DateTime _CalcDttm;
		
		private bool _IsReturnFile;
		
		private int _NumItems;
		
		private int _NumBundles;
		
		private int _NumCashLetters;
		
		private int _NumFiles;
		
		/// <summary>
		/// From here on, the Int and Money columns allow NULL, so their fields are nullable and a
		/// NULL column reads back as null rather than 0.
		/// </summary>
		private System.Nullable<int> _NumItemsMarkedForReturn;
		
		private System.Nullable<int> _NumItemsReturned;
		
		private System.Nullable<int> _NumDuplicateitemsDetected;
		
		private System.Nullable<int> _NumDuplicateItemsMarkedForReturn;
		
		private System.Nullable<int> _NumDuplicateItemsReturned;
		
		private System.Nullable<decimal> _TotalItemAmount;
		
		private System.Nullable<decimal> _TotalReturnedItemAmount;
		
		private System.Nullable<decimal> _TotalMarkedForReturnItemAmount;
		
		private System.Nullable<decimal> _TotalDuplicateItemAmount;
		
		private System.Nullable<int> _NumItemsWaitingReview;
		
		private System.Nullable<decimal> _TotalWaitingReviewItemAmount;
		
		private System.Nullable<int> _NumItemsIncomplete;
		
		private System.Nullable<decimal> _TotalIncompleteItemAmount;
		
		private System.Nullable<int> _NumItemsComplete;
		
		private System.Nullable<decimal> _TotalCompleteItemAmount;
		
		private System.Nullable<int> _NumItemsMatchedWithSeqNum;
		
		private System.Nullable<decimal> _TotalMatchedWithSeqNumItemAmount;
		
		private System.Nullable<int> _NumItemsMatchedWithFullMicr;
		
		private System.Nullable<decimal> _TotalMatchedWithFullMicrItemAmount;
		
		private System.Nullable<int> _NumItemsMatchedWithPartialMicr;
		
		private System.Nullable<decimal> _TotalMatchedWithPartialMicrItemAmount;
		
		private System.Nullable<int> _NumItemsMatchedWithImage;
		
		private System.Nullable<decimal> _TotalMatchedWithImageItemAmount;
		
		private System.Nullable<int> _NumItemsUnmatched;
		
		private System.Nullable<decimal> _TotalUnmatchedItemAmount;
		
		private System.Nullable<int> _NumItemsDuplicateSuspectWaitingReview;
		
		private System.Nullable<int> _NumItemsMicrSuspectWaitingReview;
		
		private System.Nullable<int> _NumItemsAmountSuspectWaitingReview;
		
		private System.Nullable<int> _NumItemsIqaSuspectWaitingReview;
		
		private System.Nullable<int> _NumItemsBofdSuspectWaitingReview;
		
		/// <summary>
		/// Reference to the parent file row. Its HasLoadedOrAssignedValue flag decides whether
		/// FileID may still be changed directly.
		/// </summary>
		private EntityRef<_X937_01_File> __X937_01_File;
		
		public _ItemSummary()
		{
			// Resetting the EntityRef to its default leaves the parent neither loaded nor
			// assigned, so FileID can be set freely on a new object until the association is
			// touched.
			this.__X937_01_File = default(EntityRef<_X937_01_File>);
		}
		
		/// <summary>
		/// IsDbGenerated with AutoSync.OnInsert means the IDENTITY value is read back into
		/// _SummaryID after SubmitChanges inserts the row, and a value set here before the insert
		/// is not sent. As the primary key, it identifies the row for later updates and deletes.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_SummaryID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long SummaryID
		{
			get
			{
				return this._SummaryID;
			}
			set
			{
				// This equality guard is repeated in every setter: assigning the current value
				// raises no events, so the entity is not marked as changed.
				if ((this._SummaryID != value))
				{
					// Changing must fire before the field is written so a tracking context can
					// copy the original values first; firing it afterwards would record the new
					// value as the original.
					this.SendPropertyChanging();
					this._SummaryID = value;
					// Unlike the changing event, the changed event names the property.
					this.SendPropertyChanged("SummaryID");
				}
			}
		}
		
		/// <summary>
		/// Foreign key to the parent file row. The column is NOT NULL, so a summary with no parent
		/// holds 0.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileID", DbType="BigInt NOT NULL")]
		public long FileID
		{
			get
			{
				return this._FileID;
			}
			set
			{
				if ((this._FileID != value))
				{
					// Once the parent has been loaded or assigned, the association owns the key,
					// and changing it here would let _FileID disagree with the parent object, so
					// the setter throws and callers must assign _X937_01_File instead. Example:
					// after setting _X937_01_File to a file whose FileID is 7, setting FileID to 8
					// throws, while setting it to 7 is a no-op because the equality check comes
					// first.
					if (this.__X937_01_File.HasLoadedOrAssignedValue)
					{
						throw new System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.SendPropertyChanging();
					this._FileID = value;
					this.SendPropertyChanged("FileID");
				}
			}
		}
		
		/// <summary>
		/// Both group columns are NOT NULL, so a new object holds 0 in each until one is assigned.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_GroupBy", DbType="SmallInt NOT NULL")]
		public short GroupBy
		{
			get
			{
				return this._GroupBy;
			}
			set
			{
				if ((this._GroupBy != value))
				{
					this.SendPropertyChanging();
					this._GroupBy = value;
					this.SendPropertyChanged("GroupBy");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_GroupID", DbType="BigInt NOT NULL")]
		public long GroupID
		{
			get
			{
				return this._GroupID;
			}
			set
			{
				if ((this._GroupID != value))
				{
					this.SendPropertyChanging();
					this._GroupID = value;
					this.SendPropertyChanged("GroupID");
				}
			}
		}
		
		/// <summary>
		/// The setter accepts a string of any length; the 20-character limit belongs to the column,
		/// not to this code.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_GroupAltID", DbType="VarChar(20)")]
		public string GroupAltID
		{
			get
			{
				return this._GroupAltID;
			}
			set
			{
				// String comparison uses value equality, so assigning an equal string from another
				// source raises no events, while null and any string compare unequal.
				if ((this._GroupAltID != value))
				{
					this.SendPropertyChanging();
					this._GroupAltID = value;
					this.SendPropertyChanged("GroupAltID");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CalcStatus", DbType="SmallInt NOT NULL")]
		public short CalcStatus
		{
			get
			{
				return this._CalcStatus;
			}
			set
			{
				if ((this._CalcStatus != value))
				{
					this.SendPropertyChanging();
					this._CalcStatus = value;
					this.SendPropertyChanged("CalcStatus");
				}
			}
		}
		
		/// <summary>
		/// SmallDateTime stores values only to the minute, so the seconds of an assigned value are
		/// rounded away once the row is saved and read back.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CalcDttm", DbType="SmallDateTime NOT NULL")]
		public System.DateTime CalcDttm
		{
			get
			{
				return this._CalcDttm;
			}
			set
			{
				if ((this._CalcDttm != value))
				{
					this.SendPropertyChanging();
					this._CalcDttm = value;
					this.SendPropertyChanged("CalcDttm");
				}
			}
		}
		
		/// <summary>
		/// Bit NOT NULL maps straight to bool, and false is the value on a new object.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_IsReturnFile", DbType="Bit NOT NULL")]
		public bool IsReturnFile
		{
			get
			{
				return this._IsReturnFile;
			}
			set
			{
				if ((this._IsReturnFile != value))
				{
					this.SendPropertyChanging();
					this._IsReturnFile = value;
					this.SendPropertyChanged("IsReturnFile");
				}
			}
		}
		
		/// <summary>
		/// The four counts NumItems through NumFiles are NOT NULL ints that start at 0 on a new
		/// object, so 0 serves both as a real count and as the unset value.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItems", DbType="Int NOT NULL")]
		public int NumItems
		{
			get
			{
				return this._NumItems;
			}
			set
			{
				if ((this._NumItems != value))
				{
					this.SendPropertyChanging();
					this._NumItems = value;
					this.SendPropertyChanged("NumItems");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumBundles", DbType="Int NOT NULL")]
		public int NumBundles
		{
			get
			{
				return this._NumBundles;
			}
			set
			{
				if ((this._NumBundles != value))
				{
					this.SendPropertyChanging();
					this._NumBundles = value;
					this.SendPropertyChanged("NumBundles");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumCashLetters", DbType="Int NOT NULL")]
		public int NumCashLetters
		{
			get
			{
				return this._NumCashLetters;
			}
			set
			{
				if ((this._NumCashLetters != value))
				{
					this.SendPropertyChanging();
					this._NumCashLetters = value;
					this.SendPropertyChanged("NumCashLetters");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumFiles", DbType="Int NOT NULL")]
		public int NumFiles
		{
			get
			{
				return this._NumFiles;
			}
			set
			{
				if ((this._NumFiles != value))
				{
					this.SendPropertyChanging();
					this._NumFiles = value;
					this.SendPropertyChanged("NumFiles");
				}
			}
		}
		
		/// <summary>
		/// Nullable columns compare with lifted operators: null != 5 is true and null != null is
		/// false. Clearing an already null value therefore raises no events, while any switch
		/// between null and a number does.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMarkedForReturn", DbType="Int")]
		public System.Nullable<int> NumItemsMarkedForReturn
		{
			get
			{
				return this._NumItemsMarkedForReturn;
			}
			set
			{
				if ((this._NumItemsMarkedForReturn != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMarkedForReturn = value;
					this.SendPropertyChanged("NumItemsMarkedForReturn");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsReturned", DbType="Int")]
		public System.Nullable<int> NumItemsReturned
		{
			get
			{
				return this._NumItemsReturned;
			}
			set
			{
				if ((this._NumItemsReturned != value))
				{
					this.SendPropertyChanging();
					this._NumItemsReturned = value;
					this.SendPropertyChanged("NumItemsReturned");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumDuplicateitemsDetected", DbType="Int")]
		public System.Nullable<int> NumDuplicateitemsDetected
		{
			get
			{
				return this._NumDuplicateitemsDetected;
			}
			set
			{
				if ((this._NumDuplicateitemsDetected != value))
				{
					this.SendPropertyChanging();
					this._NumDuplicateitemsDetected = value;
					this.SendPropertyChanged("NumDuplicateitemsDetected");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumDuplicateItemsMarkedForReturn", DbType="Int")]
		public System.Nullable<int> NumDuplicateItemsMarkedForReturn
		{
			get
			{
				return this._NumDuplicateItemsMarkedForReturn;
			}
			set
			{
				if ((this._NumDuplicateItemsMarkedForReturn != value))
				{
					this.SendPropertyChanging();
					this._NumDuplicateItemsMarkedForReturn = value;
					this.SendPropertyChanged("NumDuplicateItemsMarkedForReturn");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumDuplicateItemsReturned", DbType="Int")]
		public System.Nullable<int> NumDuplicateItemsReturned
		{
			get
			{
				return this._NumDuplicateItemsReturned;
			}
			set
			{
				if ((this._NumDuplicateItemsReturned != value))
				{
					this.SendPropertyChanging();
					this._NumDuplicateItemsReturned = value;
					this.SendPropertyChanged("NumDuplicateItemsReturned");
				}
			}
		}
		
		/// <summary>
		/// Money columns map to decimal?, which holds the column's four decimal places exactly,
		/// without the rounding of a binary floating type.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalItemAmount
		{
			get
			{
				return this._TotalItemAmount;
			}
			set
			{
				// Decimal equality compares numeric value and ignores scale, so 5.0m and 5.00m
				// count as equal and assigning one over the other raises no events.
				if ((this._TotalItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalItemAmount = value;
					this.SendPropertyChanged("TotalItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalReturnedItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalReturnedItemAmount
		{
			get
			{
				return this._TotalReturnedItemAmount;
			}
			set
			{
				if ((this._TotalReturnedItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalReturnedItemAmount = value;
					this.SendPropertyChanged("TotalReturnedItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalMarkedForReturnItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalMarkedForReturnItemAmount
		{
			get
			{
				return this._TotalMarkedForReturnItemAmount;
			}
			set
			{
				if ((this._TotalMarkedForReturnItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalMarkedForReturnItemAmount = value;
					this.SendPropertyChanged("TotalMarkedForReturnItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalDuplicateItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalDuplicateItemAmount
		{
			get
			{
				return this._TotalDuplicateItemAmount;
			}
			set
			{
				if ((this._TotalDuplicateItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalDuplicateItemAmount = value;
					this.SendPropertyChanged("TotalDuplicateItemAmount");
				}
			}
		}
		
		/// <summary>
		/// From here, the columns come mostly in pairs: a count, then a Money total for the same
		/// set of items. Nothing in this class checks that a count and its total agree, or that the
		/// parts add up to NumItems.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsWaitingReview
		{
			get
			{
				return this._NumItemsWaitingReview;
			}
			set
			{
				if ((this._NumItemsWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsWaitingReview = value;
					this.SendPropertyChanged("NumItemsWaitingReview");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalWaitingReviewItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalWaitingReviewItemAmount
		{
			get
			{
				return this._TotalWaitingReviewItemAmount;
			}
			set
			{
				if ((this._TotalWaitingReviewItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalWaitingReviewItemAmount = value;
					this.SendPropertyChanged("TotalWaitingReviewItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsIncomplete", DbType="Int")]
		public System.Nullable<int> NumItemsIncomplete
		{
			get
			{
				return this._NumItemsIncomplete;
			}
			set
			{
				if ((this._NumItemsIncomplete != value))
				{
					this.SendPropertyChanging();
					this._NumItemsIncomplete = value;
					this.SendPropertyChanged("NumItemsIncomplete");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalIncompleteItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalIncompleteItemAmount
		{
			get
			{
				return this._TotalIncompleteItemAmount;
			}
			set
			{
				if ((this._TotalIncompleteItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalIncompleteItemAmount = value;
					this.SendPropertyChanged("TotalIncompleteItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsComplete", DbType="Int")]
		public System.Nullable<int> NumItemsComplete
		{
			get
			{
				return this._NumItemsComplete;
			}
			set
			{
				if ((this._NumItemsComplete != value))
				{
					this.SendPropertyChanging();
					this._NumItemsComplete = value;
					this.SendPropertyChanged("NumItemsComplete");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalCompleteItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalCompleteItemAmount
		{
			get
			{
				return this._TotalCompleteItemAmount;
			}
			set
			{
				if ((this._TotalCompleteItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalCompleteItemAmount = value;
					this.SendPropertyChanged("TotalCompleteItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMatchedWithSeqNum", DbType="Int")]
		public System.Nullable<int> NumItemsMatchedWithSeqNum
		{
			get
			{
				return this._NumItemsMatchedWithSeqNum;
			}
			set
			{
				if ((this._NumItemsMatchedWithSeqNum != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMatchedWithSeqNum = value;
					this.SendPropertyChanged("NumItemsMatchedWithSeqNum");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalMatchedWithSeqNumItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalMatchedWithSeqNumItemAmount
		{
			get
			{
				return this._TotalMatchedWithSeqNumItemAmount;
			}
			set
			{
				if ((this._TotalMatchedWithSeqNumItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalMatchedWithSeqNumItemAmount = value;
					this.SendPropertyChanged("TotalMatchedWithSeqNumItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMatchedWithFullMicr", DbType="Int")]
		public System.Nullable<int> NumItemsMatchedWithFullMicr
		{
			get
			{
				return this._NumItemsMatchedWithFullMicr;
			}
			set
			{
				if ((this._NumItemsMatchedWithFullMicr != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMatchedWithFullMicr = value;
					this.SendPropertyChanged("NumItemsMatchedWithFullMicr");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalMatchedWithFullMicrItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalMatchedWithFullMicrItemAmount
		{
			get
			{
				return this._TotalMatchedWithFullMicrItemAmount;
			}
			set
			{
				if ((this._TotalMatchedWithFullMicrItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalMatchedWithFullMicrItemAmount = value;
					this.SendPropertyChanged("TotalMatchedWithFullMicrItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMatchedWithPartialMicr", DbType="Int")]
		public System.Nullable<int> NumItemsMatchedWithPartialMicr
		{
			get
			{
				return this._NumItemsMatchedWithPartialMicr;
			}
			set
			{
				if ((this._NumItemsMatchedWithPartialMicr != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMatchedWithPartialMicr = value;
					this.SendPropertyChanged("NumItemsMatchedWithPartialMicr");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalMatchedWithPartialMicrItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalMatchedWithPartialMicrItemAmount
		{
			get
			{
				return this._TotalMatchedWithPartialMicrItemAmount;
			}
			set
			{
				if ((this._TotalMatchedWithPartialMicrItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalMatchedWithPartialMicrItemAmount = value;
					this.SendPropertyChanged("TotalMatchedWithPartialMicrItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMatchedWithImage", DbType="Int")]
		public System.Nullable<int> NumItemsMatchedWithImage
		{
			get
			{
				return this._NumItemsMatchedWithImage;
			}
			set
			{
				if ((this._NumItemsMatchedWithImage != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMatchedWithImage = value;
					this.SendPropertyChanged("NumItemsMatchedWithImage");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalMatchedWithImageItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalMatchedWithImageItemAmount
		{
			get
			{
				return this._TotalMatchedWithImageItemAmount;
			}
			set
			{
				if ((this._TotalMatchedWithImageItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalMatchedWithImageItemAmount = value;
					this.SendPropertyChanged("TotalMatchedWithImageItemAmount");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsUnmatched", DbType="Int")]
		public System.Nullable<int> NumItemsUnmatched
		{
			get
			{
				return this._NumItemsUnmatched;
			}
			set
			{
				if ((this._NumItemsUnmatched != value))
				{
					this.SendPropertyChanging();
					this._NumItemsUnmatched = value;
					this.SendPropertyChanged("NumItemsUnmatched");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TotalUnmatchedItemAmount", DbType="Money")]
		public System.Nullable<decimal> TotalUnmatchedItemAmount
		{
			get
			{
				return this._TotalUnmatchedItemAmount;
			}
			set
			{
				if ((this._TotalUnmatchedItemAmount != value))
				{
					this.SendPropertyChanging();
					this._TotalUnmatchedItemAmount = value;
					this.SendPropertyChanged("TotalUnmatchedItemAmount");
				}
			}
		}
		
		/// <summary>
		/// The five suspect-review counts that follow have no matching amount columns.
		/// </summary>
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsDuplicateSuspectWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsDuplicateSuspectWaitingReview
		{
			get
			{
				return this._NumItemsDuplicateSuspectWaitingReview;
			}
			set
			{
				if ((this._NumItemsDuplicateSuspectWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsDuplicateSuspectWaitingReview = value;
					this.SendPropertyChanged("NumItemsDuplicateSuspectWaitingReview");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsMicrSuspectWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsMicrSuspectWaitingReview
		{
			get
			{
				return this._NumItemsMicrSuspectWaitingReview;
			}
			set
			{
				if ((this._NumItemsMicrSuspectWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsMicrSuspectWaitingReview = value;
					this.SendPropertyChanged("NumItemsMicrSuspectWaitingReview");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsAmountSuspectWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsAmountSuspectWaitingReview
		{
			get
			{
				return this._NumItemsAmountSuspectWaitingReview;
			}
			set
			{
				if ((this._NumItemsAmountSuspectWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsAmountSuspectWaitingReview = value;
					this.SendPropertyChanged("NumItemsAmountSuspectWaitingReview");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsIqaSuspectWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsIqaSuspectWaitingReview
		{
			get
			{
				return this._NumItemsIqaSuspectWaitingReview;
			}
			set
			{
				if ((this._NumItemsIqaSuspectWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsIqaSuspectWaitingReview = value;
					this.SendPropertyChanged("NumItemsIqaSuspectWaitingReview");
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_NumItemsBofdSuspectWaitingReview", DbType="Int")]
		public System.Nullable<int> NumItemsBofdSuspectWaitingReview
		{
			get
			{
				return this._NumItemsBofdSuspectWaitingReview;
			}
			set
			{
				if ((this._NumItemsBofdSuspectWaitingReview != value))
				{
					this.SendPropertyChanging();
					this._NumItemsBofdSuspectWaitingReview = value;
					this.SendPropertyChanged("NumItemsBofdSuspectWaitingReview");
				}
			}
		}
		
		/// <summary>
		/// Many-to-one link to the parent file, joined on this FileID and the parent's FileID.
		/// DeleteOnNull makes LINQ to SQL delete this summary on SubmitChanges when the parent is
		/// set to null, instead of saving a row with no parent. DeleteRule CASCADE only describes
		/// the database rule and is used when a schema is created from this mapping.
		/// </summary>
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_01_File__ItemSummary", Storage="__X937_01_File", ThisKey="FileID", OtherKey="FileID", IsForeignKey=true, DeleteOnNull=true, DeleteRule="CASCADE")]
		public _X937_01_File _X937_01_File
		{
			get
			{
				// Reading Entity can trigger a deferred load of the parent when the object is
				// attached to a DataContext with deferred loading enabled.
				return this.__X937_01_File.Entity;
			}
			set
			{
				// The old parent is captured before anything changes so it can be unlinked below.
				_X937_01_File previousValue = this.__X937_01_File.Entity;
				// The block runs when the parent differs or when nothing has been loaded or
				// assigned yet. Because of the second case, a first assignment of null still takes
				// effect and resets _FileID to 0.
				if (((previousValue != value) 
							|| (this.__X937_01_File.HasLoadedOrAssignedValue == false)))
				{
					this.SendPropertyChanging();
					if ((previousValue != null))
					{
						// The reference is cleared before this object is removed from the old
						// parent's collection. If that removal calls back into this setter with
						// null, the guard sees no change and returns instead of recursing.
						this.__X937_01_File.Entity = null;
						previousValue._ItemSummaries.Remove(this);
					}
					this.__X937_01_File.Entity = value;
					if ((value != null))
					{
						// Adding this object to the new parent's collection keeps the one-to-many
						// side in step with this side.
						value._ItemSummaries.Add(this);
						// _FileID is written directly, bypassing the FileID setter, which would
						// throw now that the association holds a value and would also raise a
						// second pair of events.
						this._FileID = value.FileID;
					}
					else
					{
						// With no parent, the key falls back to 0, the default for the NOT NULL
						// column rather than a real file.
						this._FileID = default(long);
					}
					// Only the association name is reported; no separate FileID event is raised,
					// even though _FileID may have changed.
					this.SendPropertyChanged("_X937_01_File");
				}
			}
		}
		/// <summary>
		/// Raised before every real change, always with the shared empty args.
		/// </summary>
		public event PropertyChangingEventHandler PropertyChanging;
		
		/// <summary>
		/// Raised after every real change, carrying the name of the property that changed.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// Virtual so a derived class can extend or suppress notifications.
		/// </summary>
		protected virtual void SendPropertyChanging()
		{
			// Skips the call when nobody has subscribed, as on an object not attached to a
			// tracking context.
			if ((this.PropertyChanging != null))
			{
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName)
		{
			if ((this.PropertyChanged != null))
			{
				// New args are allocated on each call because each one carries the changed
				// property's name, unlike the shared changing args.
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
	}
}
#pragma warning restore 1591
