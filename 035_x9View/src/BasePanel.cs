/*
 * Base user control whose helpers let derived panels format dates, times, amounts and counts
 * through X9View.FormatForDisplay, with the Canadian option passed through.
 */
using System.Windows.Forms;
using x9View.Fields;

namespace x9View
{
  public class BasePanel : UserControl
  {
    protected string DisplayDate(x9View.Fields.x9Date dt, bool isCanadian)
    {
      return X9View.FormatForDisplay(dt, isCanadian);
    }

    protected string DisplayTime(x9View.Fields.x9Time dt, bool isCanadian)
    {
      return X9View.FormatForDisplay(dt, isCanadian);
    }

    /// <summary>
    /// If the stored amount differs from the calculated one, both are shown as "stored
    /// (calculated)"; for example, 10 and 12 give "10 (12)" in display format. Otherwise only the
    /// stored amount is shown.
    /// </summary>
    protected string DisplayValue(x9View.Fields.x9Amount amount, x9View.Fields.x9Amount calculatedAmount, bool isCanadian)
    {
      string value = "";
      if ((decimal)amount != (decimal)calculatedAmount)
        value = string.Format("{0} ({1})", X9View.FormatForDisplay(amount, isCanadian), X9View.FormatForDisplay(calculatedAmount, isCanadian));
      else
        value = X9View.FormatForDisplay(amount, isCanadian);
      return value;
    }

    protected string DisplayValue(int number, int calculatedNumber, bool isCanadian)
    {
      string value = "";
      if (number != calculatedNumber)
        value = string.Format("{0} ({1})", X9View.FormatForDisplay((object)number, isCanadian), X9View.FormatForDisplay((object)calculatedNumber, isCanadian));
      else
        value = X9View.FormatForDisplay((object)number, isCanadian);
      return value;
    }
  }
}
