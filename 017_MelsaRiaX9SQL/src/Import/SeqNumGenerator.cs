using System;
using System.Linq;
using System.Text;
using MelsaRia.X9SQL.Linq;
using System.Data.Linq;


namespace MelsaRia.X9SQL.Import
{
    
    /// <summary>
    /// Builds sequence numbers from a Y/M/D/C format using the current date and the base counter.
    /// </summary>
    internal class SeqNumGenerator : BaseIDGenerator
    {
        #region Constructors
        public SeqNumGenerator()
        {
            this.CounterType = ECounterType.Continuous;

            // honestly, we probably don't need to have a format for sequence number generator
            this.Format = "YYMMDDCCCCCCCCC";
            // ID of -1 marks that no ID has been generated yet.
            this.ID = -1;
            // Formats longer than 15 characters are rejected by ValidateFormat and cut off by
            // GenerateID.
            this.MaxFormatLength = 15;
        }
        #endregion
       
        public override void ValidateFormat(string strFormat)
        {
            // Null and empty formats are rejected alike.
            if (string.IsNullOrEmpty(strFormat))
                throw new Exception("Sequence number format is not specified.");

            if (strFormat.Length > MaxFormatLength)
                throw new Exception(String.Format("Sequence number format length cannot be more than {0} characters", MaxFormatLength));

            foreach (char ch in strFormat)
            {
                // Only upper case letters pass; 'y' or 'c' are rejected.
                if (ch != 'Y' && ch != 'M' && ch != 'D' && ch != 'C')
                {
                    throw new Exception("Sequence number format can only cantain 'Y', 'M', 'D', and/or 'C'");
                }
            }
        }

        public override int LastIdFromYesterday()
        {
            using (X9RetryDataContext dc = new X9RetryDataContext(DBConnection))
            {
                // Value is cast to int without a range check, so an ID above int.MaxValue would
                // wrap.
                long? intIdFromYesterday = dc._fnLastItemIDFromYesterday();
                return (int)(intIdFromYesterday.Value);
            }
        }

        public override string GenerateID()
        {
            // Date is read once so all date parts in one ID come from the same moment.
            DateTime dt = DateTime.Now;
            StringBuilder strID = new StringBuilder(this.Format.Length);
           
            char lastChar = ' ';
            int charRepeatCtr = 0;
            
            // Walks the format in runs of equal characters and emits each run when the character
            // changes or the end is reached.
            for (int i = 0; i < Format.Length; i++)
            {
                char ch = Format[i];
                bool flushPartialNumber = false;

                if (i == 0)
                {
                    lastChar = ch;
                }

                // Counts the length of the current run; a run of 4 'Y' becomes a four-digit year.
                if (ch == lastChar)
                {
                    charRepeatCtr++;
                }
                else
                {
                    flushPartialNumber = true;
                }

                // Forces a flush on the last character, or at the 15th character when the format
                // is longer.
                if (i >= this.Format.Length - 1 || i >= this.MaxFormatLength - 1) // last char of the whole string or last number char that would be included (format trimmed to remove the rest)
                {
                    flushPartialNumber = true;
                }

                // Do any work after instead of during ch-change detection is to include these cases
                // when 1st char == last char (e.g. mmm) (it will be appended when i == last of string), 
                // and  ^ ^ ^ ^ ^ ^ ^ ^ ^ ^ ^ ^ ^ ^   (the number of 1's is the max number of chars allowed for this counter)
                // (e.g. CCCCCCCCCCCCCCCCCCCCCCCC) (the same this applied to any counters less than max - they will flush partial number when the next char is i >= format - MaxCounterLength).
                // In both cases, when the function is called i >= _maxNumberLength - 1, we need to
                // flush the formatted number; otherwise, buildNumber loop will continue.

                if (flushPartialNumber == true)
                {
                    // A run always emits at least one character.
                    if (charRepeatCtr < 1) // no repeats? - make it one
                    {
                        charRepeatCtr = 1;
                    }

                    switch (lastChar) 
                    {
                        case 'Y': // year
                            if (charRepeatCtr > 4) // do not allows repeatCtr to be more than num. of characters year can take
                            {
                                charRepeatCtr = 4;
                            }

                            string year = dt.Year.ToString();
                            // Takes the rightmost digits of the year, so YY for 2015 gives "15".
                            strID.Append(year.Substring(year.Length - charRepeatCtr, charRepeatCtr));
                            break ;
                        case 'M': // Months
                            if (charRepeatCtr > 2)
                            {
                                charRepeatCtr = 2;
                            }

                            // Month is zero-padded to two digits first, so a single M gives only
                            // the last digit, e.g. "7" for July.
                            string month = String.Format("{0:00}", dt.Month);
                            strID.Append(month.Substring(month.Length - charRepeatCtr, charRepeatCtr));
                            break ;
                        case 'D': // Day
                            if (charRepeatCtr > 2)
                            {
                                charRepeatCtr = 2;
                            }

                            string day = String.Format("{0:00}", dt.Day);
                            strID.Append(day.Substring(day.Length - charRepeatCtr, charRepeatCtr));
                            break;
                        case 'C': // Counter
                            if (charRepeatCtr > 15) // as we do not have enough space for the counter to grow bigger anyway
                                charRepeatCtr = 15;

                            string Counter = GetCounter().ToString();

                            // Counter is padded to 15 digits so the rightmost run length can
                            // always be taken, e.g. 42 with CCCCCC gives "000042".
                            Counter = Counter.PadLeft(MaxFormatLength, '0');
                            string extractedCounter;

                            // When this setting is on, the run keeps its length but its first
                            // digit becomes a flag: "1" if the remaining digits are all zero, "0"
                            // otherwise.
                            if (X9Settings.SeqNumFormatAddLeading0or1)
                            {
                                // One digit fewer is taken from the counter to leave room for the
                                // flag, e.g. 42 with CCCCCC gives "0" plus "00042".
                                extractedCounter = Counter.Substring(Counter.Length - (charRepeatCtr-1), charRepeatCtr-1); // strip off the leading digit
                                if (extractedCounter.Length == 0 || Convert.ToInt64(extractedCounter) == 0)
                                {
                                    strID.Append("1");
                                }
                                else
                                {
                                    strID.Append("0");
                                }
                            }
                            else
                            {
                                extractedCounter = Counter.Substring(Counter.Length - charRepeatCtr, charRepeatCtr);
                            }
                                
                            strID.Append(extractedCounter);
                            break;
                    }
                    
                    // Restarts at 1 because the current character already starts the next run.
                    charRepeatCtr = 1;

                }

                if (ch != lastChar && (i >= this.Format.Length - 1 || i >= this.MaxFormatLength - 1))
                {
                    // The last character starts a run of its own; process it again so it is emitted too.
                    lastChar = ch;
                    charRepeatCtr = 0;
                    i--;
                    continue;
                }
                lastChar = ch;
                // Stops after the 15th character so longer formats are truncated to
                // MaxFormatLength.
                if (i >= this.MaxFormatLength -1)
                {
                    break;
                }
            }            

            return strID.ToString();
        }
    }


}
