/*
 * Stand-in for the report engine's Variant (Ixrevo.Reporting), which the designer server calls:
 * one value of any plain type (null, boolean, integer, float, currency, date, string) with the
 * conversions the callers use.
 */
using System.Data;
using System.Globalization;
using Newtonsoft.Json;

namespace Ixrevo.Reporting;

public enum VariantType { Null, Boolean, Int16, Int32, Int64, Float64, Currency, Date, String, Object }

[JsonConverter(typeof(VariantJsonConverter))]
public readonly struct Variant
{
    private readonly object _value;
    private Variant(object value) => _value = value is DBNull ? null : value;

    public bool IsNull => _value == null;

    public VariantType VarType => _value switch
    {
        null => VariantType.Null,
        bool => VariantType.Boolean,
        short or byte or sbyte => VariantType.Int16,
        int or ushort => VariantType.Int32,
        long or uint or ulong => VariantType.Int64,
        double or float => VariantType.Float64,
        decimal => VariantType.Currency,
        DateTime => VariantType.Date,
        string => VariantType.String,
        _ => VariantType.Object
    };

    public bool IsInteger() => VarType is VariantType.Int16 or VariantType.Int32 or VariantType.Int64;
    public bool IsNumber() => IsInteger() || VarType is VariantType.Float64 or VariantType.Currency;

    public object AsObject() => _value;
    public string AsString => ToString();
    public double AsDouble => Convert.ToDouble(_value ?? 0, CultureInfo.InvariantCulture);

    public DbType GetDbType() => VarType switch
    {
        VariantType.Boolean => DbType.Boolean,
        VariantType.Int16 => DbType.Int16,
        VariantType.Int32 => DbType.Int32,
        VariantType.Int64 => DbType.Int64,
        VariantType.Float64 => DbType.Double,
        VariantType.Currency => DbType.Decimal,
        VariantType.Date => DbType.DateTime,
        VariantType.String => DbType.String,
        _ => DbType.Object
    };

    public static Variant VariantFromObject(object value) => new(value);

    public override string ToString() => _value switch
    {
        null => "",
        DateTime d => d.TimeOfDay == TimeSpan.Zero ? d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        _ => _value.ToString()
    };

    public static implicit operator Variant(bool v) => new(v);
    public static implicit operator Variant(int v) => new(v);
    public static implicit operator Variant(long v) => new(v);
    public static implicit operator Variant(double v) => new(v);
    public static implicit operator Variant(decimal v) => new(v);
    public static implicit operator Variant(DateTime v) => new(v);
    public static implicit operator Variant(string v) => new(v);
    public static explicit operator bool(Variant v) => Convert.ToBoolean(v._value, CultureInfo.InvariantCulture);
    public static explicit operator int(Variant v) => Convert.ToInt32(v._value, CultureInfo.InvariantCulture);
    public static explicit operator long(Variant v) => Convert.ToInt64(v._value, CultureInfo.InvariantCulture);
    public static explicit operator double(Variant v) => Convert.ToDouble(v._value, CultureInfo.InvariantCulture);
    public static explicit operator DateTime(Variant v) => Convert.ToDateTime(v._value, CultureInfo.InvariantCulture);
}

/// Writes a Variant as its plain JSON value and reads it back with the JSON value's own type.
public sealed class VariantJsonConverter : JsonConverter<Variant>
{
    public override void WriteJson(JsonWriter writer, Variant value, JsonSerializer serializer) => writer.WriteValue(value.AsObject());

    public override Variant ReadJson(JsonReader reader, Type objectType, Variant existingValue, bool hasExistingValue, JsonSerializer serializer)
        => Variant.VariantFromObject(reader.Value is DateTimeOffset o ? o.DateTime : reader.Value);
}

/// The DbType a command parameter gets for a value: the value's own type decides when the declared
/// one says nothing (a null value is sent as a string).
public static class ParameterDbType
{
    public static DbType For(IDbCommand command, DbType declared, object value)
    {
        if (declared != DbType.Object)
            return declared;
        return value == null ? DbType.String : Variant.VariantFromObject(value).GetDbType();
    }
}
