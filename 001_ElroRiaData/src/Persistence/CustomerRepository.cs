/*
 * Saves customer records through an add-or-update procedure and loads a single customer, together
 * with tally figures, from a calculating procedure. Parameters are built with SqlParameterEx
 * helpers that fix each SQL type and, for varchar, a length. The internal static Get maps a reader
 * row into a Customer and reads the tally columns only when includeCalcs is true, which
 * GetCustomerAndCalc passes.
 */
using System;
using System.Data;
using System.Linq;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence
{
	/// <summary>
	/// Repository object for Customer.
	/// </summary>
	public class CustomerRepository : BaseRepository
	{
        //  Get customers.
        private const string GetAllProcedure = "spCustomerGet";
        private const string SaveProcedure = "spCustomerAddOrUpdate";

	    private const string CustomerGetByIdAndCalc = "spCustomerGetByIdAndCalc";
	    
		public CustomerRepository(string connectionString)
			: base(connectionString)
		{
		}

		public CustomerRepository()
			: base()
		{
		}

		/// <summary>
		/// Save the Customers. This will create a new entry if the User does not exist,
		/// otherwise the exisiting will be updated.
		/// </summary>
		/// <param name="o"></param>
		public void Save(Customer o)
		{
			// A null customer throws before any database work.
			if (o == null)
			{
				throw new ArgumentNullException("The user info must be specified (cannot be null). Cannot save user info to the database.");
			}

			//  Save in the database.
			using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
			{
                //  Create stored procedure.
                db.CreateCommand(SaveProcedure, CommandType.StoredProcedure);
				if (db.Command != null)
				{
                    //  Add all parameters.
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@Id", o.Id, ParameterDirection.InputOutput));
					// CustomerIdentifier is sent as varchar(36) and the names as varchar(50). The
					// same length of 36 is used for the lookup in GetCustomerAndCalc.
					db.AddParameter(SqlParameterEx.CreateAsVarChar("@CustomerIdentifier", o.CustomerIdentifier, 36, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsVarChar("@LastName", o.LastName, 50, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsVarChar("@FirstName", o.FirstName, 50, ParameterDirection.Input));

					// The three limits go as money parameters and are read back with
					// GetDecimalOrNull in the mapper.
					db.AddParameter(SqlParameterEx.CreateAsMoney("@ThirtyDayLimit", o.ThirtyDayLimit, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsMoney("@DailyLimit", o.DailyLimit, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsMoney("@CheckLimit", o.CheckLimit, ParameterDirection.Input));

					//  Execute the save stored procedure.
					db.Command.ExecuteNonQuery();

					//  Get any added id.
					IDataParameter parameter = ((IDataParameter)db.Command.Parameters["@Id"]);
					// Unlike the check type save, Id is read back after every save, insert or
					// update, so the procedure's output always replaces o.Id.
					o.Id = (long?)parameter.Value;
                }
			}
		}

	    public bool Calc(bool force)
	    {
		    return true;
	    }

		/// <summary>
		/// Maps the current row. The base columns are always read, but the tally columns only when
		/// includeCalcs is true, so result sets without those columns must be read with false.
		/// </summary>
		internal static Customer Get(IDataReader reader, bool includeCalcs = false)
		{
			Customer u = new Customer();

			u.Id = reader.GetLong("Id");
			u.CustomerIdentifier = reader.GetString("CustomerIdentifier");
			u.LastName = reader.GetString("LastName");
			u.FirstName = reader.GetString("FirstName");
			u.ThirtyDayLimit = reader.GetDecimalOrNull("ThirtyDayLimit");
			u.DailyLimit = reader.GetDecimalOrNull("DailyLimit");
			u.CheckLimit = reader.GetDecimalOrNull("CheckLimit");

			if (includeCalcs)
			{
				u.StartTodayDateTime = reader.GetDateTimeOrNull("StartTodayDateTime");
				u.StartThirtyDayDateTime = reader.GetDateTimeOrNull("StartThirtyDayDateTime");

				u.TodayTallyAmount = reader.GetDecimalOrNull("TodayTallyAmount");
				u.TodayTallyCount = reader.GetInt("TodayTallyCount");
				u.ThirtyDayTallyAmount = reader.GetDecimalOrNull("ThirtyDayTallyAmount");
				u.ThirtyDayTallyCount = reader.GetInt("ThirtyDayTallyCount");
				u.CustomTallyAmount = reader.GetDecimalOrNull("CustomTallyAmount");
				u.CustomTallyCount = reader.GetInt("CustomTallyCount");
			}
			return u;
		}

        public Customer GetCustomerAndCalc(long? id, string customerIdentifier, DateTime dtEndToday, 
            bool calcDay, bool calc30Days, DateTime? dtCustomStart, DateTime? dtCustomEnd)
		{
            Customer u = null;

            // At least one key is needed. For example, id null with customerIdentifier "  "
            // throws, while id null with a non-blank identifier goes ahead.
            if (!id.HasValue && string.IsNullOrWhiteSpace(customerIdentifier))
            {
                throw new Exception("Id or CustomerIdentifier must be set");
            }

			//  Get from DB.
			using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
			{
				//  Create stored procedure.
				db.CreateCommand(CustomerGetByIdAndCalc, CommandType.StoredProcedure);
				if (db.Command != null)
				{
					//  Add parameters.
					db.AddParameter(SqlParameterEx.CreateAsBigInt("@Id", id, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsVarChar("@CustomerIdentifier", customerIdentifier, 36, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBit("@CalcDay", calcDay, ParameterDirection.Input));
					db.AddParameter(SqlParameterEx.CreateAsBit("@Calc30Days", calc30Days, ParameterDirection.Input));
					// Custom tallies are requested only when both bounds are given. If start is
					// set and end is null, false is sent, though both dates are still passed
					// below.
					db.AddParameter(SqlParameterEx.CreateAsBit("@CalcCustom", (dtCustomStart.HasValue && dtCustomEnd.HasValue), ParameterDirection.Input));
					
                    db.AddParameter(SqlParameterEx.CreateAsDateTime("@EndTodayDateTime", dtEndToday));
                    db.AddParameter(SqlParameterEx.CreateAsDateTime("@CustomStartDateTime", dtCustomStart));
                    db.AddParameter(SqlParameterEx.CreateAsDateTime("@CustomEndDateTime", dtCustomEnd));
                    
					using (var reader = db.Command.ExecuteReader())
					{
						// Only the first row is mapped, with includeCalcs true; null is returned
						// when there is no row or no command.
						if (reader.Read())
						{
							u = Get(reader, true);
						}
					}
				}
			}

			return u;
		}
	}
}
