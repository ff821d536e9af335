using System.Data;
using System.Globalization;
using Dapper;

namespace Cyreren.Services.Helpers;

/// <summary>
/// Lets Dapper map SQLite dates to DateOnly. The provider hands a DATE column over as DateTime, or
/// as text "yyyy-MM-dd" or "yyyy-MM-dd HH:mm:ss" (as the Integrador writes it); any time part is
/// dropped. Parameters are written as the date at midnight.
/// </summary>
public class DapperSqlDateOnlyTypeHandler : SqlMapper.TypeHandler<DateOnly>
{
    public override DateOnly Parse(object value)
    {
        return value switch
        {
            DateOnly data => data,
            DateTime dataHora => DateOnly.FromDateTime(dataHora),
            string texto => DateOnly.FromDateTime(DateTime.Parse(texto, CultureInfo.InvariantCulture)),
            _ => DateOnly.FromDateTime(Convert.ToDateTime(value, CultureInfo.InvariantCulture)),
        };
    }

    public override void SetValue(IDbDataParameter parameter, DateOnly value)
    {
        parameter.DbType = DbType.Date;
        parameter.Value = value.ToDateTime(TimeOnly.MinValue);
    }
}
