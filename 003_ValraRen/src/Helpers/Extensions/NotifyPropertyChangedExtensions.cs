using System.ComponentModel;
using System.Linq.Expressions;
using System.Reflection;

namespace ValraRen.Helpers.Extensions;

/// <summary>
/// Raises PropertyChanged of an object for properties named by lambdas
/// (this.NotifyOfPropertyChange(m => m.A, m => m.B)), through the object's PropertyChanged event field.
/// </summary>
public static class NotifyPropertyChangedExtensions
{
    public static void NotifyOfPropertyChange<T>(this T origem, params Expression<Func<T, object>>[] propriedades) where T : INotifyPropertyChanged
    {
        var campo = typeof(T).GetField(nameof(INotifyPropertyChanged.PropertyChanged), BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
        if (campo?.GetValue(origem) is not PropertyChangedEventHandler handler)
            return;

        foreach (var propriedade in propriedades)
        {
            var corpo = propriedade.Body is UnaryExpression conversao ? conversao.Operand : propriedade.Body;
            if (corpo is MemberExpression membro)
                handler(origem, new PropertyChangedEventArgs(membro.Member.Name));
        }
    }
}
