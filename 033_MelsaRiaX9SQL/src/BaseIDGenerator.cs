/*
 * Shared counter logic for generators that turn a numeric ID into a formatted identifier. Callers
 * set ID, and DBConnection for daily-reset counters, then call GenerateID, which in the shown
 * subclasses calls GetCounter. GetCounter runs Init, which for ResetDaily fetches yesterday's last
 * ID once through LastIdFromYesterday and caches it in m_nLastID. Continuous counters return ID
 * unchanged, while daily-reset ones return its distance from that cached value.
 */
using System;
using System.Linq;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL
{
    namespace Import
    {
        abstract class BaseIDGenerator
        {
            #region .: Properties :.
            /// <summary>
            /// Starts at -1, which GetCounter treats as unset, so it must be assigned before any ID
            /// is generated.
            /// </summary>
            public long ID { get; set; }

            public string DBConnection { get; set; }

            public ECounterType CounterType { get; set; }
            public int MaxFormatLength { get; set; }
            public string Format { get; set; }
            #endregion

            #region .: Members :.
            /// <summary>
            /// Null until Init first loads it; later calls reuse the cached value for the life of
            /// the object.
            /// </summary>
            private int? m_nLastID = null;
            #endregion

            #region .: Methods :.
            public abstract void ValidateFormat(string Format);
            public abstract int LastIdFromYesterday();
            public abstract string GenerateID();

            protected BaseIDGenerator()
            {
                MaxFormatLength = 15;
                CounterType = ECounterType.Continuous;
                ID = -1;
            }

            protected long GetCounter()
            {
                long lCounter = ID;
                Init();
                if (ID == -1)
                {
                    throw new Exception("n is not set.");
                }

                // Example: ID 1005 with 1000 as yesterday's last ID gives counter 5, while ID 1000
                // gives 0 and throws.
                if (CounterType == ECounterType.ResetDaily)
                {
                    lCounter = ID - Convert.ToInt64(m_nLastID);
                    if (lCounter < 1)
                    {
                        throw new Exception("Counter is invalid. The current n is less than the last one from yesterday.");
                    }
                }
                return lCounter;
            }

            /// <summary>
            /// Any exception from ValidateFormat becomes false, and its message is discarded.
            /// </summary>
            public bool IsValidFormat()
            {
                bool bIsValid = true;
                try
                {
                    ValidateFormat(Format);
                }
                catch (Exception)
                {
                    bIsValid = false;
                }
                return bIsValid;
            }

            public void Init()
            {
                X9SQLDataContext dbData = null;
                try
                {
                    if (CounterType == ECounterType.ResetDaily)
                    {
                        // This check runs on every ResetDaily call, even after the last ID has
                        // been cached.
                        if (string.IsNullOrEmpty(DBConnection))
                        {
                            throw new Exception("Connection string is empty.");
                        }

                        if (m_nLastID == null)
                        {
                            dbData = new X9SQLDataContext(DBConnection);
                            m_nLastID = LastIdFromYesterday();
                        }
                    }
                }
                finally
                {
                    if (dbData != null)
                    {
                        dbData.Dispose();
                    }
                }
            }
            #endregion
        }
    }
}
