/*
 * Plain holder of one image file's name, sort key, page count, page number and MICR text file
 * name; it has no logic.
 */
namespace ElroRia.Data.Types
{
    public class ImageFileInfo
    {
        public string Filename
        {
            get;
            set;
        }

        public string SortByName
        {
            get;
            set;
        }

        public int PageCount
        {
            get;
            set;
        }

        public int Page
        {
            get;
            set;
        }

        public string MicrTextFilename
        {
            get;
            set;
        }
    }
}
