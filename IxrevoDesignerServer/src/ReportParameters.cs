/*
 * Turns a report's user-visible parameters into descriptions for a browser dialog, and writes the
 * values the dialog sends back into them. Describe, Apply and ApplyDefaults each call
 * UpdateInitialValues first. They then run PrepareOptions, so option lists and default selections
 * are in place before values are read or checked. Apply looks each sent name up among the visible
 * parameters, converts the JSON value by parameter type in Assign, and then lets the report check
 * its restrictions. Every refusal is a ParameterException naming the parameter and the kind of
 * problem. ToJsonValue converts the other way, and the date and time formats it writes are among
 * those Assign accepts.
 */
using System.Globalization;
using System.Text.Json;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>Reading, describing and filling the parameters of a report.</summary>
public static class ReportParameters
{
    /// <summary>
    /// Free text types are the ones a caller may change only when canEditFreeText is set: Describe
    /// marks them not editable otherwise, and Apply refuses them.
    /// </summary>
    private static bool IsFreeText(ParamType type)
    {
        return type is ParamType.Instruction or
            ParamType.FreeTextList or
            ParamType.FreeTextInteger or
            ParamType.FreeTextImageFile;
    }

    /// <summary>Whether a parameter type has a list of options.</summary>
    private static bool HasOptions(ParamType type)
    {
        // Only for these types are Items and Values paired into options, and only these get their
        // options filled by PrepareOptions.
        return type is ParamType.FixedList or ParamType.Lookup or ParamType.SelectionList;
    }

    /// <summary>The visible parameters of a report, with its current values and options.</summary>
    public static IReadOnlyList<ParameterDescription> Describe(Report report, bool canEditFreeText)
    {
        report.UpdateInitialValues();
        var description = new List<ParameterDescription>();
        foreach (var param in report.Params)
        {
            // Hidden parameters are left out entirely, and Apply treats their names as unknown.
            if (!param.UserVisible)
                continue;
            // Options must be filled before Value is read below, because a list value is looked up
            // by index in Values.
            PrepareOptions(param);
            var free = IsFreeText(param.ParamType);
            // With Values ["A","B","C"] and Value 1 the dialog gets "B"; a non-integer or
            // out-of-range Value goes through ToJsonValue unchanged. A selection list sends no
            // Value, only Selected. Options pairs Items, the shown text, with Values by position,
            // and Zip stops at the shorter list. Editable is false for any read-only parameter,
            // and for free text unless canEditFreeText is true.
            description.Add(new ParameterDescription
            {
                Name = param.Alias,
                Type = (int)param.ParamType,
                TypeName = param.ParamType.ToString(),
                Description = param.Description ?? "",
                Hint = param.Hint ?? "",
                ErrorMessage = param.ErrorMessage ?? "",
                Value = param.ParamType switch
                {
                    ParamType.SelectionList => null,
                    // «Firstchoice» is the index of the chosen option
                    ParamType.FixedList or ParamType.Lookup
                        when param.Value.IsInteger() && (int)param.Value >= 0 && (int)param.Value < param.Values.Count =>
                        param.Values[(int)param.Value],
                    _ => ToJsonValue(param.Value, param.ParamType)
                },
                AllowNulls = param.AllowNulls,
                ReadOnly = param.IsReadOnly,
                FreeText = free,
                Editable = !param.IsReadOnly && (!free || canEditFreeText),
                Options = HasOptions(param.ParamType)
                    ? param.Items.Cast<string>().Zip(param.Values.Cast<string>(), (text, value) =>
                        new ParameterOption(text, value)).ToList()
                    : new List<ParameterOption>(),
                Selected = param.ParamType == ParamType.SelectionList
                    ? param.Selected.Cast<string>().ToList()
                    : new List<string>(),
                HasSearch = !string.IsNullOrEmpty(param.SearchDataset)
            });
        }
        return description;
    }

    /// <summary>
    /// Sets the requested parameters; an unknown one is an error, a free text one is
    /// too unless it is being edited, and the result has to satisfy the restrictions.
    /// </summary>
    public static void Apply(Report report, IReadOnlyDictionary<string, JsonElement> values, bool canEditFreeText)
    {
        // Prepared as in Describe, so the sent values are checked against the same options the
        // dialog listed.
        report.UpdateInitialValues();
        // Names match without regard to case, and only visible parameters can be reached.
        var params_ = new Dictionary<string, Param>(StringComparer.OrdinalIgnoreCase);
        foreach (var param in report.Params)
        {
            if (!param.UserVisible)
                continue;
            params_[param.Alias] = param;
            PrepareOptions(param);
        }
        // A null dictionary applies nothing but still runs the restriction check below. Values are
        // applied in the order given, and the first refusal stops the loop with an exception.
        foreach (var (name, value) in values ?? new Dictionary<string, JsonElement>())
        {
            if (!params_.TryGetValue(name, out var param))
                throw new ParameterException(name, ParameterProblem.Unknown,
                    "The report has no parameter " + name + " to fill in.");
            // Read-only parameters, and free text ones the caller may not edit, are refused even
            // when the sent value equals the current one.
            if (param.IsReadOnly || (IsFreeText(param.ParamType) && !canEditFreeText))
                throw new ParameterException(param.Alias, ParameterProblem.NotEditable,
                    "The parameter " + param.Alias + " cannot be changed.");
            Assign(param, value);
        }
        // the restrictions evaluate the value between parameters and may change it
        var invalid = report.CheckParameters();
        // A non-empty result names the failing parameter. Its own ErrorMessage is used as the
        // message, and a generic one when that is blank or the name finds no parameter.
        if (invalid.Length > 0)
        {
            var wrong = report.Params[invalid];
            var message = wrong?.ErrorMessage;
            throw new ParameterException(invalid, ParameterProblem.Validation,
                string.IsNullOrWhiteSpace(message)
                    ? "The value of " + invalid + " is not valid."
                    : message);
        }
    }

