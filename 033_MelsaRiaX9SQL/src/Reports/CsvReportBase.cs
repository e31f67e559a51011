using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Reports
{
  /// <summary>
  /// Base for reports written as comma-separated text rather than paged tables. Subclasses supply
  /// the ID, the columns and the query.
  /// </summary>
  public abstract class CsvReportBase : ReportBase
  {
    protected TextWriter Writer { get; private set; }
    protected ExportOptions ExportOptions { get; private set; }
    private readonly List<ReportColumn> _dataColumns = new List<ReportColumn>();

    public override string GetReportFilename(ExportOptions exportOptions, string extension)
    {
      // Spaces and dots are stripped from the ID, so "DALSANO130.11" becomes
      // "DALSANO13011_20240131.14.05.09.csv"-shaped names; a timestamp to the second keeps names from
      // repeating between runs.
      return GetReportId().Replace(" ", null).Replace(".", null) + "_" + DateTime.Now.ToString("yyyyMMdd.HH.mm.ss") + "." + extension;
    }

    protected abstract string GetReportId();
    protected abstract void InitReport();
    protected abstract SqlCommand GetDataSqlCommand(SqlConnection connection);

    /// <summary>
    /// Failures are logged, not rethrown, so callers never see an exception from this method.
    /// </summary>
    public void GenerateReportWithLogging(ExportOptions exportOptions)
    {
      var dblog = new DBLogger("Report");

      try
      {
        dblog.Subject = GetReportId();
        dblog.AuditType = EAuditType.Export;

        var benchmark = new Benchmark();
        GenerateReport(exportOptions);

        dblog.Benchmark = benchmark.Duration;
        dblog.LogInformationMessage("Generated " + GetReportTitle());
      }
      catch (Exception ex)
      {
        // If building the message itself throws (for example the title), a generic message is
        // logged instead.
        try
        {
          dblog.LogErrorMessage(ex, "Error generating " + GetReportTitle());
        }
        catch(Exception ex1)
        {
          dblog.LogErrorMessage(ex1, "Error generating report.");
        }
        
      }
    }

    public override void GenerateReport(ExportOptions exportOptions, string filename = null)
    {
      ExportOptions = exportOptions;

      var workFolder = exportOptions.WorkFolder;
      var destFolder = String.IsNullOrWhiteSpace(exportOptions.ExportDestinationFolder)
        ? workFolder
        : exportOptions.ExportDestinationFolder;

      if(String.IsNullOrWhiteSpace(filename))
      {
        filename = GetReportFilename(exportOptions, "csv");
      }
      // The file is always built in the work folder first and only moved once complete, so the
      // destination never holds a partial file.
      var fullpathToCreate = Path.Combine(workFolder, filename);

      // Columns are added on every call, so the list is emptied first.
      _dataColumns.Clear();
      InitReport();

      var sqlOptions = DbCommon.GetOptions(X9Settings.ConnectionString);
      sqlOptions.WaitBetweenRetriesMs = 3000;

      try
      {
        Writer = File.CreateText(fullpathToCreate);

        using (var connection = new SqlConnection(sqlOptions.ConnectionString))
        {
          connection.Open();

          using (var command = GetDataSqlCommand(connection))
          {
            // Dates are only added when set, so the query must cope with the parameter being
            // absent.
            AddDateParameters(exportOptions, command);

            // Headers are written before the query runs, so an empty result still gives a file
            // with the header line.
            WriteColumnHeaders();

            using (var reader = command.ExecuteReaderWithRetry(sqlOptions))
            {
              while (reader.Read())
              {
                WriteDataRow(reader);
              }
            }
          }

          // The writer must be closed before the move, or the file would still be locked.
          Writer.Dispose();
          Writer = null;

          if (workFolder != destFolder)
          {
            axFile.MoveFile(
              fullpathToCreate,
              destFolder,
              X9Settings.CompleteFileSleepMs,
              X9Settings.CompleteFileTries,
              X9Settings.CompleteFileConfirmSleepMs,
              X9Settings.CompleteFileConfirmTries
              );
          }
        }
      }
      catch (Exception ex)
      {
        DbCommon.HandleException(ex, sqlOptions, "");
      }
      finally
      {
        // Cleans up the writer when an error came before the normal close.
        if (Writer != null)
        {
          Writer.Dispose();
          Writer = null;
        }
      }
    }

    protected ReportColumn AddDataColumn(string headerText, string fieldName, ReportColumnDataType dataType)
    {
      var newColumn = new ReportColumn(headerText, fieldName, dataType, 0);
      _dataColumns.Add(newColumn);
      return newColumn;
    }

    private void AddDateParameters(ExportOptions exportOptions, SqlCommand command)
    {
      if (exportOptions.StartDate.HasValue)
      {
        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", exportOptions.StartDate));
      }

      if (exportOptions.EndDate.HasValue)
      {
        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", exportOptions.EndDate));
      }
    }

    protected virtual void WriteColumnHeaders()
    {
      try
      {
        var first = true;
        // Headers use the same quoting as data, so a header with a comma or newline is quoted.
        foreach (var col in _dataColumns)
        {
          if (!first)
          {
            Writer.Write(",");
          }

          WriteString(col.HeaderText);

          first = false;
        }

        Writer.WriteLine();
      }
      catch (Exception ex)
      {
        throw new Exception("Error writing column headers", ex);
      }
    }

    protected virtual void WriteDataRow(IDataReader reader)
    {
      WriteDataRow(reader, _dataColumns);
    }

    private void WriteDataRow(IDataReader reader, List<ReportColumn> cols)
    {
      try
      {
        var first = true;
        foreach (var col in cols)
        {
          if (!first)
          {
            Writer.Write(",");
          }

          // Columns are read by field name; a name missing from the result throws and is wrapped
          // as a row error.
          var fieldValue = SanitizeField(col.FieldName, reader[col.FieldName]);

          switch (col.DataType)
          {
            case ReportColumnDataType.String:
              WriteString(fieldValue);
              break;

            case ReportColumnDataType.Currency:
              WriteCurrency(fieldValue, col.FormatString);
              break;

            case ReportColumnDataType.Integer:
              WriteInteger(fieldValue, col.FormatString);
              break;

            case ReportColumnDataType.Boolean:
              WriteBoolean(fieldValue, col.FormatString);
              break;

            case ReportColumnDataType.Date:
            case ReportColumnDataType.Time:
              WriteDate(fieldValue, col.FormatString);
              break;

            default:
              throw new NotImplementedException("Unknown column type.");
          }

          first = false;
        }

        Writer.WriteLine();
      }
      catch (Exception ex)
      {
        throw new Exception("Error writing data row.", ex);
      }
    }

    protected virtual void WriteString(object obj)
    {
      // Null, DBNull and blank values write nothing, leaving an empty cell between the commas.
      var value = obj != null && obj != DBNull.Value ? obj.ToString().Trim() : null;
      if (String.IsNullOrWhiteSpace(value))
      {
        return;
      }

      // Quotes are doubled first, then the value is wrapped if it holds a quote, newline or comma:
      // a"b becomes "a""b".
      value = value.Replace("\"", "\"\"");
      if (value.Contains("\"") || value.Contains("\n") || value.Contains("\r") || value.Contains(","))
      {
        value = "\"" + value + "\"";
      }

      Writer.Write(value);
    }

    protected virtual void WriteCurrency(object obj, string formatString)
    {
      if (obj == null || obj == DBNull.Value)
      {
        return;
      }

      var value = Convert.ToDecimal(obj);
      WriteString(value.ToString(formatString));
    }

    protected virtual void WriteInteger(object obj, string formatString)
    {
      if (obj == null || obj == DBNull.Value)
      {
        return;
      }

      var value = Convert.ToInt64(obj);
      WriteString(value.ToString(formatString));
    }

    protected virtual void WriteBoolean(object obj, string formatString)
    {
      if (obj == null || obj == DBNull.Value)
      {
        return;
      }

      var value = Convert.ToBoolean(obj) ? 1 : 0;
      WriteString(value.ToString(formatString));
    }

    protected virtual void WriteDate(object obj, string formatString)
    {
      if (obj == null || obj == DBNull.Value)
      {
        return;
      }

      // Direct cast, so the field must already be a DateTime.
      var value = (DateTime)obj;
      WriteString(value.ToString(formatString));
    }
  }
}
