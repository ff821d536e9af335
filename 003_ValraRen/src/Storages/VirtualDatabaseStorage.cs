using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Storages;

/// <summary>
/// The database loaded at the start, and the copies the tabs work on: each tab gets its own clone
/// (its filters and period are its own) and hands it back when it closes.
/// </summary>
public static class VirtualDatabaseStorage
{
    private static Database? _base;
    private static readonly List<Database> _abertos = [];

    public static void SetDatabase(Database database) => _base = database;

    public static async Task<Database> CreateNewDatabase()
    {
        if (_base == null)
            throw new InvalidOperationException("O banco de dados ainda não foi carregado.");

        var database = await _base.Clone();
        lock (_abertos)
            _abertos.Add(database);
        return database;
    }

    public static void RemoverDatabase(Database database)
    {
        lock (_abertos)
        {
            if (!_abertos.Remove(database))
                return;
        }
        database.Dispose();
    }
}
