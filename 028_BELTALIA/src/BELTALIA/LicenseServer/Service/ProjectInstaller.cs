/*
 * Registers the service when the installer runs: it installs under LocalSystem with automatic
 * start. After installing, it points the primary server folder at a BELTALIALicenses directory and
 * creates that directory. After commit, it tries to start the service so licenses begin refreshing
 * without a reboot.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.ServiceProcess;
using System.Windows.Forms;
using MelsaRia.Internal;
using MelsaRia.Internal.Licensing;

namespace BELTALIA.LicenseServer.Service
{
    /// <summary>
    /// Installs the service as LocalSystem with automatic start and points the primary folder at
    /// BELTALIALicenses. The service is started after commit.
    /// </summary>
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components = null;
        private ServiceProcessInstaller serviceProcessInstaller1;
        private ServiceInstaller serviceInstaller1;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        private void serviceProcessInstaller1_AfterInstall(object sender, InstallEventArgs e)
        {
           
        }

        private void serviceInstaller1_AfterInstall(object sender, InstallEventArgs e)
        {

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        protected override void OnAfterInstall(IDictionary savedState)
        {
            base.OnAfterInstall(savedState);

            try
            {
                // Uses the shared public users folder when it exists and falls back to the common
                // application data folder otherwise.
                string sDir = "C:\\Users\\Public";
                if (!Directory.Exists(sDir)) { sDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData); }
                string sLicDir = Path.Combine(sDir, "BELTALIALicenses");

                BeltaliaLM.SetServerPathForAdmin(sLicDir);                                           // Sets our registry
                BeltaliaLM.GetServerPath();                                                          // Sets our memory	(opposite from the above)
                Directory.CreateDirectory(sLicDir);                             // Make sure a Licenses directory exists.
            }
            catch
            {
                // Rethrows so that a failure to set up the license folder fails the install step.
                throw;
            }
        }

        protected override void OnCommitted(IDictionary savedState)
        {
            try
            {
                // The name must match ServiceName in InitializeComponent and in AMPLSService.
                ServiceController s = new ServiceController("BELTALIA License Server");
                s.Start();
            }
            catch (Exception ex)
            {
                // A failed start does not fail the install; the user is asked to start the service
                // by hand and the error is logged.
                MessageBox.Show("Please manually start the BELTALIA License Server service.");
                axLogging.LogErrorMessage(ex);
            }
        }

        protected override void OnBeforeInstall(IDictionary savedState)
        {

        }

        private void InitializeComponent()
        {
            this.serviceProcessInstaller1 = new ServiceProcessInstaller();
            this.serviceInstaller1 = new ServiceInstaller();
            // 
            // serviceProcessInstaller1
            // 
            this.serviceProcessInstaller1.Account = ServiceAccount.LocalSystem;
            this.serviceProcessInstaller1.Password = null;
            this.serviceProcessInstaller1.Username = null;
            this.serviceProcessInstaller1.AfterInstall += new InstallEventHandler(this.serviceProcessInstaller1_AfterInstall);
            // 
            // serviceInstaller1
            // 
            this.serviceInstaller1.Description = "MelsaRia -Manages concurrent licenses";
            this.serviceInstaller1.DisplayName = "BELTALIA License Server";
            this.serviceInstaller1.ServiceName = "BELTALIA License Server";
            this.serviceInstaller1.StartType = ServiceStartMode.Automatic;
            this.serviceInstaller1.AfterInstall += new InstallEventHandler(this.serviceInstaller1_AfterInstall);
            // 
            // ProjectInstaller
            // 
            this.Installers.AddRange(new Installer[] {
                this.serviceProcessInstaller1,
                this.serviceInstaller1});
        }
    }
}
