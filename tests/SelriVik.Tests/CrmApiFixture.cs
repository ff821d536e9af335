namespace SelriVik.Tests;

/// <summary>The stand-in on port 5104 with its own data folder.</summary>
public sealed class CrmApiFixture() : ServidorCrmApi(5104, Directory.CreateTempSubdirectory("selrivik-crm-").FullName)
{
    public override void Dispose()
    {
        base.Dispose();
        Directory.Delete(DataFolder, true);
    }
}
