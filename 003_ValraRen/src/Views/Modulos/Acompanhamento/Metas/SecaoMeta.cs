using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Media;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas;

/// <summary>
/// Holds one section of the metas screen: its title, type, quantity text, image, open or closed
/// state, and the MetaAndamento items it lists. Each setter returns early when the new value equals
/// the current one; otherwise it raises PropertyChanged with the property's own name. Because this
/// is a record, instances compare equal by their field values, and those values change as
/// properties are set.
/// </summary>
public record SecaoMeta : INotifyPropertyChanged
{
    private string titulo = "";
    private eTipoSecaoMeta tipo;
    private string descricaoQuantidade = "";
    private ImageSource? imagem;
    private bool aberto;
    private IEnumerable<MetaAndamento>? metas;

    public string Titulo
    {
        get => titulo;
        set
        {
            if (string.Equals(titulo, value, StringComparison.Ordinal)) return;
            titulo = value;
            OnPropertyChanged();
        }
    }

    public eTipoSecaoMeta Tipo
    {
        get => tipo;
        set
        {
            if (tipo == value) return;
            tipo = value;
            OnPropertyChanged();
        }
    }

    public string DescricaoQuantidade
    {
        get => descricaoQuantidade;
        set
        {
            if (string.Equals(descricaoQuantidade, value, StringComparison.Ordinal)) return;
            descricaoQuantidade = value;
            OnPropertyChanged();
        }
    }

    public ImageSource? Imagem
    {
        get => imagem;
        set
        {
            // The static Equals handles null on either side, so setting an image to or from null
            // does not throw.
            if (Equals(imagem, value)) return;
            imagem = value;
            OnPropertyChanged();
        }
    }

    public bool Aberto
    {
        get => aberto;
        set
        {
            if (aberto == value) return;
            aberto = value;
            OnPropertyChanged();
        }
    }

    public IEnumerable<MetaAndamento>? Metas
    {
        get => metas;
        set
        {
            // Unless the collection type overrides Equals, this compares references, so a new
            // collection with the same items still counts as a change.
            if (Equals(metas, value)) return;
            metas = value;
            OnPropertyChanged();
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string? nomePropriedade = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nomePropriedade));
    }
}
