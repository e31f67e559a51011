using System;
using System.Data.Linq;
using System.Linq;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.Systems;


namespace MelsaRia.X9SQL.Import
{
	internal abstract class BaseIDGenerator
	{
		public abstract void ValidateFormat(string Format);
		public abstract int LastIdFromYesterday();
		public abstract string GenerateID();

		public long ID { get; set; } //The n value to be used when generating the ID. It's the number after the decimal point in the rendered string
		public string DBConnection { get; set; } //The database connection object, required for retrieving the last generated id from the previous day
		public ECounterType CounterType { get; set; }
		public int MaxFormatLength { get; set; } //The maximum allowed length of the format string. If the rendered format exceeds this value, it will get truncated
		public string Format { get; set; }

		private int? m_nLastID = default(int?);

		protected BaseIDGenerator()
		{
			MaxFormatLength = 15;
			CounterType = ECounterType.Continuous;
			ID = -1;
		}

		/// <summary>
		/// Returns the correct counter value depending on the counter type used. If 
		/// the counter type is continuous, returns ID directly, else calculates the
		/// correct value.
		/// </summary>
		/// <returns>Returns long: the correct counter value depending on the counter type used</returns>
		protected long GetCounter()
		{
			// Continuous counters return ID as is; ResetDaily subtracts yesterday's last ID, so ID
			// 1050 with a last ID of 1000 gives 50.
			long n = ID;
			Init(); //required to check that the user has provided all the required information prior to counting

			if (ID == -1) { throw new Exception("n is not set."); }

			if (CounterType == ECounterType.ResetDaily)
			{
				n = ID - Convert.ToInt64(m_nLastID);
				// The daily count starts at 1, so an ID at or below yesterday's last ID throws.
				if (n < 1) { throw new Exception("Counter is invalid. The current n is less than the last one from yesterday."); }
			}
			return n;
		}

		public bool IsValidFormat()
		{
			bool ret = true;

			try
			{
				ValidateFormat(Format);
			}
			catch (Exception)
			{
				ret = false;
			}
			return ret;
		}

		public void Init()
		{
			X9SQLDataContext dcContext = null;

			try
			{
				//no need to complain if it's not daily reset
				if (CounterType == ECounterType.ResetDaily)
				{
					if (string.IsNullOrEmpty(DBConnection)) { throw new Exception("Connection string is empty."); }

					//Only the first time around do we need to query the database and fetch for the
					//last used ID of yesterday
					if (m_nLastID.HasValue == false)
					{
						dcContext = new X9SQLDataContext(DBConnection); //recreate a new db
						m_nLastID = LastIdFromYesterday();
					}
				}
			}
			finally
			{
				if (dcContext != null)
					dcContext.Dispose();
			}

		}

	}
}
