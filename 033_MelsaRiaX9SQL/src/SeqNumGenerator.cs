/*
 * Builds item sequence numbers from a pattern of Y, M, D and C letters. ValidateFormat checks the
 * pattern, and GenerateID walks it left to right, collecting runs of the same letter and replacing
 * each run with the tail of the current year, month, day or counter from GetCounter. An optional
 * X9Settings mode trades one counter digit for a leading 0 or 1 marker. For daily reset, the base
 * class takes the counter's starting point from LastIdFromYesterday.
 */
using System;
using System.Linq;
using System.Text;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL
{
    namespace Import
    {
        class SeqNumGenerator : BaseIDGenerator
        {
            #region .: Methods :.
            /// <summary>
            /// Defaults to a 15-letter pattern with a two-digit year and a nine-digit counter. ID
            /// stays -1, so it must be set before GenerateID.
            /// </summary>
            public SeqNumGenerator()
            {
                CounterType = ECounterType.Continuous;
                Format = "YYMMDDCCCCCCCCC";
                ID = -1;
                MaxFormatLength = 15;
            }

            /// <summary>
            /// Throws instead of returning a flag; the base IsValidFormat turns any throw into
            /// false. Letters are case-sensitive, so "yymmdd" is rejected.
            /// </summary>
            public override void ValidateFormat(string strFormat)
            {
                if (string.IsNullOrEmpty(strFormat))
                {
                    throw new Exception("Sequence number format is not specified.");
                }

                if (strFormat.Length > MaxFormatLength)
                {
                    throw new Exception(string.Format("Sequence number format length cannot be more than {0} characters", MaxFormatLength));
                }

                string strF = strFormat;
                foreach (char ch in strF)
                {
                    if (ch != 'Y' && ch != 'M' && ch != 'D' && ch != 'C')
                    {
                        throw new Exception("Sequence number format can only cantain 'Y', 'M', 'D', and/or 'C'");
                    }
                }
            }

            public override int LastIdFromYesterday()
            {
                using (X9RetryDataContext dbData = new X9RetryDataContext(DBConnection))
                {
                    return (int)dbData._fnLastItemIDFromYesterday();
                }
            }

            public override string GenerateID()
            {
                // The date is read once, so every part of one number comes from the same moment.
                DateTime dt = DateTime.Now;

                StringBuilder strSeqNum = new StringBuilder(Format.Length);
                char chPrev = ' ';
                int nCountOfPrev = 0;
                for (int i = 0; i < Format.Length; i++)
                {
                    char chFormat = Format[i];
                    bool bNeedToAdd = false;

                    // Seeding chPrev with the first letter lets the first position count toward
                    // its own run.
                    if (i == 0)
                    {
                        chPrev = chFormat;
                    }

                    if (chFormat == chPrev)
                    {
                        nCountOfPrev++;
                    }
                    else
                    {
                        // A new letter ends the previous run, which is written before the new run
                        // starts.
                        bNeedToAdd = true;
                    }

                    // The last letter, or the 15th when the pattern is longer, also forces the
                    // pending run out.
                    if (i >= Format.Length - 1 || i >= MaxFormatLength - 1)
                    {
                        bNeedToAdd = true;
                    }

                    if (bNeedToAdd)
                    {
                        if (nCountOfPrev < 1)
                        {
                            nCountOfPrev = 1;
                        }

                        switch (chPrev)
                        {
                            case 'Y':
                                {
                                    // Runs are capped at the width of their field, so "YYYYYY"
                                    // still writes only four year digits.
                                    if (nCountOfPrev > 4)
                                    {
                                        nCountOfPrev = 4;
                                    }
                                    string strNum = dt.Year.ToString();
                                    strSeqNum.Append(strNum.Substring(strNum.Length - nCountOfPrev));
                                }
                                break;
                            case 'M':
                                {
                                    if (nCountOfPrev > 2)
                                    {
                                        nCountOfPrev = 2;
                                    }
                                    // Month is two digits before trimming, so a single M writes
                                    // only its ones digit: March gives "3" and November gives "1".
                                    string strNum = string.Format("{0:00}", dt.Month);
                                    strSeqNum.Append(strNum.Substring(strNum.Length - nCountOfPrev));
                                }
                                break;
                            case 'D':
                                {
                                    if (nCountOfPrev > 2)
                                    {
                                        nCountOfPrev = 2;
                                    }
                                    string strNum = string.Format("{0:00}", dt.Day);
                                    strSeqNum.Append(strNum.Substring(strNum.Length - nCountOfPrev));
                                }
                                break;
                            case 'C':
                                {
                                    if (nCountOfPrev > 15)
                                    {
                                        nCountOfPrev = 15;
                                    }
                                    var strCounter = GetCounter().ToString();
                                    // Padding to 15 and then taking the tail keeps the low digits.
                                    // For example, counter 42 under nine Cs gives "000000042", and
                                    // 1234 under three Cs gives "234".
                                    strCounter = strCounter.PadLeft(MaxFormatLength, '0');

                                    var strSubCounter = strCounter.Substring(strCounter.Length - nCountOfPrev);

                                    // This mode gives up one counter digit for a leading marker:
                                    // "1" when the kept digits are all zero, "0" otherwise. A
                                    // single C leaves no digits, which count as all zero.
                                    if (X9Settings.SeqNumFormatAddLeading0or1)
                                    {
                                        // Example with nine Cs: counter 42 keeps "00000042", which
                                        // is non-zero, so "0" is prefixed. Counter 100000000 keeps
                                        // "00000000", so "1" is prefixed, giving "100000000".
                                        strSubCounter = strCounter.Substring(strCounter.Length - (nCountOfPrev - 1));
                                    }

                                    if (X9Settings.SeqNumFormatAddLeading0or1)
                                    {
                                        if (strSubCounter.Length == 0 || Convert.ToInt64(strSubCounter) == 0)
                                        {
                                            strSeqNum.Append("1");
                                        }
                                        else
                                        {
                                            strSeqNum.Append("0");
                                        }
                                    }

                                    strSeqNum.Append(strSubCounter);
                                }
                                break;
                        }
                        // Reset to 1, not 0, because the current letter already starts the next
                        // run.
                        nCountOfPrev = 1;
                    }

                    if (chFormat != chPrev && (i >= Format.Length - 1 || i >= MaxFormatLength - 1))
                    {
                        // The final one-letter run still needs writing, so this position runs again.
                        chPrev = chFormat;
                        nCountOfPrev = 0;
                        // Example "YYC": at i = 2 the Y run is written, then i steps back so that
                        // i = 2 is visited again as a one-letter C run.
                        i--;
                        continue;
                    }

                    chPrev = chFormat;

                    // Letters past the 15th are ignored.
                    if (i >= MaxFormatLength - 1)
                    {
                        break;
                    }
                }
                // With the default pattern and counter 42, the result is the two-digit year, month
                // and day followed by "000000042", 15 characters in all.
                return strSeqNum.ToString();
            }
            #endregion
        }
    }
}
