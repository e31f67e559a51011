namespace MelsaRia.X9SQL
{
	/// <summary>
	/// What routing did with one item: the rule that decided it, a message, and the category and
	/// status the item was moved to.
	/// </summary>
	public class RoutingResult
	{
		public ERoutingRule RoutingRule { get; set; } = ERoutingRule.Undefined;
		public string Message { get; set; }
		public int? ItemCategoryID { get; set; }
		public EItemStatus? ItemStatus { get; set; }
	}
}
