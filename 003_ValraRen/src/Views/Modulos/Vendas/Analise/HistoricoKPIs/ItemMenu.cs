/*
 * Holds one menu entry as a bindable object: its name, formatted value, icon, selection type,
 * category, description and a searchable flag. Each setter compares the new value with the stored
 * one. It raises PropertyChanged only when they differ, so bindings refresh without redundant
 * notifications.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

/// <summary>
/// The five required properties must be given in the object initializer. If left out, Descricao
/// starts empty and Pesquisavel starts true.
/// </summary>
public class ItemMenu : INotifyPropertyChanged {
    public required string Nome {
        get => _nome;
        set {
            // The comparison is ordinal, so a change only in letter case, such as "Venda" to
            // "venda", still counts as different and notifies.
            if (string.Equals(_nome, value, StringComparison.Ordinal)) {
                return;
            }

            _nome = value;
            OnPropertyChanged();
        }
    }

    public required string ValorFormatado {
        get => _valorFormatado;
        set {
            if (string.Equals(_valorFormatado, value, StringComparison.Ordinal)) {
                return;
            }

            _valorFormatado = value;
            OnPropertyChanged();
        }
    }

    public required ImageSource Icone {
        get => _icone;
        set {
            // This uses static object.Equals, which handles a null on either side without
            // throwing.
            if (Equals(_icone, value)) {
                return;
            }

            _icone = value;
            OnPropertyChanged();
        }
    }

    public required eTipoSelecao TipoSelecao {
        get => _tipoSelecao;
        set {
            if (_tipoSelecao == value) {
                return;
            }

            _tipoSelecao = value;
            OnPropertyChanged();
        }
    }

    public required string Categoria {
        get => _categoria;
        set {
            if (string.Equals(_categoria, value, StringComparison.Ordinal)) {
                return;
            }

            _categoria = value;
            OnPropertyChanged();
        }
    }

    public string Descricao {
        get => _descricao;
        set {
            if (string.Equals(_descricao, value, StringComparison.Ordinal)) {
                return;
            }

            _descricao = value;
            OnPropertyChanged();
        }
    }

    public bool Pesquisavel {
        get => _pesquisavel;
        set {
            if (_pesquisavel == value) {
                return;
            }

            _pesquisavel = value;
            OnPropertyChanged();
        }
    }

    private string _nome = string.Empty;
    private string _valorFormatado;
    private ImageSource _icone;
    private eTipoSelecao _tipoSelecao;
    private string _categoria;
    private string _descricao = string.Empty;
    private bool _pesquisavel = true;
    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// CallerMemberName fills in the name of the calling property, so each setter calls this
    /// without arguments.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null) {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
