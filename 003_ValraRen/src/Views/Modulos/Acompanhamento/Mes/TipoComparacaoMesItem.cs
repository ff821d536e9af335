/*
 * Holds one comparison option, meaning its kind, name, description and a formatted date that can
 * change later, and tells bound views when any of them change. The month class fixes the kind type
 * to eTipoComparacaoMes. Every property writes through Set, which raises PropertyChanged only when
 * the value actually differs.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

using ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes;

public class TipoComparacaoMesItem : TipoComparacaoItem<eTipoComparacaoMes> { }

/// <summary>
/// One comparison option of the month, week or day summary (TipoComparacaoMesItem, TipoComparacaoSemanaItem,
/// TipoComparacaoDiaItem), for its own kind of comparison.
/// </summary>
public class TipoComparacaoItem<TTipo> : INotifyPropertyChanged
{
    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// Readonly fields can still be assigned through ref in an init accessor, because init runs
    /// only during object initialization.
    /// </summary>
    private readonly TTipo _tipoComparacao = default!;
    public TTipo TipoComparacao { get => _tipoComparacao; init => Set(ref _tipoComparacao, value); }

    private readonly string _nome = string.Empty;
    public string Nome { get => _nome; init => Set(ref _nome, value); }

    private readonly string _descricao = string.Empty;
    public string Descricao { get => _descricao; init => Set(ref _descricao, value); }

    private string _dataFormatada = string.Empty;
    public string DataFormatada { get => _dataFormatada; set => Set(ref _dataFormatada, value); }

    /// <summary>
    /// CallerMemberName supplies the calling property's name. For example, setting DataFormatada to
    /// its current string returns early and raises no event.
    /// </summary>
    private void Set<T>(ref T field, T value, [CallerMemberName] string propertyName = "")
    {
        if (EqualityComparer<T>.Default.Equals(field, value))
            return;
        field = value;
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        // When no handler is attached, nothing is raised.
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
