/*
 * Serves as the entry point for both service and console use. From an interactive console,
 * --install or --uninstall registers or removes the service through ManagedInstallerClass. Any
 * other argument runs the service logic in-process until Enter is pressed. Under the Service
 * Control Manager, it hands an AMPLSService to ServiceBase.Run.
 */
using System;
using System.Configuration.Install;
using System.ServiceProcess;
using System.Reflection;

namespace BELTALIA.LicenseServer.Service
{
    static class Program
    {
        static void Main(string[] args)
        {

            if (Environment.UserInteractive)
            {
                string parameter = "";
                if (args.Length > 0)
                {
                    parameter = args[0];
                }

                switch (parameter)
                {
                    case "--install":
                        // Install errors are swallowed, so a failed install prints nothing to the
                        // console.
                        try
                        {
                            ManagedInstallerClass.InstallHelper(new string[] { Assembly.GetExecutingAssembly().Location });
                        }
                        catch (Exception) {
                        }
                        break;
                    case "--uninstall":
                        try
                        {
                            ManagedInstallerClass.InstallHelper(new string[] { "/u", Assembly.GetExecutingAssembly().Location });
                        }
                        catch (Exception) {
                        }
                        break;
                    default:
                        AMPLSService service = new AMPLSService();
                        service.StartMe();
                        // Blocks the main thread while the refresh timer keeps firing on
                        // thread-pool threads.
                        Console.ReadLine();
                        service.StopMe();
                        break;
                }
            }
            else
            {
                ServiceBase[] ServicesToRun = new ServiceBase[]
                {
                    new AMPLSService()
                };
                ServiceBase.Run(ServicesToRun);
            }

        }
    }
}
