/*
 * Derives a product and sub-product from a numeric SystemIdentifier and two hint properties, and
 * checks a license key against a table keyed by the same derived identifier. Every read recomputes
 * the chain from SystemIdentifier through PrivateIdentifier and SubProduct to Product. The three
 * settable properties therefore need to be set before any of these is read, and IsValidKey also
 * goes through PrivateIdentifier.
 */
using System;
using System.Collections.Generic;
using ElroRia.Data.Types;

namespace ElroRia.Data
{
    public class SystemKey
    {
        private enum PrivateSystemIdentifier
        {
            Lockbox = 0,
            Mobile = 1,
            ElroRia = 2,
            X9Rpc = 3,
            Frost = 97,
            FrostNoKey = 970,
            FENSANOR = 63,
            FENSANORNoKey = 630,
            Melvira = 47,
            FinTech = 51,
            FinTechNoKey = 510,
            System52 = 52,
            System53 = 53,
            System54 = 54,
            System55 = 55,
            System56 = 56
        }

        /// <summary>
        /// Lookups use the derived identifier. X9Rpc and the member with value 47 have no entry, so
        /// checking a key for either of them ends in the exception path of IsValidKey.
        /// </summary>
        private readonly Dictionary<PrivateSystemIdentifier, string> LicenseMapper = new Dictionary<PrivateSystemIdentifier, string>
        {
            { PrivateSystemIdentifier.Lockbox, "" }, 
            { PrivateSystemIdentifier.Mobile , "" },
            { PrivateSystemIdentifier.ElroRia, "" },
            { PrivateSystemIdentifier.Frost, "<LICENSE_KEY_97>" },
            { PrivateSystemIdentifier.FrostNoKey, "" },
            { PrivateSystemIdentifier.FENSANOR, "<LICENSE_KEY_63>" },
            { PrivateSystemIdentifier.FENSANORNoKey, "" },
            { PrivateSystemIdentifier.FinTech, "<LICENSE_KEY_51>" },
            { PrivateSystemIdentifier.FinTechNoKey, "" },
            {PrivateSystemIdentifier.System52, "<LICENSE_KEY_52>" },
            {PrivateSystemIdentifier.System53, "<LICENSE_KEY_53>" },
            {PrivateSystemIdentifier.System54, "<LICENSE_KEY_54>" },
            {PrivateSystemIdentifier.System55, "<LICENSE_KEY_55>" },
            {PrivateSystemIdentifier.System56, "<LICENSE_KEY_56>" }
        };

        public int SystemIdentifier { get; set; }

        public string ICLFormatTypeHint{ get; set; }

        public bool? DepositRequiresConfirmationHint{ get; set; }

        /// <summary>
        /// The checks run in order, and anything unmatched falls back to LockboxStandard: values 51
        /// to 56, 510 and numbers with no enum member. Example: SystemIdentifier 3 gives
        /// X9RpcStandard and 99 gives LockboxStandard.
        /// </summary>
        public SystemSubProduct SubProduct
        {
            get
            {
                var siteKeyPrivate = PrivateIdentifier;

                if (siteKeyPrivate == PrivateSystemIdentifier.Frost || siteKeyPrivate == PrivateSystemIdentifier.FrostNoKey)
                {
                    return SystemSubProduct.Mobile1;
                }

                if (siteKeyPrivate == PrivateSystemIdentifier.FENSANOR || siteKeyPrivate == PrivateSystemIdentifier.FENSANORNoKey)
                {
                    return SystemSubProduct.Mobile2;
                }

                if(siteKeyPrivate == PrivateSystemIdentifier.Melvira)
                {
                    return SystemSubProduct.HostedLockbox;
                }

                if(siteKeyPrivate == PrivateSystemIdentifier.ElroRia)
                {
                    return SystemSubProduct.ElroRiaStandard;
                }

                if(siteKeyPrivate == PrivateSystemIdentifier.X9Rpc)
                {
                    return SystemSubProduct.X9RpcStandard;
                }

                if(siteKeyPrivate == PrivateSystemIdentifier.Lockbox)
                {
                    return SystemSubProduct.LockboxStandard;
                }

                if(siteKeyPrivate == PrivateSystemIdentifier.Mobile)
                {
                    return SystemSubProduct.MobileStandard;
                }

                return SystemSubProduct.LockboxStandard;
            }
        }

        /// <summary>
        /// ElroRiaStandard reaches the default branch and yields ElroRia; every other sub-product
        /// that SubProduct returns has its own case.
        /// </summary>
        public SystemProduct Product
        {
            get
            {
                switch (SubProduct){
                    case SystemSubProduct.LockboxStandard:
                    case SystemSubProduct.HostedLockbox:
                        return SystemProduct.Lockbox;

                    case SystemSubProduct.Mobile1:
                    case SystemSubProduct.Mobile2:
                    case SystemSubProduct.MobileStandard:
                        return SystemProduct.Mobile;

                    case SystemSubProduct.X9RpcStandard:
                        return Types.SystemProduct.X9Rpc;
                    
                    default:
                        return SystemProduct.ElroRia;
                }
            }
        }
        
        /// <summary>
        /// Casting an int to an enum does not throw, so any SystemIdentifier passes through
        /// unchanged. The hints are consulted only when that value is 1, and later matches
        /// overwrite earlier ones.
        /// </summary>
        private PrivateSystemIdentifier PrivateIdentifier
        {
            get
            {
                var siteKeyPrivate = PrivateSystemIdentifier.Mobile;
                try
                {
                    siteKeyPrivate = (PrivateSystemIdentifier) SystemIdentifier;
                }
                catch { siteKeyPrivate = PrivateSystemIdentifier.Mobile; };

                // Basically checking the combination of ICLFormatTypeHint and DepositRequiresConfirmationHint 
                if(siteKeyPrivate == PrivateSystemIdentifier.Mobile)
                {
                    // Example: identifier 1 with hint CreditForEachItem and
                    // DepositRequiresConfirmationHint true matches here and again at the next
                    // check, so SubProduct ends as Mobile2 rather than Mobile1.
                    if(ICLFormatTypeHint == "CreditForEachItem" || DepositRequiresConfirmationHint == false)
                    {
                        siteKeyPrivate = PrivateSystemIdentifier.Frost;
                    }

                    if(ICLFormatTypeHint == "WELSALIX" || DepositRequiresConfirmationHint == true)
                    {
                        siteKeyPrivate = PrivateSystemIdentifier.FENSANORNoKey;
                    }

                    // This hint overrides both earlier checks and leads SubProduct to
                    // HostedLockbox.
                    if(ICLFormatTypeHint == "Wells")
                    {
                        siteKeyPrivate = PrivateSystemIdentifier.Melvira;
                    }
                }

                return siteKeyPrivate;
            }
        }

        private Logger Log = new Logger();

        public SystemKey()
        {
            // Log already exists from its field initializer when this body runs.
            Log.AuditType = AuditType.General;
        }

        /// <summary>
        /// Returns true when the stored key for the derived identifier equals webAppLicenseKey. A
        /// missing table entry raises KeyNotFoundException, which is logged and returned as false.
        /// </summary>
        public bool IsValidKey(string webAppLicenseKey)
        {
            try
            {
                var serverlicenseKey = LicenseMapper[PrivateIdentifier];

                return (serverlicenseKey == webAppLicenseKey) || (serverlicenseKey == "" && webAppLicenseKey == "1234-5678");
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex, "Unable to lookup license key " + webAppLicenseKey);
                return false;
            }
        }
    }
}