    /// <summary>Sets every parameter to its own default, before rerunning a report.</summary>
    public static void ApplyDefaults(Report report)
    {
        report.UpdateInitialValues();
        // Every parameter is reset, hidden ones included, but only visible ones get their options
        // prepared.
        foreach (var param in report.Params)
        {
            if (param.UserVisible)
                PrepareOptions(param);
            // instructions take their value in the script; the rest takes
            // its list value as the last value
            if (param.ParamType != ParamType.Instruction)
                param.LastValue = param.ListValue;
        }
    }

    /// <summary>Fills the options of a choice parameter, and selects them all when it has none selected.</summary>
    private static void PrepareOptions(Param p)
    {
        if (!HasOptions(p.ParamType))
            return;
        // only a parameter with a lookup dataset is filled from the database here
        if (!string.IsNullOrEmpty(p.LookupDataset))
            p.UpdateLookupValues();
        // This runs on every Describe, Apply and ApplyDefaults, so a selection that Assign cleared
        // comes back as all options on the next call.
        if (p.ParamType == ParamType.SelectionList && p.Selected.Count == 0)
            p.SelectAllValues();
    }

    /// <summary>
    /// Converts one JSON value to the parameter's type and stores it. It throws a
    /// ParameterException when the value is empty and nulls are not allowed, has the wrong kind, or
    /// is not among the options.
    /// </summary>
    private static void Assign(Param p, JsonElement value)
    {
        // An empty string counts as no value for every type except String, so "" clears a date or
        // number but is stored as is for a string parameter.
        if (value.ValueKind is JsonValueKind.Undefined or JsonValueKind.Null
            || (value.ValueKind == JsonValueKind.String && value.GetString()!.Length == 0 && p.ParamType != ParamType.String))
        {
            if (!p.AllowNulls)
                throw new ParameterException(p.Alias, ParameterProblem.Required,
                    "The parameter " + p.Alias + " cannot be empty.");
            // Clearing a selection list empties Selected and leaves Value alone.
            if (p.ParamType == ParamType.SelectionList)
                p.Selected.Clear();
            else
                p.Value = default;
            return;
        }
        switch (p.ParamType)
        {
            case ParamType.SelectionList:
                if (value.ValueKind != JsonValueKind.Array)
                    throw WrongType(p, "a list of values");
                var picked = new List<string>();
                foreach (var entry in value.EnumerateArray())
                {
                    // A string entry is matched as its text and any other entry as its raw JSON
                    // text, so 3 and "3" both match the option "3". A repeat is kept once, in
                    // first-seen order.
                    var text = entry.ValueKind == JsonValueKind.String
                        ? entry.GetString()!
                        : entry.GetRawText();
                    if (p.Values.IndexOf(text) < 0)
                        throw new ParameterException(p.Alias, ParameterProblem.NotAnOption,
                            "«" + text + "» is not one of the options of " + p.Alias + ".");
                    if (!picked.Contains(text))
                        picked.Add(text);
                }
                // An empty array reaches this point, because only null, undefined or an empty
                // string takes the empty path above.
                if (picked.Count == 0 && !p.AllowNulls)
                    throw new ParameterException(p.Alias, ParameterProblem.Required,
                        "Choose at least one option of " + p.Alias + ".");
                // Selected is replaced only after every entry has been checked, so a bad entry
                // leaves the old selection intact.
                p.Selected.Clear();
                foreach (var item in picked)
                    p.Selected.Add(item);
                break;
            case ParamType.FixedList:
            case ParamType.Lookup:
                // the value is given as the text of the option
                var option = value.ValueKind == JsonValueKind.String
                    ? value.GetString()!
                    : value.GetRawText();
                if (p.Values.IndexOf(option) < 0)
                    throw new ParameterException(p.Alias, ParameterProblem.NotAnOption,
                        "«" + option + "» is not one of the options of " + p.Alias + ".");
                // The option value itself is stored. Describe turns only an integer Value into an
                // option by index, so this string goes back through ToJsonValue.
                p.Value = option;
                break;
            case ParamType.Integer:
                // Takes a JSON number that fits a long, or a string such as "-42" parsed with the
                // invariant culture; both 4.5 and "4.5" are refused.
                if (value.ValueKind == JsonValueKind.Number && value.TryGetInt64(out var integer))
                    p.Value = integer;
                else if (value.ValueKind == JsonValueKind.String && long.TryParse(value.GetString(),
                             NumberStyles.Integer, CultureInfo.InvariantCulture, out integer))
                    p.Value = integer;
                else
                    throw WrongType(p, "a whole number");
                break;
            case ParamType.Float:
                // Parsed as decimal and then stored as a double.
                if (TryDecimal(value, out var real))
                    p.Value = (double)real;
                else
                    throw WrongType(p, "a number");
                break;
            case ParamType.Currency:
                // Passed on as decimal, without a conversion through double.
                if (TryDecimal(value, out var money))
                    p.Value = money;
                else
                    throw WrongType(p, "an amount");
                break;
            case ParamType.Boolean:
                // bool.TryParse takes "true" or "False" in any letter case, but not 1 or 0.
                if (value.ValueKind is JsonValueKind.True or JsonValueKind.False)
                    p.Value = value.GetBoolean();
                else if (value.ValueKind == JsonValueKind.String && bool.TryParse(value.GetString(), out var boolean))
                    p.Value = boolean;
                else
                    throw WrongType(p, "true or false");
                break;
            case ParamType.Date:
                // Only a JSON string in exact yyyy-MM-dd form is accepted.
                if (TryDate(value, new[] { "yyyy-MM-dd" }, out var date))
                    p.Value = date.Date;
                else
                    throw WrongType(p, "a date (yyyy-MM-dd)");
                break;
            case ParamType.Time:
                // The time of day is placed on a fixed base date, so every time parameter carries
                // the same date part; text with or without seconds is accepted.
                if (TryDate(value, new[] { "HH:mm:ss", "HH:mm" }, out var time))
                    p.Value = new DateTime(1899, 12, 30).Add(time.TimeOfDay);
                else
                    throw WrongType(p, "a time (HH:mm)");
                break;
            case ParamType.DateTime:
                // Both the T and the space separator are accepted, and a bare date gives midnight.
                if (TryDate(value, new[] { "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd" }, out var moment))
                    p.Value = moment;
                else
                    throw WrongType(p, "a date and time (yyyy-MM-ddTHH:mm)");
                break;
            default:
                // Strings, free text and other types take a string as is, or the raw JSON of any
                // other kind, so true arrives as the text true and an array as its JSON.
                p.Value = value.ValueKind == JsonValueKind.String
                    ? value.GetString()!
                    : value.GetRawText();
                break;
        }
    }

