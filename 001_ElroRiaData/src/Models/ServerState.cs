/*
 * Holds the active server name, a heartbeat time, an optional busy flag and a delimited server
 * string, which ServerList splits into names.
 */
using ElroRia.Data;
using System;
using System.Collections.Generic;

namespace ElroRia.Data.Models
{
    public class ServerState
    {
        public string ActiveServer { get; set; } = "";

        /// <summary>
        /// Defaults to the local time at which the object is created.
        /// </summary>
        public DateTime Heartbeat { get; set; } = DateTime.Now;

        public bool? IsBusy { get; set; }

        public string Servers { get; set; }

        public string[] ServerList
        {
            get
            {
                if (String.IsNullOrEmpty(Servers))
                {
                    return new List<string>().ToArray();
                }
                char[] separators = { ',', ';', ':' };
                // Spaces are removed and the text is upper-cased before splitting on commas,
                // semicolons or colons. Example: "a, b;c" gives A, B and C, while "a,,b" keeps an
                // empty entry between A and B.
                string Svs = Servers.Replace(" ", "").ToUpper();
                return Svs.Split(separators);
            }
        }

        public override string ToString()
        {
            // A null IsBusy is printed as False.
            return String.Format("ActiveServer={0} Heartbeat:{1} IsBusy:{2} Servers:{3}",
                                 ActiveServer, Heartbeat, IsBusy ?? false, Servers);
        }
    }
}
