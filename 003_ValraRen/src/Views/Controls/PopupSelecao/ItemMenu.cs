/*
 * Data for one entry of the selection menu: its name, icon and selection type are fixed at
 * creation, while category, description and highlight state can still be changed.
 */
using System.ComponentModel;
using System.Windows.Media;
using PropertyChanged;

namespace ValraRen.Views.Controls.PopupSelecao;

public class ItemMenu : INotifyPropertyChanged
{
    #region Construtor

    public ItemMenu()
    {
    }

    #endregion

    #region Propriedades

    /// <summary>
    /// Nome, Icone and TipoSelecao are required and init-only, so they must be given in the object
    /// initializer and cannot change afterwards.
    /// </summary>
    public required string Nome
    {
        get => _nome;
        init => this._nome = value;
    }
    private readonly string _nome;

    public required ImageSource Icone
    {
        get => _icone;
        init => this._icone = value;
    }
    private readonly ImageSource _icone;

    public required eTipoSelecao TipoSelecao
    {
        get => _tipoSelecao;
        init => this._tipoSelecao = value;
    }
    private readonly eTipoSelecao _tipoSelecao;

    /// <summary>
    /// Required at creation like the fields above, but has a normal setter, so the category can be
    /// reassigned later.
    /// </summary>
    public required string Categoria
    {
        get => _categoria;
        set => this._categoria = value;
    }
    private string _categoria;

    public string Descricao
    {
        get => _descricao;
        set => this._descricao = value;
    }
    /// <summary>
    /// Starts empty rather than null, so a menu item built without a description still holds a
    /// string.
    /// </summary>
    private string _descricao = string.Empty;

    public bool Destacado
    {
        get => _destacado;
        set => this._destacado = value;
    }
    private bool _destacado;

    #endregion

    #region Eventos

    public event PropertyChangedEventHandler? PropertyChanged;

    #endregion
}
