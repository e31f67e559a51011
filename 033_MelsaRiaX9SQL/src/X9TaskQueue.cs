/*
 * Sends and receives XML tasks through database queues chosen by EQueueType, and controls the
 * Service Broker those queues use. Each call builds SQL options from the given connection string
 * with DbCommon.GetOptions and runs a stored procedure or function. TaskSend checks that the
 * broker is enabled before queuing and throws if it is not. TaskReceive returns null when nothing
 * is received. GetTaskType reads the TaskType attribute of a received task. Failures are rethrown
 * as general exceptions that carry the inner message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Xml.Linq;
using System.Data.SqlClient;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Database;

namespace MelsaRia.X9SQL
{
  public class X9TaskQueue
  {
    #region Constants

    public const string TaskElement = "Task";
    public const string TaskAttribute_TaskType = "TaskType";

    #endregion

    #region Task Queue Functions

    public static void TaskSend(String _DBConnection, XElement _xTask, EQueueType eQueue = EQueueType.ExportQueue)
    {
      // Each send makes this extra database call first, so nothing is queued while the broker
      // reports disabled.
      if (IsServiceBrokerEnabled(_DBConnection) == false)
      {
        throw new Exception("Cannot queue task. Server broker is disabled.");
      }

      // The enum's integer value picks the queue; a false result becomes an exception that
      // includes the whole task XML.
      if (!DbTaskQueue.TaskSend(DbCommon.GetOptions(_DBConnection), _xTask.ToString(), (int)eQueue))
        throw new Exception("Error sending task. " + _xTask.ToString());
    }

    /// <summary>
    /// Receive a message from the task queue.
    /// </summary>
    /// <param name="_DBConnection">The database connection.</param>
    /// <param name="eQueue">The ExportQueue or ImportQueue. Use the enum EQueueType.</param>
    /// <returns></returns>
    public static XElement TaskReceive(String _DBConnection, EQueueType eQueue = EQueueType.ExportQueue)
    {
      XElement retXml = null;

      string res = DbTaskQueue.TaskReceive(DbCommon.GetOptions(_DBConnection), (int)eQueue);
      // A null or empty result means no message, so null is returned without parsing.
      if (!string.IsNullOrEmpty(res))
        retXml = XElement.Parse(res);

      return retXml;
    }

 public static String GetTaskType(XElement _xTask)
    {
      if (_xTask == null)
        return null;
      
      XAttribute xAttribute = _xTask.Attribute(TaskAttribute_TaskType);
      if (xAttribute == null)
        return null;

      return xAttribute.Value;
    }

    #endregion

    #region Service Broker

    public static Boolean IsServiceBrokerEnabled(String _DBConnection)
    {
      // Comparing with true means that only a true result counts as enabled.
      return (DbCommon.ExecuteFunctionAsBool(DbCommon.GetOptions(_DBConnection), "_fnIsServiceBrokerEnabled") == true);
    }

    public static void EnableServiceBroker(String _DBConnection)
    {
      try
      {
        SqlOptions options = DbCommon.GetOptions(_DBConnection);
        // The timeout is changed only on this call's own options instance.
        options.CommandTimeout = 15;
        DbCommon.ExecuteStoredProc(options, "_EnableServiceBroker");
      }
      catch (Exception ex)
      {
        throw new Exception("Unable to enable the service broker. " + ex.Message);
      }
    }

    public static void DisconnectUsers(String _DBConnection)
    {
      try
      {
        DbCommon.ExecuteStoredProc(DbCommon.GetOptions(_DBConnection), "_DisconnectUsers");
      }
      catch (Exception ex)
      {
        throw new Exception("Unable to disconnect database users. " + ex.Message);
      }
    }

  #endregion
}
}
