/*
 * Models for sending a dataset to the client: its name, its columns with a type name, and optional
 * rows that each hold one list of values.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public class DataSetColumn
{
    public string? DbType { get; set; }
    public string? Name { get; set; }
}

public class DataSetRow
{
    public List<object?> Values { get; set; } = new();
}

public class DataSetInformation
{
    public string? Name { get; set; }
    public List<DataSetColumn> Columns { get; set; } = new();
    public List<DataSetRow>? Rows { get; set; }
}
