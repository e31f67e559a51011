namespace X9ImageClearingRef {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.ComponentModel;
    using System.Runtime.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ClrUser", Namespace="http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    public class ClrUser : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private int UserIDField;
        
        private System.ComponentModel.PropertyChangedEventHandler PropertyChangedEvent;
        
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int UserID {
            get {
                return this.UserIDField;
            }
            set {
                if ((this.UserIDField.Equals(value) != true)) {
                    this.UserIDField = value;
                    this.RaisePropertyChanged("UserID");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            add {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Combine(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
            remove {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Remove(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ClrItemIdentifier", Namespace="http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    public class ClrItemIdentifier : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> ForwardItemIDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> ReturnItemIDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> CreditItemIDField;
        
        private System.ComponentModel.PropertyChangedEventHandler PropertyChangedEvent;
        
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<long> ForwardItemID {
            get {
                return this.ForwardItemIDField;
            }
            set {
                if ((this.ForwardItemIDField.Equals(value) != true)) {
                    this.ForwardItemIDField = value;
                    this.RaisePropertyChanged("ForwardItemID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<long> ReturnItemID {
            get {
                return this.ReturnItemIDField;
            }
            set {
                if ((this.ReturnItemIDField.Equals(value) != true)) {
                    this.ReturnItemIDField = value;
                    this.RaisePropertyChanged("ReturnItemID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public System.Nullable<long> CreditItemID {
            get {
                return this.CreditItemIDField;
            }
            set {
                if ((this.CreditItemIDField.Equals(value) != true)) {
                    this.CreditItemIDField = value;
                    this.RaisePropertyChanged("CreditItemID");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            add {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Combine(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
            remove {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Remove(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ClrUpdateInfo", Namespace="http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    public class ClrUpdateInfo : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string AuxOnUsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string EPCField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string RoutingNumberField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OnUsField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<System.DateTime> OverrideEndorsementDateField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OverrideEndorsementSequenceField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OverrideDepositAccountField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OverrideBOFDSequenceField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string PostingNoteField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string PayeeNameField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string MakerNameField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<System.DateTime> DepositDateField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ReassignItemCategoryIDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<System.DateTime> CheckDateField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ReturnStatusField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> ForceOverrideDepositAccountField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> ForceRematchField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ItemCategoryIDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ItemStatusField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<decimal> AmountField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ReturnRoutingNumberField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ReturnReasonCodeField;
        
        private System.ComponentModel.PropertyChangedEventHandler PropertyChangedEvent;
        
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AuxOnUs {
            get {
                return this.AuxOnUsField;
            }
            set {
                if ((object.ReferenceEquals(this.AuxOnUsField, value) != true)) {
                    this.AuxOnUsField = value;
                    this.RaisePropertyChanged("AuxOnUs");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string EPC {
            get {
                return this.EPCField;
            }
            set {
                if ((object.ReferenceEquals(this.EPCField, value) != true)) {
                    this.EPCField = value;
                    this.RaisePropertyChanged("EPC");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RoutingNumber {
            get {
                return this.RoutingNumberField;
            }
            set {
                if ((object.ReferenceEquals(this.RoutingNumberField, value) != true)) {
                    this.RoutingNumberField = value;
                    this.RaisePropertyChanged("RoutingNumber");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public string OnUs {
            get {
                return this.OnUsField;
            }
            set {
                if ((object.ReferenceEquals(this.OnUsField, value) != true)) {
                    this.OnUsField = value;
                    this.RaisePropertyChanged("OnUs");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public System.Nullable<System.DateTime> OverrideEndorsementDate {
            get {
                return this.OverrideEndorsementDateField;
            }
            set {
                if ((this.OverrideEndorsementDateField.Equals(value) != true)) {
                    this.OverrideEndorsementDateField = value;
                    this.RaisePropertyChanged("OverrideEndorsementDate");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public string OverrideEndorsementSequence {
            get {
                return this.OverrideEndorsementSequenceField;
            }
            set {
                if ((object.ReferenceEquals(this.OverrideEndorsementSequenceField, value) != true)) {
                    this.OverrideEndorsementSequenceField = value;
                    this.RaisePropertyChanged("OverrideEndorsementSequence");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public string OverrideDepositAccount {
            get {
                return this.OverrideDepositAccountField;
            }
            set {
                if ((object.ReferenceEquals(this.OverrideDepositAccountField, value) != true)) {
                    this.OverrideDepositAccountField = value;
                    this.RaisePropertyChanged("OverrideDepositAccount");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=7)]
        public string OverrideBOFDSequence {
            get {
                return this.OverrideBOFDSequenceField;
            }
            set {
                if ((object.ReferenceEquals(this.OverrideBOFDSequenceField, value) != true)) {
                    this.OverrideBOFDSequenceField = value;
                    this.RaisePropertyChanged("OverrideBOFDSequence");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=8)]
        public string PostingNote {
            get {
                return this.PostingNoteField;
            }
            set {
                if ((object.ReferenceEquals(this.PostingNoteField, value) != true)) {
                    this.PostingNoteField = value;
                    this.RaisePropertyChanged("PostingNote");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=9)]
        public string PayeeName {
            get {
                return this.PayeeNameField;
            }
            set {
                if ((object.ReferenceEquals(this.PayeeNameField, value) != true)) {
                    this.PayeeNameField = value;
                    this.RaisePropertyChanged("PayeeName");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=10)]
        public string MakerName {
            get {
                return this.MakerNameField;
            }
            set {
                if ((object.ReferenceEquals(this.MakerNameField, value) != true)) {
                    this.MakerNameField = value;
                    this.RaisePropertyChanged("MakerName");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=11)]
        public System.Nullable<System.DateTime> DepositDate {
            get {
                return this.DepositDateField;
            }
            set {
                if ((this.DepositDateField.Equals(value) != true)) {
                    this.DepositDateField = value;
                    this.RaisePropertyChanged("DepositDate");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=12)]
        public System.Nullable<int> ReassignItemCategoryID {
            get {
                return this.ReassignItemCategoryIDField;
            }
            set {
                if ((this.ReassignItemCategoryIDField.Equals(value) != true)) {
                    this.ReassignItemCategoryIDField = value;
                    this.RaisePropertyChanged("ReassignItemCategoryID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=13)]
        public System.Nullable<System.DateTime> CheckDate {
            get {
                return this.CheckDateField;
            }
            set {
                if ((this.CheckDateField.Equals(value) != true)) {
                    this.CheckDateField = value;
                    this.RaisePropertyChanged("CheckDate");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=14)]
        public System.Nullable<int> ReturnStatus {
            get {
                return this.ReturnStatusField;
            }
            set {
                if ((this.ReturnStatusField.Equals(value) != true)) {
                    this.ReturnStatusField = value;
                    this.RaisePropertyChanged("ReturnStatus");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=15)]
        public System.Nullable<bool> ForceOverrideDepositAccount {
            get {
                return this.ForceOverrideDepositAccountField;
            }
            set {
                if ((this.ForceOverrideDepositAccountField.Equals(value) != true)) {
                    this.ForceOverrideDepositAccountField = value;
                    this.RaisePropertyChanged("ForceOverrideDepositAccount");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=16)]
        public System.Nullable<bool> ForceRematch {
            get {
                return this.ForceRematchField;
            }
            set {
                if ((this.ForceRematchField.Equals(value) != true)) {
                    this.ForceRematchField = value;
                    this.RaisePropertyChanged("ForceRematch");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=17)]
        public System.Nullable<int> ItemCategoryID {
            get {
                return this.ItemCategoryIDField;
            }
            set {
                if ((this.ItemCategoryIDField.Equals(value) != true)) {
                    this.ItemCategoryIDField = value;
                    this.RaisePropertyChanged("ItemCategoryID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=18)]
        public System.Nullable<int> ItemStatus {
            get {
                return this.ItemStatusField;
            }
            set {
                if ((this.ItemStatusField.Equals(value) != true)) {
                    this.ItemStatusField = value;
                    this.RaisePropertyChanged("ItemStatus");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=19)]
        public System.Nullable<decimal> Amount {
            get {
                return this.AmountField;
            }
            set {
                if ((this.AmountField.Equals(value) != true)) {
                    this.AmountField = value;
                    this.RaisePropertyChanged("Amount");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=20)]
        public string ReturnRoutingNumber {
            get {
                return this.ReturnRoutingNumberField;
            }
            set {
                if ((object.ReferenceEquals(this.ReturnRoutingNumberField, value) != true)) {
                    this.ReturnRoutingNumberField = value;
                    this.RaisePropertyChanged("ReturnRoutingNumber");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=21)]
        public string ReturnReasonCode {
            get {
                return this.ReturnReasonCodeField;
            }
            set {
                if ((object.ReferenceEquals(this.ReturnReasonCodeField, value) != true)) {
                    this.ReturnReasonCodeField = value;
                    this.RaisePropertyChanged("ReturnReasonCode");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            add {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Combine(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
            remove {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Remove(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ClrResult", Namespace="http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    public class ClrResult : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private ClrReturnCode ReturnCodeField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string MessageField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ItemCategoryIDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ItemStatusField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> ReturnItemIDField;
        
        private System.ComponentModel.PropertyChangedEventHandler PropertyChangedEvent;
        
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public ClrReturnCode ReturnCode {
            get {
                return this.ReturnCodeField;
            }
            set {
                if ((this.ReturnCodeField.Equals(value) != true)) {
                    this.ReturnCodeField = value;
                    this.RaisePropertyChanged("ReturnCode");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public string Message {
            get {
                return this.MessageField;
            }
            set {
                if ((object.ReferenceEquals(this.MessageField, value) != true)) {
                    this.MessageField = value;
                    this.RaisePropertyChanged("Message");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public System.Nullable<int> ItemCategoryID {
            get {
                return this.ItemCategoryIDField;
            }
            set {
                if ((this.ItemCategoryIDField.Equals(value) != true)) {
                    this.ItemCategoryIDField = value;
                    this.RaisePropertyChanged("ItemCategoryID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public System.Nullable<int> ItemStatus {
            get {
                return this.ItemStatusField;
            }
            set {
                if ((this.ItemStatusField.Equals(value) != true)) {
                    this.ItemStatusField = value;
                    this.RaisePropertyChanged("ItemStatus");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public System.Nullable<long> ReturnItemID {
            get {
                return this.ReturnItemIDField;
            }
            set {
                if ((this.ReturnItemIDField.Equals(value) != true)) {
                    this.ReturnItemIDField = value;
                    this.RaisePropertyChanged("ReturnItemID");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            add {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Combine(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
            remove {
                System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
                System.ComponentModel.PropertyChangedEventHandler prev;
                do {
                    prev = propertyChanged;
                    System.ComponentModel.PropertyChangedEventHandler next = ((System.ComponentModel.PropertyChangedEventHandler)(global::System.Delegate.Remove(prev, value)));
                    propertyChanged = global::System.Threading.Interlocked.CompareExchange(ref this.PropertyChangedEvent, next, prev);
                }
                while ((object.ReferenceEquals(propertyChanged, prev) == false));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChangedEvent;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
