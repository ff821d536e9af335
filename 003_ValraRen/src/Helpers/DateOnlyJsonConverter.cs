/*
 * Converts DateOnly for Newtonsoft.Json. Values are written as invariant-culture "yyyy-MM-dd"
 * strings and read back from whatever typed value the reader has already produced.
 */
using Newtonsoft.Json;
using System;
using System.Globalization;

namespace ValraRen.Helpers;

public class DateOnlyJsonConverter : JsonConverter<DateOnly>
{
    const string Format = "yyyy-MM-dd";
    
    public override DateOnly ReadJson(JsonReader reader, Type objectType, DateOnly existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        // A JSON null reads as DateOnly.MinValue instead of throwing.
        if (reader.Value is null)
        {
            return DateOnly.MinValue;
        }
        
        if (reader.ValueType == typeof(DateOnly))
        {
            return (DateOnly)reader.Value;
        }

        // The time of day is dropped, so any DateTime reads as its calendar date.
        if (reader.ValueType == typeof(DateTime))
        {
            return DateOnly.FromDateTime((DateTime)reader.Value);
        }

        // Any other value type, such as a string the reader left unparsed, also becomes
        // DateOnly.MinValue.
        return DateOnly.MinValue;
    }

    public override void WriteJson(JsonWriter writer, DateOnly value, JsonSerializer serializer)
    {
        writer.WriteValue(value.ToString(Format, CultureInfo.InvariantCulture));
    }
}
