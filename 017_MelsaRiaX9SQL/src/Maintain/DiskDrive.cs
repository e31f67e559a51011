/*
 * The drive whose root is the longest prefix of the full folder path is chosen, so a mount such as
 * /mnt/data wins over /. The fallback is the path's own root. MB figures use integer division by
 * 1048576, so 1,572,864 bytes shows as 1 MB.
 */
using System;
using System.IO;
using System.Linq;

namespace MelsaRia.X9SQL.Maintain
{
	/// <summary>
	/// Free-space check of the drive (mount) that holds a folder.
	/// </summary>
	public static class DiskDrive
	{
		public class DiskSpaceResult
		{
			public bool Passed { get; set; }
			public bool Notify { get; set; }
			public string Message { get; set; }
		}

		public static DiskSpaceResult EvaluateFreeSpace(string folder, long minFreeBytes)
		{
			string full = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
			DriveInfo drive = DriveInfo.GetDrives()
				.Where(d => full.StartsWith(d.RootDirectory.FullName, StringComparison.OrdinalIgnoreCase))
				.OrderByDescending(d => d.RootDirectory.FullName.Length)
				.FirstOrDefault() ?? new DriveInfo(Path.GetPathRoot(full));

			long free = drive.AvailableFreeSpace;
			var r = new DiskSpaceResult { Passed = free >= minFreeBytes };
			// Notify is always the opposite of Passed.
			r.Notify = !r.Passed;
			r.Message = string.Format("{0} has {1:N0} MB free ({2:N0} MB required) for {3}.",
				drive.Name, free / 1048576, minFreeBytes / 1048576, full);
			return r;
		}
	}
}
