/*
 * Stand-in for the report engine's document formats (Ixrevo.Reporting.Design.Json:
 * ReportBatchJsonAdapter, ReportDocumentFormat). A report is saved as JSON, or as the native XML,
 * which holds the same tree element by element with each value's JSON type, so both forms convert
 * into each other without loss.
 */
using System.Globalization;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Ixrevo.Reporting.Design.Json;

public enum ReportDocumentFormat { NativeXml, Json }

public class ReportBatchJsonAdapter
{
    /// The settings reports travel with, in documents and in the designer's requests.
    public static readonly JsonSerializerSettings ReportJsonSettings = new()
    {
        DateParseHandling = DateParseHandling.DateTime,
        DateTimeZoneHandling = DateTimeZoneHandling.RoundtripKind,
        MissingMemberHandling = MissingMemberHandling.Ignore,
        Converters = { new Newtonsoft.Json.Converters.StringEnumConverter() },
    };

    public string SerializeReport(Report report, ReportDocumentFormat format)
    {
        var json = JsonConvert.SerializeObject(report, ReportJsonSettings);
        if (format == ReportDocumentFormat.Json)
            return json;
        var root = ToXml("Report", JToken.Parse(json));
        root.SetAttributeValue("version", "1");
        return new XDocument(root).ToString();
    }

    public Report DeserializeReport(string text, ReportDocumentFormat format)
    {
        var json = format == ReportDocumentFormat.Json ? text : FromXml(XElement.Parse(text)).ToString(Formatting.None);
        var report = JsonConvert.DeserializeObject<Report>(json, ReportJsonSettings) ?? throw new ReportException("The report document is empty");
        report.UpdateReferences();
        return report;
    }

    private static XElement ToXml(string name, JToken token) => token switch
    {
        JObject o => new XElement(name, o.Count == 0 ? new XAttribute("type", "object") : null,
            o.Properties().Select(p => ToXml(p.Name, p.Value))),
        JArray a => new XElement(name, new XAttribute("type", "array"), a.Select(item => ToXml("item", item))),
        JValue { Type: JTokenType.Null } => new XElement(name, new XAttribute("type", "null")),
        JValue { Type: JTokenType.String } v => new XElement(name, (string)v),
        JValue { Type: JTokenType.Date } v => new XElement(name, new XAttribute("type", "date"), ((DateTime)v).ToString("o", CultureInfo.InvariantCulture)),
        JValue v => new XElement(name, new XAttribute("type", v.Type.ToString().ToLowerInvariant()), Convert.ToString(v.Value, CultureInfo.InvariantCulture)?.ToLowerInvariant()),
        _ => throw new ReportException("Unexpected report content " + token.Type)
    };

    private static JToken FromXml(XElement element) => (string)element.Attribute("type") switch
    {
        "array" => new JArray(element.Elements().Select(FromXml)),
        "null" => JValue.CreateNull(),
        "date" => new JValue(DateTime.Parse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)),
        "integer" => new JValue(long.Parse(element.Value, CultureInfo.InvariantCulture)),
        "float" => new JValue(double.Parse(element.Value, CultureInfo.InvariantCulture)),
        "boolean" => new JValue(element.Value == "true"),
        "object" => new JObject(),
        _ when element.HasElements => new JObject(element.Elements().Select(e => new JProperty(e.Name.LocalName, FromXml(e)))),
        _ => new JValue(element.Value)
    };
}
