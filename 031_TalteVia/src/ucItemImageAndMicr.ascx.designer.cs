public partial class ucItemImageAndMicr
{
  protected ucAjaxCollapsiblePanel ucAjaxCollapsiblePanel;
  protected ucItemImageView ucItemImageView;
  protected ucItemMicrLine ucItemMicrLine;
}
