/*
 * Maps a two-character X9.37 record type code to the matching record class. GetRecord makes a new,
 * empty record of that type while a file is being read. CopyRecord makes a new record from an
 * existing one through the type's copy constructor. Both switches list the same 24 codes. Any
 * other code, including a null recType, returns null rather than throwing, so callers must check
 * the result.
 */
using System.IO;

namespace MelsaRia.X9SQL.ICL
{
    public static class RecordFactory
    {
        /// <summary>
        /// Only the 01 record receives the file name, directory, encoding, byte order and hash, and
        /// only the 61 record receives channelID; every other type is built with no arguments.
        /// </summary>
        public static BaseRecord GetRecord(string recType
            , string strConn 
            , string strFullFileName
            , string strFinalRestingDir
            , FileEncodingType eEncType
            , ByteOrderType eByteOrder
            , string strFileHash
            , int channelID)
        {
            BaseRecord Result = null;

            switch (recType)
            {
                // 01 is the file header, so it carries where the file lives and how its bytes are
                // encoded.
                case "01":
                    {
                        // Only the name is kept from the full path; the directory is chosen
                        // separately below.
                        string strFileName = System.IO.Path.GetFileName(strFullFileName);
                        string strDir = "";
                        // A non-empty final resting directory wins over the file's own folder. The
                        // check is against string.Empty only, so a null value also takes this
                        // branch and is passed on as null.
                        if (strFinalRestingDir != string.Empty)
                            strDir = strFinalRestingDir;
                        else
                            strDir = System.IO.Path.GetDirectoryName(strFullFileName);

                        Result = new X937Record01(strFileName, strDir, eEncType, eByteOrder, strFileHash);
                        break;
                    }
                // 10 and 20 open a cash letter and a bundle; 90 and 70 close them.
                case "10":
                    {
                        Result = new X937Record10();
                        break;
                    }
                case "20":
                    {
                        Result = new X937Record20();
                        break;
                    }
                // 25 is a check detail, and 26 to 28 are its addenda.
                case "25":
                    {
                        Result = new X937Record25();
                        break;
                    }
                case "26":
                    {
                        Result = new X937Record26();
                        break;
                    }
                case "27":
                    {
                        Result = new X937Record27();
                        break;
                    }
				case "28":
					{
						Result = new X937Record28();
						break;
					}
				// 31 is a return, and 32 to 35 are its addenda.
				case "31":
                    {
                        Result = new X937Record31();
                        break;
                    }
                case "32":
                    {
                        Result = new X937Record32();
                        break;
                    }
                case "33":
                    {
                        Result = new X937Record33();
                        break;
                    }
                case "34":
                    {
                        Result = new X937Record34();
                        break;
                    }
                case "35":
                    {
                        Result = new X937Record35();
                        break;
                    }
                case "40":
                    {
                        Result = new X937Record40();
                        break;
                    }
                case "41":
                    {
                        Result = new X937Record41();
                        break;
                    }
                // 50, 52 and 54 describe an image view: its detail, its data and its analysis.
                case "50":
                    {
                        Result = new X937Record50();
                        break;
                    }
                case "52":
                    {
                        Result = new X937Record52();
                        break;
                    }
                case "54":
                    {
                        Result = new X937Record54();
                        break;
                    }
                // Apart from 01, this is the only type whose constructor takes an argument, the
                // channelID passed in.
                case "61":
                    {
                        Result = new X937Record61(channelID);
                        break;
                    }
                case "68":
                    {
                        Result = new X937Record68();
                        break;
                    }
                case "70":
                    {
                        Result = new X937Record70();
                        break;
                    }
                case "75":
                    {
                        Result = new X937Record75();
                        break;
                    }
                case "85":
                    {
                        Result = new X937Record85();
                        break;
                    }
                case "90":
                    {
                        Result = new X937Record90();
                        break;
                    }
                // 99 is the file control record that closes the file.
                case "99":
                    {
                        Result = new X937Record99();
                        break;
                    }
            }
            // Null when recType matched no case.
            return Result;
        }
        /// <summary>
        /// Chooses the copy constructor from from.RecordTypeString and casts from to the matching
        /// class. For this to work, each record class must report its own code there, as
        /// X937Record68 reports "68"; a mismatch fails the cast with InvalidCastException. A null
        /// from throws NullReferenceException, and an unknown code returns null.
        /// </summary>
        public static BaseRecord CopyRecord(BaseRecord from)
        {
            BaseRecord Result = null;

            switch (from.RecordTypeString)
            {
                case "01":
                    {
                        // No file name, directory or channel ID is passed here; a copy gets only
                        // what its copy constructor takes from the source record.
                        Result = new X937Record01((X937Record01)from);
                        break;
                    }
                case "10":
                    {
                        Result = new X937Record10((X937Record10)from);
                        break;
                    }
                case "20":
                    {
                        Result = new X937Record20((X937Record20)from);
                        break;
                    }
                case "25":
                    {
                        Result = new X937Record25((X937Record25)from);
                        break;
                    }
                case "26":
                    {
                        Result = new X937Record26((X937Record26)from);
                        break;
                    }
                case "27":
                    {
                        Result = new X937Record27((X937Record27)from);
                        break;
                    }
                case "28":
                    {
                        Result = new X937Record28((X937Record28)from);
                        break;
                    }
                case "31":
                    {
                        Result = new X937Record31((X937Record31)from);
                        break;
                    }
                case "32":
                    {
                        Result = new X937Record32((X937Record32)from);
                        break;
                    }
                case "33":
                    {
                        Result = new X937Record33((X937Record33)from);
                        break;
                    }
                case "34":
                    {
                        Result = new X937Record34((X937Record34)from);
                        break;
                    }
                case "35":
                    {
                        Result = new X937Record35((X937Record35)from);
                        break;
                    }
                case "40":
                    {
                        Result = new X937Record40((X937Record40)from);
                        break;
                    }
                case "41":
                    {
                        Result = new X937Record41((X937Record41)from);
                        break;
                    }
                case "50":
                    {
                        Result = new X937Record50((X937Record50)from);
                        break;
                    }
                case "52":
                    {
                        Result = new X937Record52((X937Record52)from);
                        break;
                    }
                case "54":
                    {
                        Result = new X937Record54((X937Record54)from);
                        break;
                    }
                case "61":
                    {
                        Result = new X937Record61((X937Record61)from);
                        break;
                    }
                case "68":
                    {
                        Result = new X937Record68((X937Record68)from);
                        break;
                    }
                case "70":
                    {
                        Result = new X937Record70((X937Record70)from);
                        break;
                    }
                case "75":
                    {
                        Result = new X937Record75((X937Record75)from);
                        break;
                    }
                case "85":
                    {
                        Result = new X937Record85((X937Record85)from);
                        break;
                    }
                case "90":
                    {
                        Result = new X937Record90((X937Record90)from);
                        break;
                    }
                case "99":
                    {
                        Result = new X937Record99((X937Record99)from);
                        break;
                    }
            }
            // Null when the source's type code matched no case.
            return Result;
        }
    }
}
