namespace MelsaRia.X9SQL {
	using System;
	using System.ComponentModel;
	using System.Data.Linq;
	using System.Data.Linq.Mapping;


	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_35_ReturnAddendumD]")]
	public partial class _X937_35_ReturnAddendumD : INotifyPropertyChanging, INotifyPropertyChanged {
		
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		private long _RetAddendDID;
		
		private long _ReturnItemID;
		
		private System.Nullable<byte> _RetAddendDRecNum;
		
		private string _EndorsingRoutingNum;
		
		private System.Nullable<System.DateTime> _EndorsingBankDt;
		
		private string _EndorsingSeqNum;
		
		private System.Nullable<char> _TruncationIndicator;
		
		private System.Nullable<char> _EndorsingConversionIndicator;
		
		private string _EndorsingCorrectionIndicator;
		
		private string _ReturnReason;
		
		private string _UserField;
		
		private string _Reserved;

		#region Extensibility Method Definitions
		partial void OnLoaded();
		partial void OnValidate(global::System.Data.Linq.ChangeAction action);
		partial void OnCreated();
		partial void OnRetAddendDIDChanging(long value);
		partial void OnRetAddendDIDChanged();
		partial void OnReturnItemIDChanging(long value);
		partial void OnReturnItemIDChanged();
		partial void OnRetAddendDRecNumChanging(System.Nullable<byte> value);
		partial void OnRetAddendDRecNumChanged();
		partial void OnEndorsingRoutingNumChanging(string value);
		partial void OnEndorsingRoutingNumChanged();
		partial void OnEndorsingBankDtChanging(System.Nullable<System.DateTime> value);
		partial void OnEndorsingBankDtChanged();
		partial void OnEndorsingSeqNumChanging(string value);
		partial void OnEndorsingSeqNumChanged();
		partial void OnTruncationIndicatorChanging(System.Nullable<char> value);
		partial void OnTruncationIndicatorChanged();
		partial void OnEndorsingConversionIndicatorChanging(System.Nullable<char> value);
		partial void OnEndorsingConversionIndicatorChanged();
		partial void OnEndorsingCorrectionIndicatorChanging(string value);
		partial void OnEndorsingCorrectionIndicatorChanged();
		partial void OnReturnReasonChanging(string value);
		partial void OnReturnReasonChanged();
		partial void OnUserFieldChanging(string value);
		partial void OnUserFieldChanged();
		partial void OnReservedChanging(string value);
		partial void OnReservedChanged();
		#endregion

		public _X937_35_ReturnAddendumD() {
			OnCreated();
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RetAddendDID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long RetAddendDID {
			get {
				return this._RetAddendDID;
			}
			set {
				if ((this._RetAddendDID != value)) {
					this.OnRetAddendDIDChanging(value);
					this.SendPropertyChanging();
					this._RetAddendDID = value;
					this.SendPropertyChanged("RetAddendDID");
					this.OnRetAddendDIDChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnItemID", DbType="BigInt NOT NULL")]
		public long ReturnItemID {
			get {
				return this._ReturnItemID;
			}
			set {
				if ((this._ReturnItemID != value)) {
					this.OnReturnItemIDChanging(value);
					this.SendPropertyChanging();
					this._ReturnItemID = value;
					this.SendPropertyChanged("ReturnItemID");
					this.OnReturnItemIDChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RetAddendDRecNum", DbType="TinyInt")]
		public System.Nullable<byte> RetAddendDRecNum {
			get {
				return this._RetAddendDRecNum;
			}
			set {
				if ((this._RetAddendDRecNum != value)) {
					this.OnRetAddendDRecNumChanging(value);
					this.SendPropertyChanging();
					this._RetAddendDRecNum = value;
					this.SendPropertyChanged("RetAddendDRecNum");
					this.OnRetAddendDRecNumChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingRoutingNum", DbType="VarChar(9)")]
		public string EndorsingRoutingNum {
			get {
				return this._EndorsingRoutingNum;
			}
			set {
				if ((this._EndorsingRoutingNum != value)) {
					this.OnEndorsingRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._EndorsingRoutingNum = value;
					this.SendPropertyChanged("EndorsingRoutingNum");
					this.OnEndorsingRoutingNumChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingBankDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> EndorsingBankDt {
			get {
				return this._EndorsingBankDt;
			}
			set {
				if ((this._EndorsingBankDt != value)) {
					this.OnEndorsingBankDtChanging(value);
					this.SendPropertyChanging();
					this._EndorsingBankDt = value;
					this.SendPropertyChanged("EndorsingBankDt");
					this.OnEndorsingBankDtChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingSeqNum", DbType="VarChar(15)")]
		public string EndorsingSeqNum {
			get {
				return this._EndorsingSeqNum;
			}
			set {
				if ((this._EndorsingSeqNum != value)) {
					this.OnEndorsingSeqNumChanging(value);
					this.SendPropertyChanging();
					this._EndorsingSeqNum = value;
					this.SendPropertyChanged("EndorsingSeqNum");
					this.OnEndorsingSeqNumChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TruncationIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> TruncationIndicator {
			get {
				return this._TruncationIndicator;
			}
			set {
				if ((this._TruncationIndicator != value)) {
					this.OnTruncationIndicatorChanging(value);
					this.SendPropertyChanging();
					this._TruncationIndicator = value;
					this.SendPropertyChanged("TruncationIndicator");
					this.OnTruncationIndicatorChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingConversionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> EndorsingConversionIndicator {
			get {
				return this._EndorsingConversionIndicator;
			}
			set {
				if ((this._EndorsingConversionIndicator != value)) {
					this.OnEndorsingConversionIndicatorChanging(value);
					this.SendPropertyChanging();
					this._EndorsingConversionIndicator = value;
					this.SendPropertyChanged("EndorsingConversionIndicator");
					this.OnEndorsingConversionIndicatorChanged();
				}
			}
		}

        [global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_EndorsingCorrectionIndicator", DbType="VarChar(1)")]
		public string EndorsingCorrectionIndicator {
			get {
				return this._EndorsingCorrectionIndicator;
			}
			set {
				if ((this._EndorsingCorrectionIndicator != value)) {
					this.OnEndorsingCorrectionIndicatorChanging(value);
					this.SendPropertyChanging();
					this._EndorsingCorrectionIndicator = value;
					this.SendPropertyChanged("EndorsingCorrectionIndicator");
					this.OnEndorsingCorrectionIndicatorChanged();
				}
			}
		}

		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnReason", DbType="VarChar(1)")]
		public string ReturnReason {
			get {
				return this._ReturnReason;
			}
			set {
				if ((this._ReturnReason != value)) {
					this.OnReturnReasonChanging(value);
					this.SendPropertyChanging();
					this._ReturnReason = value;
					this.SendPropertyChanged("ReturnReason");
					this.OnReturnReasonChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(19)")]
		public string UserField {
			get {
				return this._UserField;
			}
			set {
				if ((this._UserField != value)) {
					this.OnUserFieldChanging(value);
					this.SendPropertyChanging();
					this._UserField = value;
					this.SendPropertyChanged("UserField");
					this.OnUserFieldChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(21)")]
		public string Reserved {
			get {
				return this._Reserved;
			}
			set {
				if ((this._Reserved != value)) {
					this.OnReservedChanging(value);
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
					this.OnReservedChanged();
				}
			}
		}
		
		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		protected virtual void SendPropertyChanging() {
			if ((this.PropertyChanging != null)) {
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName) {
			if ((this.PropertyChanged != null)) {
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
	}

	
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_10_CashLetter]")]
	public partial class _X937_10_CashLetter : INotifyPropertyChanging, INotifyPropertyChanged {
		
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		private long _CLID;
		
		private long _FileID;
		
		private string _CollectionTypeIndicator;
		
		private string _DestRoutingNum;
		
		private string _ECERoutingNum;
		
		private System.Nullable<System.DateTime> _BusinessDt;
		
		private System.Nullable<System.DateTime> _CreationDttm;
		
		private System.Nullable<int> _CreationTime;
		
		private string _RecordTypeIndicator;
		
		private string _DocTypIndicator;
		
		private string _CashLetterID;
		
		private string _ContactName;
		
		private string _ContactPhoneNum;
		
		private string _FedWorkType;
		
		private string _UserField;
		
		private string _Reserved;
		
		private string _ReturnsIndicator;
		
		private EntitySet<_X937_20_Bundle> __X937_20_Bundles;
		
		private EntityRef<_X937_01_File> __X937_01_File;

		#region Extensibility Method Definitions
		partial void OnLoaded();
		partial void OnValidate(global::System.Data.Linq.ChangeAction action);
		partial void OnCreated();
		partial void OnCLIDChanging(long value);
		partial void OnCLIDChanged();
		partial void OnFileIDChanging(long value);
		partial void OnFileIDChanged();
		partial void OnCollectionTypeIndicatorChanging(string value);
		partial void OnCollectionTypeIndicatorChanged();
		partial void OnDestRoutingNumChanging(string value);
		partial void OnDestRoutingNumChanged();
		partial void OnECERoutingNumChanging(string value);
		partial void OnECERoutingNumChanged();
		partial void OnBusinessDtChanging(System.Nullable<System.DateTime> value);
		partial void OnBusinessDtChanged();
		partial void OnCreationDttmChanging(System.Nullable<System.DateTime> value);
		partial void OnCreationDttmChanged();
		partial void OnCreationTimeChanging(System.Nullable<int> value);
		partial void OnCreationTimeChanged();
		partial void OnRecordTypeIndicatorChanging(string value);
		partial void OnRecordTypeIndicatorChanged();
		partial void OnDocTypIndicatorChanging(string value);
		partial void OnDocTypIndicatorChanged();
		partial void OnCashLetterIDChanging(string value);
		partial void OnCashLetterIDChanged();
		partial void OnContactNameChanging(string value);
		partial void OnContactNameChanged();
		partial void OnContactPhoneNumChanging(string value);
		partial void OnContactPhoneNumChanged();
		partial void OnFedWorkTypeChanging(string value);
		partial void OnFedWorkTypeChanged();
		partial void OnUserFieldChanging(string value);
		partial void OnUserFieldChanged();
		partial void OnReservedChanging(string value);
		partial void OnReservedChanged();
		partial void OnReturnsIndicatorChanging(string value);
		partial void OnReturnsIndicatorChanged();
		#endregion
		
		public _X937_10_CashLetter() {
			this.__X937_20_Bundles = new EntitySet<_X937_20_Bundle>(new Action<_X937_20_Bundle>(this.attach__X937_20_Bundles), new Action<_X937_20_Bundle>(this.detach__X937_20_Bundles));
			this.__X937_01_File = default(EntityRef<_X937_01_File>);
			OnCreated();
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CLID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long CLID {
			get {
				return this._CLID;
			}
			set {
				if ((this._CLID != value)) {
					this.OnCLIDChanging(value);
					this.SendPropertyChanging();
					this._CLID = value;
					this.SendPropertyChanged("CLID");
					this.OnCLIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FileID", DbType="BigInt NOT NULL")]
		public long FileID {
			get {
				return this._FileID;
			}
			set {
				if ((this._FileID != value)) {
					if (this.__X937_01_File.HasLoadedOrAssignedValue) {
						throw new global::System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.OnFileIDChanging(value);
					this.SendPropertyChanging();
					this._FileID = value;
					this.SendPropertyChanged("FileID");
					this.OnFileIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CollectionTypeIndicator", DbType="VarChar(2)")]
		public string CollectionTypeIndicator {
			get {
				return this._CollectionTypeIndicator;
			}
			set {
				if ((this._CollectionTypeIndicator != value)) {
					this.OnCollectionTypeIndicatorChanging(value);
					this.SendPropertyChanging();
					this._CollectionTypeIndicator = value;
					this.SendPropertyChanged("CollectionTypeIndicator");
					this.OnCollectionTypeIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DestRoutingNum", DbType="VarChar(9)")]
		public string DestRoutingNum {
			get {
				return this._DestRoutingNum;
			}
			set {
				if ((this._DestRoutingNum != value)) {
					this.OnDestRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._DestRoutingNum = value;
					this.SendPropertyChanged("DestRoutingNum");
					this.OnDestRoutingNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ECERoutingNum", DbType="VarChar(9)")]
		public string ECERoutingNum {
			get {
				return this._ECERoutingNum;
			}
			set {
				if ((this._ECERoutingNum != value)) {
					this.OnECERoutingNumChanging(value);
					this.SendPropertyChanging();
					this._ECERoutingNum = value;
					this.SendPropertyChanged("ECERoutingNum");
					this.OnECERoutingNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BusinessDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> BusinessDt {
			get {
				return this._BusinessDt;
			}
			set {
				if ((this._BusinessDt != value)) {
					this.OnBusinessDtChanging(value);
					this.SendPropertyChanging();
					this._BusinessDt = value;
					this.SendPropertyChanged("BusinessDt");
					this.OnBusinessDtChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CreationDttm", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> CreationDttm {
			get {
				return this._CreationDttm;
			}
			set {
				if ((this._CreationDttm != value)) {
					this.OnCreationDttmChanging(value);
					this.SendPropertyChanging();
					this._CreationDttm = value;
					this.SendPropertyChanged("CreationDttm");
					this.OnCreationDttmChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CreationTime", DbType="Int")]
		public System.Nullable<int> CreationTime {
			get {
				return this._CreationTime;
			}
			set {
				if ((this._CreationTime != value)) {
					this.OnCreationTimeChanging(value);
					this.SendPropertyChanging();
					this._CreationTime = value;
					this.SendPropertyChanged("CreationTime");
					this.OnCreationTimeChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_RecordTypeIndicator", DbType="VarChar(1)")]
		public string RecordTypeIndicator {
			get {
				return this._RecordTypeIndicator;
			}
			set {
				if ((this._RecordTypeIndicator != value)) {
					this.OnRecordTypeIndicatorChanging(value);
					this.SendPropertyChanging();
					this._RecordTypeIndicator = value;
					this.SendPropertyChanged("RecordTypeIndicator");
					this.OnRecordTypeIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_DocTypIndicator", DbType="VarChar(1)")]
		public string DocTypIndicator {
			get {
				return this._DocTypIndicator;
			}
			set {
				if ((this._DocTypIndicator != value)) {
					this.OnDocTypIndicatorChanging(value);
					this.SendPropertyChanging();
					this._DocTypIndicator = value;
					this.SendPropertyChanged("DocTypIndicator");
					this.OnDocTypIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_CashLetterID", DbType="VarChar(8)")]
		public string CashLetterID {
			get {
				return this._CashLetterID;
			}
			set {
				if ((this._CashLetterID != value)) {
					this.OnCashLetterIDChanging(value);
					this.SendPropertyChanging();
					this._CashLetterID = value;
					this.SendPropertyChanged("CashLetterID");
					this.OnCashLetterIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ContactName", DbType="VarChar(14)")]
		public string ContactName {
			get {
				return this._ContactName;
			}
			set {
				if ((this._ContactName != value)) {
					this.OnContactNameChanging(value);
					this.SendPropertyChanging();
					this._ContactName = value;
					this.SendPropertyChanged("ContactName");
					this.OnContactNameChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ContactPhoneNum", DbType="VarChar(10)")]
		public string ContactPhoneNum {
			get {
				return this._ContactPhoneNum;
			}
			set {
				if ((this._ContactPhoneNum != value)) {
					this.OnContactPhoneNumChanging(value);
					this.SendPropertyChanging();
					this._ContactPhoneNum = value;
					this.SendPropertyChanged("ContactPhoneNum");
					this.OnContactPhoneNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_FedWorkType", DbType="VarChar(1)")]
		public string FedWorkType {
			get {
				return this._FedWorkType;
			}
			set {
				if ((this._FedWorkType != value)) {
					this.OnFedWorkTypeChanging(value);
					this.SendPropertyChanging();
					this._FedWorkType = value;
					this.SendPropertyChanged("FedWorkType");
					this.OnFedWorkTypeChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(1)")]
		public string UserField {
			get {
				return this._UserField;
			}
			set {
				if ((this._UserField != value)) {
					this.OnUserFieldChanging(value);
					this.SendPropertyChanging();
					this._UserField = value;
					this.SendPropertyChanged("UserField");
					this.OnUserFieldChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(1)")]
		public string Reserved {
			get {
				return this._Reserved;
			}
			set {
				if ((this._Reserved != value)) {
					this.OnReservedChanging(value);
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
					this.OnReservedChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ReturnsIndicator", DbType="VarChar(1)")]
		public string ReturnsIndicator {
			get {
				return this._ReturnsIndicator;
			}
			set {
				if ((this._ReturnsIndicator != value)) {
					this.OnReturnsIndicatorChanging(value);
					this.SendPropertyChanging();
					this._ReturnsIndicator = value;
					this.SendPropertyChanged("ReturnsIndicator");
					this.OnReturnsIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_10_CashLetter__X937_20_Bundle", Storage="__X937_20_Bundles", ThisKey="CLID", OtherKey="CLID")]
		public EntitySet<_X937_20_Bundle> _X937_20_Bundles {
			get {
				return this.__X937_20_Bundles;
			}
			set {
				this.__X937_20_Bundles.Assign(value);
			}
		}
		
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_01_File__X937_10_CashLetter", Storage="__X937_01_File", ThisKey="FileID", OtherKey="FileID", IsForeignKey=true, DeleteOnNull=true, DeleteRule="CASCADE")]
		public _X937_01_File _X937_01_File {
			get {
				return this.__X937_01_File.Entity;
			}
			set {
				_X937_01_File previousValue = this.__X937_01_File.Entity;
				if (((previousValue != value) 
							|| (this.__X937_01_File.HasLoadedOrAssignedValue == false))) {
					this.SendPropertyChanging();
					if ((previousValue != null)) {
						this.__X937_01_File.Entity = null;
						previousValue._X937_10_CashLetters.Remove(this);
					}
					this.__X937_01_File.Entity = value;
					if ((value != null)) {
						value._X937_10_CashLetters.Add(this);
						this._FileID = value.FileID;
					}
					else {
						this._FileID = default(long);
					}
					this.SendPropertyChanged("_X937_01_File");
				}
			}
		}
		
		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		protected virtual void SendPropertyChanging() {
			if ((this.PropertyChanging != null)) {
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName) {
			if ((this.PropertyChanged != null)) {
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		
		private void attach__X937_20_Bundles(_X937_20_Bundle entity) {
			this.SendPropertyChanging();
			entity._X937_10_CashLetter = this;
		}
		
		private void detach__X937_20_Bundles(_X937_20_Bundle entity) {
			this.SendPropertyChanging();
			entity._X937_10_CashLetter = null;
		}
	}
	
	
	[global::System.Data.Linq.Mapping.TableAttribute(Name="dbo.[_X937_26_AddendumA]")]
	public partial class _X937_26_AddendumA : INotifyPropertyChanging, INotifyPropertyChanged {
		
		private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);
		
		private long _AddendAID;
		
		private long _ItemID;
		
		private System.Nullable<byte> _AddendRecordNum;
		
		private string _BOFDRoutingNum;
		
		private System.Nullable<System.DateTime> _BOFDBusinessDt;
		
		private string _BOFDSeqNum;
		
		private string _BOFDDepAccntNum;
		
		private string _BOFDBranch;
		
		private string _PayeeName;
		
		private System.Nullable<char> _TruncationIndicator;
		
		private System.Nullable<char> _BOFDConversionIndicator;
		
		private string _BOFDCorrectionIndicator;
		
		private string _UserField;
		
		private string _Reserved;
		
		private EntityRef<_X937_25_Item> __X937_25_Item;

		#region Extensibility Method Definitions
		partial void OnLoaded();
		partial void OnValidate(global::System.Data.Linq.ChangeAction action);
		partial void OnCreated();
		partial void OnAddendAIDChanging(long value);
		partial void OnAddendAIDChanged();
		partial void OnItemIDChanging(long value);
		partial void OnItemIDChanged();
		partial void OnAddendRecordNumChanging(System.Nullable<byte> value);
		partial void OnAddendRecordNumChanged();
		partial void OnBOFDRoutingNumChanging(string value);
		partial void OnBOFDRoutingNumChanged();
		partial void OnBOFDBusinessDtChanging(System.Nullable<System.DateTime> value);
		partial void OnBOFDBusinessDtChanged();
		partial void OnBOFDSeqNumChanging(string value);
		partial void OnBOFDSeqNumChanged();
		partial void OnBOFDDepAccntNumChanging(string value);
		partial void OnBOFDDepAccntNumChanged();
		partial void OnBOFDBranchChanging(string value);
		partial void OnBOFDBranchChanged();
		partial void OnPayeeNameChanging(string value);
		partial void OnPayeeNameChanged();
		partial void OnTruncationIndicatorChanging(System.Nullable<char> value);
		partial void OnTruncationIndicatorChanged();
		partial void OnBOFDConversionIndicatorChanging(System.Nullable<char> value);
		partial void OnBOFDConversionIndicatorChanged();
		partial void OnBOFDCorrectionIndicatorChanging(string value);
		partial void OnBOFDCorrectionIndicatorChanged();
		partial void OnUserFieldChanging(string value);
		partial void OnUserFieldChanged();
		partial void OnReservedChanging(string value);
		partial void OnReservedChanged();
		#endregion

		public _X937_26_AddendumA() {
			this.__X937_25_Item = default(EntityRef<_X937_25_Item>);
			OnCreated();
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AddendAID", AutoSync=AutoSync.OnInsert, DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long AddendAID {
			get {
				return this._AddendAID;
			}
			set {
				if ((this._AddendAID != value)) {
					this.OnAddendAIDChanging(value);
					this.SendPropertyChanging();
					this._AddendAID = value;
					this.SendPropertyChanged("AddendAID");
					this.OnAddendAIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_ItemID", DbType="BigInt NOT NULL")]
		public long ItemID {
			get {
				return this._ItemID;
			}
			set {
				if ((this._ItemID != value)) {
					if (this.__X937_25_Item.HasLoadedOrAssignedValue) {
						throw new global::System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException();
					}
					this.OnItemIDChanging(value);
					this.SendPropertyChanging();
					this._ItemID = value;
					this.SendPropertyChanged("ItemID");
					this.OnItemIDChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_AddendRecordNum", DbType="TinyInt")]
		public System.Nullable<byte> AddendRecordNum {
			get {
				return this._AddendRecordNum;
			}
			set {
				if ((this._AddendRecordNum != value)) {
					this.OnAddendRecordNumChanging(value);
					this.SendPropertyChanging();
					this._AddendRecordNum = value;
					this.SendPropertyChanged("AddendRecordNum");
					this.OnAddendRecordNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDRoutingNum", DbType="VarChar(9)")]
		public string BOFDRoutingNum {
			get {
				return this._BOFDRoutingNum;
			}
			set {
				if ((this._BOFDRoutingNum != value)) {
					this.OnBOFDRoutingNumChanging(value);
					this.SendPropertyChanging();
					this._BOFDRoutingNum = value;
					this.SendPropertyChanged("BOFDRoutingNum");
					this.OnBOFDRoutingNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDBusinessDt", DbType="SmallDateTime")]
		public System.Nullable<System.DateTime> BOFDBusinessDt {
			get {
				return this._BOFDBusinessDt;
			}
			set {
				if ((this._BOFDBusinessDt != value)) {
					this.OnBOFDBusinessDtChanging(value);
					this.SendPropertyChanging();
					this._BOFDBusinessDt = value;
					this.SendPropertyChanged("BOFDBusinessDt");
					this.OnBOFDBusinessDtChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDSeqNum", DbType="VarChar(15)")]
		public string BOFDSeqNum {
			get {
				return this._BOFDSeqNum;
			}
			set {
				if ((this._BOFDSeqNum != value)) {
					this.OnBOFDSeqNumChanging(value);
					this.SendPropertyChanging();
					this._BOFDSeqNum = value;
					this.SendPropertyChanged("BOFDSeqNum");
					this.OnBOFDSeqNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDDepAccntNum", DbType="VarChar(18)")]
		public string BOFDDepAccntNum {
			get {
				return this._BOFDDepAccntNum;
			}
			set {
				if ((this._BOFDDepAccntNum != value)) {
					this.OnBOFDDepAccntNumChanging(value);
					this.SendPropertyChanging();
					this._BOFDDepAccntNum = value;
					this.SendPropertyChanged("BOFDDepAccntNum");
					this.OnBOFDDepAccntNumChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDBranch", DbType="VarChar(5)")]
		public string BOFDBranch {
			get {
				return this._BOFDBranch;
			}
			set {
				if ((this._BOFDBranch != value)) {
					this.OnBOFDBranchChanging(value);
					this.SendPropertyChanging();
					this._BOFDBranch = value;
					this.SendPropertyChanged("BOFDBranch");
					this.OnBOFDBranchChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_PayeeName", DbType="VarChar(15)")]
		public string PayeeName {
			get {
				return this._PayeeName;
			}
			set {
				if ((this._PayeeName != value)) {
					this.OnPayeeNameChanging(value);
					this.SendPropertyChanging();
					this._PayeeName = value;
					this.SendPropertyChanged("PayeeName");
					this.OnPayeeNameChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_TruncationIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> TruncationIndicator {
			get {
				return this._TruncationIndicator;
			}
			set {
				if ((this._TruncationIndicator != value)) {
					this.OnTruncationIndicatorChanging(value);
					this.SendPropertyChanging();
					this._TruncationIndicator = value;
					this.SendPropertyChanged("TruncationIndicator");
					this.OnTruncationIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDConversionIndicator", DbType="VarChar(1)")]
		public System.Nullable<char> BOFDConversionIndicator {
			get {
				return this._BOFDConversionIndicator;
			}
			set {
				if ((this._BOFDConversionIndicator != value)) {
					this.OnBOFDConversionIndicatorChanging(value);
					this.SendPropertyChanging();
					this._BOFDConversionIndicator = value;
					this.SendPropertyChanged("BOFDConversionIndicator");
					this.OnBOFDConversionIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_BOFDCorrectionIndicator", DbType="VarChar(1)")]
		public string BOFDCorrectionIndicator {
			get {
				return this._BOFDCorrectionIndicator;
			}
			set {
				if ((this._BOFDCorrectionIndicator != value)) {
					this.OnBOFDCorrectionIndicatorChanging(value);
					this.SendPropertyChanging();
					this._BOFDCorrectionIndicator = value;
					this.SendPropertyChanged("BOFDCorrectionIndicator");
					this.OnBOFDCorrectionIndicatorChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_UserField", DbType="VarChar(1)")]
		public string UserField {
			get {
				return this._UserField;
			}
			set {
				if ((this._UserField != value)) {
					this.OnUserFieldChanging(value);
					this.SendPropertyChanging();
					this._UserField = value;
					this.SendPropertyChanged("UserField");
					this.OnUserFieldChanged();
				}
			}
		}
		
        [global::System.Data.Linq.Mapping.ColumnAttribute(Storage="_Reserved", DbType="VarChar(3)")]
		public string Reserved {
			get {
				return this._Reserved;
			}
			set {
				if ((this._Reserved != value)) {
					this.OnReservedChanging(value);
					this.SendPropertyChanging();
					this._Reserved = value;
					this.SendPropertyChanged("Reserved");
					this.OnReservedChanged();
				}
			}
		}
		
		[global::System.Data.Linq.Mapping.AssociationAttribute(Name="_X937_25_Item__X937_26_AddendumA", Storage="__X937_25_Item", ThisKey="ItemID", OtherKey="ItemID", IsForeignKey=true, DeleteOnNull=true, DeleteRule="CASCADE")]
		public _X937_25_Item _X937_25_Item {
			get {
				return this.__X937_25_Item.Entity;
			}
			set {
				_X937_25_Item previousValue = this.__X937_25_Item.Entity;
				if (((previousValue != value) 
							|| (this.__X937_25_Item.HasLoadedOrAssignedValue == false))) {
					this.SendPropertyChanging();
					if ((previousValue != null)) {
						this.__X937_25_Item.Entity = null;
						previousValue._X937_26_AddendumAs.Remove(this);
					}
					this.__X937_25_Item.Entity = value;
					if ((value != null)) {
						value._X937_26_AddendumAs.Add(this);
						this._ItemID = value.ItemID;
					}
					else {
						this._ItemID = default(long);
					}
					this.SendPropertyChanged("_X937_25_Item");
				}
			}
		}
		
		public event PropertyChangingEventHandler PropertyChanging;
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		protected virtual void SendPropertyChanging() {
			if ((this.PropertyChanging != null)) {
				this.PropertyChanging(this, emptyChangingEventArgs);
			}
		}
		
		protected virtual void SendPropertyChanged(String propertyName) {
			if ((this.PropertyChanged != null)) {
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
	}
}
