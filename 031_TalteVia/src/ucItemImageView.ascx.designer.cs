public partial class ucItemImageView
{
  protected System.Web.UI.WebControls.Panel pnlFrontImage;
  protected System.Web.UI.WebControls.ImageButton imgFront;
  protected System.Web.UI.WebControls.Label lblNoFrontImage;
  protected System.Web.UI.WebControls.Panel pnlRearImage;
  protected System.Web.UI.WebControls.ImageButton imgRear;
  protected System.Web.UI.WebControls.Label lblNoRearImage;
  protected System.Web.UI.WebControls.ImageButton btnInvert;
  protected System.Web.UI.WebControls.ImageButton btnRotateCounterClockwise;
  protected System.Web.UI.WebControls.ImageButton btnRotateClockwise;
  protected System.Web.UI.WebControls.ImageButton btnZoomOut;
  protected System.Web.UI.WebControls.ImageButton btnZoomIn;
  protected System.Web.UI.WebControls.ImageButton btnResetImage;
}
