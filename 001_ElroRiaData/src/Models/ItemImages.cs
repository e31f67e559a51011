using System;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Contains item image information.
    /// </summary>
    public class ItemImages
    {
        /// <summary>
        /// Gets or sets the id of the icl image being requested.
        /// </summary>
        public long ItemId { get; set; }

        /// <summary>
        /// The id of the batch in which the icl exists.
        /// </summary>
        public long? BatchId { get; set; }

        /// <summary>
        /// The id of the transaction in which the icl exists.
        /// </summary>
        public long? TransactionId { get; set; }
        
        /// <summary>
        /// Gets or sets the path of the front icl image.
        /// </summary>
        public string FrontImagePath { get; set; }

        /// <summary>
        /// Gets or sets the path of the rear icl image.
        /// </summary>
        public string RearImagePath { get; set; }

        /// <summary>
        /// Gets or sets the sequence of the front icl image in the transaction file.
        /// </summary>
        public int? FrontImageIndex { get; set; }
        
        /// <summary>
        /// Gets or sets the sequence of the rear icl image in the transaction file.
        /// </summary>
        public int? RearImageIndex { get; set; }

        /// <summary>
        /// ItemType
        /// </summary>
        public int? ItemType { get; set; }

        /// <summary>
        /// ItemStatus
        /// </summary>
        public int? ItemStatus { get; set; }

        /// <summary>
        /// The path where the front image will be uploaded.
        /// </summary>
        public string InputFrontImagePath { get; set; }

        /// <summary>
        /// The path where the rear image will be uploaded.
        /// </summary>
        public string InputRearImagePath { get; set; }

        /// <summary>
        /// An alternate search parameter for batch name input
        /// </summary>
        public string BatchName { get; set; }
        
        /// <summary>
        /// An alternate search parameter for transaction name input
        /// </summary>
        public string TransactionName { get; set; }

        /// <summary>
        /// The date for which the batch was created.
        /// </summary>
        public DateTime BatchApprovedDate { get; set; }

        /// <summary>
        /// The full path to the front image to be extracted.
        /// </summary>
        public string FrontImageExtractPath { get; set; }

        /// <summary>
        /// The full path to the rear image to be extracted.
        /// </summary>
        public string RearImageExtractPath { get; set; }

        /// <summary>
        /// The section assigned to the item.
        /// </summary>
        public long? SectionId { get; set; }

        /// <summary>
        /// ItemStatusReason
        /// </summary>
        public int? ItemStatusReason { get; set; }
    }
}
