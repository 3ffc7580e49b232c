/*
 * Tears down a finished run's dataset and database connections, and reads an open dataset for
 * browsing. DisconnectAll is the cleanup step after every report run. Columns and Rows both read
 * the same DataInfo's Data. Rows moves that dataset forward as it reads, so a second call
 * continues where the first stopped.
 */
using System.Data;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Releases the connections a report run holds, and reads a dataset's
/// columns and rows for browsing.
/// </summary>
public static class ReportConnections
{
    public static void DisconnectAll(Report report)
    {
        // Datasets are disconnected before database connections. Each failure is swallowed, so one
        // failing connection never keeps the rest open.
        foreach (var dinfo in report.DataInfo)
        {
            try
            {
                dinfo.DisConnect();
            }
            catch
            {
            }
        }
        foreach (var dbinfo in report.DatabaseInfo)
        {
            try
            {
                dbinfo.DisConnect();
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// The dataset's columns (name, CLR type name).
    /// </summary>
    public static IReadOnlyList<(string Name, string Type)> Columns(DataInfo dinfo)
    {
        var dataset = dinfo.Data;
        if (dataset is null)
        {
            return Array.Empty<(string, string)>();
        }

        // Type names come from Type.ToString, which gives the full name, such as System.Int32.
        return dataset.Columns.Cast<DataColumn>()
            .Select(c => (c.ColumnName, c.DataType.ToString()))
            .ToList();
    }

    /// <summary>
    /// Rows from the dataset's current position onward, DBNull read as null.
    /// Stops at maxRows.
    /// </summary>
    public static List<List<object?>> Rows(DataInfo dinfo, int maxRows)
    {
        var result = new List<List<object?>>();
        var dataset = dinfo.Data;
        if (dataset is null)
        {
            return result;
        }

        var columns = dataset.Columns.Cast<DataColumn>().ToList();
        // A maxRows of zero or less returns an empty list without moving the dataset.
        while (!dataset.Eof && result.Count < maxRows)
        {
            var row = dataset.CurrentRow;
            if (row is null)
            {
                break;
            }

            var values = new List<object?>(columns.Count);
            for (var i = 0; i < columns.Count; i++)
            {
                var name = columns[i].ColumnName;
                // A column is read by name when the current row's table has it, else by position,
                // else as null. For example, column A missing from a row table of two columns is
                // read as row[0].
                var value = row.Table.Columns.Contains(name) ? row[name] : i < row.Table.Columns.Count ? row[i] : null;
                values.Add(value is DBNull ? null : value);
            }
            result.Add(values);

            if (!dataset.Next())
            {
                break;
            }
        }

        return result;
    }
}
