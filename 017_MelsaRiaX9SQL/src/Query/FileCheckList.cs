/*
 * Holds one record of a per-file processing checklist, in which each processing stage has a
 * nullable status, a timestamp and sometimes file names. FileCheckListQuery builds SQL text by
 * joining the inherited select clause, a fixed FROM clause and an optional WHERE with newlines. It
 * runs that text through the inherited ExecuteQuery to fetch one record by file reference, all
 * records, or the records whose routing step is waiting to run. Updates and the already-listed
 * check go to DbFileCheckList, using options from DbCommon.GetOptions.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace MelsaRia.X9SQL.Query
{
    public class FileCheckList
    {
        public long FileRef { get; set; }
        public string ReceivedFileName { get; set; }
        public DateTime? ReceivedDateTime { get; set; }
        /// <summary>
        /// Each stage pairs a nullable status with a nullable time, so null means nothing has been
        /// recorded for that stage yet.
        /// </summary>
        public ECheckListStatus? ConvertTo187 { get; set; }
        public DateTime? ConvertTo187DateTime { get; set; }
        public ECheckListStatus? TiffPass { get; set; }
        public string TiffPassFileName1 { get; set; }
        public string TiffPassFileName2 { get; set; }
        public DateTime? TiffPassDateTime { get; set; }
        public ECheckListStatus? MicrIqaPass { get; set; }
        public string MicrIqaPassFileName { get; set; }
        public DateTime? MicrIqaPassDateTime { get; set; }
        public ECheckListStatus? CarPass { get; set; }
        public DateTime? CarPassDateTime { get; set; }
        public ECheckListStatus? DatabaseLoad { get; set; }
        /// <summary>
        /// The spelling matches the column named in GetSelectFields, so renaming one without the
        /// other breaks the match.
        /// </summary>
        public DateTime? DatebaseLoadDatetime { get; set; }
        public ECheckListStatus? EndorsePass { get; set; }
        public DateTime? EndorsePassDateTime { get; set; }
        public ECheckListStatus? RoutingPass { get; set; }
        public DateTime? RoutingPassDateTime { get; set; }

        /// <summary>
        /// Constructor for a database table object
        /// </summary>
        public FileCheckList()
        {
            // FileRef starts at -1 rather than at a real reference. The null assignments only
            // repeat the defaults the runtime already gives these members.
            FileRef = -1;
            ReceivedFileName = null;
            ReceivedDateTime = null;
            ConvertTo187 = null;
            ConvertTo187DateTime = null;
            TiffPass = null;
            TiffPassFileName1 = null;
            TiffPassFileName2 = null;
            TiffPassDateTime = null;
            MicrIqaPass = null;
            MicrIqaPassFileName = null;
            MicrIqaPassDateTime = null;
            CarPass = null;
            CarPassDateTime = null;
            DatabaseLoad = null;
            DatebaseLoadDatetime = null;
            EndorsePass = null;
            EndorsePassDateTime = null;
            RoutingPass = null;
            RoutingPassDateTime = null;
        }
    }
    /// <summary>
    /// Query for the file check list
    /// </summary>
    class FileCheckListQuery : BaseQueryWithCriteria<FileCheckList, EmptyFieldTag>
    {
        /// <summary>
        /// Carries per-query options through the base class as a plain object, which
        /// GetSelectFields and GetFromClause cast back.
        /// </summary>
        private class Parms
        {
            public bool IsForReturns { get; set; }
            public Parms()
            {
                IsForReturns = false;
            }
        }

        protected override bool IsGrouped { get { return false; } }
        protected override bool IsDistinct { get { return false; } }

        public FileCheckListQuery()
        {
            this.QueryOptions = new QueryOptions();
        }


        /// <summary>
        /// Builds the comma-separated column list; only the final column uses AppendWithNoComma, so
        /// a new column must go before it. The cast throws if options is any other type.
        /// </summary>
        protected override string GetSelectFields(object options)
        {
            Parms parms = (Parms)options;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            m_SQL.AppendWithComma("FCL.FileRef", ref sb);
            m_SQL.AppendWithComma("FCL.ReceivedFileName", ref sb);
            m_SQL.AppendWithComma("FCL.ReceivedDateTime", ref sb);
            m_SQL.AppendWithComma("FCL.ConvertTo187", ref sb);
            m_SQL.AppendWithComma("FCL.ConvertTo187DateTime", ref sb);
            m_SQL.AppendWithComma("FCL.TiffPass", ref sb);
            m_SQL.AppendWithComma("FCL.TiffPassFileName1", ref sb);
            m_SQL.AppendWithComma("FCL.TiffPassFileName2", ref sb);
            m_SQL.AppendWithComma("FCL.TiffPassDateTime", ref sb);
            m_SQL.AppendWithComma("FCL.MicrIqaPass", ref sb);
            m_SQL.AppendWithComma("FCL.MicrIqaPassFileName", ref sb);
            m_SQL.AppendWithComma("FCL.MicrIqaPassDateTime", ref sb);
            m_SQL.AppendWithComma("FCL.CarPass", ref sb);
            m_SQL.AppendWithComma("FCL.CarPassDateTime", ref sb);
            m_SQL.AppendWithComma("FCL.DatabaseLoad", ref sb);
            m_SQL.AppendWithComma("FCL.DatebaseLoadDatetime", ref sb);
            m_SQL.AppendWithComma("FCL.RoutingPass", ref sb);
            m_SQL.AppendWithComma("FCL.RoutingPassDatetime", ref sb);
            m_SQL.AppendWithComma("FCL.EndorsePass", ref sb);
            m_SQL.AppendWithNoComma("FCL.EndorsePassDateTime", ref sb);
            return sb.ToString();
        }

        /// <summary>
        /// Fixed source table aliased FCL, the alias every selected column and WHERE condition in
        /// this class relies on.
        /// </summary>
        private string GetFromClause(Parms parms)
        {
            StringBuilder sb = new StringBuilder("FROM _FileCheckList AS FCL");
            return sb.ToString();
        }

        /// <summary>
        /// Returns the first matching row or null. The number is formatted straight into the text,
        /// so 42 gives "WHERE FCL.FileID = 42".
        /// </summary>
        public FileCheckList GetFileCheckList(long nFileRef)
        {
            StringBuilder sb = new StringBuilder();
            Parms parms = new Parms();
            parms.IsForReturns = false;
            sb.Append(GetSelectClause(parms));
            sb.Append("\n");
            sb.Append(GetFromClause(parms));
            sb.Append("\n");
            sb.AppendFormat("WHERE FCL.FileID = {0}", nFileRef);
            List<FileCheckList> list = ExecuteQuery(sb.ToString(), "GetFileCheckList");
            if (list.Count > 0)
            {
                // The requested reference is written over whatever FileRef the row carried, so the
                // caller gets back the value it asked for.
                list[0].FileRef = nFileRef;
                return list[0];
            }
            return null;
        }

        /// <summary>
        /// No WHERE clause is added, so every checklist row is returned in whatever order the
        /// database yields.
        /// </summary>
        public List<FileCheckList> GetFileCheckList()
        {
            StringBuilder sb = new StringBuilder();
            Parms parms = new Parms();
            sb.Append(GetSelectClause(parms));
            sb.Append("\n");
            sb.Append(GetFromClause(parms));
            sb.Append("\n");
            return ExecuteQuery(sb.ToString(), "FileCheckListAll");
        }

        /// <summary>
        /// Files whose routing step is still waiting to run.
        /// </summary>
        public List<FileCheckList> GetFilesStillRouting()
        {
            StringBuilder sb = new StringBuilder();
            Parms parms = new Parms();
            sb.Append(GetSelectClause(parms));
            sb.Append("\n");
            sb.Append(GetFromClause(parms));
            sb.Append("\n");
            // The status is cast to int so the condition compares the stored numeric code. This
            // query reuses the "FileCheckListAll" tag.
            sb.AppendFormat("WHERE FCL.RoutingPass = {0}", (int) ECheckListStatus.WaitingToRun);
            return ExecuteQuery(sb.ToString(), "FileCheckListAll");
        }

        /// <summary>
        /// Bridges the base signature to the private overload. The criteria are ignored, and "as"
        /// gives null for a non-Parms value, which the private overload never reads.
        /// </summary>
        protected override string GetFromClause(List<BaseCriteria<EmptyFieldTag>> criteria, object parms)
        {
            return GetFromClause(parms as Parms);
        }

        /// <summary>
        /// Empty, so any criteria list is accepted.
        /// </summary>
        protected override void Validate(List<BaseCriteria<EmptyFieldTag>> criteria)
        {
        }

        /// <summary>
        /// Maps the boolean outcome of the update: true gives Success and false gives
        /// DBRetrieveError.
        /// </summary>
        public ResultCode UpdateFileCheckList(FileCheckList fcli)
        {
            ResultCode rc = ResultCode.Success;
            if (!DbFileCheckList.Update(DbCommon.GetOptions(), fcli))
            {
                rc = ResultCode.DBRetrieveError;
            }
            return rc;
        }

        /// <summary>
        /// Passes filename and staleMins through unchanged; how staleMins limits the match is
        /// decided by DbFileCheckList.
        /// </summary>
        public bool AlreadyInFileCheckList(string filename, int staleMins)
        {
            return DbFileCheckList.AlreadyInFileCheckList(DbCommon.GetOptions(), filename, staleMins);
        }

    }
}
