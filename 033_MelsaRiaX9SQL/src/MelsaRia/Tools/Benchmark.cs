/*
 * Measures elapsed wall-clock time between Start, which the constructor calls, and the first Stop,
 * which both duration properties call themselves. Reading either duration freezes the stop time
 * until Start runs again.
 */
using System;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.Tools
{
    /// <summary>
    /// stop watch performance benchmark timer
    /// </summary>
    public class Benchmark
    {
        /// <summary>
        /// Guards Stop so that only its first call after Start records StopTime; later reads return
        /// the same interval.
        /// </summary>
        private bool bStopped = false;
        private DateTime StartTime { get; set; }
        private DateTime StopTime { get; set; }
        public bool ShowUnits { get; set; }
        public double DurationMilliseconds
        {
            get
            {
                Stop();
                return (StopTime - StartTime).TotalMilliseconds;
            }
        }
        public string Duration
        {
            get
            {
                string sTime;
                try
                {
                    Stop();
                    TimeSpan d = StopTime - StartTime;
                    // Above 2000 ms the span is formatted by the DDHHMMSS extension; at or below
                    // it, whole milliseconds are shown, so 1500.4 ms gives "1500 ms".
                    if (d.TotalMilliseconds > 2000)
                    {
                        if (ShowUnits)
                        {
                            sTime = string.Format("{0} mm:ss", d.DDHHMMSS());
                        }
                        else
                        {
                            sTime = string.Format("{0}", d.DDHHMMSS());
                        }
                    }
                    else
                    {
                        sTime = string.Format("{0:0} ms", d.TotalMilliseconds);
                    }
                }
                catch(Exception)
                {
                    throw;
                }

                // return
                return sTime;
            }
        }

        public Benchmark()
        {
            Start();
        }

        public void Start()
        {
            StartTime = DateTime.Now;
            // Restarting sets ShowUnits back to true, overriding any earlier setting.
            ShowUnits = true;
            bStopped = false;
        }

        public void Stop()
        {
            if (!bStopped)
            {
                StopTime = DateTime.Now;
                bStopped = true;
            }
        }
    }
}
