namespace MelsaRia.WebServices.Verify
{
  //format of the check image sent in VerifyItemData.Image
  public enum VerifyImageType
  {
    Tiff = 0,
    Jpeg
  }
}
