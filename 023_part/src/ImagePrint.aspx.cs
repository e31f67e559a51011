/*
 * Builds a print view: on first load it fills a label and the front and rear image URLs from
 * encrypted query-string values, decrypting them with the EncryptPassword app setting, then
 * registers a startup script that opens the browser's print dialog.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.Internal;
using MelsaRia.Tools;

public partial class ImagePrint : System.Web.UI.Page
{
    protected void Page_Load(object sender, EventArgs e)
    {
        if (!IsPostBack)
        {
            LoadQuery();
                ClientScript.RegisterStartupScript(this.GetType(), "startup", "window.print();", true);
        }
    }
    private void LoadQuery()
    {
        SymetricEncryption e = new SymetricEncryption(ConfigurationManager.AppSettings["EncryptPassword"]);
        // Each parameter is optional, and a missing or empty value leaves its control unchanged.
        if (!String.IsNullOrEmpty(Request.QueryString["Label"]))
        {
            LabelFileInfo.Text = e.Decrypt(Request.QueryString["Label"]);
        }
        if (!String.IsNullOrEmpty(Request.QueryString["Front"]))
        {
          ImageFront.ImageUrl = e.Decrypt(Request.QueryString["Front"]);
        }
        if (!String.IsNullOrEmpty(Request.QueryString["Rear"]))
        {
          ImageRear.ImageUrl = e.Decrypt(Request.QueryString["Rear"]);
        }
    }

}
