/*
 * Reads an uploaded file from the FileUploadMain control when the attach button is clicked and
 * splits its client-side name into a base name and an extension. It keeps the bytes and content
 * type in plain fields, then raises FileAttached so a subscriber can read them through the
 * read-only properties. The fields are not stored in ViewState, so they hold values only during
 * that postback.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.IO;
using System.Web.Profile;

public partial class ucFileUpload : System.Web.UI.UserControl
{
    protected void Page_Load(object sender, EventArgs e)
    {

    }

    //
    // File Upload Events

    public event EventHandler FileAttached;
    byte[] fileStream;
    public byte[] FileStream
    {
        get { return fileStream; }
    }
    string fileName;
    public string FileName
    {
        get { return fileName; }
    }
    string fileExtension;
    public string FileExtension
    {
        get { return fileExtension; }
    }
    string contentType;
    public string ContentType
    {
        get { return contentType; }
    }
    protected void ButtonAttach_Click(object sender, EventArgs e)
    {
        fileStream = new byte[FileUploadMain.PostedFile.ContentLength];
        FileUploadMain.PostedFile.InputStream.Read(fileStream, 0, fileStream.Length);
        // Keeps only the text after the last backslash, because some browsers send a full client
        // path; e.g. "C:\docs\report.v2.pdf" becomes "report.v2.pdf".
        fileName = FileUploadMain.PostedFile.FileName.Substring(FileUploadMain.PostedFile.FileName.LastIndexOf("\\") + 1);
        int extensionIndex = fileName.LastIndexOf(".");
        if (extensionIndex >= 0)
        {
            fileName = fileName.Substring(0, extensionIndex);
        }
        // The extension comes from after the last dot of the full posted name, which is the same
        // dot found in fileName. The example gives FileName "report.v2" and FileExtension "pdf",
        // and a name with no dot gets an empty extension.
        fileExtension = extensionIndex >= 0 ? FileUploadMain.PostedFile.FileName.Substring(FileUploadMain.PostedFile.FileName.LastIndexOf(".") + 1) : string.Empty;
        contentType = FileUploadMain.PostedFile.ContentType;
        OnFileAttached();
    }

    protected void OnFileAttached()
    {
        if (FileAttached != null)
        {
            // Passes null rather than EventArgs.Empty, so handlers must not read the event
            // arguments.
            FileAttached.Invoke(this, null);
        }
    }
}
