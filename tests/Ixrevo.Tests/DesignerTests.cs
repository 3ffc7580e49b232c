/*
 * Exercises the designer endpoints against the shipped fishes_by_category sample report and the
 * SQLite sample database. xUnit makes a new class instance for each test, so each test gets its
 * own ServerFactory and data folder, and InitializeAsync completes setup and caches the sample
 * report in _report. Requests that carry a report send a DeepClone of it, because a JsonNode can
 * belong to only one parent and the cached copy must stay unchanged between calls. Post parses
 * whatever body comes back whatever its status, so failures are checked through ErrorMessage or
 * error properties instead of status codes.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using static Ixrevo.Tests.ServerFactory;

namespace Ixrevo.Tests;

/// The designer API of 005 on the shipped sample reports and the SQLite Sample DB.
public sealed class DesignerTests : IAsyncLifetime
{
    /// <summary>
    /// Report names are the alias followed by the path inside that alias's folder.
    /// </summary>
    private const string Fishes = "INFORMES/Ejemplos/fishes_by_category.rep";
    private readonly ServerFactory _server = new();
    private HttpClient _admin = null!;
    private JsonNode _report = null!;

    public async Task InitializeAsync()
    {
        _admin = await _server.AdminAsync();
        // Only the Report node is kept, which is the shape With and the other requests send back.
        _report = (await Read(new { operation = "ReadReport", reportName = Fishes }))["Report"]!;
    }

    public Task DisposeAsync()
    {
        _server.Dispose();
        return Task.CompletedTask;
    }

    private async Task<JsonNode> Post(string action, object body)
        => JsonNode.Parse(await (await _admin.PostAsync("/api/designer/" + action,
            new StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json"))).Content.ReadAsStringAsync())!;

    private Task<JsonNode> Read(object body) => Post("ReadReport", body);

    /// <summary>
    /// Sends the cached report inline with an operation, an expression and an optional dataset, so
    /// these operations work on the report without saving it.
    /// </summary>
    private object With(string operation, string expression, string? datasetName = null)
        => new { operation, expression, datasetName, report = _report.DeepClone() };

    [Fact]
    public async Task StoredReportIsSavedWithItsETagAndAStaleOneIsRefused()
    {
        var read = await Read(new { operation = "ReadReport", reportName = Fishes });
        Assert.Equal("CATEGORY", (string?)read["Report"]!["Params"]![0]!["Alias"]);
        var eTag = (string?)read["ETag"];
        // The first save with the ETag just read is accepted, and the accepted save changes the
        // stored ETag.
        var saved = await Post("WriteReport", new { reportName = Fishes, report = _report.DeepClone(), properties = new[] { new { name = "eTag", value = eTag } } });
        Assert.Null((string?)saved["ErrorMessage"]);
        // Repeating the old ETag is refused with the "modified by someone else" message.
        var stale = await Post("WriteReport", new { reportName = Fishes, report = _report.DeepClone(), properties = new[] { new { name = "eTag", value = eTag } } });
        Assert.Contains("modified by someone else", (string?)stale["ErrorMessage"]);
        // ReadReport with neither a reportName nor a base64 report gives an error message.
        Assert.Contains("reportName or a base64", (string?)(await Read(new { operation = "ReadReport" }))["ErrorMessage"]);
    }

    [Fact]
    public async Task ReportsAreDuplicatedImportedAndSubreportsExportedAndImported()
    {
        Assert.Null((string?)(await Read(new { operation = "Duplicate", reportName = Fishes, expression = "INFORMES/copias/a.rep" }))["ErrorMessage"]);
        // The exported report comes back as a string in EvaluateResult.Value, the form ImportName
        // takes as its expression.
        var exported = (string?)(await Read(new { operation = "ExportReport", reportName = "INFORMES/copias/a.rep" }))["EvaluateResult"]!["Value"];
        Assert.Null((string?)(await Read(new { operation = "ImportName", reportName = "INFORMES/copias/b.rep", expression = exported }))["ErrorMessage"]);
        Assert.True(File.Exists(Path.Combine(_server.DataPath, "informes", "copias", "b.rep")));
        // Duplicating onto a.rep, which now exists, gets the same refusal as a stale save.
        Assert.Contains("modified by someone else", (string?)(await Read(new { operation = "Duplicate", reportName = Fishes, expression = "INFORMES/copias/a.rep" }))["ErrorMessage"]);

        // The expression "0" picks the first subreport by index.
        var sub = (string?)(await Read(With("ExportSubReport", "0")))["EvaluateResult"]!["Value"];
        var imported = await Read(new { operation = "ImportEmpty", expression = sub });
        Assert.Equal("Fishes of a category", (string?)imported["Report"]!["SubReports"]![0]!["Name"]);
        Assert.Equal("SAMPLES", (string?)imported["Report"]!["DatabaseInfo"]![0]!["Alias"]);
        // Import adds the exported subreport to the cached report's existing one, which gives 2.
        Assert.Equal(2, (await Read(With("Import", sub)))["Report"]!["SubReports"]!.AsArray().Count);
    }

    [Fact]
    public async Task RunGivesThePdfOfTheSampleRows()
    {
        var result = (await Post("ExecuteReport", new { reportName = Fishes }))["Result"]!;
        // The sample rows fit on a single page.
        Assert.Equal(1, (int)result["PageCount"]!);
        var pdf = Convert.FromBase64String((string)result["Base64Pdf"]!);
        // The decoded bytes must start with the PDF signature "%PDF-".
        Assert.StartsWith("%PDF-", Encoding.ASCII.GetString(pdf, 0, 5));
        var missing = await Post("ExecuteReport", new { reportName = "INFORMES/none.rep" });
        Assert.Contains("does not exist", (string?)missing["ErrorMessage"]);
    }

    [Fact]
    public async Task ExpressionHelpEvaluateAndSyntaxCheckKnowTheDatasetColumns()
    {
        var help = (await Read(With("ReadFunctionsColumns", "")))["Functions"]!.AsArray();
        // Dataset columns appear qualified by dataset name, with their type as the hint, next to
        // built-in functions such as IIF.
        Assert.Contains(help, f => (string?)f!["Name"] == "FISHES.COMMON_NAME" && (string?)f["Hint"] == "string");
        Assert.Contains(help, f => (string?)f!["Name"] == "IIF");
        var evaluated = (await Read(With("Evaluate", "FISHES.COMMON_NAME + ' ' + CATEGORY")))["EvaluateResult"]!;
        // "Bat Ray Shark" joins the first fish row's name with the report's CATEGORY parameter
        // value.
        Assert.Equal("Bat Ray Shark", (string?)evaluated["Value"]);
        Assert.True((bool)(await Read(With("CheckSyntax", "FISHES.LENGTH_CM * 2")))["SyntaxCheck"]!["Valid"]!);
        var invalid = (await Read(With("CheckSyntax", "FISHES.LENGTH_CM * ")))["SyntaxCheck"]!;
        Assert.False((bool)invalid["Valid"]!);
        // An incomplete expression is invalid and reports the position where parsing failed.
        Assert.NotNull((int?)invalid["Position"]);
    }

    [Fact]
    public async Task DatasetPreviewAndTableColumnsComeFromTheSampleDb()
    {
        // @CATEGORY is bound to the report parameter, so only the two fish of that category come
        // back, ordered by name.
        var preview = (await Read(With("ReadDataset", "SELECT COMMON_NAME FROM FISHES WHERE CATEGORY = @CATEGORY ORDER BY 1", "FISHES")))["DataSets"]![0]!;
        Assert.Equal(["Bat Ray", "Nurse Shark"], preview["Rows"]!.AsArray().Select(r => (string?)r!["Values"]![0]));
        var tables = (await Read(With("ReadAllTableColumns", "")))["DataSets"]!.AsArray();
        Assert.Contains(tables.Single(t => (string?)t!["Name"] == "FISHES")!["Columns"]!.AsArray(), c => (string?)c!["Name"] == "GRAPHIC");
    }

    [Fact]
    public async Task SqlSchemaComesFromTheSchemaFileAndLive()
    {
        var file = await Json(await _admin.GetAsync("/api/designer/SqlSchema?alias=SAMPLES"));
        // Without refresh the schema is read from the schema file, including each table's context
        // text.
        Assert.Equal("One row per fish species.", file.GetProperty("schemaTables")[0].GetProperty("context").GetString());
        sqlite("CREATE TABLE PONDS (ID INTEGER PRIMARY KEY, FISH INTEGER REFERENCES FISHES(SPECIES_NO))");
        // refresh=true reads the live database, so the newly created PONDS table and its foreign
        // key appear. The FISHES context still comes from the file.
        var live = await Json(await _admin.GetAsync("/api/designer/SqlSchema?alias=SAMPLES&refresh=true"));
        var tables = live.GetProperty("schemaTables").EnumerateArray().ToDictionary(t => t.GetProperty("name").GetString()!);
        Assert.Equal("FISHES", tables["PONDS"].GetProperty("foreignKeys")[0].GetProperty("targetTable").GetString());
        Assert.Equal("One row per fish species.", tables["FISHES"].GetProperty("context").GetString());
        Assert.Equal(HttpStatusCode.BadRequest, (await _admin.GetAsync("/api/designer/SqlSchema?alias=")).StatusCode);

        void sqlite(string sql)
        {
            // Pooling=False closes the database file as soon as the connection is disposed.
            using var connection = new Microsoft.Data.Sqlite.SqliteConnection("Data Source=" + Path.Combine(_server.DataPath, "ejemplos", "samples.db") + ";Pooling=False");
            connection.Open();
            using var command = connection.CreateCommand();
            command.CommandText = sql;
            command.ExecuteNonQuery();
        }
    }

    [Fact]
    public async Task AiContextSqlColumnsAndXmlConversions()
    {
        var context = await Post("AiContext", new { report = _report.DeepClone() });
        // The AI context lists each dataset column with its type, so the picture column appears as
        // a blob.
        Assert.Contains("GRAPHIC:blob", context["expressionContext"]!["datasetColumnsBlocks"]![0]!.ToString());

        var xml = (string)(await Post("ToXml", new { report = _report.DeepClone() }))["xml"]!;
        Assert.StartsWith("<Report", xml);
        // Converting to XML and back gives a report identical to the original.
        Assert.True(JsonNode.DeepEquals(_report, (await Post("FromXml", new { xml }))["report"]));
        // A statement that is not a query is refused, and the error names the DELETE.
        var refused = await Post("SqlColumns", new { xml, databaseAlias = "SAMPLES", sql = "DELETE FROM FISHES" });
        Assert.Contains("DELETE", (string?)refused["error"]);
        var columns = (await Post("SqlColumns", new { xml, databaseAlias = "SAMPLES", sql = "SELECT COMMON_NAME, GRAPHIC FROM FISHES" }))["columns"]!.AsArray();
        // Column types are reported as .NET type names, with the blob column as a byte array.
        Assert.Equal(["COMMON_NAME:System.String", "GRAPHIC:System.Byte[]"], columns.Select(c => (string?)c!["name"] + ":" + (string?)c["dataType"]));
    }
}
