/*
 * Column alignment and data-type choices for reports, each numbered from zero in declaration
 * order.
 */
using System;

namespace MelsaRia.X9SQL.Reports
{
	public enum ReportColumnAlignment
	{
		Left,
		Right,
		Center
	};

	public enum ReportColumnDataType
	{
		String,
		Currency,
		Date,
		Time,
		TimeSpan,
		Integer,
		Boolean,
	};
}
