namespace MelsaRia.Tools.Forms
{
    /// <summary>
    /// Where the distributed (shared) licence files are: appSettings DistributedEnabled,
    /// DistributedPrimaryFolder and DistributedSecondaryFolder of the program's config file.
    /// </summary>
    public class DistributedSettings
    {
        public bool DistributedEnabled { get; set; }

        public string PrimaryFolder { get; set; }

        public string SecondaryFolder { get; set; }

        public void Load()
        {
            DistributedEnabled = axConfig.GetConfigValueAsBool("DistributedEnabled", false);
            PrimaryFolder = axConfig.GetConfigValue("DistributedPrimaryFolder");
            SecondaryFolder = axConfig.GetConfigValue("DistributedSecondaryFolder");
        }
    }
}
