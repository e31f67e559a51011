using System;
using System.Collections.Generic;
using System.ServiceModel;
using X9ImageClearingRef;
using System.Runtime.Serialization;

namespace X9ImageClearingRef
{
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name = "ClrAccountInfo", Namespace = "http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    [System.SerializableAttribute()]
    public class ClrAccountInfo : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    {
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string AccountField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<decimal> AmountField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string RRNField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ChannelNameField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.DateTime OriginalDateField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ItemCategoryIDField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> ItemAccountIDField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> TargetCloseStatusField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<decimal> FeeAmountField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool ChangeAccountNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<int> ChargedOffStatusField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<System.DateTime> DepositDateField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CheckAccountField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string CheckNumberField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string SequenceNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ReturnReasonCodeField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string AccountTypeField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string BankNameField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string AccountSubTypeField;

        private global::System.ComponentModel.PropertyChangedEventHandler propertyChangedHandler;

        public global::System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get
            {
                return this.extensionDataField;
            }
            set
            {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Account
        {
            get
            {
                return this.AccountField;
            }
            set
            {
                if ((object.ReferenceEquals(this.AccountField, value) != true))
                {
                    this.AccountField = value;
                    this.RaisePropertyChanged("Account");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> Amount
        {
            get
            {
                return this.AmountField;
            }
            set
            {
                if ((this.AmountField.Equals(value) != true))
                {
                    this.AmountField = value;
                    this.RaisePropertyChanged("Amount");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RRN
        {
            get
            {
                return this.RRNField;
            }
            set
            {
                if ((object.ReferenceEquals(this.RRNField, value) != true))
                {
                    this.RRNField = value;
                    this.RaisePropertyChanged("RRN");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 3)]
        public string ChannelName
        {
            get
            {
                return this.ChannelNameField;
            }
            set
            {
                if ((object.ReferenceEquals(this.ChannelNameField, value) != true))
                {
                    this.ChannelNameField = value;
                    this.RaisePropertyChanged("ChannelName");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 4)]
        public System.DateTime OriginalDate
        {
            get
            {
                return this.OriginalDateField;
            }
            set
            {
                if ((this.OriginalDateField.Equals(value) != true))
                {
                    this.OriginalDateField = value;
                    this.RaisePropertyChanged("OriginalDate");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 5)]
        public System.Nullable<int> ItemCategoryID
        {
            get
            {
                return this.ItemCategoryIDField;
            }
            set
            {
                if ((this.ItemCategoryIDField.Equals(value) != true))
                {
                    this.ItemCategoryIDField = value;
                    this.RaisePropertyChanged("ItemCategoryID");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 6)]
        public System.Nullable<long> ItemAccountID
        {
            get
            {
                return this.ItemAccountIDField;
            }
            set
            {
                if ((this.ItemAccountIDField.Equals(value) != true))
                {
                    this.ItemAccountIDField = value;
                    this.RaisePropertyChanged("ItemAccountID");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 7)]
        public System.Nullable<int> TargetCloseStatus
        {
            get
            {
                return this.TargetCloseStatusField;
            }
            set
            {
                if ((this.TargetCloseStatusField.Equals(value) != true))
                {
                    this.TargetCloseStatusField = value;
                    this.RaisePropertyChanged("TargetCloseStatus");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 8)]
        public System.Nullable<decimal> FeeAmount
        {
            get
            {
                return this.FeeAmountField;
            }
            set
            {
                if ((this.FeeAmountField.Equals(value) != true))
                {
                    this.FeeAmountField = value;
                    this.RaisePropertyChanged("FeeAmount");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 9)]
        public bool ChangeAccountNum
        {
            get
            {
                return this.ChangeAccountNumField;
            }
            set
            {
                if ((this.ChangeAccountNumField.Equals(value) != true))
                {
                    this.ChangeAccountNumField = value;
                    this.RaisePropertyChanged("ChangeAccountNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 10)]
        public System.Nullable<int> ChargedOffStatus
        {
            get
            {
                return this.ChargedOffStatusField;
            }
            set
            {
                if ((this.ChargedOffStatusField.Equals(value) != true))
                {
                    this.ChargedOffStatusField = value;
                    this.RaisePropertyChanged("ChargedOffStatus");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 11)]
        public System.Nullable<System.DateTime> DepositDate
        {
            get
            {
                return this.DepositDateField;
            }
            set
            {
                if ((this.DepositDateField.Equals(value) != true))
                {
                    this.DepositDateField = value;
                    this.RaisePropertyChanged("DepositDate");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 12)]
        public string CheckAccount
        {
            get
            {
                return this.CheckAccountField;
            }
            set
            {
                if ((object.ReferenceEquals(this.CheckAccountField, value) != true))
                {
                    this.CheckAccountField = value;
                    this.RaisePropertyChanged("CheckAccount");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 13)]
        public string CheckNumber
        {
            get
            {
                return this.CheckNumberField;
            }
            set
            {
                if ((object.ReferenceEquals(this.CheckNumberField, value) != true))
                {
                    this.CheckNumberField = value;
                    this.RaisePropertyChanged("CheckNumber");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 14)]
        public string SequenceNum
        {
            get
            {
                return this.SequenceNumField;
            }
            set
            {
                if ((object.ReferenceEquals(this.SequenceNumField, value) != true))
                {
                    this.SequenceNumField = value;
                    this.RaisePropertyChanged("SequenceNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 15)]
        public string ReturnReasonCode
        {
            get
            {
                return this.ReturnReasonCodeField;
            }
            set
            {
                if ((object.ReferenceEquals(this.ReturnReasonCodeField, value) != true))
                {
                    this.ReturnReasonCodeField = value;
                    this.RaisePropertyChanged("ReturnReasonCode");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 16)]
        public string AccountType
        {
            get
            {
                return this.AccountTypeField;
            }
            set
            {
                if ((object.ReferenceEquals(this.AccountTypeField, value) != true))
                {
                    this.AccountTypeField = value;
                    this.RaisePropertyChanged("AccountType");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 17)]
        public string BankName
        {
            get
            {
                return this.BankNameField;
            }
            set
            {
                if ((object.ReferenceEquals(this.BankNameField, value) != true))
                {
                    this.BankNameField = value;
                    this.RaisePropertyChanged("BankName");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 18)]
        public string AccountSubType
        {
            get
            {
                return this.AccountSubTypeField;
            }
            set
            {
                if ((object.ReferenceEquals(this.AccountSubTypeField, value) != true))
                {
                    this.AccountSubTypeField = value;
                    this.RaisePropertyChanged("AccountSubType");
                }
            }
        }

        public event global::System.ComponentModel.PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                global::System.ComponentModel.PropertyChangedEventHandler current = this.propertyChangedHandler;
                global::System.ComponentModel.PropertyChangedEventHandler original;
                do
                {
                    original = current;
                    global::System.ComponentModel.PropertyChangedEventHandler combined = (global::System.ComponentModel.PropertyChangedEventHandler)global::System.Delegate.Combine(original, value);
                    current = global::System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandler, combined, original);
                } while ((object)current != (object)original);
            }
            remove
            {
                global::System.ComponentModel.PropertyChangedEventHandler current = this.propertyChangedHandler;
                global::System.ComponentModel.PropertyChangedEventHandler original;
                do
                {
                    original = current;
                    global::System.ComponentModel.PropertyChangedEventHandler combined = (global::System.ComponentModel.PropertyChangedEventHandler)global::System.Delegate.Remove(original, value);
                    current = global::System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandler, combined, original);
                } while ((object)current != (object)original);
            }
        }

        protected void RaisePropertyChanged(string propertyName)
        {
            global::System.ComponentModel.PropertyChangedEventHandler handler = this.propertyChangedHandler;
            if ((handler != null))
            {
                handler(this, new global::System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name = "ClrPaperItemInfo", Namespace = "http://schemas.datacontract.org/2004/07/X9SQL.WcfService")]
    [System.SerializableAttribute()]
    public class ClrPaperItemInfo : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    {
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private byte[] FrontImageField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private byte[] RearImageField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OnUsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string AuxOnUsField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string EPCField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string RoutingNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<decimal> ItemAmountField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<long> ReturnRefField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<char> ReturnReasonField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<System.DateTime> BusinessDateField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string EndoringSeqNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string BOFDSeqNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string DepositAccountNumField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string SourceGeneralLedgerField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> GenerateLetterField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Nullable<bool> DoGLAdjustmentField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string InformationNoteField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string OriginalFilenameField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string ReturnCatalystReasonField;

        private global::System.ComponentModel.PropertyChangedEventHandler propertyChangedHandler;

        public global::System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get
            {
                return this.extensionDataField;
            }
            set
            {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte[] FrontImage
        {
            get
            {
                return this.FrontImageField;
            }
            set
            {
                if ((object.ReferenceEquals(this.FrontImageField, value) != true))
                {
                    this.FrontImageField = value;
                    this.RaisePropertyChanged("FrontImage");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte[] RearImage
        {
            get
            {
                return this.RearImageField;
            }
            set
            {
                if ((object.ReferenceEquals(this.RearImageField, value) != true))
                {
                    this.RearImageField = value;
                    this.RaisePropertyChanged("RearImage");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 2)]
        public string OnUs
        {
            get
            {
                return this.OnUsField;
            }
            set
            {
                if ((object.ReferenceEquals(this.OnUsField, value) != true))
                {
                    this.OnUsField = value;
                    this.RaisePropertyChanged("OnUs");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 3)]
        public string AuxOnUs
        {
            get
            {
                return this.AuxOnUsField;
            }
            set
            {
                if ((object.ReferenceEquals(this.AuxOnUsField, value) != true))
                {
                    this.AuxOnUsField = value;
                    this.RaisePropertyChanged("AuxOnUs");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 4)]
        public string EPC
        {
            get
            {
                return this.EPCField;
            }
            set
            {
                if ((object.ReferenceEquals(this.EPCField, value) != true))
                {
                    this.EPCField = value;
                    this.RaisePropertyChanged("EPC");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 5)]
        public string RoutingNum
        {
            get
            {
                return this.RoutingNumField;
            }
            set
            {
                if ((object.ReferenceEquals(this.RoutingNumField, value) != true))
                {
                    this.RoutingNumField = value;
                    this.RaisePropertyChanged("RoutingNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 6)]
        public System.Nullable<decimal> ItemAmount
        {
            get
            {
                return this.ItemAmountField;
            }
            set
            {
                if ((this.ItemAmountField.Equals(value) != true))
                {
                    this.ItemAmountField = value;
                    this.RaisePropertyChanged("ItemAmount");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 7)]
        public System.Nullable<long> ReturnRef
        {
            get
            {
                return this.ReturnRefField;
            }
            set
            {
                if ((this.ReturnRefField.Equals(value) != true))
                {
                    this.ReturnRefField = value;
                    this.RaisePropertyChanged("ReturnRef");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 8)]
        public System.Nullable<char> ReturnReason
        {
            get
            {
                return this.ReturnReasonField;
            }
            set
            {
                if ((this.ReturnReasonField.Equals(value) != true))
                {
                    this.ReturnReasonField = value;
                    this.RaisePropertyChanged("ReturnReason");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 9)]
        public System.Nullable<System.DateTime> BusinessDate
        {
            get
            {
                return this.BusinessDateField;
            }
            set
            {
                if ((this.BusinessDateField.Equals(value) != true))
                {
                    this.BusinessDateField = value;
                    this.RaisePropertyChanged("BusinessDate");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 10)]
        public string EndoringSeqNum
        {
            get
            {
                return this.EndoringSeqNumField;
            }
            set
            {
                if ((object.ReferenceEquals(this.EndoringSeqNumField, value) != true))
                {
                    this.EndoringSeqNumField = value;
                    this.RaisePropertyChanged("EndoringSeqNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 11)]
        public string BOFDSeqNum
        {
            get
            {
                return this.BOFDSeqNumField;
            }
            set
            {
                if ((object.ReferenceEquals(this.BOFDSeqNumField, value) != true))
                {
                    this.BOFDSeqNumField = value;
                    this.RaisePropertyChanged("BOFDSeqNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 12)]
        public string DepositAccountNum
        {
            get
            {
                return this.DepositAccountNumField;
            }
            set
            {
                if ((object.ReferenceEquals(this.DepositAccountNumField, value) != true))
                {
                    this.DepositAccountNumField = value;
                    this.RaisePropertyChanged("DepositAccountNum");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 13)]
        public string SourceGeneralLedger
        {
            get
            {
                return this.SourceGeneralLedgerField;
            }
            set
            {
                if ((object.ReferenceEquals(this.SourceGeneralLedgerField, value) != true))
                {
                    this.SourceGeneralLedgerField = value;
                    this.RaisePropertyChanged("SourceGeneralLedger");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 14)]
        public System.Nullable<bool> GenerateLetter
        {
            get
            {
                return this.GenerateLetterField;
            }
            set
            {
                if ((this.GenerateLetterField.Equals(value) != true))
                {
                    this.GenerateLetterField = value;
                    this.RaisePropertyChanged("GenerateLetter");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 15)]
        public System.Nullable<bool> DoGLAdjustment
        {
            get
            {
                return this.DoGLAdjustmentField;
            }
            set
            {
                if ((this.DoGLAdjustmentField.Equals(value) != true))
                {
                    this.DoGLAdjustmentField = value;
                    this.RaisePropertyChanged("DoGLAdjustment");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 16)]
        public string InformationNote
        {
            get
            {
                return this.InformationNoteField;
            }
            set
            {
                if ((object.ReferenceEquals(this.InformationNoteField, value) != true))
                {
                    this.InformationNoteField = value;
                    this.RaisePropertyChanged("InformationNote");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 17)]
        public string OriginalFilename
        {
            get
            {
                return this.OriginalFilenameField;
            }
            set
            {
                if ((object.ReferenceEquals(this.OriginalFilenameField, value) != true))
                {
                    this.OriginalFilenameField = value;
                    this.RaisePropertyChanged("OriginalFilename");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Order = 18)]
        public string ReturnCatalystReason
        {
            get
            {
                return this.ReturnCatalystReasonField;
            }
            set
            {
                if ((object.ReferenceEquals(this.ReturnCatalystReasonField, value) != true))
                {
                    this.ReturnCatalystReasonField = value;
                    this.RaisePropertyChanged("ReturnCatalystReason");
                }
            }
        }

        public event global::System.ComponentModel.PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                global::System.ComponentModel.PropertyChangedEventHandler current = this.propertyChangedHandler;
                global::System.ComponentModel.PropertyChangedEventHandler original;
                do
                {
                    original = current;
                    global::System.ComponentModel.PropertyChangedEventHandler combined = (global::System.ComponentModel.PropertyChangedEventHandler)global::System.Delegate.Combine(original, value);
                    current = global::System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandler, combined, original);
                } while ((object)current != (object)original);
            }
            remove
            {
                global::System.ComponentModel.PropertyChangedEventHandler current = this.propertyChangedHandler;
                global::System.ComponentModel.PropertyChangedEventHandler original;
                do
                {
                    original = current;
                    global::System.ComponentModel.PropertyChangedEventHandler combined = (global::System.ComponentModel.PropertyChangedEventHandler)global::System.Delegate.Remove(original, value);
                    current = global::System.Threading.Interlocked.CompareExchange(ref this.propertyChangedHandler, combined, original);
                } while ((object)current != (object)original);
            }
        }

        protected void RaisePropertyChanged(string propertyName)
        {
            global::System.ComponentModel.PropertyChangedEventHandler handler = this.propertyChangedHandler;
            if ((handler != null))
            {
                handler(this, new global::System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}


namespace X9ImageClearingRef
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class X9ImageClearingClient : System.ServiceModel.ClientBase<IX9ImageClearing>, IX9ImageClearing
    {

        public X9ImageClearingClient()
        {
        }

        public X9ImageClearingClient(string endpointConfigurationName) :
                base(endpointConfigurationName)
        {
        }

        public X9ImageClearingClient(string endpointConfigurationName, string remoteAddress) :
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public X9ImageClearingClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) :
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public X9ImageClearingClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) :
                base(binding, remoteAddress)
        {
        }

        public byte[] Get(out float imageX, out float imageY, string filename, string format, long offset, int cb, string mods, int w, int h, System.DateTime busDate)
        {
            return base.Channel.Get(out imageX, out imageY, filename, format, offset, cb, mods, w, h, busDate);
        }

        public ClrResult DoActionItem(System.Nullable<int> ActionID, System.Nullable<int> CloseStatusID, ClrUser user, ClrItemIdentifier iid, ClrUpdateInfo info)
        {
            return base.Channel.DoActionItem(ActionID, CloseStatusID, user, iid, info);
        }

        public ClrResult AddItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info)
        {
            return base.Channel.AddItemAccount(user, iid, info);
        }

        public ClrResult UpdateItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info)
        {
            return base.Channel.UpdateItemAccount(user, iid, info);
        }

        public ClrResult CloseItemAccounts(ClrUser user, ClrItemIdentifier iid)
        {
            return base.Channel.CloseItemAccounts(user, iid);
        }

        public ClrResult SystemStatus()
        {
            return base.Channel.SystemStatus();
        }

        public ClrResult AddPaperItem(ClrUser user, ClrPaperItemInfo info, bool match)
        {
            return base.Channel.AddPaperItem(user, info, match);
        }

        public long GetReturnRefForPaperItem()
        {
            return base.Channel.GetReturnRefForPaperItem();
        }

        public string GetSourceGeneralLedger()
        {
            return base.Channel.GetSourceGeneralLedger();
        }

        public bool IsSOAHealthy()
        {
            return base.Channel.IsSOAHealthy();
        }

        public ClrResult ReloadSettings()
        {
            return base.Channel.ReloadSettings();
        }

        public ClrResult ReloadBusinessDays()
        {
            return base.Channel.ReloadBusinessDays();
        }
    }
}
