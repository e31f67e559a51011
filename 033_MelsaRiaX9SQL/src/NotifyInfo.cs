/*
 * Holds the details of one notification: file and item identity, subject, two message texts,
 * vendor, category, item and duplicate counts, and an optional attachment.
 */
namespace MelsaRia.X9SQL
{
  class NotifyInfo
  {
    public long? FileID { get; set; }
    public ItemIdentifier ItemIdentifier { get; set; }
    public string Filename { get; set; }
    public string Subject { get; set; }
    public string Message { get; set; }
    public string Message2 { get; set; }
    public string Vendor { get; set; }
    public int? ItemCategoryID { get; set; }
    public bool ReCalculated { get; set; }
    public bool AdminOnly { get; set; }
    /// <summary>
    /// Both counts are nullable, so null can stand apart from a count of zero.
    /// </summary>
    public long? NumItems { get; set; }
    public long? NumDuplicateItems { get; set; }
    public string Attachment { get; set; }

    public NotifyInfo()
    {
			AdminOnly = false;
    }
  }
}
