using System;
using System.Diagnostics;

namespace MelsaRia.Tools.Extensions
{
    public static class ProcessEx
    {
        public enum EResultCode
        {
            Ok,
            Failed
        }

        public class Result
        {
            public int ExeExitCode { get; set; }

            public EResultCode ResultCode { get; set; }

            public string Message { get; set; }

            public override string ToString()
            {
                return $"ExitCode:{ExeExitCode} Result:{ResultCode} {Message}";
            }
        }

        /// <summary>
        /// Runs the program with the arguments, hidden, and waits for it to end. The exit code comes
        /// back in ExeExitCode; a program that cannot be started gives Failed and the error text.
        /// </summary>
        public static Result ExecuteConsoleApp(Process process, string exe, string args)
        {
            var result = new Result();
            try
            {
                process.StartInfo.FileName = exe;
                process.StartInfo.Arguments = args;
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.CreateNoWindow = true;
                process.Start();
                process.WaitForExit();
                result.ExeExitCode = process.ExitCode;
                result.ResultCode = EResultCode.Ok;
            }
            catch (Exception ex)
            {
                result.ResultCode = EResultCode.Failed;
                result.Message = ex.Message;
            }
            return result;
        }

        public static ProcessModuleCollection CurrentModules(Process process)
        {
            return process.Modules;
        }
    }
}
