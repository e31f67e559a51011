namespace X9ImageClearing.Website.X9ImageClearingRef {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="X9ImageClearingRef.IX9ImageClearing")]
    public interface IX9ImageClearing {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/Get", ReplyAction="http://tempuri.org/IX9ImageClearing/GetResponse")]
        ClrImageResult Get(string filename, string format, long offset, int cb, string mods, int w, int h, System.DateTime busDate);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/Get", ReplyAction="http://tempuri.org/IX9ImageClearing/GetResponse")]
        System.Threading.Tasks.Task<ClrImageResult> GetAsync(string filename, string format, long offset, int cb, string mods, int w, int h, System.DateTime busDate);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/DoActionItem", ReplyAction="http://tempuri.org/IX9ImageClearing/DoActionItemResponse")]
        ClrResult DoActionItem(System.Nullable<int> ActionID, System.Nullable<int> CloseStatusID, ClrUser user, ClrItemIdentifier iid, ClrUpdateInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/DoActionItem", ReplyAction="http://tempuri.org/IX9ImageClearing/DoActionItemResponse")]
        System.Threading.Tasks.Task<ClrResult> DoActionItemAsync(System.Nullable<int> ActionID, System.Nullable<int> CloseStatusID, ClrUser user, ClrItemIdentifier iid, ClrUpdateInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/AddItemAccount", ReplyAction="http://tempuri.org/IX9ImageClearing/AddItemAccountResponse")]
        ClrResult AddItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/AddItemAccount", ReplyAction="http://tempuri.org/IX9ImageClearing/AddItemAccountResponse")]
        System.Threading.Tasks.Task<ClrResult> AddItemAccountAsync(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/UpdateItemAccount", ReplyAction="http://tempuri.org/IX9ImageClearing/UpdateItemAccountResponse")]
        ClrResult UpdateItemAccount(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/UpdateItemAccount", ReplyAction="http://tempuri.org/IX9ImageClearing/UpdateItemAccountResponse")]
        System.Threading.Tasks.Task<ClrResult> UpdateItemAccountAsync(ClrUser user, ClrItemIdentifier iid, ClrAccountInfo info);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/CloseItemAccounts", ReplyAction="http://tempuri.org/IX9ImageClearing/CloseItemAccountsResponse")]
        ClrResult CloseItemAccounts(ClrUser user, ClrItemIdentifier iid);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/CloseItemAccounts", ReplyAction="http://tempuri.org/IX9ImageClearing/CloseItemAccountsResponse")]
        System.Threading.Tasks.Task<ClrResult> CloseItemAccountsAsync(ClrUser user, ClrItemIdentifier iid);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/SystemStatus", ReplyAction="http://tempuri.org/IX9ImageClearing/SystemStatusResponse")]
        ClrResult SystemStatus();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/SystemStatus", ReplyAction="http://tempuri.org/IX9ImageClearing/SystemStatusResponse")]
        System.Threading.Tasks.Task<ClrResult> SystemStatusAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/AddPaperItem", ReplyAction="http://tempuri.org/IX9ImageClearing/AddPaperItemResponse")]
        ClrResult AddPaperItem(ClrUser user, ClrPaperItemInfo info, bool match);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/AddPaperItem", ReplyAction="http://tempuri.org/IX9ImageClearing/AddPaperItemResponse")]
        System.Threading.Tasks.Task<ClrResult> AddPaperItemAsync(ClrUser user, ClrPaperItemInfo info, bool match);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/GetReturnRefForPaperItem", ReplyAction="http://tempuri.org/IX9ImageClearing/GetReturnRefForPaperItemResponse")]
        long GetReturnRefForPaperItem();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/GetReturnRefForPaperItem", ReplyAction="http://tempuri.org/IX9ImageClearing/GetReturnRefForPaperItemResponse")]
        System.Threading.Tasks.Task<long> GetReturnRefForPaperItemAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/GetSourceGeneralLedger", ReplyAction="http://tempuri.org/IX9ImageClearing/GetSourceGeneralLedgerResponse")]
        string GetSourceGeneralLedger();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/GetSourceGeneralLedger", ReplyAction="http://tempuri.org/IX9ImageClearing/GetSourceGeneralLedgerResponse")]
        System.Threading.Tasks.Task<string> GetSourceGeneralLedgerAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/IsSOAHealthy", ReplyAction="http://tempuri.org/IX9ImageClearing/IsSOAHealthyResponse")]
        bool IsSOAHealthy();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IX9ImageClearing/IsSOAHealthy", ReplyAction="http://tempuri.org/IX9ImageClearing/IsSOAHealthyResponse")]
        System.Threading.Tasks.Task<bool> IsSOAHealthyAsync();
    }
}
