/*
 * Cuts an image out of a source file at a byte offset and length and saves it as an image file,
 * optionally resized. WriteImageFile checks its inputs, reads the raw bytes through
 * X9File.GetVariableLengthDataFromFile, decodes them with System.Drawing and saves them in the
 * requested format. WriteImageFiles looks up an item's front and rear image positions through
 * X9Query and calls WriteImageFile once per side. WriteJPEGFile and WriteTiffFile work on a byte
 * array already in memory instead.
 */
using System;
using System.Web;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL.Export
{
	public class X9ImageWriter
	{
        /// <summary>
        /// Passing -1 for both sizes makes the full overload skip resizing, because it resizes only
        /// when one of them is positive.
        /// </summary>
        public static string WriteImageFile(string strSourceDirectory, string strSourceFileName, int nStartIndex, int nLength, ImageFormatType eFormat, string strOutputDirectory, string strOutputFileName)
        {
            return WriteImageFile(strSourceDirectory, strSourceFileName, nStartIndex, nLength, eFormat, strOutputDirectory, strOutputFileName, -1, -1);
        }

        /// <summary>
        /// Returns the full path of the written file. An eFormat value outside the four listed
        /// cases falls back to TIFF. Any failure closes whichever streams were opened and rethrows,
        /// so a normal return always carries a path.
        /// </summary>
        public static string WriteImageFile(string strSourceDirectory, string strSourceFileName, 
			int nStartIndex, int nLength, ImageFormatType eFormat, 
			string strOutputDirectory, string strOutputFileName, int nWidthInPixels, int nHeightInPixels)
		{
            FileStream fsTarget = null;
            FileStream fsSource = null;
			
            string strOutputFilePath = "";
			string strTargetFile = "";
			string strSourceFile = "";
			string strFileExtension = "";
			ImageFormat imageFormat;

			try
			{
				if (string.IsNullOrEmpty(strSourceDirectory) || string.IsNullOrEmpty(strSourceFileName))
				{
                    throw new Exception(string.Format("X9 Source file does not exist in the database. {0}", strSourceFile));
				}

				strSourceFile = Path.Combine(strSourceDirectory, strSourceFileName);
				
				// Check if we have an X937 File to work with, if not, throw error
				if (! File.Exists(strSourceFile))
				{
                    throw new Exception(string.Format("X9 Source file does not exist. {0}", strSourceFile));
				}

				switch (eFormat)
				{
					default:
					case ImageFormatType.TIFF:
						strFileExtension = "tif";
						imageFormat = ImageFormat.Tiff;
						break;
					case ImageFormatType.GIF:
						strFileExtension = "gif";
						imageFormat = ImageFormat.Gif;
						break;
					case ImageFormatType.PNG:
						strFileExtension = "png";
						imageFormat = ImageFormat.Png;
						break;
					case ImageFormatType.JPEG:
						strFileExtension = "jpg";
						imageFormat = ImageFormat.Jpeg;
						break;
				}
				
				// Check if we have a valid StartIndex, if not, throw error
				if (nStartIndex < 0)
				{
					throw new Exception("Invalid Start Index parameter.  The value must be greater than 0.  It was " +  nStartIndex.ToString() + ".");
				}
				// Check if we have a valid Length, if not, throw error
				if (nLength < 0)
				{
					throw new Exception("Invalid Length parameter.  The value must be greater than 0.  It was " +  nLength.ToString() + ".");
				}
				// Check if we have an X937 directory to work with, if not, throw error
				if (!Directory.Exists(strSourceDirectory))
				{
					throw new Exception("Source X937 directory (" + strSourceDirectory + ") does not exist or is inaccessible.");
				}
				// Check if we have an X937 file to work with, if not, throw error
				strSourceFile = Path.Combine(strSourceDirectory, strSourceFileName);
               
                if (! File.Exists(strSourceFile))
				{
					throw new Exception("Source X937 file (" + strSourceFile + ") does not exist or is inaccessible.");
				}
				// Check if we have a valid Output directory, if not, set to current directory
				// If Output directory no set, use current directory
				if (!Directory.Exists(strOutputDirectory))
				{
					// A missing, null or empty output directory falls back to the process's
					// current directory instead of failing.
					strOutputDirectory = Environment.CurrentDirectory;
				}
				// Check if we have a valid Output File Name, if not create one
				if ( strOutputFileName == string.Empty )
				{
					// A generated name joins the tick count, the start index and the length with
					// no separator. For example, ticks 638400000000000000, start 1200 and length
					// 5000 give 63840000000000000012005000.tif.
					strOutputFileName = DateTime.Now.Ticks.ToString() + nStartIndex.ToString() + nLength.ToString() + "." + strFileExtension;
				}
				else
				{
					// A name that already has an extension keeps it as given, so front.png stays
					// front.png even when the bytes are TIFF-encoded. Only a bare name such as
					// front gets one appended (front.tif).
					if (Path.GetExtension(strOutputFileName) == string.Empty)
					{
						strOutputFileName += "." + strFileExtension;
					}
				}
               
                strOutputFilePath = Path.Combine(strOutputDirectory, strOutputFileName);
				// Move the ICL file data into a byte array

                fsSource = new FileStream(strSourceFile, FileMode.Open, FileAccess.Read);

				byte[] buf = X9File.GetVariableLengthDataFromFile(fsSource, nStartIndex, nLength);
				// Close the source ICL file
				fsSource.Close();
				if (buf == null)
				{
					throw new Exception("No image found in source file.");
				}

                // Move byte array into memorystream, then convert to .NET image()
                MemoryStream stream = new MemoryStream(buf, 0, buf.Length);
                Image img = null;

                try
                {
                    // Decoding goes through GDI+, so the bytes must be in a format it can read. A
                    // failure is rethrown with the decoder's exception kept as the inner
                    // exception.
                    img = Image.FromStream(stream);
                }
                catch(Exception ex)
                {
                    throw new Exception("Exception generated during byte array image conversion.  Check inner exception for more details.", ex);
                }

                try
                {
                    fsTarget = new FileStream(strOutputFilePath, FileMode.Create, FileAccess.Write);
                    img.Save(fsTarget, imageFormat);
                    fsTarget.Close();

                    // Resizing runs when at least one size is positive, and a missing size is
                    // derived from the source aspect ratio. For example, a 1600x700 image with
                    // width 400 and height -1 gives ratio 1600/700 ≈ 2.2857 and height
                    // Convert.ToInt32(400 / 2.2857) = 175. When both sizes are given, the image is
                    // scaled to exactly that size and the ratio is not kept.
                    if (nWidthInPixels > 0 || nHeightInPixels > 0)
                    {
                        if (nWidthInPixels < 1 || nHeightInPixels < 1)
                        {
                            decimal ratio = Convert.ToDecimal(img.Width) / Convert.ToDecimal(img.Height);
                            if (nWidthInPixels < 1)
                                nWidthInPixels = Convert.ToInt32(nHeightInPixels * ratio);
                            else
                                nHeightInPixels = Convert.ToInt32(nWidthInPixels / ratio);
                        }

                        Image.GetThumbnailImageAbort dummyCallBack = null;
                        // The thumbnail is saved with the same encoder as the full-size image.
                        img.GetThumbnailImage(nWidthInPixels, nHeightInPixels, dummyCallBack, System.IntPtr.Zero).Save(strOutputFilePath, imageFormat);
                    }
                }
                catch
                {
                    throw;
                }
                
                if ( File.Exists(strOutputFilePath) )
				{
                    strTargetFile = strOutputFilePath;
				}
				else
				{
					throw new Exception("Not able to generate image file (" + strOutputFilePath + ".");
				}
				
			}
			catch (Exception ex)
			{
                if (fsSource != null)
                    fsSource.Close();

                if (fsTarget != null)
                    fsTarget.Close();

                strTargetFile = "";
                throw ex;
			}

			return strTargetFile;
		}


		/// <summary>
		/// Decodes buf, saves it as JPEG at strTargetFile, and returns true when the file exists
		/// afterwards. An exception is rethrown only if the target stream was already opened. A
		/// failure before that, such as a buffer that cannot be decoded, is swallowed and the
		/// method returns false.
		/// </summary>
		public static bool WriteJPEGFile(byte[] buf, string strTargetFile)
		{
			bool bRetVal = false;
            FileStream fsTarget = null;

			try
			{
                // Move byte array into memorystream, then convert to .NET image
                MemoryStream stream = new MemoryStream(buf, 0, buf.Length);
                Image img = Image.FromStream(stream);

                fsTarget = new FileStream(strTargetFile, FileMode.Create, FileAccess.Write);
                img.Save(fsTarget, ImageFormat.Jpeg);
                fsTarget.Close();
                if ( File.Exists(strTargetFile) )
				{
					bRetVal = true;
				}
			}
			catch (Exception ex)
			{
				if (fsTarget != null)
				{
					fsTarget.Close();
					throw ex;
				}
			}

			return bRetVal;
		}

		/// <summary>
		/// Copies buf to disk byte for byte with no decoding, so the file is a valid TIFF only if
		/// buf already holds TIFF data. Errors after the stream opens are rethrown; earlier ones,
		/// such as a bad path, make it return false.
		/// </summary>
		public static bool WriteTiffFile(byte[] buf, string strTargetTiffFile)
		{
			bool bRetVal = false;
            FileStream fsTarget = null;

			try
			{
                fsTarget = new FileStream(strTargetTiffFile, FileMode.Create, FileAccess.Write);
                fsTarget.Write(buf, 0, buf.Length);
                fsTarget.Close();

                if (File.Exists(strTargetTiffFile))
				{
					bRetVal = true;
				}
			}
			catch (Exception ex)
			{
				if (fsTarget != null)
				{
					fsTarget.Close();
					throw ex;
				}
			}

			return bRetVal;
		}

        /// <summary>
        /// Looks up the item using nItemID together with the return and credit item ids. It then
        /// writes the front image and then the rear image with the same format, output directory
        /// and size; only the output file names differ. FileURL serves as the source directory for
        /// both sides.
        /// </summary>
        public static void WriteImageFiles(string strConnection, long nItemID, 
			int nReturnItemID, int nCreditItemID, 
			ImageFormatType eFormat, 
			string strOutputDirectory, string strOutputFrontFileName, 
			string strOutputRearFileName, int nWidthInPixels, int nHeightInPixels)
		{
            X9Query query = new X9Query(strConnection);
            ImageDetail detail = query.GetImageDetail(nItemID, nReturnItemID, nCreditItemID);
            if (detail == null)
            {
                throw new Exception(string.Format("Item, {0}, is not in the database", nItemID));
            }
            // The nullable index and length are read with .Value, which throws
            // InvalidOperationException when either is null. The long index is cast to int to fit
            // WriteImageFile's offset parameter.
            WriteImageFile(detail.FileURL, detail.FileName, (int)detail.FrontImageDataIndex.Value, detail.FrontImageDataLength.Value, eFormat, strOutputDirectory, strOutputFrontFileName, nWidthInPixels, nHeightInPixels);
            WriteImageFile(detail.FileURL, detail.FileName, (int)detail.RearImageDataIndex.Value, detail.RearImageDataLength.Value, eFormat, strOutputDirectory, strOutputRearFileName, nWidthInPixels, nHeightInPixels);            
        }

    }
}
