/*
 * Holds the settings for one alias: its display name, its type, whether it is enabled, nullable
 * flags that control where the aliased field is shown, edited, reported or input, and regexes for
 * validation and file-name parsing. The System.ComponentModel attributes give the properties
 * categories, display names and descriptions for a component-model property editor, and hide
 * AliasTypeText from it. DisableIfNotEnabled turns a disabled alias into one that is switched off
 * everywhere.
 */
using System;
using System.ComponentModel;
using MelsaRia.Tools.Extensions;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models {
  public class Alias {
    public int Id { get; set; }
    /// <summary>
    /// Defaults to true, so an alias made with the parameterless constructor starts enabled.
    /// </summary>
    public bool IsEnabled { get; set; } = true;
    [Category("Alias"), Description("Name of the alias")]
    public string AliasName { get; set; }

    /// <summary>
    /// ReadOnly(true) only stops editing through a component-model editor; code can still set the
    /// type.
    /// </summary>
    [ReadOnly(true)]
    public AliasType AliasType { get; set; }

    [Browsable(false)]
    internal string AliasTypeText { get; set; }

    /// <summary>
    /// These flags are nullable, so null means no value was stored, which differs from an explicit
    /// false.
    /// </summary>
    [DisplayName("Show On Batch Screen")]
    [Description("Should the alias show on the Batch Review screen?")]
    [Category("Batch Screen")]
    public bool? ShowOnBatchScreen { get; set; }

    [DisplayName("Allow Edit On Batch Screen")]
    [Description("Should the alias allow edit of it's field on the Batch Review screen?")]
    [Category("Batch Screen")]
    public bool? EnableEditOnBatchScreen { get; set; }

    [DisplayName("Show On Detail Screen")]
    [Category("Detail Screen")]
    [Description("Should the alias show on the Detail screen?")]
    public bool? ShowOnDetailSceen { get; set; }

    [DisplayName("Allow Edit On Detail Screen")]
    [Category("Detail Screen")]
    [Description("Should the alias allow edit of it's field on the Detail screen?")]
    public bool? EnableEditOnDetailSceen { get; set; }

    [DisplayName("Show On Item List")]
    [Category("Detail Screen")]
    [Description("Should the alias show on the item list in the detail screen?")]
    public bool? ShowOnItemList { get; set; }

    [DisplayName("Include In Reports")]
    [Category("Visibility")]
    [Description("Show alias in reports?")]
    public bool? IncludeInReports { get; set; }

    [DisplayName("Include In CSV File")]
    [Category("Visibility")]
    [Description("Show alias in CSV export file?")]
    public bool? IncludeInCSV { get; set; }

    [DisplayName("Validation Regex")]
    [Description("Regular expression to valid this field with")]
    public string ValidationRegex { get; set; }

    [DisplayName("Manual Index On Capture Screen")]
    [Category("Capture Screen")]
    [Description("Can the user manually set the value for this alias on the capture screen?")]
    public bool? InputOnCaptureScreen { get; set; }

    [DisplayName("Manual Index From File Name")]
    [Category("Import Folder")]
    [Description("Can the field be set via indexing from the file name?")]
    public bool? InputFromFileName { get; set; }

    [DisplayName("File Name Regex")]
    [Category("Import Folder")]
    [Description("Regular expression to parse the index from the file name:" + "  {AliasName} will be replaced with the name of the field. " + "See comment properties one enable for more information.")]
    public string FileNameRegex { get; set; }

    public Alias() {
    }

    /// <summary>
    /// Sets InputFromFileName to false explicitly, while the other nullable flags stay null.
    /// </summary>
    public Alias(AliasType type, string name) {
      AliasType = type;
      AliasName = name;
      IsEnabled = true;
      InputFromFileName = false;
    }

    /// <summary>
    /// Does nothing while IsEnabled is true. When it is false, sets the batch-screen flags,
    /// ShowOnDetailSceen, ShowOnItemList, the report, CSV and both input flags to false, and both
    /// regexes to empty strings.
    /// </summary>
    public void DisableIfNotEnabled() {
      if (!IsEnabled) {
        ShowOnBatchScreen = false;
        EnableEditOnBatchScreen = false;
        ShowOnDetailSceen = false;
        ShowOnItemList = false;
        IncludeInReports = false;
        IncludeInCSV = false;
        InputOnCaptureScreen = false;
        InputFromFileName = false;
        FileNameRegex = "";
        ValidationRegex = "";
      }
    }
  }
}
