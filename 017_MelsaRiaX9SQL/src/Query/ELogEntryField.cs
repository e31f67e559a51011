/*
 * Lists eleven fields as enum values, numbered implicitly from LogType as 0 to Message as 10.
 */
namespace MelsaRia.X9SQL.Query
{
	/// <summary>
	/// Inserting or reordering members changes the numbers of the members after them.
	/// </summary>
	public enum ELogEntryField
	{
		LogType,
		LogDateTime,
		Subject,
		UserName,
		Computer,
		AuditType,
		IsIncoming,
		ReturnRef,
		LogID,
		PayorSequenceNum,
		Message,
	}
}
