using Autofac;

namespace ValraRen.Storages;

/// <summary>
/// The program's services container (Autofac). The start builds it once, registering the user's
/// preferences (IPreferencias from Preferencias.LoadPreferencias()); the code reads them back with
/// Resolve.
/// </summary>
public static class AppContainer
{
    private static IContainer? _container;

    public static void Build(Action<ContainerBuilder> registra)
    {
        var builder = new ContainerBuilder();
        registra(builder);
        _container = builder.Build();
    }

    public static T Resolve<T>() where T : notnull =>
        (_container ?? throw new InvalidOperationException("AppContainer ainda não foi criado")).Resolve<T>();
}
