using System;

namespace ValraRen.VirtualDatabase.DataModel;

public partial class Database : IDisposable
{
}
