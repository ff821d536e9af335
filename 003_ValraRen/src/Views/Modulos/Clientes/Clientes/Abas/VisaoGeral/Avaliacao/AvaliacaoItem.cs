using ValraRen.Model;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Media;

namespace Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao
{
    /// <summary>
    /// Representa um item usado na seção de avaliação da visão geral
    /// </summary>
    public struct AvaliacaoItem
    {
        /// <summary>
        /// Obtém ou define o título da avaliação.
        /// </summary>
        public string Titulo { get; init; }

        /// <summary>
        /// Obtém ou define o valor da avaliação.
        /// </summary>
        public string Valor { get; init; }

        /// <summary>
        /// Obtém ou define o subtítulo da avaliação.
        /// </summary>
        public string Subtitulo { get; init; }

        /// <summary>
        /// Obtém ou define a descrição da nota da avaliação.
        /// </summary>
        public string NotaDescricao { get; init; }

        /// <summary>
        /// Obtém ou define a nota da avaliação.
        /// </summary>
        public Nota Nota { get; init; }

        /// <summary>
        /// Obtém ou define a observação da avaliação.
        /// </summary>
        public string Observacao { get; init; }

        /// <summary>
        /// Obtém ou define a legenda da avaliação.
        /// </summary>
        public object Legenda { get; init; }

        /// <summary>
        /// Obtém ou define o ícone da avaliação.
        /// </summary>
        public ImageSource Icone { get; init; }

        /// <summary>
        /// Obtém ou define se a avaliação não possui resultado.
        /// </summary>
        public bool SemResultado { get; init; }

        /// <summary>
        /// Obtém ou define a mensagem de nenhum resultado (Caso <see cref="SemResultado"/> seja verdadeiro).
        /// </summary>
        public string MensagemSemResultado { get; init; }

        /// <summary>
        /// Obtém ou define O Tooltip da avaliação.
        /// </summary>
        public string ToolTip { get; init; }
    }
}
