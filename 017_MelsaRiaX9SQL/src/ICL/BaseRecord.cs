/*
 * Base class for fixed-layout records. It parses a byte buffer into one trimmed string per field,
 * writes those strings back out, loads them from a SqlDataReader and saves them through a stored
 * procedure named TableName plus "_INSERT" or "_UPDATE". Subclasses supply parallel arrays: Fields
 * describes each column and FieldData holds its text, with an optional MiscParams/MiscData pair
 * used only when saving. Save turns the arrays into SQL parameters and hands them to
 * ExecuteStoredProc, which retries while the database is busy, copies output parameters back into
 * FieldData and records the new ID. The encoding type, connection string, channel, load options
 * and cached user ID are static, so every record shares them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.Sql;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Utils;

namespace MelsaRia.X9SQL.ICL
{
	public abstract class BaseRecord : ICloneable
	{
		/// <summary>
		/// Static, so setting FileEncodingType on any record changes it for all records;
		/// ConvertToString reads it.
		/// </summary>
		protected static FileEncodingType m_eFileEncType;

		/// <summary>
		/// Column descriptors, index-aligned with FieldData; FieldCount bounds most loops over both
		/// arrays.
		/// </summary>
		internal abstract X9SQLField[] Fields { get; }

		/// <summary>
		/// Optional extra parameter descriptors, index-aligned with MiscData. Save skips the pair
		/// when this is null and throws when MiscData is null or a different length.
		/// </summary>
		internal abstract X9SQLField[] MiscParams { get; }

		internal abstract string[] FieldData { get; }

		internal abstract string[] MiscData { get; }

		private int m_nDBErrorCode = -1;

		protected string m_strErrorMessage = "";

		/// <summary>
		/// Byte offset of this record in its source file; -1 means unknown. Parse adds it to each
		/// field's offset and ReparseFromFile seeks to it.
		/// </summary>
		private long m_nRecordStartPosition = -1;

		/// <summary>
		/// Record length in bytes, used by ReparseFromFile as the number of bytes to read back.
		/// </summary>
		protected int m_nLength = 80;

		private bool m_bGenerated = false;

		private bool m_bValid = true;

		internal long m_nID = -1;

		/// <summary>
		/// A value other than -1 replaces the data of Fields[0] when saving; the two keys below do
		/// the same for Fields[1] and Fields[2].
		/// </summary>
		internal long m_nFkID = -1;

		internal long m_nFkID2 = -1;

		internal long m_nFkID3 = -1;

		private int m_nRelativeIndex = -1;

		protected static int? m_LastUserID = null;

		protected static string m_strConn = "";

		private static int m_ChannelID = 0;

		/// <summary>
		/// Static and shared; ExecuteStoredProc reads its retry settings without a null check, so
		/// it must be set before any save.
		/// </summary>
		private static LoadOptions m_LoadOptions = null;

		public abstract X937RecordType Type { get; }

		public abstract int FieldCount { get; }

		public abstract string RecordTypeString { get; }
		public abstract string TableName { get; }
		public abstract string TableID { get; }

		/// <summary>
		/// When true, fields flagged LateParse are parsed only if the caller asks for them; see
		/// Parse.
		/// </summary>
		public abstract bool AllowLateParse { get; }

		public abstract bool Valid(int idx);


		/// <summary>
		/// Resets parse state and blanks the first FieldCount entries of FieldData. ID and foreign
		/// keys are left as they are. PreInit runs first so a subclass can prepare its arrays
		/// before they are cleared. Because the base constructor calls this, FieldData must already
		/// exist then, for example from a field initializer, which C# runs before the base
		/// constructor.
		/// </summary>
		internal void Init()
		{
			PreInit();
			m_nRecordStartPosition = -1;
			m_bGenerated = false;
			m_bValid = true;

			for (int i = 0; i < FieldCount; i++)
			{
				FieldData[i] = "";
			}
		}

		protected BaseRecord()
		{
			Init();
		}
		
		/// <summary>
		/// Copies position, length and foreign keys plus every field string, but not ID, so the
		/// copy stays at -1 and its first Save inserts a new row. The source's FieldData and
		/// MiscData must be at least as long as this record's.
		/// </summary>
		public BaseRecord(BaseRecord from)
		{
			Init();

			this.RelativeIndex = from.RelativeIndex;
			this.RecordStartPosition = from.RecordStartPosition;
			this.Length = from.Length;
			this.FileEncodingType = from.FileEncodingType;
			this.ForeignKeyID = from.ForeignKeyID;
			this.ForeignKeyID2 = from.ForeignKeyID2;
			this.ForeignKeyID3 = from.ForeignKeyID3;
			
			for (int i = 0; i < this.FieldData.Length; i++)
			{
				this.FieldData[i] = from.FieldData[i];
			}

            // MiscData is optional; when it exists here, the source must have one of at least the
            // same length.
            if(this.MiscData != null)
            {
                for (int i = 0; i < this.MiscData.Length; i++)
                {
                    this.MiscData[i] = from.MiscData[i];
                }
            }
        }

		public int RelativeIndex
		{
			get
			{
				return m_nRelativeIndex;
			}
			set
			{
				m_nRelativeIndex = value;
			}
		}

		public FileEncodingType FileEncodingType
		{
			get
			{
				return m_eFileEncType;
			}
			set
			{
				m_eFileEncType = value;
			}
		}

		public X9SQLField[] InternalFields
		{
			get
			{
				return Fields;
			}
		}

		
		public int DBErrorCode { get { return m_nDBErrorCode; } }
		public int Length
		{
			get
			{
				return m_nLength;
			}
			set
			{
				m_nLength = value;
			}
		}

		public long RecordStartPosition
		{
			get
			{
				return m_nRecordStartPosition;
			}

			set
			{
				m_nRecordStartPosition = value;
			}
		}

		public string DBConnectionString
		{
			get
			{
				return m_strConn;
			}
			set
			{
				m_strConn = value;
			}
		}

		public long ForeignKeyID
		{
			get
			{
				return m_nFkID;
			}
			set
			{
				m_nFkID = value;
			}
		}

		public long ForeignKeyID2
		{
			get
			{
				return m_nFkID2;
			}
			set
			{
				m_nFkID2 = value;
			}
		}

		public long ForeignKeyID3
		{
			get
			{
				return m_nFkID3;
			}
			set
			{
				m_nFkID3 = value;
			}
		}

		public int ChannelID
		{
			get
			{
				return m_ChannelID;
			}
			set
			{
				m_ChannelID = value;
			}
		}

		public LoadOptions LoadOptions
		{
			get
			{
				return m_LoadOptions;
			}
			set
			{
				m_LoadOptions = value;
			}
		}

		public string ErrorMessage
		{
			get
			{
				return m_strErrorMessage;
			}

			set
			{
				m_strErrorMessage = value;
			}
		}

		public long ID
		{
			get
			{
				return m_nID;
			}

			set
			{
				m_nID = value;
			}
		}

		public bool IsGenerated
		{
			get
			{
				return m_bGenerated;
			}

			set
			{
				m_bGenerated = value;
			}
		}

		public bool IsValid
		{
			get
			{
				return m_bValid;
			}

			set
			{
				m_bValid = value;
			}
		}

        internal virtual void PreSave()
        {

        }

        internal virtual void PreInit()
		{

		}

		/// <summary>
		/// Emits only fields flagged IsX937Field, in array order, between BeginRecord and
		/// EndRecord, so database-only columns never reach the output.
		/// </summary>
		public virtual void Write(MyBinaryWriter wrt, ExportOptions o)
		{
			wrt.BeginRecord();

			for (int i = 0; i < FieldCount; i++)
			{
				X9SQLField oField = this.Fields[i];
				string strData = this.FieldData[i];

				if (oField.IsX937Field)
				{
					oField.Write(wrt, o, strData);
				}
			}

			wrt.EndRecord();
		}

		/// <summary>
		/// Record types 27, 34 and 52 are treated as variable length; every other type is fixed
		/// length.
		/// </summary>
		public bool IsVariableLengthRecord()
		{
			bool bReturnValue = false;

			switch (this.Type)
			{
				case X937RecordType.X937Record27:
					bReturnValue = true;
					break;
				case X937RecordType.X937Record34:
					bReturnValue = true;
					break;
				case X937RecordType.X937Record52:
					bReturnValue = true;
					break;
				default:
					bReturnValue = false;
					break;
			}

			return bReturnValue;
		}

		/// <summary>
		/// Column 0 of the reader must be a bigint ID. Columns from nOffsetIndex onward map
		/// one-to-one onto Fields, so the remaining column count must equal Fields.Length or this
		/// throws. Example: 12 columns with offset 2 and 10 fields maps column 2 to field 0 and
		/// column 11 to field 9. The connection string is stored in the shared static.
		/// </summary>
		public virtual bool PopulateFromDB(SqlDataReader rdr, int nOffsetIndex, System.IO.FileStream fs, string strDBConn)
		{
			bool bReturnValue = false;
			m_strConn = strDBConn;
			m_nID = (long)rdr[0];

			if (rdr.FieldCount - nOffsetIndex == this.Fields.Length)
			{
				bReturnValue = true;

				for (int i = nOffsetIndex; i < rdr.FieldCount; i++)
				{
					Fields[i - nOffsetIndex].PopulateFromDB(rdr, i, ref this.FieldData[i - nOffsetIndex]);
				}
			}
			else
			{
				throw new Exception(string.Format("Incorrect field assumption. Record Type:{0}  Field Count-Offset:{1} FieldArray Len:{2} ",
					RecordTypeString, rdr.FieldCount - nOffsetIndex, this.Fields.Length));
			}

			return bReturnValue;
		}

		/// <summary>
		/// With no connection or transaction given, ExecuteStoredProc opens and disposes its own
		/// connection from the shared connection string.
		/// </summary>
		public virtual bool Save()
		{
			return Save(null, null);
		}

		/// <summary>
		/// Builds the parameter list and runs the insert or update procedure. Any exception is
		/// caught, and the message includes the label of the column being processed, so a failure
		/// reports which field caused it. Returns false on any failure, with the reason in
		/// ErrorMessage.
		/// </summary>
		public virtual bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
		{
			bool bReturnValue = false;
			bool isInsert = false;
			string strColumn = "";

			try
			{
				
				if (m_nID == -1)
				{
					isInsert = true;
				}

				string strSPName = "";

				if (isInsert == true)
				{
					strSPName = TableName + "_INSERT"; 
				}
				else
				{
					strSPName = TableName + "_UPDATE"; 
				}

				List<SqlParameter> colParams = new List<SqlParameter>(FieldCount);

				SqlParameter oParm = null;

				// Updates identify the row by a parameter named "@" plus TableID; inserts instead
				// get @nNewID as an output after the field parameters.
				if (isInsert == false)
				{
					oParm = new SqlParameter("@" + TableID, SqlDbType.BigInt);
					oParm.Value = m_nID;
					colParams.Add(oParm);
				}

				X9SQLField[] fields;
				string[] fieldData;

				// Two passes over the same logic: pass 1 uses Fields/FieldData, pass 2 uses
				// MiscParams/MiscData.
				for (int j = 1; j <= 2; j++)
				{
					if (j == 1)
					{
						fields = this.Fields;
						fieldData = this.FieldData;
					}
					else
					{
						fields = this.MiscParams;
						fieldData = this.MiscData;
					}

					if (fields != null)
					{
						if (fieldData == null)
						{
							throw new Exception(string.Format("FieldData or MiscData is null for Record{0}", RecordTypeString));
						}

						if (fields.Length != fieldData.Length)
						{
							throw new Exception(string.Format("Fields and FieldData (or MiscParams and MiscData) do not match for {0}", RecordTypeString));
						}

						for (int i = 0; i < fields.Length; i++)
						{
							X9SQLField oField = fields[i];

							bool shouldProcess = true;

							strColumn = oField.Label;
							// Only labels that begin with "@" become stored procedure parameters;
							// other fields are skipped entirely, so a label such as "Amount" is
							// never sent.
							if (string.IsNullOrEmpty(oField.Label) || oField.Label.IndexOf("@") != 0)
							{
								shouldProcess = false;
							}
							oParm = new SqlParameter(oField.Label, oField.DBDataType);

							if (oField.IsOut == true)
							{
								oParm.Direction = ParameterDirection.Output;
							}

							if (shouldProcess)
							{
								bool bNull = false;

								string strData = "";
								if (fieldData[i] != null)
								{
									strData = fieldData[i].Trim();
								}

								// Foreign keys apply only in the first pass and only to indices 0
								// to 2. Example: m_nFkID = 42 sends "42" for Fields[0] whatever
								// FieldData[0] holds.
								if (j == 1)
								{
									// All children records should be populated with the foreign keys from the DB.
									// -1 is sent to the DB for any key that is not set, so theoryically this could
									// be done blindly without an IF statement...
									if (m_nFkID != -1 && i == 0) { strData  = m_nFkID.ToString(); }
									if (m_nFkID2 != -1 && i == 1) { strData  = m_nFkID2.ToString(); }
									if (m_nFkID3 != -1 && i == 2) { strData  = m_nFkID3.ToString(); }
								}

								// A value that FormatValue rejects is logged as a warning and then
								// sent as NULL instead of failing the save.
								try
								{
									strData = X9SQLField.FormatValue(strData, oField.DBDataType);
								}
								catch (Exception ex)
								{
									DBLogger oLogger = new DBLogger("Field Format");
									oLogger.LogWarningMessage(string.Format("Field, {0}, has an invalid format. File processing will continue with an empty value. {1}", strColumn, ex.Message));
									strData = "";
								}

								if (strData == string.Empty)
								{
									bNull = true;
								}

								if (bNull)
								{
									oParm.Value = System.DBNull.Value;
								}
								else
								{
									// Bit columns become true only for "1" or any casing of
									// "true"; every other non-empty value, such as "Y", becomes
									// false.
									if(oField.DBDataType == SqlDbType.Bit)
                                    {
										if(strData == "1" || strData.ToLower() == "true")
                                        {
											oParm.Value = true;
                                        }
										else
                                        {
											oParm.Value = false;
                                        }
                                    }
									else
                                    {
										oParm.Value = strData;
                                    }
								}

								colParams.Add(oParm);
							}
						}
					}
				}


				if (isInsert == true)
				{
					oParm = new SqlParameter("@nNewID", SqlDbType.BigInt);
					oParm.Direction = ParameterDirection.Output;
					colParams.Add(oParm);
					oParm = null;
				}

				// Every procedure must declare @nErr; ExecuteStoredProc reads it to decide
				// success.
				oParm = new SqlParameter("@nErr", SqlDbType.Int);
				oParm.Direction = ParameterDirection.Output;
				colParams.Add(oParm);
				oParm = null;

				bReturnValue = ExecuteStoredProc(strSPName, colParams, sqlConn, sqlTrans);

				colParams.Clear();

			}
			catch (Exception ex)
			{
				bReturnValue = false;
				m_strErrorMessage = "Exception encountered during BaseRecord.Save().  Message: " + ex.Message + " " + strColumn;
			}

			return bReturnValue;
		}

		internal bool ExecuteStoredProc(string strSPName, List<SqlParameter> colParams, SqlConnection sqlConn, SqlTransaction sqlTrans)
		{
			bool bReturnValue = false;
			bool bUsingCommonTrans = sqlConn != null && sqlTrans != null;
			SqlConnection conn = null;
			SqlCommand comm = null;
			DBLogger oLogger = new DBLogger("Database Execute");
			try
			{
				if (bUsingCommonTrans == false)
				{
					conn = new SqlConnection(m_strConn);
				}
				else
				{
					conn = sqlConn;
				}

				{
					comm = new SqlCommand(strSPName, conn);
				}

				comm.CommandTimeout = 120;

				if (bUsingCommonTrans)
				{
					comm.Transaction = sqlTrans;
				}

				comm.CommandType = CommandType.StoredProcedure;
				comm.CommandText = strSPName;

				foreach (SqlParameter p in colParams)
				{
					comm.Parameters.Add(p);
				}

				if (bUsingCommonTrans == false)
				{
					conn.Open();
				}

				// Tries up to NumberOfRetries times, but only busy-database errors are retried;
				// any other error throws at once. With 3 retries and a busy database, attempt 1
				// sleeps silently, attempt 2 logs and sleeps, and attempt 3 throws. With 0 retries
				// the command never runs, and reading its outputs below fails into the catch,
				// returning false.
				for (int n = 0; n < this.LoadOptions.NumberOfRetries; n++)
				{
					try
					{
						// A busy error can leave the connection closed, so it is reopened before
						// each attempt.
						if (comm.Connection.State == ConnectionState.Closed)
						{
							oLogger.LogTechyMessage("Reopening connection for " + Type.ToString());
							comm.Connection.Open();
						}
						//the next step will attempt the insert or update
						comm.ExecuteNonQuery();
						break; //if the database wasn't busy then we won't get another valid try
					}
					catch (Exception ex)
					{
						//look for sql errors indicating that the database is busy
						if (DBHelper.DatabaseIsBusy(ex))
						{
							if (n >= this.LoadOptions.NumberOfRetries - 1)
							{
								throw new Exception(string.Format("Database is busy.  Tried maximum of {0} times to save record {1}. ", this.LoadOptions.NumberOfRetries, RecordTypeString), ex);
							}
							if (n > 0)
							{
								oLogger.TechyInfo = ex.Message + " " + ex.StackTrace;
								oLogger.LogTechyMessage(string.Format("Database is busy. Attempt {0} to save record {1}.  Trying again in {2}ms...", n + 1, RecordTypeString, this.LoadOptions.WaitBetweenRetriesMs));
							}
							Thread.Sleep(this.LoadOptions.WaitBetweenRetriesMs);
							
						}
						else
						{
							throw new Exception(string.Format("Error in ExecuteNonQuery. {0} {1}", strSPName, ex.Message), ex);
						}
					}
				}


				// i follows the position in Fields so each output value lands in the matching
				// FieldData slot. Only Fields outputs are copied back, never MiscParams. A Bit
				// output maps to "1" or "0"; other outputs are stored as their text.
				int i = 0;

				foreach (X9SQLField f in this.Fields)
				{
					if (f.IsOut)
					{
						if (f.DBDataType == SqlDbType.Bit)
						{
							if (comm.Parameters[f.Label].Value.ToString() == "True")
							{
								this.FieldData[i] = "1";
							}
							else
							{
								this.FieldData[i] = "0";
							}
						}
						else
						{
							this.FieldData[i] = comm.Parameters[f.Label].Value.ToString();
						}

						
					}
					i++;
				}
			

				// On insert the new key comes from @nNewID; a -1 there sets the error message.
				if (m_nID == -1)
				{
					m_nID = (long)comm.Parameters["@nNewID"].Value;
					if (m_nID == -1)
					{
						bReturnValue = false;
						m_strErrorMessage = "Stored Proc returned a -1 id.  (SP Name: " + strSPName + ")";
					}
				}

				// The @nErr code is kept in DBErrorCode and decides the return value: zero gives
				// true, anything else false.
				int nReturnValue = (int)comm.Parameters["@nErr"].Value;
				m_nDBErrorCode = nReturnValue;

				if (nReturnValue != 0)
				{
					bReturnValue = false;
					m_strErrorMessage = "Stored Proc returned an error.  (SP Name: " + strSPName + ")";
				}
				else
				{
					bReturnValue = true;
				}


			}
			catch (Exception ex)
			{
				oLogger.LogErrorMessage(ex);
				bReturnValue = false;
				m_strErrorMessage = string.Format("Exception encountered during BaseRecord.ExecuteStoredProc() for {0}. {1}", strSPName, ex.Message);
			}
			finally
			{
				// Parameters are cleared before disposal so the SqlParameter objects are detached
				// from this command.
				if (comm != null)
				{
					comm.Parameters.Clear();
					comm.Dispose();
				}

				if (conn != null && bUsingCommonTrans == false)
				{
					conn.Dispose();
				}
			}
			return bReturnValue;
		}

		/// <summary>
		/// Returns the declared byte width of a field; an index outside 0 to FieldCount-1 throws.
		/// </summary>
		public int FieldLength(int idx)
		{
			if (idx < 0 || idx > FieldCount - 1)
			{
				throw new InvalidOperationException("[BaseRecord.Length] Index out of range");
			}

			return Fields[idx].Length;
		}

		public virtual string Field(int idx)
		{
			if (idx < 0 || idx > FieldCount - 1)
			{
				throw new ArgumentOutOfRangeException();
			}

			return FieldData[idx];
		}

		/// <summary>
		/// Copies the first FieldCount entries by position; data must have at least that many.
		/// </summary>
		public void SetData(string[] data)
		{
			for (int i = 0; i < FieldCount; i++)
			{
				FieldData[i] = data[i];
			}
		}

		/// <summary>
		/// Stores a hash of ct bytes, starting at nOffset in buf, in FieldData[nIndex] instead of
		/// the raw bytes. The hash algorithm comes from X9Settings.HashType.
		/// </summary>
		protected void GetVariableLengthHashValue(int nIndex, byte[] buf, int ct, int nOffset)
		{
			byte[] imageBuffer = new byte[ct];

			for (int n = 0; n < ct; n++)
			{
				imageBuffer[n] = buf[nOffset + n];
			}

			string strHash = Internal.Hash.GetHash(imageBuffer, X9Settings.HashType);

			this.FieldData[nIndex] = strHash;

			imageBuffer = null;
		}

		/// <summary>
		/// Late-parse fields are included unless LoadOptions asks to conserve memory; with no
		/// LoadOptions they are left unparsed.
		/// </summary>
		public virtual void Parse(byte[] buf, int length, Encoding enc)
		{
			bool lateParse = false;
			if(this.LoadOptions != null)
            {
				lateParse = !this.LoadOptions.ConserveMemory;
            }
			this.Parse(buf, length, enc, lateParse);
		}

		/// <summary>
		/// Fields are laid end to end, and only IsX937Field fields take bytes. Example: widths 2, 1
		/// and 9 start at offsets 0, 2 and 3. A skipped late-parse field still advances the offset
		/// and records its file position, so ReparseFromFile can read it later. Any exception, such
		/// as a buffer that is too short, is logged as a warning; fields already parsed keep their
		/// values and the rest stay unchanged.
		/// </summary>
		public virtual void Parse(byte[] buf, int length, Encoding enc, bool bIncludeLateParse)
		{
			int nOffset = 0;
			int nLength = 0;
			int idx = 0;

			try
			{
				for (idx = 0; idx < this.FieldCount; idx++)
				{
					nLength = FieldLength(idx);

					if (Fields[idx].IsX937Field)
					{
						if (this.AllowLateParse == false || Fields[idx].LateParse == false ||
							(Fields[idx].LateParse == true && bIncludeLateParse == true))
						{
							FieldData[idx] = enc.GetString(buf, nOffset, nLength).Trim();
						}

						Fields[idx].StartPositionInFile = this.RecordStartPosition + nOffset;
						nOffset += nLength;
					}
				}
			}
			catch (Exception ex)
			{
				DBLogger oLogger = new DBLogger("Field Parse");
				oLogger.LogWarningMessage(string.Format("Unable to parse record {0} for field index {1}, offset {2} into buf:{3}", this.RecordTypeString, idx, nOffset, buf));
			}
        }

        /// <summary>
        /// Formats a field for display by the name of its SQL type. An empty field always shows as
        /// "".
        /// </summary>
        public string DisplayFormattedData(int nField)
        {
			string strData = this.FieldData[nField];
			X9SQLField field = this.Fields[nField];

			if (strData == string.Empty)
            {
				return "";
            }

			string sRetVal = "";

			switch (field.m_dbType.ToString().ToUpper())
			{
				case "VARCHAR":
				case "BIGINT":
				case "INT":
				case "SMALLINT":
				case "TINYINT":
					sRetVal = strData;
					break;

				// Money is stored with an implied two decimals: "12345" becomes "123.45", then the
				// current culture's currency format. If that conversion fails, the dotted string
				// is returned.
				case "MONEY":
					sRetVal = strData;
					sRetVal = sRetVal.Insert(sRetVal.Length - 2, ".");

					try
					{
						sRetVal = Convert.ToDecimal(sRetVal).ToString("c");
					}
					catch (Exception ex)
					{
						//nothing to do
					}
					break;

				// Reads the value as YYYYMMDD and shows it as yyyy-MM-dd. Convert.ToDateTime
				// parses the month/day/year string using the current culture; on any failure the
				// raw value is returned.
				case "SMALLDATETIME":
					try
					{
						string strYear = strData.Substring(0, 4);
						string strMonth = strData.Substring(4, 2);
						string strDay = strData.Substring(6, 2);

						sRetVal = Convert.ToDateTime(string.Format("{0}/{1}/{2}",
							strMonth, strDay, strYear)).ToString("yyyy-MM-dd");
					}
					catch
					{
						sRetVal = strData;
					}
					break;

				default:
					sRetVal = strData;
					break;
			}

			return sRetVal;
        }

		/// <summary>
		/// Checks a character against a class code. A letters, N digits, B blank, AN letters,
		/// digits or blank, NB digits or blank, S special (printable but not a letter, digit or
		/// blank), NS digits or special, ANS any non-control character. NBSM allows digits, blank
		/// and '*'; NBSMOS also allows '-' and '/'. X and any unknown code accept everything.
		/// </summary>
		protected bool CheckCharType(char c, string type)
		{
			bool bReturnValue = true;

			switch (type)
			{
				//Valid alpha     
				case "A":
					{
						if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c == ' '))
						{
						}
						else
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid numeric only
				case "N":
					{
						if (c >= '0' && c <= '9')
						{
						}
						else
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid blank only
				case "B":
					{
						if (c == ' ')
						{
						}
						else
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid special
				case "S":
					{
						if ((c < ' ') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9') || (c == ' '))
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid alpanumerics   
				case "AN":
					{
						if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z')
							|| (c >= '0' && c <= '9') || (c == ' '))
						{
						}
						else
						{
							bReturnValue = false;
						}
						break;
					}

				//Valid alpha and special
				case "ANS":
					{
						if (c < ' ')
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid Numeric and blank
				case "NB":
					{
						if ((c >= '0' && c <= '9') || (c == ' '))
						{
						}
						else
						{
							bReturnValue = false;
						}

						break;
					}

				//Valid Numeric and special
				case "NS":
					{
						if ((c < ' ') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c == ' '))
						{
							bReturnValue = false;
						}
						break;
					}

				//Valid Numeric, blank and asterisk
				case "NBSM":
					{
						if (c >= '0' && c <= '9')
						{
						}
						else
						{
							switch (c)
							{
								case ' ':
								case '*':
									break;
								default:
									bReturnValue = false;
									break;
							}
						}
						break;
					}

				//Valid Numeric, blank, asterisk, and special chars
				case "NBSMOS":
					{
						if (!(c >= '0' && c <= '9'))
						{
							switch (c)
							{
								case ' ':
								case '*':
								case '-':
								case '/':
									break;
								default:
									bReturnValue = false;
									break;
							}
						}
						break;
					}

				case "X":
					{
						break;
					}
			}

			return bReturnValue;
		}

		/// <summary>
		/// Only the first character that fails the primary type decides the result. If it passes
		/// the errata type, the whole string passes without checking the rest; otherwise it fails.
		/// Example: type "N", errata "B", "12 3x" passes because the blank is found before the 'x'.
		/// An empty string passes.
		/// </summary>
		protected bool xxValidateType(string s, string type, string type_errata)
		{
			bool bReturnValue = true;

			foreach (char c in s)
			{
				if (CheckCharType(c, type) == false) //if it's not the primary character type
				{
					if (CheckCharType(c, type_errata) == true) //check the errata list
					{
						bReturnValue = true; //see if it's errata only ... any errata is an automatic pass
						break;
					}
					else
					{
						bReturnValue = false;
						break;
					}
				}
			}

			return bReturnValue;
		}

		internal static bool ValidateRoutingNumber(string rn)
		{
			return Internal.Micr.IsValidRT(rn);
		}

		/// <summary>
		/// Expects YYYYMMDD in the first eight characters. A short string, non-digits or an
		/// impossible day all throw inside the try and give false.
		/// </summary>
		protected bool ValidateDate(string dt)
		{
			bool valid = false;
			try
			{
				int year = int.Parse(dt.Substring(0, 4));
				int month = int.Parse(dt.Substring(4, 2));
				int day = int.Parse(dt.Substring(6, 2));
				DateTime d = new DateTime(year, month, day);
				valid = true;
			}
			catch (Exception) { }
			return valid;
		}

		/// <summary>
		/// Expects HHMM in the first four characters and ignores anything after them; hours must be
		/// 0 to 23 and minutes 0 to 59.
		/// </summary>
		protected bool ValidateTime(string tm)
		{
			bool valid = false;
			try
			{
				int h = int.Parse(tm.Substring(0, 2));
				int m = int.Parse(tm.Substring(2, 2));

				if (h >= 0 && h <= 23)
				{
					if (m >= 0 && m <= 59)
					{
						valid = true;
					}
				}
			}
			catch (Exception) { }
			return valid;
		}

		protected bool ValidateYN(string s)
		{
			// Case-sensitive: only uppercase "Y" or "N" passes.
			return (s == "Y" || s == "N");
		}

		public override string ToString()
		{
			return this.FieldData[0];
		}

		/// <summary>
		/// Treats '-', '/' and '~' all as separators. "123-456/7" gives "123", "456" and "7".
		/// Adjacent separators give empty entries.
		/// </summary>
		protected string[] ParseOnUs(string strOnUs)
		{
			strOnUs = strOnUs.Trim();
			char delim = '~';
			
			strOnUs = strOnUs.Replace("-", delim.ToString());
			strOnUs = strOnUs.Replace("/", delim.ToString());

			return strOnUs.Split(new char[] { delim });
		}

		internal static void GetAccountAndCheckNum(string onUs, string auxOnUs, 
			out string account, out string checknum)
		{
			X9Micr.GetAccountAndCheckNum(onUs, auxOnUs, out account, out checknum);
		}


		/// <summary>
		/// Decodes with EBCDIC or ASCII according to the shared static encoding type.
		/// </summary>
		protected string ConvertToString(byte[] buf)
		{
			System.Text.Encoding enc;

			if (m_eFileEncType == FileEncodingType.EBCDIC)
			{
				enc = new EBCDICEncoding();
			}
			else
			{
				enc = new ASCIIEncoding();
			}

			return enc.GetString(buf);
		}

		protected string RemoveNonNumericsForData(string sIn)
		{
			string sRetVal = "";
			if (sIn != null)
			{
				sRetVal = sIn.RemoveNonNumerics();
			}

			return sRetVal;
		}

		/// <summary>
		/// Re-reads this record's bytes from the file and parses every field, including late-parse
		/// ones. RecordStartPosition and Length must be set: the default position of -1 makes the
		/// FileStream seek throw. Errors opening the file propagate; otherwise the result is true.
		/// </summary>
		public virtual bool ReparseFromFile(string path, Encoding enc)
		{
			using (System.IO.FileStream fileStream = new System.IO.FileStream(
					path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8, System.IO.FileOptions.SequentialScan))
			{
				fileStream.Position = this.RecordStartPosition;

				byte[] buf = new byte[this.Length];
				fileStream.Read(buf, 0, this.Length);

				this.Parse(buf, this.Length, enc, true);
			}

			return true;
		}

		#region ICloneable Members

		/// <summary>
		/// MemberwiseClone copies instance fields shallowly, so any array held in an instance field
		/// is shared with the clone; static settings are shared anyway.
		/// </summary>
		public object Clone()
		{
			return this.MemberwiseClone();
		}

		#endregion

		/// <summary>
		/// Looks up the user ID once and caches it in a static shared by all records. A null lookup
		/// is not cached, so the next call tries again; until one succeeds the result is -1.
		/// </summary>
		protected int GetCachedUserID()
		{
			if (m_LastUserID == null)
			{
				m_LastUserID = DbUser.GetUserID(new SqlOptions(this.DBConnectionString) { LogOn = false
				});
			}

			if (m_LastUserID != null)
			{
				return m_LastUserID.Value;
			}

			return -1;
		}

		/// <summary>
		/// Strips leading blanks and zeros, then left-pads with zeros to 10 characters, or to 14
		/// when more than 10 remain. Example: "  0001234" becomes "0000001234". Values longer than
		/// 14 stay as they are, and trailing blanks are kept.
		/// </summary>
		protected string FormatAccount(string accountIn)
		{
			string acct = accountIn;

			//some banks pad the account with a bunch of blanks ... this gets rid of them
			acct = acct.TrimStart(new char[] { ' ', '0' });

			if (acct.Length > 10)
			{
				acct = acct.PadLeft(14, '0');
			}
			else
			{
				acct = acct.PadLeft(10, '0');
			}

			return acct;
		}

		

		/// <summary>
		/// Normalises a date to YYYYMMDD. The fallback, returned after any failure, is the earliest
		/// allowed date when useEarliestDate is set, otherwise eight blanks. With failLoad set, a
		/// blank fallback throws at the end, while an earliest-date fallback is logged as an error
		/// and returned.
		/// </summary>
		protected string ForceYYYYMMDD(string s, bool useEarliestDate, bool failLoad = false)
        {
			string retVal = null;
			DBLogger logger = new DBLogger("Date Format for record " + this.RecordTypeString);
			
			try
            {
				logger.AuditType = EAuditType.FileLoad;
				logger.TechyInfo = string.Format("ID:{0} ForeignKeyID:{1} ForeignKeyID2:{2} ForeignKeyID3:{3}", ID, ForeignKeyID, ForeignKeyID2, ForeignKeyID3);
				logger.ForceTechyInfo = true;

				if (useEarliestDate)
				{
					retVal = DateTimeEx.EarliestDate().ToYYYYMMDD();
				}
				else
                {
					retVal = new string(' ', 8);
                }

				// An empty date is acceptable only when blanks are the fallback; with
				// useEarliestDate it counts as a failure and yields the earliest date.
				if (string.IsNullOrEmpty(s))
				{
					if(useEarliestDate == false)
                    {
						return retVal;
                    }
					else
					{
						throw new Exception("Date not set.");
					}
				}

				if(s.Length != 8)
                {
					throw new Exception("Date is not formated in YYYYMMDD format.");
				}

				int year = Convert.ToInt32(s.Substring(0, 4));
				int month = Convert.ToInt32(s.Substring(4, 2));
				int day = Convert.ToInt32(s.Substring(6, 2));

				// A year below 2000 is taken to mean the input was MMDDYYYY, so month and day are
				// re-read from the first four characters and the year from the last four.
				if(year < 2000)
                {
					logger.LogErrorMessage(string.Format("Date {0} is in MMDDYYYY format.  Date will be stored as YYYYMMDD. ", s));
					month = Convert.ToInt32(s.Substring(0, 2));
					day = Convert.ToInt32(s.Substring(2, 2));
					year = Convert.ToInt32(s.Substring(4, 4));
				}

				DateTime parsedDate = new DateTime(year, month, day, 0, 0, 0);

				// Dates before the earliest allowed date, or more than five years after now, fail
				// and fall back.
				if (parsedDate < DateTimeEx.EarliestDate() || parsedDate > DateTime.Now.AddYears(5))
				{
					throw new Exception("Date is either too old or too far in the future");
				}

				retVal = parsedDate.ToYYYYMMDD();
            }
			catch (Exception ex)
            {
				logger.TechyInfo = string.Format("ID:{0} ForeignKeyID:{1} ForeignKeyID2:{2} ForeignKeyID3:{3} Msg:{4}", ID, ForeignKeyID, ForeignKeyID2, ForeignKeyID3, ex.Message);
				logger.ForceTechyInfo = true;

				if (failLoad) 
				{
					logger.LogErrorMessage(ex, string.Format("Unable to format date '{0}'. Processing will NOT continue.", s));
				}
				else
				{
					logger.LogWarningMessage(string.Format("Unable to format date '{0}'.  Setting date to '{1}', and processing will continue.", s, retVal));
				}
			}

			if(failLoad && string.IsNullOrWhiteSpace(retVal))
            {
				throw new Exception(string.Format("Failing file because of invalid date '{0}' in record {1}", s, RecordTypeString));
            }

			return retVal;
        }
	}
}
