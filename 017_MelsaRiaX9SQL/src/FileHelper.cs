/*
 * Looks up a stored file's record through DbFile.GetFile and returns its name, its folder joined
 * with its name, or both. Overloads without a logger create a new DBLogger for the lookup. Those
 * taking a ref DBLogger use the caller's logger, and GetFileInfo also stamps that logger with the
 * file ID, the connection string and the file reference.
 */
using System;

namespace MelsaRia.X9SQL
{
    internal static class FileHelper
    {
        public static string GetFileName(long _FileID, ConnectionInfo conn)
        {
            DBLogger o = new DBLogger();
            return DbFile.GetFile(new SqlOptions(conn) { Log = o }, _FileID).FileName;
        }

        public static string GetFileName(long _FileID, ConnectionInfo conn, ref DBLogger _Log)
        {
            return DbFile.GetFile(new SqlOptions(conn) { Log = _Log }, _FileID).FileName;
        }

        public static string GetFullFileName(long _FileID, ConnectionInfo conn)
        {
            DBLogger o = new DBLogger();
            DbFileInfo fileInfo = DbFile.GetFile(new SqlOptions(conn) { Log = o }, _FileID);
            // If either part is missing the result is null rather than a partial path. Otherwise
            // Path.Combine joins the two; for example, "in" and "a.x9" give "in\a.x9" on Windows.
            if (fileInfo.FileURL == null || fileInfo.FileName == null)
            {
                return null;
            }
            return System.IO.Path.Combine(fileInfo.FileURL, fileInfo.FileName);
        }

        public static string GetFullFileName(long _FileID, ConnectionInfo conn, ref DBLogger _Log)
        {
            DbFileInfo fileInfo = DbFile.GetFile(new SqlOptions(conn) { Log = _Log }, _FileID);
            if (fileInfo.FileURL == null || fileInfo.FileName == null)
            {
                return null;
            }
            return System.IO.Path.Combine(fileInfo.FileURL, fileInfo.FileName);
        }

        public static void GetFileInfo(long _FileID, ConnectionInfo conn, ref DBLogger _Log, out string _FileName, out string _FileURL)
        {
            _FileName = null;
            _FileURL = null;

            // The file ID is stamped on the log first, so the log carries it even when the
            // connection check below throws before any lookup.
            _Log.FileID = _FileID;
            if (string.IsNullOrEmpty(conn.ConnectionString))
            {
                throw new Exception("Connection string is empty.");
            }
            _Log.DBConnection = conn.ConnectionString;

            DbFileInfo fileInfo = DbFile.GetFile(new SqlOptions(conn) { Log = _Log }, _FileID);
            _FileName = fileInfo.FileName;
            _FileURL = fileInfo.FileURL;
            _Log.FileRef = fileInfo.FileRef;
        }
    }
}
