#if NET
// Each test assembly points System.Data.SQLite's e_sqlite3 at sqlite3mc before its first
// connection, as the programs' starts do.
internal static class SQLiteNativoDosTestes
{
    [System.Runtime.CompilerServices.ModuleInitializer]
    internal static void Configura() => SQLiteWrapper.SQLiteNativo.Configura();
}
#endif
