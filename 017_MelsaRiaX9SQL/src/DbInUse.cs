/*
|
|  Summary:    Insert an item into the InUse db.  Called when the user
|             attempts to reserve an item.
|
*/
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;

using MelsaRia.X9Lib;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
  //=========================================================
  public class ReservationInfo
  {
    /// <summary>
    /// Reserved starts false, and it is set true only for a row read back from the reservation
    /// query or the stale-reservation query, so false also covers an empty result or an exception
    /// that DbInUse.Get handled.
    /// </summary>
    public bool Reserved { get; set; }
    /// <summary>
    /// UserID, UserName and ReservationDateTime are filled from the same reservation row; UserID
    /// and ReservationDateTime stay null when their columns are null.
    /// </summary>
    public int? UserID { get; set; }
    public string UserName { get; set; }
    public DateTime? ReservationDateTime { get; set; }

    // Reserved one of these
    public ItemIdentifier Item { get; internal set; }
    /// <summary>
    /// FileID, CLID, BundleID and the IDs inside Item are filled only by GetStaleReservations;
    /// DbInUse.Get leaves them at their defaults.
    /// </summary>
    public long? FileID { get; internal set; }
    public long? CLID { get; internal set; }
    public long? BundleID { get; internal set; }

    //=========================================================
    public ReservationInfo()
    {
      // Item is created empty so GetStaleReservations can assign its ID properties straight away
      // without a null check.
      this.Item = new ItemIdentifier();
    }
  }


  //=========================================================
  internal class DbInUse
  {
    //=========================================================
    internal class Params
    {
      /// <summary>
      /// Every DbInUse method reads p.Item's IDs, and the Params constructor does not create Item,
      /// so callers must set it before calling.
      /// </summary>
      public ItemIdentifier Item { get; set; }
      /// <summary>
      /// When UserID is empty, InUseInsert looks it up from the connection; InUseUpdate and
      /// InUseDelete always resolve it through DbUser.GetUserID. Each writes the result back here,
      /// so the caller's Params keeps it after the call.
      /// </summary>
      public int? UserID { get; internal set; }

      public long? FileID { get; set; }
      public long? CLID { get; set; }
      public long? BundleID { get; set; }

      // This is sort of a hack.  When unreserving an item, null everything out but the userid
      // IE: RELEASE ALL this usernames items
      public bool ReleaseAllItemsByUser { get; set; }

      //=========================================================
      public Params()
      {
        // This defaults to true, and only InUseDelete sends it, as the @ReleaseAllItemsByUser bit,
        // so a delete that builds a new Params sends true unless it is set to false.
        this.ReleaseAllItemsByUser = true;
      }
    }

    //=========================================================
    // Check for CL or File reservations if no ItemID
    public static ReservationInfo Get( SqlOptions o, Params p )
    {
      ReservationInfo riRetval = new ReservationInfo();
      // If the reader returns no rows, or HandleException returns without throwing, the caller
      // gets this not-reserved result.
      riRetval.Reserved = false;

      try
      {
        string strUser = X9SQL.DbUser.CurrentUserName;
        using( SqlConnection sqlConn = new SqlConnection( o.ConnectionString ) )
        {
          using( SqlCommand sqlCMD = new SqlCommand( "_InUse_GetReservation", sqlConn ) )
          {
            sqlCMD.CommandType = CommandType.StoredProcedure;

            // All six keys go to the procedure together; which of them are set decides what it
            // looks up, so a single Params can carry an item, a file, a CLID or a bundle.
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ItemID", p.Item.ForwardItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ReturnItemID", p.Item.ReturnItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CreditItemID", p.Item.CreditItemID, ParameterDirection.Input ) );
            
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@FileID", p.FileID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CLID", p.CLID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@BundleID", p.BundleID, ParameterDirection.Input ) );

            sqlConn.Open();
            using( SqlDataReader sqlDR = sqlCMD.ExecuteReaderWithRetry( o ) )
            {
              // Only the first row is used; the break below stops the loop even if the procedure
              // returns more.
              while( sqlDR.Read() )
              {
                riRetval.Reserved = true;

                riRetval.ReservationDateTime = sqlDR.GetDateTimeOrNull( "InUseDateTime" );

                riRetval.UserID = sqlDR.GetIntOrNull( "UserID" );
                riRetval.UserName = sqlDR.GetString( "UserName" );

                break;
              }
            }
          }
        }
      }
      catch( Exception ex )
      {
        // If HandleException returns instead of throwing, the method still returns riRetval with
        // whatever was read before the failure.
        DbCommon.HandleException( ex, o, "" );
      }

      return riRetval;
    }

    //=========================================================
    public static bool InUseInsert( SqlOptions o, Params p )
    {
      bool bSuccess = true;

      try
      {
        // The lookup runs only when the caller left UserID null; a value the caller supplied is
        // sent unchanged.
        if( p.UserID == null ) { p.UserID = X9SQL.DbUser.GetUserID( o.Connection ); }

        // These flags are set on the caller's options object and stay set after the call; the
        // switch below expects foreign-key and duplicate-key failures to come back as negative
        // results rather than as exceptions.
        o.HandleDuplicateKey = true;
        o.HandleForeignKey = true;
        using( SqlConnection sqlConn = new SqlConnection( o.ConnectionString ) )
        {
          using( SqlCommand sqlCMD = new SqlCommand( "_InUse_INSERT", sqlConn ) )
          {
            sqlCMD.CommandType = CommandType.StoredProcedure;
            sqlConn.Open();

            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsInt( "@UserID", p.UserID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ItemID", p.Item.ForwardItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ReturnItemID", p.Item.ReturnItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CreditItemID", p.Item.CreditItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@FileID", p.FileID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CLID", p.CLID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@BundleID", p.BundleID, ParameterDirection.Input ) );
            // IDParamAsInt supplies the output parameter that is read back below by the name @nID,
            // and ErrParam adds the error output.
            sqlCMD.Parameters.Add( SqlParameterEx.IDParamAsInt() );
            sqlCMD.Parameters.Add( SqlParameterEx.ErrParam() );

            // A non-negative result is replaced by the new ID from @nID: for example, a result of
            // 1 with @nID = 57 leaves lResult = 57 and success true. If @nID is null, lResult
            // becomes null, no comparison holds, and the method reports success.
            long? lResult = sqlCMD.ExecuteNonQueryWithRetry( o );
            if( lResult >= 0 )
            {
              int? nID = (int?)sqlCMD.Parameters["@nID"].Value;

              // Convert from int? to long?
              lResult = nID;
            }

            if( lResult < 0 )
            {
              // A negative result is one of the ENegResult codes, and the cast picks the case
              // below.
              SqlCommandEx.ENegResult eNeg = (SqlCommandEx.ENegResult)lResult.Value;
              switch( eNeg )
              {
                case SqlCommandEx.ENegResult.ForeignKey:
                  {
                    // A foreign-key failure returns false without throwing.
                    bSuccess = false;
                    break;
                  }

                case SqlCommandEx.ENegResult.DuplicateKey:
                  {
                    // NOOP sort of - the reservation already existed, but if bSuccess then the caller thinks it really was reserved for them
                    bSuccess = false;
                    break;
                  }

                // Any other negative code throws ItemNotReserved, and the X9Exception catch below
                // rethrows it with the item type and ID.
                default:
                  {
                    throw new X9Exception( ResultCode.ItemNotReserved );
                  }
              }
            }
          }
        }
      }
      catch( X9Exception ex )
      {
        // Target not found, etc.  Convert it to a more specific message
        throw new X9Exception( ex.Result, string.Format( "Error reserving item {0}. {1} ({2} {3})", ex.Result, ex.Message, p.Item.ItemType, p.Item.ID ) );
      }
      catch( Exception ex )
      {
        // Errors that are not X9Exception go to HandleException; if it returns, bSuccess keeps its
        // last value, normally true.
        DbCommon.HandleException( ex, o, "" );
      }

      return bSuccess;
    }

    //=========================================================
    public static bool InUseUpdate( SqlOptions o, Params p )
    {
      bool bSuccess = true;

      try
      {
        // The resolved ID is written back into p before the update is sent.
        p.UserID = X9SQL.DbUser.GetUserID( o, p.UserID );

        // Only duplicate keys are turned into a negative result here; InUseUpdate does not set
        // foreign-key handling the way InUseInsert does.
        o.HandleDuplicateKey = true;
        using( SqlConnection sqlConn = new SqlConnection( o.ConnectionString ) )
        {
          using( SqlCommand sqlCMD = new SqlCommand( "_InUse_UPDATE", sqlConn ) )
          {
            sqlCMD.CommandType = CommandType.StoredProcedure;
            sqlConn.Open();

            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsInt( "@UserID", p.UserID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ItemID", p.Item.ForwardItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ReturnItemID", p.Item.ReturnItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CreditItemID", p.Item.CreditItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@FileID", p.FileID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CLID", p.CLID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@BundleID", p.BundleID, ParameterDirection.Input ) );
            
            long? lResult = sqlCMD.ExecuteNonQueryWithRetry( o );
            // The result is read as a row count: 0 rows throws ItemNotReserved, 2 or more throws
            // TooManyItemsUpdated, a negative code returns false, and exactly 1 (or a null result)
            // returns true. For example, lResult = 2 throws, and the catch below rethrows it with
            // the item details.
            if( lResult == 0 )
            {
              throw new X9Exception( ResultCode.ItemNotReserved );
            }
            else if( lResult > 1 )
            {
              throw new X9Exception( ResultCode.TooManyItemsUpdated );
            }
            else if( lResult < 0 )
            {
              bSuccess = false;
            }
          }
        }
      }
      catch( X9Exception ex )
      {
        // Target not found, etc.  Convert it to a more specific message
        throw new X9Exception( ex.Result, string.Format( "Error reserving item {0}. {1} ({2} {3})", ex.Result, ex.Message, p.Item.ItemType, p.Item.ID ) );
      }
      catch( Exception ex )
      {
        DbCommon.HandleException( ex, o, "" );
      }

      return bSuccess;
    }

    //=========================================================
    public static void InUseDelete( SqlOptions o, Params p )
    {
      try
      {
        // The user ID is resolved first so the delete is sent with a concrete @UserID even when
        // the caller gave none.
        p.UserID = X9SQL.DbUser.GetUserID( o, p.UserID );
        using( SqlConnection sqlConn = new SqlConnection( o.ConnectionString ) )
        {
          using( SqlCommand sqlCMD = new SqlCommand( "_InUse_DELETE", sqlConn ) )
          {
            sqlCMD.CommandType = CommandType.StoredProcedure;
            sqlConn.Open();

            // Param names must match the sproc exactly, incl the @ sign
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsInt( "@UserID", p.UserID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ItemID", p.Item.ForwardItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@ReturnItemID", p.Item.ReturnItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CreditItemID", p.Item.CreditItemID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@FileID", p.FileID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@CLID", p.CLID, ParameterDirection.Input ) );
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBigInt( "@BundleID", p.BundleID, ParameterDirection.Input ) );
            // The bit is sent alongside the item keys, so the procedure receives both the
            // single-item keys and the release-all flag in one call.
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsBit( "@ReleaseAllItemsByUser", p.ReleaseAllItemsByUser, ParameterDirection.Input ) );
            // The result is ignored; the method reports nothing, and failures surface only through
            // the exception handling below.
            sqlCMD.ExecuteNonQueryWithRetry( o );
          }
        }
      }
      catch( X9Exception ex )
      {
        // Target not found, etc.  Convert it to a more specific message
        throw new X9Exception( ex.Result, string.Format( "Error releasing item {0}. {1} ({2} {3})", ex.Result, ex.Message, p.Item.ItemType, p.Item.ID ) );
      }
      catch( Exception ex )
      {
        DbCommon.HandleException( ex, o, "" );
      }
    }

    //=========================================================
    public static string GetReservationUserName( SqlOptions o, Params p )
    {
      // Each call runs a full DbInUse.Get query, so asking for both the name and the ID costs two
      // round trips; for an unreserved item both return null.
      ReservationInfo ri = DbInUse.Get( o, p );
      return ri.UserName;
    }

    //=========================================================
    public static int? GetReservationUserID( SqlOptions o, Params p )
    {
      ReservationInfo ri = DbInUse.Get( o, p );
      return ri.UserID;
    }

    //=========================================================
    public static List<ReservationInfo> GetStaleReservations( SqlOptions o, int nMinsToHoldReservation )
    {
      // The list stays empty when no row is older than the cutoff, or when HandleException returns
      // instead of throwing.
      List<ReservationInfo> retVal = new List<ReservationInfo>();

      try
      {
        // The cutoff is local time minus the hold period: with 30 minutes at 10:00 it is 9:30, and
        // only reservations strictly earlier than 9:30 are returned.
        DateTime dtHold = DateTime.Now.AddMinutes( -1 * nMinsToHoldReservation );

                                  // 0        1         2         3         4         5         6         7         8         9        10        11       12
        string strSQL = ""
          + "SELECT "
          + "  InUseID, IU.UserID, UserName, ItemID, ReturnItemID, CreditItemID, FileID, CLID, BundleID, InUseDateTime "
          + "FROM "
          + "  _InUse IU LEFT OUTER JOIN "
          + "  _User U ON U.UserID = IU.UserID "
          + "WHERE "
          + "  InUseDateTime < @dtHold ";

        using( SqlConnection sqlConn = new SqlConnection( o.ConnectionString ) )
        {
          using( SqlCommand sqlCMD = new SqlCommand( strSQL, sqlConn ) )
          {
            sqlCMD.Parameters.Add( SqlParameterEx.CreateAsDateTime( "dtHold", dtHold ) );

            sqlConn.Open();
            // Rows come from _InUse left-joined to _User, so a reservation is returned even when
            // its user row is gone.
            using( SqlDataReader sqlDr = sqlCMD.ExecuteReaderWithRetry( o ) )
            {
              while( sqlDr.Read() )
              {
                ReservationInfo ri = new ReservationInfo();
                // Every row is an existing reservation, so Reserved is always true here, unlike
                // DbInUse.Get, where it depends on a row being found.
                ri.Reserved = true;

                ri.ReservationDateTime = sqlDr.GetDateTimeOrNull( "InUseDateTime" );
                
                ri.UserID = sqlDr.GetIntOrNull( "UserID" );
                ri.UserName = sqlDr.GetString( "UserName" );

                ri.Item.ForwardItemID = sqlDr.GetLongOrNull( "ItemID" );
                ri.Item.ReturnItemID = sqlDr.GetLongOrNull( "ReturnItemID" );
                // CreditItemID is read from the SELECT list like the other item IDs.
                ri.Item.CreditItemID = sqlDr.GetLongOrNull( "CreditItemID" );

                ri.FileID = sqlDr.GetLongOrNull( "FileID" );
                ri.CLID = sqlDr.GetLongOrNull( "CLID" );
                ri.BundleID = sqlDr.GetLongOrNull( "BundleID" );

                retVal.Add( ri );
              }
            }
          }
        }
      }
      catch( Exception ex )
      {
        DbCommon.HandleException( ex, o, "" );
      }

      return retVal;
    }

    //=========================================================
    // Returns zero for success, or some negative number
    public static Int32 DeleteStaleReservations( SqlOptions o, int nMinsToHoldReservation )
    {
      // Starting at 0 means a handled exception returns 0; a null from ExecuteSQL also becomes 0
      // through GetValueOrDefault below.
      int? nRetval = 0;
      string strSQL = "";

      try
      {
        // The delete runs on fresh default options rather than on o; only the audit type is
        // copied, and SQL tracing is turned off for this statement.
        SqlOptions o2 = DbCommon.GetOptions(); 
        o2.AuditType = o.AuditType;
        o2.TraceSQL = false;

        // The cutoff is the same as in GetStaleReservations, so with the same hold period this
        // removes the rows that method lists.
        DateTime dtHold = DateTime.Now.AddMinutes( -1 * nMinsToHoldReservation );

                                  //0        1         2         3         4         5         6         7         8         9        10        11       12
        strSQL = ""
          + "DELETE FROM "
          + "  _InUse "
          + "WHERE "
          + "  InUseDateTime < @dtHold ";

        List<SqlParameter> arParams = new List<SqlParameter>();
        arParams.Add( SqlParameterEx.CreateAsDateTime( "dtHold", dtHold ) );

        nRetval = DbCommon.ExecuteSQL( o2, "DeleteStaleReservations", strSQL, arParams );
      }
      catch( Exception ex )
      {
        // The statement text goes to the handler with the error; it is still empty if the failure
        // happened before strSQL was assigned.
        DbCommon.HandleException( ex, o, strSQL );
      }

      return nRetval.GetValueOrDefault( 0 );
    }

  }
}
