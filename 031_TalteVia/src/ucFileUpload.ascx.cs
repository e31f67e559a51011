/*
 * When the attach button is clicked, reads the posted file into a byte array and records its base
 * name, extension and content type. It then raises FileAttached so the host can read those values
 * from the properties. They are plain fields, so they are set only during the request that handled
 * the click.
 */
using System;

public partial class ucFileUpload : System.Web.UI.UserControl
{
    private byte[] fileStream;
    private string fileName;
    private string fileExtension;
    private string contentType;
    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public byte[] FileStream { get { return fileStream; } }
    public string FileName { get { return fileName; } }
    public string FileExtension { get { return fileExtension; } }
    public string ContentType { get { return contentType; } }

    protected void ButtonAttach_Click(object sender, EventArgs e)
    {
        fileStream = new byte[FileUploadMain.PostedFile.ContentLength];
        FileUploadMain.PostedFile.InputStream.Read(fileStream, 0, fileStream.Length);
        // Example: "C:\dir\report.v1.csv" becomes "report.v1.csv", and then the base name
        // "report.v1".
        fileName = FileUploadMain.PostedFile.FileName.Substring(FileUploadMain.PostedFile.FileName.LastIndexOf("\\") + 1);
        var dotIndex = fileName.LastIndexOf(".");
        if (dotIndex >= 0)
            fileName = fileName.Substring(0, dotIndex);
        // The extension comes from the full posted name. In the example it is "csv". A name with
        // no dot gives LastIndexOf -1, so the whole name is returned.
        fileExtension = FileUploadMain.PostedFile.FileName.Substring(FileUploadMain.PostedFile.FileName.LastIndexOf(".") + 1);
        contentType = FileUploadMain.PostedFile.ContentType;
        OnFileAttached();
    }

    public event EventHandler FileAttached;
    protected void OnFileAttached()
    {
        if (FileAttached != null)
        {
            FileAttached(this, null);
        }
    }
}
