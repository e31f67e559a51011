// Stand-in for Windows authentication with Active Directory groups. The site asks
// User.Identity.Name ("DOMAIN\user") and User.IsInRole(group); here a users file gives each
// account its password and groups, one line each: DOMAIN\user<TAB>password<TAB>Group1,Group2.
// The browser signs in with HTTP Basic authentication (as it would answer a Windows challenge).
// The file is named by the appSetting WindowsAuthUsersFile (default ~/App_Data/users.txt).
// UsersFileMembershipProvider lets the ChangePassword control change a password in the same file.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Text;
using System.Web;
using System.Web.Hosting;
using System.Web.Security;

namespace WindowsAuth
{
    public class UserEntry
    {
        public string Name;
        public string Password;
        public string[] Groups;

        public string ShortName
        {
            get { return Name.Substring(Name.IndexOf('\\') + 1); }
        }
    }

    public static class UsersFile
    {
        private static readonly object _lock = new object();

        public static string FileName
        {
            get
            {
                string f = ConfigurationManager.AppSettings["WindowsAuthUsersFile"];
                if (string.IsNullOrEmpty(f)) f = "~/App_Data/users.txt";
                return f.StartsWith("~") ? HostingEnvironment.MapPath(f) : f;
            }
        }

        public static List<UserEntry> Read()
        {
            lock (_lock)
            {
                var list = new List<UserEntry>();
                if (!File.Exists(FileName)) return list;
                foreach (string line in File.ReadAllLines(FileName))
                {
                    if (line.Trim().Length == 0 || line.StartsWith("#")) continue;
                    string[] p = line.Split('\t');
                    list.Add(new UserEntry
                    {
                        Name = p[0].Trim(),
                        Password = p.Length > 1 ? p[1] : "",
                        Groups = p.Length > 2 ? p[2].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(g => g.Trim()).ToArray() : new string[0]
                    });
                }
                return list;
            }
        }

        /// <summary>The entry named "DOMAIN\user", or "user" alone.</summary>
        public static UserEntry Find(List<UserEntry> users, string name)
        {
            return users.FirstOrDefault(u => string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
                ?? users.FirstOrDefault(u => string.Equals(u.ShortName, name.Substring(name.IndexOf('\\') + 1), StringComparison.OrdinalIgnoreCase));
        }

        public static bool SetPassword(string name, string oldPassword, string newPassword)
        {
            lock (_lock)
            {
                var users = Read();
                var u = Find(users, name);
                if (u == null || u.Password != oldPassword) return false;
                u.Password = newPassword;
                File.WriteAllLines(FileName, users.Select(x => x.Name + "\t" + x.Password + "\t" + string.Join(",", x.Groups)).ToArray());
                return true;
            }
        }
    }

    /// <summary>Gives each request the Windows-style identity of the signed-in account and its groups as roles.</summary>
    public class WindowsAuthModule : IHttpModule
    {
        public void Init(HttpApplication app)
        {
            app.AuthenticateRequest += OnAuthenticateRequest;
            app.EndRequest += OnEndRequest;
        }

        public void Dispose()
        {
        }

        private static void OnAuthenticateRequest(object sender, EventArgs e)
        {
            HttpContext ctx = ((HttpApplication)sender).Context;
            string header = ctx.Request.Headers["Authorization"];
            UserEntry user = null;
            if (header != null && header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            {
                string pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()));
                int colon = pair.IndexOf(':');
                if (colon > 0)
                {
                    user = UsersFile.Find(UsersFile.Read(), pair.Substring(0, colon));
                    // The password is compared, case-sensitively, with the plain text kept in the
                    // users file, whereas Windows authentication has the domain check the
                    // credentials.
                    if (user != null && user.Password != pair.Substring(colon + 1)) user = null;
                }
            }
            if (user == null)
            {
                ctx.Response.StatusCode = 401;
                ctx.Response.Write("Sign-in required.");
                ((HttpApplication)sender).CompleteRequest();
                return;
            }
            // ASP.NET's Windows authentication sets a WindowsPrincipal over a WindowsIdentity;
            // here both are generic, "Windows" is only a label for the authentication type, and
            // the roles are just the groups written on the account's line, with none reached
            // through group nesting as a Windows token would carry.
            ctx.User = new GenericPrincipal(new GenericIdentity(user.Name, "Windows"), user.Groups);
        }

        private static void OnEndRequest(object sender, EventArgs e)
        {
            HttpContext ctx = ((HttpApplication)sender).Context;
            if (ctx.Response.StatusCode == 401)
                ctx.Response.AppendHeader("WWW-Authenticate", "Basic realm=\"X9\"");
        }
    }

    /// <summary>Membership over the users file: validate and change the signed-in account's password.</summary>
    public class UsersFileMembershipProvider : MembershipProvider
    {
        public override string ApplicationName { get; set; }

        public override void Initialize(string name, NameValueCollection config)
        {
            base.Initialize(name ?? "UsersFileMembershipProvider", config);
        }

        public override bool ValidateUser(string username, string password)
        {
            var u = UsersFile.Find(UsersFile.Read(), username);
            return u != null && u.Password == password;
        }

        public override bool ChangePassword(string username, string oldPassword, string newPassword)
        {
            return UsersFile.SetPassword(username, oldPassword, newPassword);
        }

        public override MembershipUser GetUser(string username, bool userIsOnline)
        {
            var u = UsersFile.Find(UsersFile.Read(), username);
            if (u == null) return null;
            return new MembershipUser(Name, u.Name, u.Name, null, null, null, true, false, DateTime.MinValue, DateTime.Now, DateTime.Now, DateTime.MinValue, DateTime.MinValue);
        }

        public override bool EnablePasswordRetrieval { get { return false; } }
        public override bool EnablePasswordReset { get { return false; } }
        public override bool RequiresQuestionAndAnswer { get { return false; } }
        public override int MaxInvalidPasswordAttempts { get { return 0; } }
        public override int PasswordAttemptWindow { get { return 0; } }
        public override bool RequiresUniqueEmail { get { return false; } }
        public override MembershipPasswordFormat PasswordFormat { get { return MembershipPasswordFormat.Clear; } }
        public override int MinRequiredPasswordLength { get { return 1; } }
        public override int MinRequiredNonAlphanumericCharacters { get { return 0; } }
        public override string PasswordStrengthRegularExpression { get { return ""; } }

        public override MembershipUser CreateUser(string username, string password, string email, string passwordQuestion, string passwordAnswer, bool isApproved, object providerUserKey, out MembershipCreateStatus status) { throw new NotSupportedException(); }
        public override bool ChangePasswordQuestionAndAnswer(string username, string password, string newPasswordQuestion, string newPasswordAnswer) { throw new NotSupportedException(); }
        public override string GetPassword(string username, string answer) { throw new NotSupportedException(); }
        public override string ResetPassword(string username, string answer) { throw new NotSupportedException(); }
        public override void UpdateUser(MembershipUser user) { throw new NotSupportedException(); }
        public override bool UnlockUser(string userName) { throw new NotSupportedException(); }
        public override MembershipUser GetUser(object providerUserKey, bool userIsOnline) { throw new NotSupportedException(); }
        public override string GetUserNameByEmail(string email) { throw new NotSupportedException(); }
        public override bool DeleteUser(string username, bool deleteAllRelatedData) { throw new NotSupportedException(); }
        public override MembershipUserCollection GetAllUsers(int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override int GetNumberOfUsersOnline() { throw new NotSupportedException(); }
        public override MembershipUserCollection FindUsersByName(string usernameToMatch, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override MembershipUserCollection FindUsersByEmail(string emailToMatch, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
    }
}
