/*
 * Printable image view: on the first request it decrypts the label text and the front and rear
 * image URLs from the query string. It then registers a startup script that opens the browser's
 * print dialog.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Configuration;
using MelsaRia.Tools;

public class ImagePrint : System.Web.UI.Page
{
    protected System.Web.UI.HtmlControls.HtmlForm form1;
    protected System.Web.UI.WebControls.Label LabelFileInfo;
    protected System.Web.UI.WebControls.Image ImageFront;
    protected System.Web.UI.WebControls.Image ImageRear;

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
        // Values decrypt only if they were encrypted with the same EncryptPassword key. Each
        // parameter is optional, and an absent one leaves its control unchanged.
        SymetricEncryption encryptor = new SymetricEncryption(ConfigurationManager.AppSettings["EncryptPassword"]);
        if (!String.IsNullOrEmpty(Request.QueryString["Label"]))
        {
            LabelFileInfo.Text = encryptor.Decrypt(Request.QueryString["Label"]);
        }
        if (!String.IsNullOrEmpty(Request.QueryString["Front"]))
        {
            ImageFront.ImageUrl = encryptor.Decrypt(Request.QueryString["Front"]);
        }
        if (!String.IsNullOrEmpty(Request.QueryString["Rear"]))
        {
            ImageRear.ImageUrl = encryptor.Decrypt(Request.QueryString["Rear"]);
        }
    }
}
