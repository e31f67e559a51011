/*
 * Describes one column of a table report: its header text, source field, width, data type, and how
 * its values are formatted and aligned. The constructor sets defaults and picks a format string
 * from the data type. The fluent methods then adjust a column in place and return it, so calls
 * chain after AddDataColumn or AddGroupHeaderColumn, as with WithTextWrap.
 */
namespace MelsaRia.X9SQL.Reports
{
	public class ReportColumn
	{
		public string HeaderText { get; private set; }
		public string[] HeaderTextRows { get; private set; }
		public string FieldName { get; private set; }
		public int Width { get; private set; }
		public ReportColumnDataType DataType { get; private set; }
		public ReportColumnAlignment Alignment { get; private set; }
		public bool TrackTotals { get; private set; }
		/// <summary>
		/// This is the only property with a public setter, so it can change after construction as
		/// well as through WithFillCharacter.
		/// </summary>
		public char FillCharacter { get; set; }
		public string FormatString { get; private set; }
		public bool WrapText { get; private set; }
		/// <summary>
		/// Defaults to ": " and is changed only by WithGroupHeaderSeparator, which returns nothing
		/// and so cannot be chained.
		/// </summary>
		public string GroupHeaderSeparator { get; private set; }
		public bool BlankIfZero { get; private set; }


		public ReportColumn(string headerText, string fieldName, ReportColumnDataType dataType, int width)
		{
			HeaderText = headerText;
			FieldName = fieldName;
			DataType = dataType;
			Width = width;

			// Splitting on newlines turns "Return\nReason" into two header rows, "Return" and
			// "Reason".
			HeaderTextRows = HeaderText.Split('\n');

			// Defaults are left aligned, no totals, space fill and no zero blanking; each can be
			// changed later through the fluent methods.
			Alignment = ReportColumnAlignment.Left;
			TrackTotals = false;
			FillCharacter = ' ';
			GroupHeaderSeparator = ": ";
			BlankIfZero = false;

			switch (dataType)
			{
				case ReportColumnDataType.Currency:
				{
					// C is culture currency formatting, so 1234.5 prints as $1,234.50 under en-US.
					FormatString = "C";
					break;
				}

				case ReportColumnDataType.Date:
				{
					FormatString = "MM/dd/yyyy";
					break;
				}

				case ReportColumnDataType.Time:
				{
					// HH is the 24-hour clock, so the time prints as 14:05 rather than 2:05.
					FormatString = "HH:mm";
					break;
				}

				case ReportColumnDataType.TimeSpan:
				{
					FormatString = @"th\:mm";
					break;
				}

				case ReportColumnDataType.Integer:
				{
					// N0 groups digits and shows no decimals, so 1234 prints as 1,234 under en-US.
					FormatString = "N0";
					break;
				}

				case ReportColumnDataType.Boolean:
				{
					FormatString = "YES;0;NO";
					break;
				}

				case ReportColumnDataType.String:
				default:
				{
					// Strings and any unlisted type get no format string.
					FormatString = null;
					break;
				}
			}
		}

		public ReportColumn RightAlign()
		{
			Alignment = ReportColumnAlignment.Right;
			return this;
		}

		public ReportColumn CenterAlign()
		{
			Alignment = ReportColumnAlignment.Center;
			return this;
		}

		public ReportColumn CurrencyBlankIfZero()
		{
			BlankIfZero = true;
			return this;
		}

		public ReportColumn TrackTotal()
		{
			TrackTotals = true;
			return this;
		}

		public ReportColumn WithFillCharacter(char ch)
		{
			FillCharacter = ch;
			return this;
		}

		public ReportColumn WithFormatString(string format)
		{
			FormatString = format;
			return this;
		}

		public ReportColumn WithTextWrap()
		{
			WrapText = true;
			return this;
		}

		public void WithGroupHeaderSeparator(string separator)
		{
			GroupHeaderSeparator = separator;
		}

		/// <summary>
		/// No ReportColumn in AddGroupHeaderColumn should need to change "dynamically" to re-use the column header. So anytime the column header needs
		/// to change during report generation, ReportColumn.HeaderText should be updated via this method.
		/// </summary>
		/// <param name="headerText">This headerText replaces the current header</param>
		public void UpdateHeaderText(string headerText)
		{
			HeaderText = headerText;
		}
	}
}
