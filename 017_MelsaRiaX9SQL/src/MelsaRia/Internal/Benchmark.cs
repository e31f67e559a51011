/*
 * Times an interval from wall-clock readings and turns it into text. Start records the start time
 * and clears the stopped flag. Reading DurationMilliseconds or Duration calls Stop, which takes
 * the end reading only once. Later reads therefore return the same frozen value until Start is
 * called again.
 */
using System;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.Internal
{
        public class Benchmark
        {
            public DateTime StartTime { get; set; }
            private DateTime StopTime { get; set; }
            public bool ShowUnits { get; set; }
            /// <summary>
            /// Set by Stop so that a second Stop keeps the first end time; Start clears it.
            /// </summary>
            private bool bStopped;

            public double DurationMilliseconds
            {
                get
                {
                    // Reading this property freezes the timer, so it cannot give a running total
                    // without calling Start again.
                    Stop();
                    return (StopTime - StartTime).TotalMilliseconds;
                }
            }
            public string DurationNoSpace
            {
                get
                {
                    return Duration.Replace(" ", "");
                }
            }

            public string Duration
            {
                get
                {
                    string duration;
                    try
                    {
                        Stop();

                        var timeSpan = StopTime - StartTime;
                        // Up to 2000 ms the result is whole milliseconds. For example, 1499.6 ms
                        // gives "1500 ms" with units or "1500" without. Exactly 2000 ms still
                        // takes this branch, and longer spans use the DDHHMMSS extension.
                        if (timeSpan.TotalMilliseconds > 2000)
                        {
                            if (ShowUnits)
                            {
                                duration = String.Format("{0} mm:ss", timeSpan.DDHHMMSS());
                            }
                            else
                            {
                                duration = String.Format("{0}", timeSpan.DDHHMMSS());
                            }
                        }
                        else
                        {
                            if (ShowUnits)
                            {
                                duration = String.Format("{0:0} ms", timeSpan.TotalMilliseconds);
                            }
                            else
                            {
                                duration = String.Format("{0:0}", timeSpan.TotalMilliseconds);
                            }
                        }
                    }
                    catch (Exception)
                    {
                        throw;
                    }
                    return duration;
                }
            }

            public Benchmark()
            {
                Start();
            }

            /// <summary>
            /// With start false, both times stay at DateTime's default and the flag is set. Stop
            /// then does nothing, and a duration read gives 0 ms.
            /// </summary>
            public Benchmark(bool start)
            {
                ShowUnits = true;
                bStopped = true;
                if (start)
                {
                    Start();
                }
            }

            public void Start()
            {
                StartTime = DateTime.Now;
                // Each Start turns ShowUnits back on, overriding an earlier false.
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
