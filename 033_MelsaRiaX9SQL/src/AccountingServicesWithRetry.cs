using System;
using System.Linq;
using System.Text;
using System.Web;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;
#if !RetrievalService
#endif

namespace MelsaRia.X9SQL
{
    public class AccountingServicesWithRetry
    {
        private DALSANO_SOA_Class.AccountingServices m_Service;
        public int NumberOfRetries { get; set; }
        public int WaitBetweenRetriesMs { get; set; }
        private DBLogger Log { get; set; }

        public AccountingServicesWithRetry(string SOABlastConfigfile)
        {
            Log = new DBLogger("SOA");

            try
            {
                m_Service = new DALSANO_SOA_Class.AccountingServices(X9ServerGlobals.AccountingServiceConfig, X9Settings.TraceSQL, X9Settings.WorkFolder);

                // Get the DLL's defaults.
                NumberOfRetries = X9Settings.NumberOfSOARetries;
                WaitBetweenRetriesMs = X9Settings.WaitBetweenSOARetriesMs;

                if (m_Service == null)
                    X9ServerGlobals.IsAccountingServiceRunning = false;
            }
            catch (Exception ex)
            {
                X9ServerGlobals.IsAccountingServiceRunning = false;

                Log.LogErrorMessage(ex, "Error initializing SOA service");
                throw new Exception(Log.LastMessage);
            }
        }

        public bool IsOnline()
        {
            return m_Service != null && m_Service.IsOnline();
        }

        public int HoldPeriod
        {
            get
            {
                if (m_Service != null)
                    return m_Service.BusinessDayHoldPeriod;
                else
                    return 5;
            }
        }

        private void SetupService()
        {
            if (!IsOnline())
                return;

            if (!X9Settings.EnableSOA)
                throw new Exception("SOA is not enabled in the system");
            if (m_Service != null)
                m_Service.Enable_SOA_Trace = X9Settings.TraceSQL;
        }

        private void HandleSoapException(System.Web.Services.Protocols.SoapException ex, ItemIdentifier iid, ref int nRetry, bool assumeHealthy)
        {
            HandleException(ex, iid, ref nRetry, "SOAP EXCEPTION: " + (ex.Detail != null ? ex.Detail.OuterXml : ex.Message), assumeHealthy);
        }

        private void HandleException(Exception ex, ItemIdentifier iid, ref int nRetry, bool assumeHealthy)
        {
            HandleException(ex, iid, ref nRetry, ex.Message, assumeHealthy);
        }

