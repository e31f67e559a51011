// Controls of the BELTALIA_X9ExportImages markup (declared nowhere in the code-behind parts).
public partial class BELTALIA_X9ExportImages
{
    protected global::System.Web.UI.WebControls.GridView gvFileList;
}
