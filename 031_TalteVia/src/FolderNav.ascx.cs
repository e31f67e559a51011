/*
 * Builds a folder-and-file listing as rows of TableMain from a directory under FileSystemRoot.
 * DisplayPath clears ErrorMessage, creates the requested directory when it is missing and
 * CreateSubDirectory allows it, then starts DisplayFolder at level 0. DisplayFolder walks
 * subfolders depth-first, adding one row per folder before recursing into it, and calls
 * DisplayFiles only after its subfolders, so each folder's subfolder trees come ahead of its own
 * files. Indentation comes from a transparent spacer image that is 20 pixels wide per level.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;

public partial class ucFolderNav : System.Web.UI.UserControl
{
    /// <summary>
    /// Physical base directory; every disk path here is FileSystemRoot, a backslash, then the
    /// relative Path.
    /// </summary>
    public string FileSystemRoot;
    /// <summary>
    /// Virtual prefix for file links, used only when DisplayPath is given an empty URL.
    /// </summary>
    public string WebRoot;
    public bool AllowUpload;
    public bool CreateSubDirectory = true;			// if the directory Path does not exist, should it be created?
    public bool ShowExtension = false;              // show the file extension with the filename

    private string _ErrorMessage;

    public string ErrorMessage
    {
        get { return _ErrorMessage; }
    }

    /// <summary>
    /// Returns false only when creating the missing directory throws, with the reason left in
    /// ErrorMessage; otherwise it builds the listing and returns true. Path is relative to
    /// FileSystemRoot, and URL decides how DisplayFiles forms file links.
    /// </summary>
    public bool DisplayPath(string Path, string URL)
    {
        // Cleared on each call so an earlier failure's text does not linger after a later success.
        _ErrorMessage = "";

        // make sure directory exists - if not try to create it
        DirectoryInfo FileDirectoryInfo = new DirectoryInfo(FileSystemRoot + @"\" + Path);
        // With CreateSubDirectory false, a missing directory is not created and the listing still
        // proceeds with that path.
        if (!FileDirectoryInfo.Exists && CreateSubDirectory)
        {
            // try to create the sub-directory
            FileDirectoryInfo = new DirectoryInfo(FileSystemRoot);

            try
            {
                // CreateSubdirectory on the root creates every missing level of Path, so a nested
                // path such as A\B needs no separate steps.
                FileDirectoryInfo.CreateSubdirectory(Path);
            }
            catch (Exception e)
            {
                // The text carries an HTML line break, so it is meant to be shown as markup.
                _ErrorMessage = string.Format("Unable to create client documents directory: {0}<br />Exception: {1}", Path, e.Message);
                return false;
            }
        }

        // show the base directory on the first pass
        DisplayFolder(Path, 0, URL);
        return true;
    }


    protected void Page_Load(object sender, EventArgs e)
    {


    }

    /// <summary>
    /// Level is the depth below the starting Path; each recursion passes Level+1 and a Path
    /// extended with the child's name, so the same relative-path scheme reaches DisplayFiles.
    /// </summary>
    private void DisplayFolder(string Path, int Level, string URL)
    {
        DirectoryInfo FileDirectoryInfo = new DirectoryInfo(FileSystemRoot + @"\" + Path); 
        foreach (DirectoryInfo d in FileDirectoryInfo.GetDirectories())
        {
            // Skipping here also skips the recursive call below, so the whole subtree of an
            // underscore folder stays hidden.
            if (d.Name.Substring(0, 1) == "_")
            {
                // do not display directories that begin with an _
                continue; 
            }
            TableRow TableRow = new TableRow();
            TableCell TableCell = new TableCell();

            if (Level > 0)
            {
                System.Web.UI.WebControls.Image ImageTransparent1 = new Image();
                ImageTransparent1.Height = 1;
                // Level 2 gives a 40-pixel spacer; level 0 adds none, so top folders sit flush
                // left.
                ImageTransparent1.Width = Level * 20;
                ImageTransparent1.ImageUrl = "~/Images/transparent1.gif";
                TableCell.Controls.Add(ImageTransparent1);
            }

            System.Web.UI.WebControls.Image ImageFolder = new Image();
            ImageFolder.ImageUrl = "~/Images/folder.gif";
            TableCell.Controls.Add(ImageFolder);

            Label LabelFileName = new Label();
            LabelFileName.Text = "&nbsp;" + d.Name;
            TableCell.Controls.Add(LabelFileName);

            TableRow.Cells.Add(TableCell);
            TableMain.Rows.Add(TableRow);

            DisplayFolder(Path + @"\" + d.Name, Level+1, URL);
        }
        // Files get Level+1 so that, after DisplayFiles subtracts one, they indent exactly like
        // this folder's subfolders.
        DisplayFiles(Path, Level + 1,URL);

    }

  



    private void DisplayFiles(string Path, int Level, string URL)
    {

        DirectoryInfo Folder = new DirectoryInfo(FileSystemRoot + @"\" + Path);

        foreach (FileInfo f in Folder.GetFiles())
        {
            System.Web.UI.WebControls.Image ImageFileIcon;
            TableCell TableCell = new TableCell();
      
            
            // display the file
            TableRow TableRow = new TableRow();
           
            if (Level > 0)
            {
                System.Web.UI.WebControls.Image ImageIndent = new Image();
                ImageIndent.Height = 1;
                // Trace: files directly under the starting Path arrive with Level 1 and get a
                // 0-wide spacer, matching the unindented top folders; files one folder down arrive
                // with Level 2 and get 20 pixels, the same as the subfolders beside them.
                ImageIndent.Width = (Level - 1) * 20;
                ImageIndent.ImageUrl = "~/Images/transparent1.gif";
                TableCell.Controls.Add(ImageIndent);
            }

            // The icon is chosen by extension, looked up as Images\<ext>.gif; a file with no
            // extension has an empty Extension and gets the spacer instead.
            if (f.Extension.Length > 0 && CheckExtensionExists(f.Extension.Substring(1)))
            {
                 ImageFileIcon = new Image();
                 ImageFileIcon.ImageUrl = string.Format(@"~/Images/{0}.gif",  f.Extension.Substring(1));
                TableCell.Controls.Add(ImageFileIcon);
            }
            else
            {
                ImageFileIcon = new Image();
                ImageFileIcon.Height = 1;
                ImageFileIcon.Width = 16;
                ImageFileIcon.ImageUrl = @"~/Images/transparent1.gif";
                TableCell.Controls.Add(ImageFileIcon);
            }

            HyperLink HyperLinkFileName = new HyperLink();
            String FileName = f.Name;
            if (!ShowExtension)
            {
                // Strips the extension from the displayed name; links below use the full name.
                FileName = FileName.Substring(0,FileName.Length - f.Extension.Length );
            }
            

            HyperLinkFileName.Text ="&nbsp;" + FileName;

            // An empty URL builds the link from WebRoot with backslashes turned into slashes, e.g.
            // WebRoot ~/Docs, Path Client\2 and a.pdf give ~/Docs/Client/2/a.pdf, which ResolveUrl
            // turns into an application-rooted address.
            if (URL.Length == 0)
            {
                string realurl = this.WebRoot + @"/" + Path.Replace(@"\", @"/") + @"/" + f.Name;

                string resolvedUrl = Page.ResolveUrl(realurl);
                // The resolved address is escaped for the single-quoted JavaScript literal, and
                // opening on mouse-down puts the file in a new window.
                HyperLinkFileName.Attributes.Add("OnMouseDown", string.Format("window.open('{0}');", HttpUtility.JavaScriptStringEncode(resolvedUrl)));
                HyperLinkFileName.NavigateUrl = Page.ResolveUrl(realurl);
            }
            else
            {
                // This link joins URL, Path and the full file name with a backslash.
                HyperLinkFileName.NavigateUrl = URL + Path + @"\" + f.Name;
            }

            TableCell.Controls.Add(HyperLinkFileName);

           TableRow.Cells.Add(TableCell);
            TableMain.Rows.Add(TableRow);
        }


    }

    /// <summary>
    /// The icon is shown only when Images\&lt;ext&gt;.gif exists under the application's physical
    /// folder, so dropping a new gif there adds an icon without code changes.
    /// </summary>
    private bool CheckExtensionExists(string Extension)
    {
        FileInfo FI = new FileInfo(Request.PhysicalApplicationPath + @"Images\" + Extension + @".gif");
        return FI.Exists;
    }
}
