using ElroRia.Data.Types;

namespace ElroRia.ImageAnalysis
{
    /// <summary>
    /// 傳出的影像物件
    /// </summary>
    public class ImageData
    {
        /// <summary>
        /// 影像的 Bytes
        /// </summary>
        public byte[] ImageBytes { get; set; }

        /// <summary>
        /// 影像的頁碼，從 1 開始
        /// </summary>
        public int PageNumber { get; set; }

        /// <summary>
        /// 影像的型態
        /// </summary>
        public ImageFormatTypes? ImageFormat { get; set; }

        /// <summary>
        /// constructor
        /// </summary>
        public ImageData()
        {
            // Starts as an empty array so readers can use ImageBytes.Length without a null check;
            // zero length means no image has been assigned.
            ImageBytes = new byte[0];
        }
    }
}
