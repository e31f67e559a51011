// Stands in for AmpLM, the .NET face of the native ampLM(64).dll licence manager, which can't be
// had. There is no licence here: every answer is "not licensed" / "free version", always.
namespace MelsaRia.Internal.Licensing
{
    public class AmpLM
    {
        /// <summary>The code RoamingUsersAvailable answers: X9Lib's X9Result.SystemIsNotLicensed (27).</summary>
        public const int SystemIsNotLicensed = 27;

        const string NotLicensed = "This system is not licensed.";

        /// <summary>Opens the licence manager; there is nothing to open, so this always succeeds.</summary>
        public static void Initialize()
        {
        }

        /// <summary>1 when the AMPSQL feature is licensed; never.</summary>
        public static int AMPSQL_IsEnabled() => 0;

        public static bool IsFreeVersion => true;
        public static bool UnlimitedFiles => false;
        public static bool CanAnalyze => false;
        public static bool CanProcess180 => false;
        public static bool CanEdit => false;
        public static bool DataEntry => false;
        public static bool XipPrint => false;
        public static string ExpirationDate => "Free Version";
        public static int MaxItems => 0;

        public static int AX9LIB_DaysLeft() => 0;
        public static string AX9LIB_DaysLeftText() => "Free Version";

        public static string GetErrorText() => NotLicensed;
        public static string GetErrorText(int err) => $"{NotLicensed} ({err})";

        /// <summary>No concurrent (roaming) seats are available.</summary>
        public static int RoamingUsersAvailable(int productCode, ref bool roamingEnvironment, ref int available)
        {
            roamingEnvironment = false;
            available = 0;
            return SystemIsNotLicensed;
        }
    }
}

namespace x9View
{
    /// <summary>The same licence manager as the viewer library's callers (x9View, x9Cmd, X9Qualifier) name it.</summary>
    public class AmpLM : MelsaRia.Internal.Licensing.AmpLM
    {
    }
}
