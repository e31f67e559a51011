/*
 * Holds the values for updating a single item. A null string or an empty nullable means that field
 * is not set. The constructor fills in the identifier and the reservation. IsPopulated then tells
 * a caller whether any update field beyond those was set.
 */
using System;

namespace MelsaRia.X9SQL
{
    public class ItemUpdateExInfo
    {
        public ItemIdentifier ItemIdentifier { get; set; }
        public int UserID { get; set; }
        public string CurrentAccount { get; set; }
        public EReservation Reservation { get; set; }
        public string PayeeName { get; set; }
        public string MakerName { get; set; }
        public DateTime? DepositDate { get; set; }
        public long? ReviewOrder { get; set; }
        public ERoutingStatus? RoutingStatus { get; set; }
        public ECloseStatus? CloseStatus { get; set; }
        public DateTime? CheckDate { get; set; }
        public Boolean? IsSplitPaymentSuspect { get; set; }
        public Boolean? Processed { get; set; }
        public Boolean? ManuallyProcessed { get; set; }

        public Boolean? AccessedBy { get; set; }
        public Boolean? IsPaperCapture { get; set; }
        public string PaperCaptureFileName { get; set; }
        public string PaperCaptureSourceGL { get; set; }
        public Boolean? PaperCaptureGenLetter { get; set; }
        public int? PaperCaptureUserID { get; set; }
        public string FrontImageFileName { get; set; }
        public string RearImageFileName { get; set; }
        public int? LastSplitCategoryID { get; set; }
        public int? CarConf { get; set; }
        public int? MicrConf { get; set; }

        public ItemUpdateExInfo()
            : base()
        {
            // Until a caller replaces it, the identifier names a forward item with no ID value.
            ItemIdentifier = new ItemIdentifier(EItemType.ForwardItem, default(long?));
            Reservation = EReservation.RequireReservation;
        }

        /// <summary>
        /// ItemIdentifier, UserID and Reservation are not checked, so an object that holds only
        /// those values returns false.
        /// </summary>
        public bool IsPopulated()
        {
           // CurrentAccount, MakerName and PayeeName count as set only when non-empty, while the
           // image, file-name and GL strings count when non-null; for example, an empty
           // PaperCaptureFileName alone returns true but an empty PayeeName alone returns false.
           return !String.IsNullOrEmpty(CurrentAccount) ||
                !String.IsNullOrEmpty(MakerName) ||
                !String.IsNullOrEmpty(PayeeName) ||
                DepositDate.HasValue ||
                ReviewOrder.HasValue ||
                RoutingStatus.HasValue ||
                CheckDate.HasValue ||
                IsSplitPaymentSuspect.HasValue ||
                Processed.HasValue ||
                ManuallyProcessed.HasValue ||
                AccessedBy.HasValue ||
                IsPaperCapture.HasValue ||
                PaperCaptureFileName != null ||
                PaperCaptureSourceGL != null ||
                PaperCaptureGenLetter.HasValue ||
                PaperCaptureUserID.HasValue ||
                FrontImageFileName != null ||
                RearImageFileName != null ||
                CarConf.HasValue ||
                MicrConf.HasValue ||
                CloseStatus.HasValue ||
                LastSplitCategoryID.HasValue;
        }
    }
}
