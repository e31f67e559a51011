/*
 * Holds one cash letter export setup: routing numbers and names, credit record settings, ICL
 * output options, per-record field overrides and endorsement zones. The constructor sets the
 * defaults (extension "937", bundle limit 300, auto-convert on). IsValid checks the object and
 * builds ErrorMessage, Clone copies most scalar settings into a new object with Id -1, and
 * FrontZones and BackZones filter EndorsementZones by the description of a view name.
 */
using System;
using System.Collections.Generic;
using MelsaRia.Tools;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class CashLetterFormat
    {
        /// <summary>
        /// The extension used whenever the stored one is null or whitespace.
        /// </summary>
        public const string DefaultIclExtension = "937";
        public const int DefaultBundleLimit = 300;

        #region Attributes and Properties

        public int Id { get; set; }
        public string Name { get; set; }
        public string DestinationRT { get; set; }
        public string DestinationName { get; set; }
        public string OriginRT { get; set; }
        public string OriginName { get; set; }
        public int? DestinationFormat { get; set; }
        public string DeleteRecords { get; set; }
        public bool? IsEnabled { get; set; }
        public bool? IsEnabledCreditRecord { get; set; }
        public string CreditAccountOnUs { get; set; }
        public string CreditRT { get; set; }
        public string CreditAccountName { get; set; }
        public string CreditSequenceNumber { get; set; }
        public string CreditMICRSerial { get; set; }
        public string CreditFrontImage { get; set; }
        public string CreditBackImage { get; set; }
        public bool? UpdateCreditImage { get; set; }
        public bool? IncludeMICRCodeline { get; set; }
        public bool? IncludeCreditItem { get; set; }
        public bool? IncludeCreditAmount { get; set; }
        public bool? IncludeCreditImage { get; set; }
        public bool? IncludeRecord26 { get; set; }
        public bool? IncludeRecord28 { get; set; }
        public bool IsCanadian { get; set; }
        public string InstitutionRT { get; set; }
        public string PayeeName { get; set; }
        public string PayeeAccountNumber { get; set; }
        public string Branch { get; set; }
        public string Bank { get; set; }
        public string RemittanceCouponRoutingNumber { get; set; }
        public string BaseOutputName { get; set; }
        private string _iclExtension = DefaultIclExtension;
        public string IclExtension
        {
            // Setting null or whitespace still reads back as "937", so readers never see a blank
            // extension.
            get => string.IsNullOrWhiteSpace(_iclExtension) ? DefaultIclExtension : _iclExtension;
            set => _iclExtension = value;
        }
        public int BundleLimit { get; set; }
        public bool AutoConvertIcl { get; set; }
        public bool AddNonCheck { get; set; }
        public bool IncludePayeeEndorsement { get; set; }
        /// <summary>
        /// An alias: reading or writing it reads or writes IncludePayeeEndorsement.
        /// </summary>
        public bool IncludeEndorsement { get=>IncludePayeeEndorsement;
            set => IncludePayeeEndorsement = value;
        }
        public bool CreateIclTestFile { get; set; }
        public int? IclFormatType { get; set; }

        /// <summary>
        /// Null when IclFormatType is null; otherwise the number cast to the enum, which C# allows
        /// even for values the enum doesn't define.
        /// </summary>
        public IclFormatType? ICLFormatTypeAsEnum
        {
            get
            {
                try
                {
                    return IclFormatType == null ? (IclFormatType?)null : (Types.IclFormatType)IclFormatType.Value;
                }
                catch
                {
                    return (IclFormatType?)null;
                }
            }
        }
        public bool CreateEof { get; set; }
        public bool CreateBlankIcl { get; set; }
        public bool CreateIclIfNoItems { get; set; }
        public bool ByDepositAccount { get; set; }

        public string ShortName { get; set; }
        public string IclFolder { get; set; }
        public string ErrorMessage { get; private set; }

        public List<CashLetterRecordField> CashLetterRecordFields { get; set; }
        public List<EndorsementZone> EndorsementZones { get; set; }
        /// <summary>
        /// Worked out again on each read by matching each zone's ViewName against the enum
        /// description text for the view.
        /// </summary>
        public List<EndorsementZone> FrontZones => GetZonesInView(EnumHelper.GetEnumValueDescription(ViewNames.FrontView));
        public List<EndorsementZone> BackZones => GetZonesInView(EnumHelper.GetEnumValueDescription(ViewNames.BackView));

        /// <summary>
        /// DestinationFormat modulo 20, with a missing value taken as 1: 23 gives 3, 5 gives 5,
        /// null gives 1, and a negative value such as -3 stays -3 under C#'s remainder.
        /// </summary>
        public int BaseCreditFormat
        {
            get
            {
                try
                {
                    return DestinationFormat.GetValueOrDefault(1) % 20;
                }
                catch
                {
                    return DestinationFormat.GetValueOrDefault(1);
                }
            }
        }

        #endregion

        public CashLetterFormat()
        {
            IclExtension = DefaultIclExtension;
            CashLetterRecordFields = new List<CashLetterRecordField>();
            EndorsementZones = new List<EndorsementZone>();

            // On a new object BundleLimit is still 0 here, so it is always set to 300.
            if (BundleLimit <= 0)
            {
                BundleLimit = DefaultBundleLimit;
            }
            AutoConvertIcl = true;
            AddNonCheck = false;
            CreateIclTestFile = false;
            IncludePayeeEndorsement = false;
        }

        /// <summary>
        /// Every check runs and each failure appends its own message, so one call reports every
        /// problem; the result must be read together with ErrorMessage.
        /// </summary>
        public bool IsValid()
        {
            var valid = true;
            ErrorMessage = string.Empty;

            if (string.IsNullOrWhiteSpace(Name))
            {
                valid = false;
                ErrorMessage += " Cash letter format name is required.\n";
            }

            if (!string.IsNullOrWhiteSpace(DeleteRecords))
            {
                // Each comma-separated piece must parse as an int; int.TryParse allows surrounding
                // spaces, so "26, 28" passes, while "26,,28" fails, with the message appended once
                // for each bad piece.
                foreach (var code in DeleteRecords.Split(','))
                {
                    if (!int.TryParse(code, out int recordNumber))
                    {
                        valid = false;
                        ErrorMessage += "Records to delete is not a valid list of record numbers separated by commas: " + DeleteRecords + "\n";
                    }
                }
            }

            // DestinationRT, OriginRT and CreditRT must be non-null before IsValid runs, because
            // their Length is read directly; up to 9 characters passes.
            if (DestinationRT.Length > 9)
            {
                valid = false;
                ErrorMessage += "Destination RT cannot be longer than 9.\n";
            }

            if (OriginRT.Length > 9)
            {
                valid = false;
                ErrorMessage += "Origin RT cannot be longer than 9.\n";
            }

            if (CreditRT.Length > 9)
            {
                valid = false;
                ErrorMessage += "Credit RT cannot be longer than 9.\n";
            }

            if (string.IsNullOrWhiteSpace(IclExtension))
            {
                valid = false;
                ErrorMessage += "Must specify a filename extension.\n";
            }

            // Values up to and including 10,000 pass; zero and negative limits are not checked
            // here.
            if (BundleLimit > 10000)
            {
                valid = false;
                ErrorMessage += "Bundle limit must be less than 10,000. ";
            }

            return valid;
        }

        /// <summary>
        /// The copy gets Id -1 and the constructor's new empty record-field and zone lists;
        /// ShortName and ByDepositAccount are not copied.
        /// </summary>
        public CashLetterFormat Clone()
        {
            return new CashLetterFormat
            {
                Id = -1,
                Name = Name,
                DestinationRT = DestinationRT,
                DestinationName = DestinationName,
                OriginRT = OriginRT,
                OriginName = OriginName,
                DestinationFormat = DestinationFormat,
                DeleteRecords = DeleteRecords,
                IsEnabled = IsEnabled,
                IsEnabledCreditRecord = IsEnabledCreditRecord,
                CreditAccountOnUs = CreditAccountOnUs,
                CreditRT = CreditRT,
                CreditAccountName = CreditAccountName,
                CreditSequenceNumber = CreditSequenceNumber,
                CreditMICRSerial = CreditMICRSerial,
                CreditFrontImage = CreditFrontImage,
                CreditBackImage = CreditBackImage,
                UpdateCreditImage = UpdateCreditImage,
                IncludeMICRCodeline = IncludeMICRCodeline,
                IncludeCreditItem = IncludeCreditItem,
                IncludeCreditAmount = IncludeCreditAmount,
                IncludeCreditImage = IncludeCreditImage,
                IncludeRecord26 = IncludeRecord26,
                IncludeRecord28 = IncludeRecord28,
                IsCanadian = IsCanadian,
                InstitutionRT = InstitutionRT,
                PayeeName = PayeeName,
                PayeeAccountNumber = PayeeAccountNumber,
                Branch = Branch,
                Bank = Bank,
                RemittanceCouponRoutingNumber = RemittanceCouponRoutingNumber,
                BaseOutputName = BaseOutputName,
                IclExtension = IclExtension,
                BundleLimit = BundleLimit,
                CreateIclTestFile = CreateIclTestFile,
                AddNonCheck = AddNonCheck,
                IncludePayeeEndorsement = IncludePayeeEndorsement,
                AutoConvertIcl = AutoConvertIcl,
                IclFormatType = IclFormatType,
                CreateEof = CreateEof,
                CreateBlankIcl = CreateBlankIcl,
                CreateIclIfNoItems = CreateIclIfNoItems,
                IclFolder = IclFolder
            };
        }

        public static CashLetterFormat FindById(List<CashLetterFormat> cashLetterFormatList, long cashLetterFormatId)
        {
            // Returns null when no format has the id, and the first match when several do.
            return cashLetterFormatList.Find(x => x.Id == cashLetterFormatId);
        }


        /// <summary>
        /// Returns a new list on each call (empty when there are no zones), so changes to the list
        /// don't reach EndorsementZones, though the zone objects are shared.
        /// </summary>
        private List<EndorsementZone> GetZonesInView(string viewName)
        {
            var zones = new List<EndorsementZone>();

            if (EndorsementZones != null && EndorsementZones.Count > 0)
            {
                var zonesInView = EndorsementZones.FindAll(zone => zone.ViewName == viewName);
                if (zonesInView != null)
                {
                    zones = zonesInView;
                }
            }

            return zones;
        }
    }
}
