using System;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.Internal
{
    /// <summary>
    /// Used for multiple benchmarks each instantiation begins the count
    /// </summary>
    public class Benchmark
    {
        public DateTime StartTime { get; set; }
        DateTime StopTime { get; set; }
        public bool ShowUnits { get; set; }

        public double DurationMilliseconds
        {
            get
            {
                // Reading any duration stops the timer the first time, so later reads return the
                // same value until Start is called again.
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
                string durationString;
                try
                {
                    Stop();

                    TimeSpan ts = StopTime - StartTime;
                    // Durations up to 2000 ms are shown in milliseconds, for example "1500 ms".
                    // Longer ones use DDHHMMSS, for example 2.5 s.
                    if (ts.TotalMilliseconds > 2000)
                    {
                        if (ShowUnits)
                            durationString = $"{ts.DDHHMMSS()} mm:ss";
                        else
                            durationString = $"{ts.DDHHMMSS()}";
                    }
                    else
                    {
                        if (ShowUnits)
                            durationString = $"{ts.TotalMilliseconds:0} ms";
                        else
                            durationString = $"{ts.TotalMilliseconds:0}";
                    }
                }
                catch (Exception)
                {
                    throw;
                }

                return durationString;
            }
        }

        private bool bStopped = false;

        /// <summary>
        /// Starts automatically
        /// </summary>
        public Benchmark()
        {
            // Start sets ShowUnits to true, so every instance shows units unless ShowUnits is
            // turned off after starting.
            Start();
        }

        /// <summary>
        /// Set start to false to wait for start to be called later (so we can consume resources outside of the benchmark - demonstrate efficiency)
        /// </summary>
        /// <param name="start"></param>
        public Benchmark(bool start)
        {
            ShowUnits = true;
            // Marked stopped so that reading a duration before Start is called does not overwrite
            // StopTime.
            bStopped = true;
            if (start)
                Start();
        }

        /// <summary>
        /// If created with false start, call start to begin benchmarking
        /// </summary>
        public void Start()
        {
            StartTime = System.DateTime.Now;
            ShowUnits = true;
            bStopped = false;
        }


        /// <summary>
        /// Called automatically
        /// </summary>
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
