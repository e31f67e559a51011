using System;
using System.Data.Common;
using System.IO;
using System.Net;

namespace X9SQL.Service
{
    /// <summary>
    /// Outbound transport over FTP. The send location is a connection string:
    /// Host=...;Port=21;User=...;Password=...;Folder=/path
    /// </summary>
    public class FTP
    {
        public void UploadFromConnectionString(string connectionString, string fileName)
        {
            var cs = new DbConnectionStringBuilder { ConnectionString = connectionString };
            string Get(string key, string def) => cs.TryGetValue(key, out object v) ? v.ToString() : def;

            // Only the local file's name is kept, so "Folder=/in/" with file "/data/a.937" gives
            // "/in/a.937". An empty folder gives "/a.937".
            string path = Get("Folder", "").TrimEnd('/') + "/" + Path.GetFileName(fileName);
            var uri = new UriBuilder("ftp", Get("Host", "127.0.0.1"), int.Parse(Get("Port", "21")), path).Uri;
            var request = (FtpWebRequest)WebRequest.Create(uri);
            request.Method = WebRequestMethods.Ftp.UploadFile;
            request.Credentials = new NetworkCredential(Get("User", "anonymous"), Get("Password", ""));
            request.UseBinary = true;
            request.UsePassive = true;

            using (Stream upload = request.GetRequestStream())
            using (FileStream file = File.OpenRead(fileName))
            {
                file.CopyTo(upload);
            }
            using (var response = (FtpWebResponse)request.GetResponse())
            {
                if (response.StatusCode != FtpStatusCode.ClosingData && response.StatusCode != FtpStatusCode.FileActionOK)
                    throw new Exception(string.Format("FTP upload of {0} to {1} failed: {2}", fileName, uri, response.StatusDescription));
            }
        }
    }
}
