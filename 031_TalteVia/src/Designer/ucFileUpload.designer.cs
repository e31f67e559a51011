// Controls of the ucFileUpload markup (declared nowhere in the code-behind parts).
public partial class ucFileUpload
{
    protected global::System.Web.UI.WebControls.FileUpload FileUploadMain;
}
