/*
 * Builds folder and file paths for archived front and rear return images. ArchiveStorage turns a
 * business date into a dated subfolder under the static SystemArchiveDir. ArchiveImage joins a
 * sequence number and a front/rear flag into a key and a PAPER_RETURN file name. X9Archive wraps
 * one CurrentImage and forwards its members to it. SystemArchiveDir and ArchiveScheme are static
 * and shared by every instance, so they must be set before any path is read.
 */
using System;
using System.IO;
using System.Linq;

namespace MelsaRia.X9SQL.ICL
{
	public class ArchiveStorage
	{
		public DateTime BusinessDate { get; set; }
		/// <summary>
		/// Formats the date as a four-digit year, month and day joined by hyphens and drops the
		/// time, so every item of one business date lands in the same subfolder.
		/// </summary>
		public string SubDirRoot { get { return BusinessDate.ToString("yyyy-MM-dd"); } }
		/// <summary>
		/// Set after the first CreateDirectory so that later reads skip the disk call; it is not
		/// cleared when BusinessDate changes.
		/// </summary>
		bool ArchiveDirCreated
		{
    		get; set;
		}
		public string ImageFolder { get {

				if (X9Archive.ArchiveScheme == EArchiveScheme.OneFolder)
				{
					return X9Archive.SystemArchiveDir;
				}

				var result = Path.Combine(X9Archive.SystemArchiveDir, SubDirRoot);
				if (!ArchiveDirCreated)
				{
					// Reading ImageFolder creates the dated folder on first use; CreateDirectory
					// does not fail if the folder already exists.
					Directory.CreateDirectory(result);
					ArchiveDirCreated = true;
				}
				return result;
			} }
	}

	public class ArchiveItem
	{
        public string SequenceNum { get; set; }
		/// <summary>
		/// Write-only: a null RRN is stored as the sequence number "0".
		/// </summary>
		public long? RRN {set { SequenceNum = (value ?? 0).ToString(); }}
	}

	public class ArchiveImage
	{
		public bool IsFront { get; set; }
		internal ArchiveItem Item { get; set; } = new ArchiveItem();
		internal ArchiveStorage Storage { get; set; } = new ArchiveStorage();
		public ArchiveImage(bool isFront){IsFront=isFront;}

		public string ImageFileRoot { get {
			if (Item.SequenceNum == null) { throw new Exception("Sequence/RRN is not set"); }
				return Item.SequenceNum + (IsFront ? "F" : "R");
		} }
		public string ImagePath { get { return Path.Combine(Storage.ImageFolder, ImageFileName); } }
		public byte[] ImageBuffer { get {
			var logger = new DBLogger();
			try{
				return File.ReadAllBytes(ImagePath);
			} catch(Exception ex) {
				logger.LogErrorMessage(ex, "Error reading "+ImagePath);
				throw;
			}
		} }
        public string KeyName {
            get { return Item.SequenceNum + (IsFront ? "F" : "R"); }
            set {
                // Any F marks the image as front, and then every F and R is stripped, so "12345R"
                // gives a rear image with sequence "12345".
                IsFront = value.Contains("F");
                Item.SequenceNum = value.Replace("F","").Replace("R","");
            }
        }
        public string ImageFileName { get {
				if (Item.SequenceNum == null) { throw new Exception("ReturnRef or Sequence is not set"); }
				// A front image with sequence 12345 gives PAPER_RETURN.12345F.tif.
				return string.Format("PAPER_RETURN.{0}.tif", KeyName);
			} }
        public string ImageRelativePath { get { return X9Archive.ArchiveScheme == EArchiveScheme.OneFolder ? ImageFileName : Path.Combine(Storage.SubDirRoot, ImageFileName); } }
    }

    public class X9Archive
    {
			/// <summary>
			/// 
			/// WARNING: WORKAROUND
			/// Process currently sets its working dir to the archive dir.
			/// This is a vestige of old code, but can't remove with out testing all activities
			/// If and when process is updated may remove. LoadReview code still needs it to find its original file.
			/// 
			/// </summary>
            public static string SystemArchiveDir {get;set;}
			public static EArchiveScheme ArchiveScheme { get; set; }
			public static string ArchiveSchemeText
			{
			    get { return ArchiveScheme.ToString(); }
			    // Resets to OneFolder first. An empty value leaves OneFolder, and so does a name
			    // not in ArchiveSchemeDictionary, because the lookup throws and the exception is
			    // swallowed. Names must match enum member names exactly.
			    set { ArchiveScheme = EArchiveScheme.OneFolder; try
			    {
			        if(!string.IsNullOrEmpty(value)) {
			            ArchiveScheme = ArchiveSchemeDictionary[value]; } } catch{}
			}
			}

			public ArchiveItem Item { get { return CurrentImage.Item; } }
			public ArchiveStorage Storage { get { return CurrentImage.Storage; } }
			/// <summary>
			/// Both getters flip and return the same CurrentImage object, so a reference taken from
			/// FrontImage reports rear after RearImage is read.
			/// </summary>
			public ArchiveImage FrontImage { get { CurrentImage.IsFront = true; return CurrentImage; } }
			public ArchiveImage RearImage { get { CurrentImage.IsFront = false; return CurrentImage; } }

			public ArchiveImage CurrentImage { get; set; } = new ArchiveImage(true);

			public string KeyName { get { return CurrentImage.KeyName; } set { CurrentImage.KeyName = value; } }
			public DateTime BusinessDate { get { return CurrentImage.Storage.BusinessDate; } set { CurrentImage.Storage.BusinessDate = value; } }

			public X9Archive()
			{
				BusinessDate = DateTime.Now;
				SequenceNum = "";
				CurrentImage.IsFront = true;
			}
			public string SequenceNum {set{Item.SequenceNum=value;}}
			public string ImageRelativePath { get { return CurrentImage.ImageRelativePath; } }
			public long? RRN {set{Item.RRN=value;}}

			public X9Archive(string seqNum, DateTime busDate, bool isFront)
			{
				BusinessDate = busDate;
				SequenceNum = seqNum;
				CurrentImage.IsFront = isFront;
			}

			public static DateTime ArchiveSchemeStartDate { get; set; } = new DateTime(2000, 1, 1);
		   /// <summary>
		   /// A bare file name resolves under ImageFolder, which may create the dated folder. A
		   /// name with a directory part resolves under SystemArchiveDir. For business dates before
		   /// ArchiveSchemeStartDate, if that file is absent, the directory part is dropped and the
		   /// file is looked for directly in SystemArchiveDir.
		   /// </summary>
		   public string ImagePath(string filename)
		   {
				string path = filename;
				if (string.IsNullOrWhiteSpace(Path.GetDirectoryName(filename)))
				{
					path = Path.Combine(Storage.ImageFolder, filename);
				}else{
					path = Path.Combine(SystemArchiveDir, filename);
					if (BusinessDate < ArchiveSchemeStartDate && !File.Exists(path))
					{
						var file = Path.GetFileName(filename);
						path = Path.Combine(SystemArchiveDir, file);
					}
				}
				return path;
		   }

			static System.Collections.Generic.Dictionary<string, EArchiveScheme> ArchiveSchemeDictionary = Enum.GetValues(typeof(EArchiveScheme))
			    .Cast<EArchiveScheme>()
			    .ToDictionary(x => Enum.GetName(typeof(EArchiveScheme), x), x => x);
    }
}
