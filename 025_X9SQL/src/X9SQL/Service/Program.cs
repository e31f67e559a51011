/*
 * Picks how the process runs. Started from an interactive session, it reads a mode from the first
 * argument and installs or uninstalls itself as a Windows service through the framework installer;
 * with any other argument it runs the service inside the console until Enter is pressed. Started
 * any other way, it hands the service to the Service Control Manager. Install credentials are
 * passed through two static fields that are assigned before the installer runs.
 */
using System;
using System.Configuration.Install;
using System.ServiceProcess;

namespace X9SQL.Service
{
    static class Program
    {

        /// <summary>
        /// These are assigned only on the --install path, just before InstallHelper runs, and stay
        /// empty unless at least three arguments were given.
        /// </summary>
        internal static string Username;
        internal static string Password;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            if (Environment.UserInteractive)
            {
                string parameter = "", sUsername = "", sPassword = "";

                if (args.Length > 0)
                {
                    parameter = args[0];
                }

                // Credentials are read only when both are present; with exactly two arguments the
                // second is ignored and both values stay empty.
                if (args.Length > 2)
                {
                    sUsername = args[1];
                    sPassword = args[2];
                }


                switch (parameter)
                {
                    case "--install":
                        try
                        {

                            Username = sUsername;
                            Password = sPassword;

                            // InstallHelper runs the installers in this assembly's file; any
                            // exception is swallowed, so a failed install just ends the process
                            // silently.
                            ManagedInstallerClass.InstallHelper(new string[] { System.Reflection.Assembly.GetExecutingAssembly().Location });

                        }
                        catch (Exception)
                        { }
                        break;
                    case "--uninstall":
                        try
                        {
                            ManagedInstallerClass.InstallHelper(new string[] { "/u", System.Reflection.Assembly.GetExecutingAssembly().Location });

                        }
                        catch (Exception)
                        { }
                        break;

                    default:

                        X9SQLService service = new X9SQLService();
                        // When StartMe returns false, StopMe is skipped and the console goes
                        // straight to the closing message.
                        if (service.StartMe())
                        {
                            // This blocks until a line is entered, which keeps the service running
                            // in console mode.
                            Console.ReadLine();
                            service.StopMe();
                        }
                        Console.WriteLine("** Console application is closing in a 3 seconds **");
                        System.Threading.Thread.Sleep(3000);
                        break;
                }
            }
            else
            {
                // Run blocks here, dispatching control requests to the service until it stops.
                ServiceBase.Run(new ServiceBase[]
                {
                    new X9SQLService()
                });
            }

        }
    }
}
