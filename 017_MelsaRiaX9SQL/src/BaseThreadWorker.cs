/*
 * Runs a pool of threads that each loop calling the subclass's DoWork, and fall back to DoIdleWork
 * plus an IdleWaitMs sleep when DoWork returns false. Set DBConnection before Start, because Start
 * copies it into the shared logger. Stop raises a flag and joins each thread, and Dispose calls
 * Stop.
 */
using MelsaRia.Internal;
using MelsaRia.X9SQL;
using DynamicPDF.Rasterizer;
using System;
using System.Collections.Generic;
using System.Threading;
namespace MelsaRia.X9SQL
{
	public abstract class BaseThreadWorker : IDisposable
	{
		protected DBLogger m_Log = new DBLogger();
		private List<Thread> m_Threads;
		private bool m_bStop;
		/// <summary>
		/// Return true when work was done; MainLoop then pauses only 100 ms before calling it
		/// again.
		/// </summary>
		protected abstract bool DoWork();
		protected abstract bool DoIdleWork();
		public string DBConnection
		{
			get;
			set;
		}
		public int IdleWaitMs
		{
			get;
			set;
		}
		protected int ThreadCount
		{
			get
			{
				int result;
				if (this.m_Threads != null)
				{
					result = this.m_Threads.Count;
				}
				else
				{
					result = 0;
				}
				return result;
			}
		}
		public BaseThreadWorker()
		{
			this.IdleWaitMs = 2000;
		}
		public void Start(int nThreads)
		{
			this.m_Log.DBConnection = this.DBConnection;
			this.m_Threads = new List<Thread>();
			this.m_bStop = false;
			for (int i = 0; i < nThreads; i++)
			{
				Thread thread = new Thread(new ThreadStart(this.MainLoop));
				thread.Name = string.Format("AmpThread{0}", i + 1);
				thread.Start();
				this.m_Threads.Add(thread);
			}
		}
		public void Stop()
		{
			this.m_bStop = true;
			if (this.m_Threads == null)
			{
				return;
			}
			for (int i = 0; i < this.m_Threads.Count; i++)
			{
				if (this.m_Threads[i].IsAlive)
				{
					// Join has no timeout, so Stop blocks until each thread finishes its current
					// DoWork or sleep, which can take up to IdleWaitMs.
					this.m_Threads[i].Join();
				}
			}
		}
		/// <summary>
		/// The stop flag is checked only at the top of each pass. Exceptions from DoWork or
		/// DoIdleWork are logged and the loop carries on.
		/// </summary>
		private void MainLoop()
		{
			while (true)
			{
				try
				{
					if (this.m_bStop)
					{
						break;
					}
					if (!this.DoWork())
					{
						this.DoIdleWork();
						Thread.Sleep(this.IdleWaitMs);
					}
					else
					{
						GC.Collect();
						Thread.Sleep(100);
					}
				}
				catch (Exception ex)
				{
					this.m_Log.LogErrorMessage(ex);
				}
			}
		}
		public void Dispose()
		{
			this.Stop();
		}
	}
}
