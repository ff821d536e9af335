/*
 * A module header that shows a title, a description and two content slots. Titulo and Descricao
 * are plain field-backed properties that raise PropertyChanged. ConteudoMeio and ConteudoDireita
 * are dependency properties whose CLR setters raise PropertyChanged as well.
 */
#region

using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

#endregion

namespace ValraRen.Views.Controls.Topo;

/// <summary>
/// <para>
/// <code>
///  &lt;topo:TopoModulo
///         Titulo="Relatórios Prontos"
///         Descricao="Acesse os relatórios já estruturados do sistema"&gt;
/// </code>
/// </para>
/// </summary>
public partial class TopoModulo: UserControl, INotifyPropertyChanged
{
   public event PropertyChangedEventHandler PropertyChanged;

   /// <summary>
   /// Null metadata gives both properties a default of null and no change callback.
   /// </summary>
   public static readonly DependencyProperty ConteudoMeioProperty = DependencyProperty.Register(nameof(ConteudoMeio), typeof(object), typeof(TopoModulo), null);
   public static readonly DependencyProperty ConteudoDireitaProperty = DependencyProperty.Register(nameof(ConteudoDireita), typeof(object), typeof(TopoModulo), null);

   public string Titulo
   {
      get => titulo;
      set
      {
         if (string.Equals(titulo, value, StringComparison.Ordinal))
            return;

         titulo = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Titulo)));
      }
   }

   public string Descricao
   {
      get => descricao;
      set
      {
         if (string.Equals(descricao, value, StringComparison.Ordinal))
            return;

         descricao = value;

         OnPropertyChanged(new PropertyChangedEventArgs(nameof(Descricao)));
      }
   }

   public object ConteudoMeio
   {
      get => GetValue(ConteudoMeioProperty);
      set
      {
         // Only this CLR setter raises PropertyChanged. Values set through bindings or styles call
         // SetValue directly and do not pass through here.
         if (Equals(ConteudoMeio, value))
            return;

         SetValue(ConteudoMeioProperty, value);
         OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConteudoMeio)));
      }
   }

   public object ConteudoDireita
   {
      get => GetValue(ConteudoDireitaProperty);
      set
      {
         if (Equals(ConteudoDireita, value))
            return;

         SetValue(ConteudoDireitaProperty, value);
         OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConteudoDireita)));
      }
   }

   private string titulo;
   private string descricao;

   public TopoModulo()
   {
      // Setting this key to the control's own type lets an implicit style keyed by TopoModulo
      // apply.
      DefaultStyleKey = typeof(TopoModulo);

      InitializeComponent();
   }

   protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);
}