        /// <summary>
        /// Handles a retry
        /// </summary>
        /// <param name="iid"></param>
        /// <param name="nRetry"></param>
        /// <param name="techyMsg"></param>
        /// <returns>True to retry, false have run out of tries</returns>
        private bool HandleRetry(ItemIdentifier iid, ref int nRetry, string techyMsg, bool assumeHealthy)
        {
            // Set the retry message 
            Log.TechyInfo = techyMsg;
            Log.ForceTechyInfo = true;

            try
            {
                if (X9Settings.Stopping)
                {
                    nRetry = NumberOfRetries;
                    return false;
                }

                // Only perform the SOA health check on the first try.  The Have already failed once and are going to retry
                bool bHealthy = nRetry == 0 ? IsSOAHealthy(assumeHealthy) : true;

                if (nRetry < NumberOfRetries - 1)
                {
                     string strRetried = new System.Diagnostics.StackTrace().GetFrame(2).GetMethod().Name.InsertSpacesBeforeCaps();

                    if (techyMsg.Contains("Object reference not set to an instance of an object"))
                    {
                        nRetry = NumberOfRetries;
                        Log.LogItemInformationMessage(iid, EAuditType.Server, null, string.Format("Stopping retry {0} because of an object error", strRetried));
                        return false;
                    }
                    else
                    {
                        if (bHealthy)
                        {
                            Log.LogItemInformationMessage(iid, EAuditType.Server, null, string.Format("Retrying {0}", strRetried));
                        }
                        else
                        {
                            nRetry = nRetry - 1;
                            Log.LogItemInformationMessage(iid, EAuditType.Server, null, string.Format("{0} will be retried when SOA resumes", strRetried));
                        }
                        System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Don't really want to change behavior at this time, so we'll rethrow the exception to cause the original 
                // exception to be thrown.
                throw new Exception("Error in SOA retry handler. ", ex);
            }

            return false;
        }

        private void HandleException(Exception ex, ItemIdentifier iid, ref int nRetry, string techyMsg, bool assumeHealthy)
        {
            Log.TechyInfo = techyMsg;

            // Handle retry is ugly here, because if it returns false, we actually want to rethrow it.
            // In a perfect world, we'd have inside of the HandleRetry function, a technique for rethrowing the original exception.
            if (!HandleRetry(iid, ref nRetry, techyMsg, assumeHealthy))
                throw new X9Exception(ResultCode.AccountingSystemError, ex.Message);
        }

        /// <summary>
        /// Returns true if SOA is online and is healthy
        /// </summary>
        public bool IsSOAHealthy(bool assumeHealthy)
        {
            if (assumeHealthy)
                return true;
            
            DBLogger dbLogger = new DBLogger();
            string strErrorDescription = "";

            bool bWasRunning = X9ServerGlobals.IsAccountingServiceRunning;

            var benchmark = new Benchmark();
            bool bHealthy = isSOAHealthy(ref strErrorDescription);
            X9ServerGlobals.IsAccountingServiceRunning = bHealthy;

            if (bHealthy)
            {
                if (!bWasRunning)
                {
                    dbLogger.Benchmark = benchmark.Duration;
                    dbLogger.LogInformationMessage("SOA is healthy again.");

                    Notification.NotifiySavingsAndChecking
                        ("SOA Health Check Adjustment Successful", string.Format
                           ("This is to advise you that a $0.01 debit and credit adjustment was performed on account: {0} at {1}.",
                             m_Service.SOAHealthAccount.DefaultIfNullOrEmpty("NA"), DateTime.Now));

                }
            }
            else
            {
                dbLogger.Benchmark = benchmark.Duration;
                dbLogger.LogErrorMessage("SOA is not healthy. " + strErrorDescription);
            }

            return bHealthy;
        }

        private bool isSOAHealthy(ref string errordescription)
        {
            SetupService();
            return m_Service.isSOAHealthy(ref errordescription);
        }

        public void WaitForSOA()
        {
            // Keep waiting until the health check returns or we are trying to stop
            while (X9Settings.EnableSOA && !X9ServerGlobals.IsAccountingServiceRunning && !X9Settings.Stopping)
            {
                System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
            }
        }

        public DALSANO_SOA_Class.AccountingServices.AccountInqResult AccountInquiry(ItemIdentifier iid, string RRN, string account, double amount, string channel, string OriginalPresentedCashLetterDate, string previousBusinessDate, bool assumeHealthy)
        {
            Trace(iid.ReturnItemID, account, string.Format("AccountInquiry input for {0}. Amount:{1:C}, Channel:{2}, OriginalPresentedCashLetterDate:{3}, PreviousBusinessDate:{4}, AssumeHealthy:{5}",
                RRN, amount, channel, OriginalPresentedCashLetterDate, previousBusinessDate, assumeHealthy));
            if (RRN == null)
                throw new Exception("RRN is null");
            if (account == null)
                throw new Exception("account is null");
            if (channel == null)
                throw new Exception("Channel is null");
            if (OriginalPresentedCashLetterDate == null)
                throw new Exception("OriginalPresentedCashLetterDate is null");
            if (previousBusinessDate == null)
                throw new Exception("previousBusinessDate is null");

            // Trim leading zeros from account number since the soa dll does not see to handle it well
            if (!IsOnline() && account.StartsWith("0"))
                account = account.TrimStart('0');   // We do this afer the isonline check incase we ever fixed the soa dll

            DALSANO_SOA_Class.AccountingServices.AccountInqResult result = new DALSANO_SOA_Class.AccountingServices.AccountInqResult();
            SetupService();
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    result = m_Service.AccountInquiry(RRN, account, amount, channel, OriginalPresentedCashLetterDate, previousBusinessDate);

                    if (!X9ServerGlobals.AccountingService.IsOnline())
                    {
                        result.Available = 100;
                    }

                    if (result.AccountFound && string.IsNullOrEmpty(result.AccessNumber))
                        throw new Exception("Access number is empty and the account was found.  Part of SOA might be down.");
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    HandleException(ex, iid, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            if (!IsOnline() && result.AccountList.Count == 1)
            {
                if (result.AccountList[0].number.StartsWith("3") || result.AccountList[0].number.StartsWith("8"))
                {
                    // Add placeholder accounts when SOA is offline
                    DALSANO_SOA_Class.AccountingServices.AccountListClass accountCla = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                    accountCla.number   = result.AccountList[0].number;
                    accountCla.type     = "CLA";
                    result.AccountList.Add(accountCla);

                    DALSANO_SOA_Class.AccountingServices.AccountListClass accountLoc = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                    accountLoc.number   = result.AccountList[0].number;
                    accountLoc.type     = "LOC";
                    result.AccountList.Add(accountLoc);

                    DALSANO_SOA_Class.AccountingServices.AccountListClass accountDdaSda = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                    accountDdaSda.number    = "1007217001";
                    accountDdaSda.type      = "DDA";
                    accountDdaSda.subtype   = "SDA";
                    result.AccountList.Add(accountDdaSda);

                    DALSANO_SOA_Class.AccountingServices.AccountListClass accountDda = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                    accountDda.number   = "1023106709";
                    accountDda.type     = "DDA";
                    result.AccountList.Add(accountDda);

                    if (result.AccountList[0].number != "8015522355")
                    {
                        DALSANO_SOA_Class.AccountingServices.AccountListClass accountMtg = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                        accountMtg.number   = "8015522355";
                        accountMtg.type     = "MTG";
                        result.AccountList.Add(accountMtg);
                    }

                    DALSANO_SOA_Class.AccountingServices.AccountListClass accountCl = new DALSANO_SOA_Class.AccountingServices.AccountListClass();
                    accountCl.number = "43000000393816";
                    accountCl.type = "CLA";
                    result.AccountList.Add(accountCl);
                }
            }

            Trace(iid.ReturnItemID, account, string.Format("AccountInquiry result for {0}. AccountFound:{1}, AccountType:{2}, AccountSubType:{3}, Available:{4}, ChargedOffStatus:{5}, ClosedStatus:{6}, CreditOnlyStatus:{7}, Closing:{8}, ClosedStatus:{9}, ManualHoldFound:{10}, PaymentDueDate:{11}, ProductCode:{12}, SplitPaymentSuspect:{13}",
                RRN, result.AccountFound, result.AccountType, result.AccountSubType, result.Available, result.ChargedOffStatus, result.ClosedStatus, result.CreditOnlyStatus, result.Closing, result.ClosedStatus, result.ManualHoldFound, result.PaymentDueDate, result.ProductCode, result.SplitPaymentSuspect));
            return result;
        }

        public bool GetClosingBalance(ItemIdentifier iid, string account, ref decimal balance, bool assumeHealthy)
        {
            bool result = false;
            balance = 0; 
            SetupService();
            Trace(iid.ReturnItemID, account, string.Format("GetClosingBalance input.  AssumeHealthy:{0}", assumeHealthy));
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    double avail = 0; double close = 0; string holddescription = ""; bool hasmanualhold = false; bool closingbalance = false;
                    
                    if (m_Service.AcctInqRq(account, ref avail, ref close, ref holddescription, ref hasmanualhold, ref closingbalance))
                    {
                        balance = (decimal)close;
                        result = true;

                        break;
                    }
                    if (!IsOnline() && !result)
                    {
                        balance = -1000;
                        result = true;

                        break;
                    }

                    // If we get here, we did not find the account.  Retry
                    HandleRetry(iid, ref i, "Unable to retrieve closing balance for "+account, assumeHealthy);
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                }
                catch (Exception ex)
                {
                    HandleException(ex, iid, ref i, assumeHealthy);
                }
            }
            Trace(iid.ReturnItemID, account, string.Format("GetClosingBalance result. Retrieved:{0}, Balance:{1:C}", result, balance));
            return result;
        }
        public bool AdjustMemberAccount(ItemIdentifier iid, string RRN, bool debit, string memberaccount, string accessnumber, double checkamount, string ledgeraccount, string costcenter, double feeamount, string feeledgeraccount, string feecostcenter, string JVDescription, ref string blastresultcode, bool assumeHealthy)
        {
            Trace(iid.ReturnItemID, memberaccount, string.Format("AdjustMemberAccount input for {0}. CheckAmount:{1:C}, FeeAmount:{2}, AssumeHealthy:{3}",
                RRN, checkamount, feeamount, assumeHealthy));
            if (blastresultcode == null)
                throw new Exception("Result code variable is null");
            if (RRN == null)
                throw new Exception("RRN is null");
            if (memberaccount == null)
                throw new Exception("Member account is null");
            if (accessnumber == null)
                throw new Exception("Access number is null");
            if (ledgeraccount == null)
                throw new Exception("Ledger account is null");
            if (costcenter == null)
                throw new Exception("Cost center is null");
            if (feeledgeraccount == null)
                throw new Exception("Fee ledger account is null");
            if (feecostcenter == null)
                throw new Exception("Fee cost center is null");
            if (JVDescription == null)
                throw new Exception("JVDescription is null");
            SetupService();
            if (!IsOnline())
            {
                memberaccount = memberaccount.TrimStart('0');
            }

            DBLogger logger = new DBLogger();
            bool result = false;
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    if (X9Settings.TraceSQL)
                        logger.LogTechyMessage(string.Format("Starting AdjustMemberAccount for RRN {0}", RRN));

                    var benchmark = new MelsaRia.Tools.Benchmark();
                    result = m_Service.AdjustMemberAccount(RRN, debit, memberaccount, accessnumber, checkamount, ledgeraccount, costcenter, feeamount, feeledgeraccount, feecostcenter, JVDescription, ref blastresultcode);

                    if (X9Settings.TraceSQL)
                    {
                        logger.Benchmark = benchmark.Duration;
                        logger.LogTechyMessage(string.Format("AdjustMemberAccount returned {0} for RRN {1}", result, RRN));
                    }

                    if (!result)
                    {
                        // If we cannot access SOA still , assume that SOA is down and retry.
                        if (HandleRetry(iid, ref i, "Unable to adjust member account. Checking to see if SOA is down.", assumeHealthy))
                            continue;
                    }
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    if (X9Settings.TraceSQL)
                        logger.LogInformationMessage(string.Format("Exception in AdjustMemberAccount for RRN {0}. {1}", RRN, ex.Message));

                    HandleException(ex, iid, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            Trace(iid.ReturnItemID, memberaccount, string.Format("AdjustMemberAccount result for {0}. Result:{1}, BlastResultCode:{2}", RRN, result, blastresultcode));
            return result;
        }
        public bool MemoPostFYI(ItemIdentifier iid, string account, string access, string memo, bool assumeHealthy)
        {
            bool result = false;
            SetupService();
            Trace(iid.ReturnItemID, account, string.Format("MemoPostFYI input. AssumeHealthy:{0}", assumeHealthy));
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    result = m_Service.MemoPostFYI(account, access, memo);
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    HandleException(ex, iid, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            Trace(iid.ReturnItemID, account, string.Format("MemoPostFYI result. Result:{0}", result));
            return result;
        }
        public bool? IsBusinessDay(DateTime dt, bool assumeHealthy=false)
        {
            bool? result = null;

            if (dt <= DateTimeEx.EarliestDate())
                throw new Exception("Date is not set so cannot determine business day");

            SetupService();
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    result = m_Service.isBusinessDay(dt);
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, null, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    HandleException(ex, null, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            // Because SOA can return false if it finds some error, a Thursday reported as not a business day is treated as one.
            // Only do this when SOA is totally offline
            if ( ! IsOnline() )
            {
                if (result == false && dt.DayOfWeek == DayOfWeek.Thursday)
                {
                    result = true;
                }
            }

            return result;
        }
        public bool PlaceHold(ItemIdentifier iid, string account, double checkamount, bool assumeHealthy)
        {
            bool result = false;

            DBLogger logger = new DBLogger();
            logger.ForceTechyInfo = true;

            try
            {
                Trace(iid.ReturnItemID, account, string.Format("PlaceHold input. CheckAmount:{0}, AssumeHealthy:{1}", checkamount, assumeHealthy));

                var benchmark = new MelsaRia.Tools.Benchmark();

                if (string.IsNullOrEmpty(account))
                    throw new Exception("Account not set");

                SetupService();

                // Calculate the business day hold period
                DateTime? holdDate = X9Calendar.GetBusinessDate(DateTime.Now, m_Service.BusinessDayHoldPeriod);
                if (holdDate.IsEmpty())
                    throw new Exception("Cannot determine hold period");

                int businessDayHoldPeriod = (holdDate.Value - DateTime.Now.AtMidnight()).Days;

                logger.TechyInfo = string.Format("Account:{0} Amount:{1} CalendarHoldPeriod:{2} BusinessDayHoldPeriod:{3} BusinessHoldDate:{4}",
                    null == account ? "NotSet" : account, checkamount, m_Service.BusinessDayHoldPeriod, businessDayHoldPeriod, holdDate);

                if ( X9ServerGlobals.AccountingService.IsOnline() )
                {
                    for (int nRetry = 0; nRetry < NumberOfRetries; nRetry++)
                    {
                        try
                        {
                            // Wait until SOA is up before invoking the fucntion
                            WaitForSOA();

                            result = m_Service.placeHoldrq(account, checkamount, businessDayHoldPeriod);
                            if (!result && HandleRetry(iid, ref nRetry, "Unable to post place hold on account. Checking to see if SOA is down.", assumeHealthy))
                                continue;
                            break;
                        }
                        catch (System.Web.Services.Protocols.SoapException soapex)
                        {
                            HandleSoapException(soapex, iid, ref nRetry, assumeHealthy);
                        }
                        catch (Exception ex)
                        {
                            HandleException(ex, iid, ref nRetry, assumeHealthy);
                        }
                    }
                }
                else
                {
                    result = true;
                }

                logger.Benchmark = benchmark.Duration;
                if (result)
                    logger.LogItemInformationMessage(iid, EAuditType.GeneralItem, null, string.Format("Put item on hold for {0}", businessDayHoldPeriod));
                else
                    logger.LogErrorMessage(iid, EAuditType.GeneralItem, null, string.Format("Unable to put item on hold for {0}", businessDayHoldPeriod));
            }
            catch(Exception ex)
            {
                logger.LogErrorMessage(ex, iid, EAuditType.GeneralItem, null, string.Format("Error in PlaceHold. {0}", ex.Message));
                throw;
            }

            return result;
        }

        public bool CancelHold(ItemIdentifier iid, string account, double checkamount, bool manualHold, bool assumeHealthy)
        {
            bool result = false;
            SetupService();
            Trace(iid.ReturnItemID, account, string.Format("CancelHold input for ReturnItemId:{0}. ManualHold:{1}, AssumeHealthy:{2}", iid.ReturnItemID, manualHold, assumeHealthy));
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    result = m_Service.cancelHoldrq(account, checkamount, manualHold);
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    HandleException(ex, iid, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            Trace(iid.ReturnItemID, account, string.Format("CancelHold result. Result:{0}", result));
            return result;
        }

        public string BankLookUp(ItemIdentifier iid, string RoutingNumber, bool assumeHealthy)
        {
            string bankName = RoutingNumber;

            Trace(iid.ReturnItemID, null, string.Format("BankLookUp input. RoutingNumber:{0}, AssumeHealthy:{1}", RoutingNumber, assumeHealthy));
            SetupService();
            for (int i = 0; i < NumberOfRetries; i++)
            {
                try
                {
                    // Wait until SOA is up before invoking the fucntion
                    WaitForSOA();

                    bankName = m_Service.BankLookUp(RoutingNumber);
                }
                catch (System.Web.Services.Protocols.SoapException soapex)
                {
                    HandleSoapException(soapex, iid, ref i, assumeHealthy);
                    continue;
                }
                catch (Exception ex)
                {
                    HandleException(ex, iid, ref i, assumeHealthy);
                    continue;
                }

                break;
            }

            Trace(iid.ReturnItemID, null, "BankLookup result. Result:" + bankName);
            return bankName;
        }

        public static void ConvertToAccountInfo(string accountNumber, DALSANO_SOA_Class.AccountingServices.AccountInqResult result, ref ItemAccountInfo accountInfo)
        {
            accountInfo.AccountNum          = accountNumber;
            accountInfo.AccountType         = result.AccountType;
            accountInfo.AccountSubType      = result.AccountSubType;
            accountInfo.AccessNumber        = result.AccessNumber;
            accountInfo.AvailableBalance    = Convert.ToDecimal( result.Available);
            accountInfo.ClosingBalance      = Convert.ToDecimal( result.Closing);
            accountInfo.ProductCode         = result.ProductCode;
            accountInfo.IsCreditOnly        = Convert.ToBoolean( result.CreditOnlyStatus);
            accountInfo.AccountIsClosed     = Convert.ToBoolean( result.ClosedStatus);
            accountInfo.FullName            = result.MemberInfo.fullname;
            accountInfo.Address1            = result.MemberInfo.address1;
            accountInfo.Address2            = result.MemberInfo.address2;
            accountInfo.Address3            = result.MemberInfo.address3;
            accountInfo.Address4            = result.MemberInfo.address4;
            accountInfo.City                = result.MemberInfo.city;
            accountInfo.StateProvince       = result.MemberInfo.stateprovince;
            accountInfo.PostalCode          = result.MemberInfo.postalcode;
            accountInfo.CountryCode         = result.MemberInfo.countrycode;
            accountInfo.ChargedOffStatus    = (EChargedOffStatus) (result.ChargedOffStatus ? 1 : 0);
            accountInfo.ManualHoldFound     = Convert.ToBoolean( result.ManualHoldFound);
        }

        /// <summary>
        /// Will trace to the database any SOA results when it was turned on in the SOA config C:\MelsaRia\Crossproduct_Info_Exchange\SOA_Dll_Blast_Config.config
        /// </summary>
        /// <param name="message"></param>
        private void Trace(long? returnItemID, string account, string message)
        {
            if (m_Service != null)
            {
                if (m_Service.TRACE)
                {
                    // Mask all but the first and last character of the account
                    string input = "TRACE. " + message;
                    if (null != account)
                    {
                        StringBuilder maskAccount = new StringBuilder();
                        for (int i = 0; i < account.Length; i++)
                        {
                            if (i == 0 || i == account.Length - 1)
                                maskAccount.Append(account[i]);
                            else
                                maskAccount.Append('X');
                        }

                        input += string.Format(", Account:{0}", maskAccount);
                    }

                    DBLogger logger = new DBLogger("Trace Accounting");
                    logger.AuditType = EAuditType.GeneralItem;
                    logger.Item.ReturnItemID = returnItemID;
                    logger.ForceTechyInfo = true;
                    logger.TechyInfo = "To turn off tracing, set TRACE to false in " + X9ServerGlobals.AccountingServiceConfig; 
                    logger.LogTechyMessage(input);
                }
            }
        }
    }
}
