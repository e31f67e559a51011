/*
 * Checks that an item update names an item id or a return item id, and prepares a retrying
 * database command set to 10 retries 100 ms apart. Failures are turned into logged exceptions.
 */
using System;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.Properties;
using MelsaRia.X9SQL.Linq;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Adjust
{
    static class AdjustItem
    {

        public static void AdjustItemSuspect(ConnectionInfo conn, long? nItemID, long? nReturnItemID)
        {
            try
            {
                if (!nItemID.HasValue && !nReturnItemID.HasValue)
                {
                    throw new Exception("Item id is not set");
                }

                RetryDBCommand rw = new RetryDBCommand();
                rw.NumberOfRetries = 10;
                rw.WaitBetweenRetriesMs = 100;
                rw.Log = new DBLogger("Update Item");
            }
            catch (Exception ex)
            {
                // LINQ's Single fails with this message on an empty sequence, so that case becomes
                // "Item does not exist". Every other error, including the missing-id one above, is
                // logged and rethrown.
                if (ex.Message == "Sequence contains no elements")
                {
                    throw new Exception("Item does not exist");
                }

                MelsaRia.Internal.axLogging.LogErrorMessage(ex);
                throw;
            }
        }
    }
}
