/*
 * Saves batches of parsed records to the database on a LargeTaskThreadPool. A caller calls Start,
 * then QueueLoadRecords once per batch, then WaitAll and Stop. Start must come first because it
 * creates the pool. Records inside one batch are saved in order on one thread, because
 * duplicate-image handling compares each record with the one saved just before it. All batches
 * share one failure counter.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using MelsaRia.Tools.Threading;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// A counter shared by reference between batches. Inc takes X9File.m_lock, the same lock the
    /// duplicate check holds, so increments and duplicate counting do not interleave.
    /// </summary>
    class RefInteger
    {
        public int Value = 0;
        public void Inc()
        {
            lock (X9File.m_lock)
            {
                ++Value;
            }
        }
    }

    class RecordThreadObject : BaseSmallTaskObject
    {
        public List<BaseRecord> Records { get; set; }
        public string DBConnection { get; set; }
        public X9File.ForeignKeyContext fk { get; set; }
        public MelsaRia.X9SQL.Import.LoadOptions Options { get; set; }
        public List<string> arDuplicateImages;
        public RefInteger NumDuplicates;
        public RefInteger NumReturnDuplicates;
        public RefInteger NumFailures;
    }

    class RecordThreadPool
    {
        LargeTaskThreadPool m_ThreadPool;
        RefInteger m_Failures = new RefInteger();

        static void LoadRecord(Object o)
        {
            bool StoreRecord = false;
            RecordThreadObject ro = (RecordThreadObject)o;
            int iLast = 0;

            DBLogger logger = new DBLogger("LoadRecord");
            try
            {
                for (iLast = 0; iLast < ro.Records.Count; iLast++)
                {
                    BaseRecord rec = null;

                    try
                    {
                        rec = ro.Records[iLast];
                    }
                    catch (Exception ex)
                    {
                        logger.LogErrorMessage(ex, "Error getting record");
                        continue;
                    }

                    rec.LoadOptions = ro.Options;

                    // Foreign keys are set before Save so that the saved row gets the keys held in
                    // ro.fk, including the n50ID set below.
                    X9File.SetForeignKeyInfo(rec, ro.fk);

                    StoreRecord = rec.Save();

                    // Now, we need to handle duplicate detection
                    // For this, we rely on the previous record being stored into the database
                    // For THIS reason, this function is no longer useful to separate routines
                    // since we need to access the "last" record to process this one.
                    if (iLast > 0)
                    {
                        try
                        {
                            lock (X9File.m_lock)
                            {
                                // The first record of a batch has no predecessor, so it is never
                                // compared here. The duplicate count goes straight into the shared
                                // NumDuplicates value while the lock is held.
                                X9File.HandleDuplicateImages(rec, ro.fk, ro.Records[iLast - 1], ref ro.arDuplicateImages
                                    , ref ro.NumDuplicates.Value, ref StoreRecord);
                            }
                        }
                        catch (Exception ex)
                        {
                            logger.LogErrorMessage(ex, "Error handling duplicate images");
                        }
					}
					if(rec.Type == X937RecordType.X937Record50)
					{
						// Runs after Save, so records that follow in this batch receive this type
						// 50 record's ID through SetForeignKeyInfo.
						ro.fk.n50ID = rec.ID;
					}
				}
            }
            catch (Exception ex)
            {
                // An exception here ends the whole batch, so one failure is counted per batch, not
                // per record.
                logger.LogErrorMessage(ex, "Issue in thread pool");
                ro.NumFailures.Inc();
            }
        }

        public bool QueueLoadRecords(RecordThreadObject o)
        {
            ThreadPoolDelegate callback = new ThreadPoolDelegate(LoadRecord);
            // Every batch shares this pool's counter, which WaitAll reads.
            o.NumFailures = m_Failures;
            m_ThreadPool.Enqueue(callback, o);
            return true;
        }

        public bool Start(int nThreads, long nFileRef)
        {
            m_ThreadPool = new LargeTaskThreadPool();
            m_ThreadPool.Start(nThreads, $"Record{nFileRef}_");
            return true;
        }

        /// <summary>
        /// False when a batch stopped on an exception, leaving the rest of its records unsaved.
        /// </summary>
        public bool WaitAll()
        {
            m_ThreadPool.Wait();
            return m_Failures.Value == 0;
        }

        public bool Stop()
        {
            m_ThreadPool.Stop();
            return true;
        }
    }
}
