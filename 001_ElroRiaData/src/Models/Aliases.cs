/*
 * Resolves the aliases for section, policy account and deposit account, and supplies display text
 * for item statuses and status actions. Stored aliases are loaded from AliasRepository on the
 * first read of RawAliases and kept for the life of the instance. Alias returns the first stored
 * entry of a type or builds an unsaved default, and BasicAlias passes that result through
 * DisableIfNotEnabled. Load should run before the status methods, because it sets the Product that
 * picks the fallback wording.
 */
using System.Collections.Generic;
using System.Linq;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models {
  public class Aliases {
    public Alias SectionAlias { get; private set; } = new Alias();
    public Alias PolicyAccountAlias { get; private set; } = new Alias();
    public Alias DepositAccountAlias { get; private set; } = new Alias();

    /// <summary>
    /// Cache of all stored aliases; it stays null until RawAliases is first read and is never
    /// reloaded afterwards.
    /// </summary>
    private List<Alias> _rawAliases;
    public List<Alias> RawAliases {
      get {
        if (_rawAliases == null) {
          var repo = new AliasRepository();
          _rawAliases = repo.GetAll(false);
        }

        return _rawAliases;
      }
    }

    private SystemProduct Product { get; set; }

    /// <summary>
    /// The enabled default only applies when no stored alias of a type exists; the policy-account
    /// alias then starts enabled only when accounting is enabled.
    /// </summary>
    public void Load(SystemProduct product, SystemSettings systemSettings) {
      Product = product;

      SectionAlias = BasicAlias(AliasType.Section, true);
      PolicyAccountAlias = BasicAlias(AliasType.ItemAccounting_PolicyAccount, systemSettings.EnableAccounting);
      DepositAccountAlias = BasicAlias(AliasType.DepositAccount, true);
    }

    public string ItemStatusActionAlias(ItemStatus status) {
      string statusString = status.ToString();
      try {
        // The action alias type is the status value offset by Action_NoStatus, so a status with
        // value 2 is looked up as Action_NoStatus + 2. Because Alias returns an enabled default
        // when nothing is stored, the fixed words below are used only when a stored alias exists
        // but is disabled.
        Alias aliasInfo = Alias((AliasType)(int)status + (int)AliasType.Action_NoStatus, true);
        if (aliasInfo != null && aliasInfo.IsEnabled) {
          return aliasInfo.AliasName;
        }

        switch (status) {
          case ItemStatus.ReadyForExport:
            if (Product == SystemProduct.Mobile) {
              return "Confirm Deposit";
            }
            return "Accept";
          case ItemStatus.WaitingForReview:
            return "Review";
          case ItemStatus.ExportComplete:
            if (Product == SystemProduct.Mobile) {
              return "Complete";
            }
            return "Close";
          case ItemStatus.Exclusion:
            if (Product == SystemProduct.Mobile) {
              return "Cancel Deposit";
            }
            return "Reject";
          default:
            return status.ToString();
        };
      } catch {
        statusString = status.ToString();
      }

      return statusString;
    }

    public string ItemStatusAlias(ItemStatus status) {
      string statusString = status.ToString();
      try {
        // The status value is cast straight to AliasType, so status values and these alias types
        // share one numbering.
        Alias aliasInfo = Alias((AliasType)status, true);
        if (aliasInfo != null && aliasInfo.IsEnabled) {
          return aliasInfo.AliasName;
        }

        switch (status) {
          case ItemStatus.ReadyForExport:
            if (Product == SystemProduct.Mobile) {
              return "Confirmed";
            }
            return "Accepted";
          case ItemStatus.WaitingForReview:
            return "WaitingReview";
          case ItemStatus.ExportComplete:
            if (Product == SystemProduct.Mobile) {
              return "Completed";
            }
            return "Closed";
          case ItemStatus.Exclusion:
            if (Product == SystemProduct.Mobile) {
              return "Cancelled";
            }
            return "Rejected";
          default:
            return status.ToString();
        };
      } catch {
        statusString = status.ToString();
      }

      return statusString;
    }

    /// <summary>
    /// The name argument is used only when Alias returns null; otherwise a missing alias is named
    /// from its type.
    /// </summary>
    public Alias BasicAlias(AliasType type, bool defaultIsEnabled, string name = null) {
      var result = Alias(type, defaultIsEnabled);
      if (result == null) {
        result = new Alias(type, name == null ? type.ToString() : name);
      }

      result.DisableIfNotEnabled();
      return result;
    }

    /// <summary>
    /// When several stored aliases share a type, the first one in repository order wins. When there
    /// is none, a new unsaved alias is returned, with IsEnabled taken from the argument and the
    /// name from the type name passed through InsertSpacesBeforeCaps.
    /// </summary>
    public Alias Alias(AliasType type, bool defaultIsEnabled) {
      var list = RawAliases.Where(s => s.AliasType == type).ToList();
      if (list == null || list.Count() < 1) {
        var aliasInfo = new Alias
        {
          IsEnabled = defaultIsEnabled,
          AliasType = type,
          AliasName = type.ToString().InsertSpacesBeforeCaps()
        };
        return aliasInfo;
      }

      return list.First();
    }
  }
}
