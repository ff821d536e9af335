using ValraRen.Views.Controls.PopupSelecao;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento;

/// <summary>
/// Record equality compares every member, and brushes and images compare by reference.
/// </summary>
public record Indicador(string Titulo, SolidColorBrush Cor, Brush CorFundo, ImageSource Imagem, string ValorFormatado, float Evolucao, string ValorDiaAnteriorFormatado, string Descricao, eTipoSelecao TipoSelecao, string Categoria, bool ExibeCategoria, string DescricaoClick);
