#if NET
using System;
using System.Data.SQLite;
using System.Runtime.InteropServices;
using System.Threading;

namespace SQLiteWrapper
{
    /// <summary>
    /// System.Data.SQLite calls the native library "e_sqlite3", which has no codec: the licence
    /// password (sqlite3_key, sqlite3_rekey) needs sqlite3mc, shipped by SQLite3MC.PCLRaw.lib.
    /// Each program's start calls Configura once, before its first connection; under Mono,
    /// System.Data.SQLite.dll.config maps the same name.
    /// </summary>
    public static class SQLiteNativo
    {
        private static int _configurado;

        public static void Configura()
        {
            if (Interlocked.Exchange(ref _configurado, 1) == 1)
                return;

            NativeLibrary.SetDllImportResolver(typeof(SQLiteConnection).Assembly, (nome, assembly, caminho) =>
                nome == "e_sqlite3" ? NativeLibrary.Load("sqlite3mc", assembly, caminho) : IntPtr.Zero);
        }
    }
}
#endif
