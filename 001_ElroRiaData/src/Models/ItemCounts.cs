using ElroRia.Data;
using ElroRia.Data.Types;
using System.Text;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Shows counts of items based on certain settings like status,  focus, or both.
    /// </summary>
    public class ItemCounts
    {
        #region Properties

        /// <summary>
        /// Count of the number of items.
        /// </summary>
        public int ItemCount { get; set; }

        /// <summary>
        /// The name of the batch for this item count. Can be null in some cases like when we're counting an entire section.
        /// </summary>
        public string BatchName { get; set; }

        /// <summary>
        /// The id of the batch for this item count. Can be -1 in some cases like when we're counting an entire section.
        /// </summary>
        public long BatchId { get; set; }

        /// <summary>
        /// If the count matches an error focus then count that error focus separately.
        /// </summary>
        public ItemFocus ItemFocus { get; set; }

        /// <summary>
        /// The status in question
        /// </summary>
        public ItemStatus ItemStatus { get; set; }
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public ItemCounts()
        {
            // These defaults describe an empty count not tied to any batch: zero items, blank
            // name, batch id -1, and no status.
            ItemCount = 0;
            BatchName = string.Empty;
            // -1 marks a count that covers more than one batch, such as a whole section.
            BatchId = -1;
            // A new ItemFocus is created here so ToString can read its members without a null
            // check on ItemFocus itself.
            ItemFocus = new ItemFocus();
            ItemStatus = ElroRia.Data.Types.ItemStatus.NoStatus;
        }

        /// <summary>
        /// Display the completion information.
        /// </summary>
        /// <returns>A string representation of the information about the batch completion condition.</returns>
        public override string ToString()
        {
            var builder = new StringBuilder();
            // Each focus that has a value adds a leading space and its name, so two set focuses
            // give, for example, " X Y".
            var foc = string.Empty;
            if (ItemFocus.AmountFocus.HasValue)
            {
                foc = $"{foc} {ItemFocus.AmountFocus}";
            }
            if (ItemFocus.ErrorFocus.HasValue)
            {
                foc = $"{foc} {ItemFocus.ErrorFocus}";
            }
            if (ItemFocus.ImageFocus.HasValue)
            {
                foc = $"{foc} {ItemFocus.ImageFocus}";
            }
            if (ItemFocus.MicrFocus.HasValue)
            {
                foc = $"{foc} {ItemFocus.MicrFocus}";
            }
            // With no focus set, the text ends with "and error ." because foc stays empty.
            builder.AppendLine($"Batch {BatchName} contains {ItemCount} items with status {ItemStatus} and error {foc}. ");

            return builder.ToString();
        }
    }
}