    private static ParameterException WrongType(Param p, string expected)
    {
        return new ParameterException(p.Alias, ParameterProblem.WrongType,
            "The parameter " + p.Alias + " needs " + expected + ".");
    }

    /// <summary>
    /// A JSON number must fit a decimal. For any kind but number or string, result is zero and the
    /// call fails.
    /// </summary>
    private static bool TryDecimal(JsonElement value, out decimal result)
    {
        if (value.ValueKind == JsonValueKind.Number)
            return value.TryGetDecimal(out result);
        result = 0;
        return value.ValueKind == JsonValueKind.String
            && decimal.TryParse(value.GetString(), NumberStyles.Number, CultureInfo.InvariantCulture, out result);
    }

    /// <summary>
    /// Reads only JSON strings in one of the given exact formats under the invariant culture; any
    /// other kind fails without parsing.
    /// </summary>
    private static bool TryDate(JsonElement value, string[] formats, out DateTime result)
    {
        result = default;
        return value.ValueKind == JsonValueKind.String
            && DateTime.TryParseExact(value.GetString(), formats, CultureInfo.InvariantCulture,
                DateTimeStyles.None, out result);
    }

    /// <summary>A value in a form the browser shows and sends back: a number, a boolean or a string.</summary>
    private static object? ToJsonValue(Variant value, ParamType type)
    {
        if (value.IsNull)
            return null;
        switch (value.VarType)
        {
            case VariantType.Boolean:
                return (bool)value;
            case VariantType.Int16:
            case VariantType.Int32:
            case VariantType.Int64:
                // Integers of every width go out as long, which Assign reads back with
                // TryGetInt64.
                return Convert.ToInt64(value.AsObject(), CultureInfo.InvariantCulture);
            case VariantType.Float64:
                return (double)value;
            case VariantType.Currency:
                // Currency goes out as decimal, so the browser gets the amount without a
                // conversion through double.
                return Convert.ToDecimal(value.AsObject(), CultureInfo.InvariantCulture);
            case VariantType.Date:
                // a date parameter is sent back as a date and not as a date and time
                var moment = (DateTime)value;
                // A Time value keeps only its clock part, so the base date set in Assign never
                // reaches the browser.
                return type switch
                {
                    ParamType.Time => moment.ToString("HH:mm:ss", CultureInfo.InvariantCulture),
                    ParamType.DateTime => moment.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                    _ => moment.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                };
            default:
                // Any other variant kind goes out as its string form.
                return value.AsString;
        }
    }
}
