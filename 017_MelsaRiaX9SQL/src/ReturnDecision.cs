/*
 * Holds channel settings read from the _Channels table and serves them from a process-wide cache
 * keyed both by channel id and by short name. LoadFromDb has to run before lookups return
 * anything. It empties both maps and refills them from the database, retrying while the table
 * reads as empty. A channel can be found by id, by short name, or by matching the fourth
 * dot-separated segment of a file name against KeyPattern. GetChannelIDWithSequenceNum derives a
 * three-character short name; when that name is unknown it inserts a new channel row and adds it
 * to both maps so later calls find it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Data holder for one channel row. LoadFromDb copies each column into the field of the same
    /// name, while channels added by GetChannelIDWithSequenceNum fill only ChannelID, ShortName and
    /// LongName.
    /// </summary>
    public class Channel
    {
        public int ChannelID;
        public string ShortName;
        public string LongName;
        public string KeyPattern;
        public int Priority;
        public string QualiferIniFile;
        public bool DuplicateVerification;
        public bool BofdVerification;
        public bool IqaVerification;
        public bool AmountVerification;
        public bool IngoreTransitONUSErrors;
        public bool ConvertTo187;
        public bool GenerateCreditRecords;
        public bool ConvertR25CreditToR61;
        public string R25CreditRoutingNums;
        public string IgnoreSuspectRoutingNums;
        public string CreditAccountNum;
        public string CreditRoutingNum;
        public Int16 OutputEncoding;
        public bool EndorseOutputFile;
        public string EndorseRoutingNum;
        public int Source61Version;
        public int Source68Version;
        public int Dest61Version;
        public int Dest68Version;

    }

    /// <summary>
    /// The maps are static and shared across threads; the methods that read or change them are
    /// synchronized, so a lookup waits while LoadFromDb clears and refills them in place.
    /// </summary>
    internal static class Channels
    {
        /// <summary>
        /// Primary cache keyed by ChannelID, read by both GetChannel overloads and by GetChannels.
        /// </summary>
        private static Dictionary<int, Channel> m_channels;
        /// <summary>
        /// Secondary index on ShortName that points at the same Channel objects as m_channels;
        /// GetChannelId and GetChannelIDWithSequenceNum read it.
        /// </summary>
        private static Dictionary<string, Channel> m_ChannelsByShortName;

        /// <summary>
        /// Both maps exist from the class's first use, so lookups made before LoadFromDb find
        /// nothing rather than throwing.
        /// </summary>
        static Channels()
        {
            m_channels = new Dictionary<int, Channel>();
            m_ChannelsByShortName = new Dictionary<string, Channel>();
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void LoadFromDb()
        {
            try
            {
                // Clearing first means a reload that finds no rows leaves both caches empty rather
                // than holding older entries.
                m_channels.Clear();
                m_ChannelsByShortName.Clear();
                using (X9SQLDataContext dc = new X9SQLDataContext(X9Settings.ConnectionString))
                {
                    // Up to eleven attempts, loop 0 through 10. Each attempt that yields no
                    // channels waits one second, so an empty table costs about eleven seconds
                    // before the failure below.
                    for (int loop = 0; loop <= 10; loop++)
                    {
                        var allRows = from row in dc._Channels select row;
                        if (allRows.Count() > 0)
                        {
                            //Convert the records
                            m_channels = new Dictionary<int, Channel>();
                            // Each attempt with rows starts a fresh id map. When ids or short
                            // names repeat, the first row read wins, because the ContainsKey
                            // checks skip later ones.
                            foreach (_Channel row in allRows)
                            {
                                Channel channel = new Channel();
                                channel.ChannelID = row.ChannelID;
                                channel.ShortName = row.ShortName;
                                channel.LongName = row.LongName;
                                channel.KeyPattern = row.KeyPattern;
                                channel.Priority = row.Priority;
                                channel.QualiferIniFile = row.QualiferIniFile;
                                channel.DuplicateVerification = row.DuplicateVerification;
                                channel.BofdVerification = row.BofdVerification;
                                channel.IqaVerification = row.IqaVerification;
                                channel.AmountVerification = row.AmountVerification;
                                channel.IngoreTransitONUSErrors = row.IngoreTransitONUSErrors;
                                channel.ConvertTo187 = row.ConvertTo187;
                                channel.GenerateCreditRecords = row.GenerateCreditRecords;
                                channel.ConvertR25CreditToR61 = row.ConvertR25CreditToR61;
                                channel.R25CreditRoutingNums = row.R25CreditRoutingNums;
                                channel.IgnoreSuspectRoutingNums = row.IgnoreSuspectRoutingNums;
                                channel.CreditAccountNum = row.CreditAccountNum;
                                channel.CreditRoutingNum = row.CreditRoutingNum;
                                channel.OutputEncoding = row.OutputEncoding;
                                channel.EndorseOutputFile = row.EndorseOutputFile;
                                channel.EndorseRoutingNum = row.EndorseRoutingNum;
                                channel.Source61Version = row.Source61Version;
                                channel.Source68Version = row.Source68Version;
                                channel.Dest61Version = row.Dest61Version;
                                channel.Dest68Version = row.Dest68Version;

                                if (!m_channels.ContainsKey(channel.ChannelID))
                                    m_channels.Add(channel.ChannelID, channel);
                                if (!m_ChannelsByShortName.ContainsKey(channel.ShortName))
                                    m_ChannelsByShortName.Add(channel.ShortName, channel);
                            }
                        }
                        if (m_channels.Count > 0)
                            break;
                        System.Threading.Thread.Sleep(1000);
                    }
                }

                // Reached only when every attempt came back empty.
                if (m_channels.Count == 0)
                    throw new Exception("Unable to load channels from the database. Restart Website and/or applcation server after starting the database.");
            }
            catch (Exception ex)
            {
                // Every failure, including the empty-table one above, reaches the caller as a
                // plain Exception whose message is this prefix followed by the inner message.
                throw new Exception("Unable to load return codes from the database. " + ex.Message);
            }
        }

        public static string ChannelShortText(int? id)
        {
            Channel channel = GetChannel(id);
            // A null or unknown id gives "NA", whereas GetChannelShortName gives "000" for the
            // same case.
            return channel == null ? "NA" : channel.ShortName;
        }
        public static string ChannelText(int? id)
        {
            Channel channel = GetChannel(id);
            return channel == null ? "NA" : channel.LongName;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static int GetChannelId(string shortName)
        {
            // 1 is the fallback id for a short name that is not known. GetChannelIDWithSequenceNum
            // treats 1 as not found unless the name is channel 1's own.
            int id = 1;
            if (m_ChannelsByShortName.ContainsKey(shortName))
            {
                id = m_ChannelsByShortName[shortName].ChannelID;
            }
            return id;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static Channel GetChannel(string strFileName)
        {
            Channel channel = null;
            string channelName = null;
            // For example, a path ending in a.b.c.XYZ.dat splits into a, b, c, XYZ and dat, so
            // channelName is XYZ. A file name with fewer than four segments leaves channelName
            // null, and the method returns null.
            string[] FileNameSplitter = Path.GetFileName(strFileName).Split('.');
            if (FileNameSplitter.Length >= 4)
            {
                channelName = FileNameSplitter[3];
            }
            if (channelName != null)
            {
                // The loop stops at the first match in dictionary order, so when two channels
                // share a key pattern the one returned depends on that order.
                foreach (KeyValuePair<int, Channel> item in m_channels)
                {
                    // The key pattern is compared as a whole name without regard to case, not as a
                    // pattern. A channel without one (as GetChannelIDWithSequenceNum adds them) matches none.
                    if (item.Value.KeyPattern != null && item.Value.KeyPattern.ToUpper() == channelName.ToUpper())
                    {
                        channel = item.Value;
                        break;
                    }
                }
            }
            return channel;
        }

        public static string GetChannelShortName(int? id)
        {
            string name = "000";
            Channel channel = GetChannel(id);
            if (channel != null)
            {
                name = channel.ShortName;
            }
            return name;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static int GetChannelIDWithSequenceNum(string seq)
        {
            int? channelId = null;
            if (string.IsNullOrEmpty(seq))  //use the falut of 000
            {
                seq = "000";
            }
            // The first three characters of the padded value become the channel's short name.
            string channelName = seq.TrimAndPadLeft(9, '0').Substring(0, 3);
            // GetChannelId is also synchronized, but the lock is reentrant, so this nested call on
            // the same thread does not block.
            channelId = GetChannelId(channelName);
            // A name that is not found (GetChannelId's fallback of 1) causes an insert into the
            // database and a cache entry; a name that maps to channel 1 itself keeps that channel.
            if (channelId == null || (channelId == 1 && !m_ChannelsByShortName.ContainsKey(channelName)))
            {
                // The new id is cached in both maps right away, so the next call with the same
                // name finds it without another insert.
                channelId = DbChannel.ChannelInsert(DbCommon.GetOptions(X9Settings.ConnectionString), channelName);
                if (channelId != null)
                {
                    Channel channel = new Channel();
                    channel.ChannelID = channelId.Value;
                    channel.ShortName = channelName;
                    channel.LongName = channelName;
                    m_channels.Add(channel.ChannelID, channel);
                    m_ChannelsByShortName.Add(channel.ShortName, channel);
                }
            }

            // Falls back to 1 when the insert returns no id.
            return channelId ?? 1;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static IEnumerable<Channel> GetChannels()
        {
            // ToList copies the values while the lock is held, so callers can enumerate the result
            // while LoadFromDb clears and refills the maps.
            return m_channels.Values.ToList();
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static Channel GetChannel(int? id)
        {
            //null if does not exist
            if (id == null)
                return null;

            //See if it's in the dictionary
            Channel result = null;
            if (m_channels.ContainsKey(id.Value))
                result = m_channels[id.Value];

            return result;
        }
    }
}
