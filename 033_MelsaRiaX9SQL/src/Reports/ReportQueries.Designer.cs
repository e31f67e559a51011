namespace MelsaRia.X9SQL.Reports {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ReportQueries {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ReportQueries() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("MelsaRia.X9SQL.Reports.ReportQueries", typeof(ReportQueries).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT
        ///		r.X9RecordType As X9RecordType1,
        ///		cm.X9RecordType As X9RecordType2,
        ///		s.LastSessionBoundaryTime,
        ///		vw.IrdAmount As IrdDebitAmount,
        ///		i.* 
        ///	FROM Session s
        ///		 JOIN Record r on s.FilingId = r.FilingId
        ///		 JOIN CoreData cd on r.RecId = cd.RecId
        ///		 JOIN Item i on r.RecId = i.RecId
        ///		 LEFT JOIN ChecksVW vw on vw.ItemId = i.ItemId
        ///		 LEFT JOIN CheckMicr cm on cm.RecId = r.RecId
        ///	WHERE ((@BeginDt IS NULL) OR (s.LastSessionBoundaryTime &gt;= @BeginD [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string AdjustmentData {
            get {
                return ResourceManager.GetString("AdjustmentData", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to select 
        ///    sum(i.AdjustmentDebitAmount) As Debits, 
        ///    sum(i.AdjustmentCreditAmount) As Credits 
        ///from Session s 
        ///    join Record r on s.FilingId = r.FilingId 
        ///    join CoreData cd on r.RecId = cd.RecId 
        ///    join Item i on r.RecId = i.RecId
        ///where (@BeginDt is null or s.LastSessionBoundaryTime &gt;= @BeginDt)
        ///    and (@EndDt is null or s.LastSessionBoundaryTime &lt;= @EndDt) 
        ///    and (@BankRT is null or cd.BankRT = @BankRT)
        ///    and (i.AdjustmentCreditAmount is not null or i.AdjustmentDebitAmount is not null)
        ///    and (select count(ItemId) from dbo.EagleItemsOverrideVW eio where eio.ItemId = i.ItemId) = 0.
        /// </summary>
        internal static string AdjustmentDebitCreditTotals {
            get {
                return ResourceManager.GetString("AdjustmentDebitCreditTotals", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	A2.CreditStatusCode0 As ItemCreditStatus0, 
        ///	A.CreditStatus As AdjustmentCreditStatus,
        ///	A.CreditStatusDescription As AdjustmentCreditStatusDescription,
        ///	A.CreditStatusUpdateDate As AdjustmentDate,
        ///	A2.SessionStatus9FileCurrentState As ItemSessionStatus9FileCurrentState,
        ///	A2.SessionStatus4IndividualSessionCurrentState As ItemSessionStatus4IndividualSessionCurrentState
        ///From Credits A 
        ///	Left Join Checks A2 On A2.ItemId = A.ItemId
        ///where A.CreditStatusCode0 = @TranTypeID
        ///	and (@FilingAccessLFW is null or A2.AccessLFW = @FilingAccessLFW)
        ///	and (@FilingSequenceId is not null and A2.SessionSequenceId = @FilingSequenceId)
        ///	and (@RecId is not null and A2.RecId = @RecId)
        ///	and A.AdjustAgainstStatusCode0 is null
        ///	and A.AddendumAIndicat [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string AdjustmentUpdateStatus {
            get {
                return ResourceManager.GetString("AdjustmentUpdateStatus", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string CollectionsReturnedItemsReportData13008 {
            get {
                return ResourceManager.GetString("CollectionsReturnedItemsReportData13008", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select A.Savings As TotalSavings1, A.ItemTotal As ItemTotal1, * From 
        ///(SELECT /* FraudLostSavingsReport.rdlc */ 
        ///    P.BankRT, 
        ///    P.BankName, 
        ///    CD.DepositDate,
        ///    SUM(I.Amount) OVER() ItemTotal,
        ///	count(i.ItemId) OVER() ItemCount,
        ///	ROW_NUMBER() OVER(partition by I.ItemId ORDER BY I.ItemId) AS ItemIdOrder,
        ///    SUM(ItemStatusCode1) OVER() Savings
        ///FROM Checks I
        ///    LEFT JOIN CheckMicr CM [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string CollectionsReturnedItemsReportGroupHeaders13008 {
            get {
                return ResourceManager.GetString("CollectionsReturnedItemsReportGroupHeaders13008", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string DailyFinalDispositionReportData13010 {
            get {
                return ResourceManager.GetString("DailyFinalDispositionReportData13010", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 
        ///DECLARE @FDDCreditStatusCodes table (Code varchar(10) NOT NULL);
        ///INSERT into @FDDCreditStatusCodes values 
        ///	(&apos;MICRMODT&apos;), (&apos;MODTSR&apos;), (&apos;MODTNSR&apos;), (&apos;SRMODT&apos;), (&apos;NSRMODT&apos;), (&apos;CLAIMMODT&apos;), (&apos;ARTMODT&apos;), (&apos;MODTMICR&apos;), (&apos;OFFUSMODT&apos;), (&apos;CLAIMSMODT&apos;), (&apos;MODTCLAIMS&apos;), (&apos;MODTART&apos;);
        ///
        ///SELECT /* DailyFinalDispositionReportGroupHeaders13010.sql */ 
        ///    P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///   [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string DailyFinalDispositionReportGroupHeaders13010 {
            get {
                return ResourceManager.GetString("DailyFinalDispositionReportGroupHeaders13010", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 
        ///DECLARE @FraudCreditStatusCodes table (Code varchar(10) NOT NULL);
        ///INSERT into @FraudCreditStatusCodes values 
        ///	(&apos;FRAUD&apos;), (&apos;LSCLAIM&apos;);
        ///
        ///SELECT * from ( 
        ///SELECT	C.PayorBankRT,
        ///		(dbo.FormatRT(C.PayorBankRT) + &apos; - &apos; + PP.BankName) AS BankName,
        ///		C.PayeeName,
        ///		C.OnUsField,
        ///		C.AuxOnUsField,
        ///		Cm.WhichX9 [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string FraudLostSavingsReportDetailsData13009 {
            get {
                return ResourceManager.GetString("FraudLostSavingsReportDetailsData13009", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to 
        ///DECLARE @FraudCreditStatusCodes table (Code varchar(10) NOT NULL);
        ///INSERT into @FraudCreditStatusCodes values 
        ///	(&apos;FRAUD&apos;), (&apos;LSCLAIM&apos;);
        ///
        ///SELECT * from ( 
        ///SELECT	C.PayorBankRT,
        ///		(dbo.FormatRT(C.PayorBankRT) + &apos; - &apos; + PP.BankName) As BankName,
        ///		c.ItemId
        ///FROM	Checks C
        ///	JOIN Credits CDTS on CDTS.ItemId = C.ItemId
        ///	JOIN Session S on S.FilingId = C.FilingId
        ///	LEFT JOIN Session S9 on S9.FilingId = C.Filing9Id
        ///	LEFT JOIN Payor pp on pp.Rt = c.PayorBankRT
        ///WHERE ((@BeginDt is null) or ( s.Session [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string FraudLostSavingsReportSummaryData13009 {
            get {
                return ResourceManager.GetString("FraudLostSavingsReportSummaryData13009", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT DISTINCT 
        ///    I.PayorBankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string GeneralLedgerAdjustmentRedepositListingReportData {
            get {
                return ResourceManager.GetString("GeneralLedgerAdjustmentRedepositListingReportData", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT /* GeneralLedgerAdjustmentRedepositListingReportData.rdlc */
        ///	PayeeName,	
        ///	PayorBankRT,
        ///    BankName,
        ///    AccessLFW,
        ///    OnUsField,
        ///    AuxOnUsField,
        ///    CorrectedOnUsField,
        ///    WhichX9Record,
        ///    ItemRT,
        ///    ItemReturnDate As DateReturned,
        ///    ItemsReturnedBy as UserLAN,
        ///    DepositDate,
        ///    SettlementDate,
        ///    SessionSequenceID,
        ///    ItemSequenceId,
        ///    ItemReturnReasonCode,
        ///    MonetaryValueIdNum,
        ///    ArchFi [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string GeneralLedgerAdjustmentRedepositListingReportGroupHeader {
            get {
                return ResourceManager.GetString("GeneralLedgerAdjustmentRedepositListingReportGroupHeader", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT /* GeneralLedgerAdjustmentReportGroupHeader.rdlc */ DISTINCT
        ///	I.PayeeName, 
        ///	I.PayorBankRT, 
        ///	BankName, 
        ///	I.AccessLFW, 
        ///	I.OnUsField, 
        ///	I.AuxOnUsField, 
        ///	(I.OnUsField + ISNULL(I.AuxOnUsField, &apos;&apos;)) AS CorrectedOnUsField, 
        ///	I.WhichX9Record, 
        ///	dbo.FormatRT(I.ItemRT) AS ItemRT, 
        ///	(SELECT TOP 1 CM.InvalidCorrectionReason FROM Correction CM WHERE CM.ItemId = I.ItemId ORDER BY CM.OriginatedDateTime DESC) AS InvalidCorrectionReason, 
        ///	(SELECT TOP 1 CM.ValidCorrectionReason FROM Correction CM WHERE CM.ItemId = I.ItemId ORDER BY CM.OriginatedDateTime DESC) AS ValidCorrectionReason, 
        ///	I.OriginalItemRT, 
        ///	I.OriginalOnUsField, 
        ///	I.OriginalAuxOnUsField, 
        ///	(I.OriginalOnUsField + ISNULL(I.OriginalAuxOnUsField, &apos;&apos;)) AS CorrectedOnUsField, 
        ///	I.AdjustmentCr [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string GeneralLedgerAdjustmentReportGroupHeader {
            get {
                return ResourceManager.GetString("GeneralLedgerAdjustmentReportGroupHeader", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	SessionContact.TFN As RTNumber,
        ///	SessionContact.Session As Session,
        ///	SessionContact.Trace As TraceNumber,
        ///	SessionContact.CallSessionStart As SentDate,
        ///	CallDOS.ItemCount As ItemCountDOS,
        ///	CallNoDOS.ItemCount As ItemCountNoDOS,
        ///	CallZop.ItemCount As ItemCountZop,
        ///	CallZip1.ItemCount As ItemCountZip1,
        ///	CallZip3.ItemCount As ItemCountZip3,
        ///	ActivityDate.TimeOfReturn as FirstReturnDate,
        ///	pp.BankName as BankName
        ///From SessionContact SessionContact
        ///	Left Join Payor pp on pp.Rt = SessionContact.TFN
        ///	Left Join @Missing_R_Files mrf on mrf.X925RtField = SessionContact.TFN
        ///	Left Join OutboundCallNonDOS CallNoDOS on CallNoDOS.SCIdOutboundCallFileId = SessionContact.ContactId
        ///	Left Join OutboundCallDOS CallDOS on CallDOS. [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ImageCashLetterReportData13005 {
            get {
                return ResourceManager.GetString("ImageCashLetterReportData13005", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	Session.X925FileName As FileName1,
        ///	SessionContact.Session As Session2,
        ///	SessionContact.TFN As RTNumber,
        ///	SessionContact.Trace As TraceNumber,
        ///	SessionContact.CallSessionStart As SentDate,
        ///	CallDOS.ItemCount As ItemCountDOS,
        ///	CallNoDOS.ItemCount As ItemCountNoDOS,
        ///	CallZop.ItemCount As ItemCountZop,
        ///	CallZip1.ItemCount As ItemCountZip1,
        ///	CallZip3.ItemCount As ItemCountZip3,
        ///	ActivityDate.TimeOfReturn As FirstReturnDate,
        ///	ZDF_DOS_ChecksBeingReturned.*,
        ///	(SELECT TOP X9SETTINGS.[X] AmountField From Checks Where Session [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ImageCashLetterReportGroupHeaders13005 {
            get {
                return ResourceManager.GetString("ImageCashLetterReportGroupHeaders13005", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    I.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsNotWorkedByBusinessUnitAndSummaryReportData13003 {
            get {
                return ResourceManager.GetString("ItemsNotWorkedByBusinessUnitAndSummaryReportData13003", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField, 
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///	CDRC.ItemReturnReasonCode,
        ///    I.MonetaryValueIdNum,
        ///    CAH.Addendu [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsNotWorkedByBusinessUnitAndSummaryReportGroupHeaders13003 {
            get {
                return ResourceManager.GetString("ItemsNotWorkedByBusinessUnitAndSummaryReportGroupHeaders13003", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsWorkedByBusinessUnitAndSummaryReportData13002 {
            get {
                return ResourceManager.GetString("ItemsWorkedByBusinessUnitAndSummaryReportData13002", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsWorkedByBusinessUnitAndSummaryReportGroupHeaders13002 {
            get {
                return ResourceManager.GetString("ItemsWorkedByBusinessUnitAndSummaryReportGroupHeaders13002", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsWorkedByEmployeeAndSummaryReportData13001 {
            get {
                return ResourceManager.GetString("ItemsWorkedByEmployeeAndSummaryReportData13001", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string ItemsWorkedByEmployeeAndSummaryReportGroupHeaders13001 {
            get {
                return ResourceManager.GetString("ItemsWorkedByEmployeeAndSummaryReportGroupHeaders13001", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT 
        ///	I.PayorBankRT As PayorBankRT,
        ///	P.BankName As BankName,
        ///	I.PayeeName As PayeeName,
        ///	dbo.FormatRT(I.ItemRT) As ItemRT,
        ///	I.OnUsField As OnUsField,
        ///	I.AuxOnUsField As AuxOnUsField,
        ///	CM.WhichX9Record As IrdNum,
        ///	CO.ItemReturnDate As ItemReturnDate,
        ///	CO.LgcRecSeqNum As ItemSeqNum,
        ///	CO.SettlementDate As SettledDate,
        ///	CO.UserLAN As EmployeeID,
        ///	RO.SessionSequenceID As RetSessNum,
        ///	LateReturnsReasonStuff.ItemReturnReasonCode As UpdLateReturnReason,
        ///	I.Amount As Amount,
        ///	CD.Sessi [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string LateReturnsReportData13013 {
            get {
                return ResourceManager.GetString("LateReturnsReportData13013", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	Session.SessionId,
        ///	Session.LastBalancedSessionBoundary As BoundaryDate,
        ///	Session.FileSeqNum,
        ///	Session.RecSeqNum,
        ///	ACCESS.AccessID,
        ///	Session.FedWorkType As FedWorkType,
        ///	Session.SessionMXF As SessionMXF,
        ///	Session.BalanceMXF As BalanceMXF,
        ///	Session.Balanced As BalancedInd
        ///From Session Session
        ///	join ACCESS ACCESS on ACCESS.AccessUniqueNumID = Session.AccessUniqueNumID
        ///where (@BeginDt is null or Session.LastBalancedSessionBoundary &gt;= @BeginDt)
        ///	and (@EndDt is null or Session.LastBalancedSessionBoundary &lt;= @EndDt) 
        ///	and (@BankRT is null or Session.RT = @BankRT)
        ///	and (@UserId is null or Session.UserId = @UserId)
        ///	and (@ [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string LettersGeneratedReportData13004 {
            get {
                return ResourceManager.GetString("LettersGeneratedReportData13004", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	Session.LastBalancedSessionBoundary As ReportGroup1,
        ///	Session.SessionId As ReportGroup2,
        ///	Session.LastBalancedSessionBoundary,
        ///	Session.RT,
        ///	Session.SessionMXF,
        ///	Session.BalanceMXF,
        ///	Session.FileSeqNum,
        ///	Session.RecSeqNum,
        ///	ACCESS.AccessID,
        ///	Session.Balanced
        ///From Session Session
        ///	join ACCESS ACCESS on ACCESS.AccessUniqueNumID = Session.AccessUniqueNumID
        ///where (@BeginDt is null or Session.LastBalancedSessionBoundary &gt;= @BeginDt)
        ///	and (@EndDt is null or Session.LastBalancedSessionBoundary &lt;= @EndDt) 
        ///	and (@BankRT is null or Session.RT = @BankRT)
        ///	and (@UserId is null or Session.UserId = @UserId)
        ///	a [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string LettersGeneratedReportGroupHeaders13004 {
            get {
                return ResourceManager.GetString("LettersGeneratedReportGroupHeaders13004", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to No matching records found..
        /// </summary>
        internal static string NullDataSet {
            get {
                return ResourceManager.GetString("NullDataSet", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Select 
        ///	Checks.SessionSequenceId,
        ///   	Checks.ItemSequenceId,  
        ///   	Checks.RecId,
        ///	Checks.PayorBankRT,
        ///	Checks.ItemRT,
        ///	Checks.PayeeName,
        ///	Checks.OnUsField,
        ///	Checks.AuxOnUsField,
        ///	Checks.AmountField,
        ///	Checks.AccoauntOnUsTx,
        ///	CheckMicr.EceCreditDebitCode,
        ///	Checks.DepositDate As Timestamp,
        ///	Checks.DepositDate,
        ///	Checks.Amount,
        ///	bp.BankName,
        ///	det.CreditBalanceAdjustedAmount,
        ///	det.CreditCashAdjRedepositBalanceAmt,
        ///	det.TransactionAdjustedAmount,
        ///	det.TransactionAdjustedCrBalAmt,
        ///	det.My1AdjustedAmount,
        ///	det.My2Adju [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string DalsanoFirstReturnReportData {
            get {
                return ResourceManager.GetString("DalsanoFirstReturnReportData", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemReturnReasonCode,
        ///    CDMTL.MonetaryValueIdNum,
        ///    CAH.AddendumDataGrou [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string DalsanoReturnsReportData13011 {
            get {
                return ResourceManager.GetString("DalsanoReturnsReportData13011", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT * 
        ///	FROM 
        ///	(SELECT 
        ///	    R9.SSN, 
        ///	    R9.GroupCode,
        ///	    R9.BundlingDt, 
        ///	    R9.CreditNum,  
        ///	    R9.ECEInstNum, 
        ///	    R9.SecCode, 
        ///	    R9.ECETraceRT, 
        ///	    CDMTL.MTLLatestMonetaryValueTotal, 
        ///	    R9.EndPtSN, 
        ///	    R9.FRBSN, 
        ///	    CD.W25ProcLogFileName,
        ///	    CD.W25LPXCreationDt,
        ///	    CD.UserId 
        ///	FROM SM26%!(EXTRA string=ZDF_ClientRTWhere)%SM23 CD JOIN R9 ON CD.FilingId = R9.FilingId 
        ///	    LEFT JOIN CoreDataMonetaryTotalLockVW CDMTL ON CDMTL.RecId = CD.RecId
        ///	WHERE  (CAST(CDMTL.MTLLater [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string DalsanoSystemLogReportData13006 {
            get {
                return ResourceManager.GetString("DalsanoSystemLogReportData13006", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
		///	P.PaymentFileDescriptionX9,
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemRetur [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string SecurityCacsReportData13012 {
            get {
                return ResourceManager.GetString("SecurityCacsReportData13012", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT P.BankRT, 
        ///    P.BankName, 
		///	P.PaymentFileDescriptionX9,
        ///    RE.UserLAN ItemsReturnedBy, 
        ///    CD.DepositDate,
        ///    CD.SettlementDate, 
        ///    RE.SessionSequenceId, 
        ///    I.ItemSequenceId,  
        ///    DReDT.ItemReturnDate,
        ///    CM.AmountField,
        ///    CD.OnUsField,
        ///    CD.AuxOnUsField,
        ///    CD.OnUsField + ISNULL(CD.AuxOnUsField, &apos;&apos;) As CorrectedOnUsField,
        ///    CM.WhichX9Record,   
        ///    dbo.FormatRT(CD.ItemRT) AS ItemRT,
        ///    CD.PayorBankRT, 
        ///    CD.PayeeName, 
        ///    CDRC.ItemRet [rest of string was truncated]&quot;;.
        /// </summary>
        internal static string SecurityCacsReportGroupHeaders13012 {
            get {
                return ResourceManager.GetString("SecurityCacsReportGroupHeaders13012", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to SELECT /* SystemLogDIN */	U.FilingName,
        ///	HIST.StatusTime,
        ///	U.UserLAN,
        ///	HIST.Login as LDAPLogin,
        ///	HIST.Status,
        ///	HIST.ProcessType
        ///FROM UserStatusHistory HIST
        ///	LEFT JOIN UserAccess U ON U.UserAccessUserId = HIST.UserId
        ///WHERE
        ///	(HIST.StatusTime &gt;= CONVERT(datetimeoffset,@BeginDt)) And (HIST.StatusTime &lt;= CONVERT(datetimeoffset,@EndDt)).
        /// </summary>
        internal static string SystemLogDINData {
            get {
                return ResourceManager.GetString("SystemLogDINData", resourceCulture);
            }
        }
    }
}
