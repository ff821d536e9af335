/*
 * Backs a WPF user control that shows one goal's progress per user and exposes bindable text and
 * column headers to its XAML. When the DataContext changes to a MetaAndamentoValorUsuario that has
 * a user list, the handler builds the summary sentence, the five column totals and the share name,
 * and each one raises PropertyChanged. The button handlers turn clicks into MetaExcluida,
 * MetaEditar, TelaCheia and PopupFechado events for a host to handle. Excel export runs through
 * the CreateExcelFile delegate, which writes the grid's rows for the current users to a given
 * path.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Views.Modulos.Acompanhamento.Metas.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Controls
{
    public partial class MetaCompletaUsuarios : UserControl, IMetaCompletaControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Set from outside. Like the other properties here, it raises PropertyChanged only when
        /// the value actually changes, so bindings are not refreshed for nothing.
        /// </summary>
        private bool _ehPopup;
        public bool EhPopup
        {
            get => _ehPopup;
            set
            {
                if (_ehPopup == value)
                    return;
                _ehPopup = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// The backing field is readonly and the setter is init-only, so the value is fixed once
        /// construction ends; the constructor sets it from the session user.
        /// </summary>
        private readonly bool _permiteCompartilhar;
        public bool PermiteCompartilhar
        {
            get => _permiteCompartilhar;
            private init
            {
                if (_permiteCompartilhar == value)
                    return;
                _permiteCompartilhar = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Each read returns a delegate bound to this instance's SaveExcelFile, and the caller
        /// supplies the target file path.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcelFile;
        private string _nomeModuloCompartilhamento;
        public string NomeModuloCompartilhamento
        {
            get => _nomeModuloCompartilhamento;
            private set
            {
                if (string.Equals(_nomeModuloCompartilhamento, value, StringComparison.Ordinal))
                    return;
                _nomeModuloCompartilhamento = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// IniciaColunas rebuilds these header/total pairs on each usable DataContext. The static
        /// Equals uses ColunaTotal's own equality, so unless that type overrides it, every new
        /// instance counts as a change and notifies.
        /// </summary>
        private ColunaTotal _colunaEntidade;
        public ColunaTotal ColunaEntidade
        {
            get => _colunaEntidade;
            private set
            {
                if (Equals(_colunaEntidade, value))
                    return;
                _colunaEntidade = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _colunaRealizado;
        public ColunaTotal ColunaRealizado
        {
            get => _colunaRealizado;
            private set
            {
                if (Equals(_colunaRealizado, value))
                    return;
                _colunaRealizado = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _colunaPercentualRealizado;
        public ColunaTotal ColunaPercentualRealizado
        {
            get => _colunaPercentualRealizado;
            private set
            {
                if (Equals(_colunaPercentualRealizado, value))
                    return;
                _colunaPercentualRealizado = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _colunaMeta;
        public ColunaTotal ColunaMeta
        {
            get => _colunaMeta;
            private set
            {
                if (Equals(_colunaMeta, value))
                    return;
                _colunaMeta = value;
                OnPropertyChanged();
            }
        }
        private ColunaTotal _colunaStatus;
        public ColunaTotal ColunaStatus
        {
            get => _colunaStatus;
            private set
            {
                if (Equals(_colunaStatus, value))
                    return;
                _colunaStatus = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// CarregaDescricao builds this summary sentence. Ordinal comparison means only an exact
        /// text change notifies bindings.
        /// </summary>
        private string _descricao;
        public string Descricao
        {
            get => _descricao;
            private set
            {
                if (string.Equals(_descricao, value, StringComparison.Ordinal))
                    return;
                _descricao = value;
                OnPropertyChanged();
            }
        }

        public event EventHandler<MetaExcluidaEventArgs> MetaExcluida;
        public event EventHandler<MetaEditarEventArgs> MetaEditar;
        public event EventHandler<MetaTelaCheiaEventArgs> TelaCheia;
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName supplies the calling property's name, so each setter can notify with a
        /// bare call.
        /// </summary>
        private void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string? propertyName = null) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        public event EventHandler PopupFechado;

        public MetaCompletaUsuarios()
        {
            InitializeComponent();
            // Sharing is allowed when no user is logged in or when the user has the export
            // permission.
            PermiteCompartilhar = SessionSettings.Usuario == null || SessionSettings.Usuario.PermiteExportar;
        }
        private void BotaoExcluir_Click(object sender, RoutedEventArgs e)
        {
            // Clicks are ignored unless the DataContext is a MetaAndamento; the event carries only
            // the goal's ID.
            if (DataContext is not MetaAndamento metaAndamento)
                return;
            this.MetaExcluida?.Invoke(this, new MetaExcluidaEventArgs(metaAndamento.ID));
        }

        private void CarregaDescricao(MetaAndamentoValorUsuario? metaAndamento)
        {
            // When there is no data, the previous Descricao stays as it was instead of being
            // cleared.
            if (metaAndamento == null || metaAndamento.Usuarios == null)
                return;

            var usuariosMetaAtingida = metaAndamento.UsuariosMetaAtingida;
            var usuariosTotal = metaAndamento.Usuarios.Count;
            // Example: 3 of 5 users reached gives "3 de 5 usuários atingiram suas metas"; 0 of 1
            // gives "0 de 1 usuário atingiu suas metas".
            Descricao = $"{usuariosMetaAtingida} de {usuariosTotal} {(usuariosTotal == 1 ? "usuário" : "usuários")} {(usuariosTotal == 1 && usuariosMetaAtingida == 0 ? "atingiu" : "atingiram")} suas metas";
        }
        
        private void IniciaColunas(MetaAndamentoValorUsuario metaAndamento)
        {
            // A null list counts as zero users, giving "0 usuários"; 4 users gives "4 usuários".
            // The other four columns start with empty totals.
            var usuariosTotal = metaAndamento.Usuarios?.Count ?? 0;
            var colunaEntidade = "Usuário";
            var total = $"{usuariosTotal} {(usuariosTotal == 1 ? "usuário" : "usuários")}"; 
            ColunaEntidade = new ColunaTotal(colunaEntidade, total);
            ColunaRealizado = new ColunaTotal("Realizado", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            ColunaPercentualRealizado = new ColunaTotal("% Realizado", "", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
            ColunaMeta = new ColunaTotal("Meta", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
            ColunaStatus = new ColunaTotal("Status", "");
        }

        private void Controle_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (DataContext == null)
                return;

            // Any other DataContext type, or a goal with no user list, leaves every bound value
            // unchanged.
            MetaAndamentoValorUsuario? metaAndamento = DataContext as MetaAndamentoValorUsuario;
            if (metaAndamento == null || metaAndamento.Usuarios == null)
                return;

            CarregaDescricao(metaAndamento);
            IniciaColunas(metaAndamento);
            // For a goal named Vendas, the share name becomes Meta "Vendas".
            NomeModuloCompartilhamento = metaAndamento == null ? "Meta" : "Meta \"" + metaAndamento.Nome + "\"";
        }

        private void BotaoFechar_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Forwards the original sender and mouse arguments rather than this control, so
            // handlers see the element that was clicked.
            this.PopupFechado?.Invoke(sender, e);
        }

        private void BotaoEditar_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is not MetaAndamento metaAndamento)
                return;
            // Unlike the delete event, this passes the whole MetaAndamento instead of its ID.
            this.MetaEditar?.Invoke(this, new MetaEditarEventArgs(metaAndamento));
        }

        private void BotaoTelaCheia_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is not MetaAndamento metaAndamento)
                return;

            this.TelaCheia?.Invoke(this, new MetaTelaCheiaEventArgs(metaAndamento));
        }

        private async Task SaveExcelFile(string caminho)
        {
            // Throws if the grid does not exist, before any DataContext check.
            ArgumentNullException.ThrowIfNull(DataGridControl, nameof(DataGridControl));
            
            if (DataContext is not MetaAndamento metaAndamento)
                return;

            // If the DataContext is the wrong type or has no user list, the method returns without
            // creating a file.
            if (metaAndamento.Usuarios == null)
                return;

            // The grid's columns shape a table filled from the user list, and the using
            // declaration disposes the table once the awaited save completes.
            using var dataTablePlanilha = this.DataGridControl.ToDataTable(metaAndamento.Usuarios);
            await ExcelHelpers.SaveExcelFileAsync(dataTablePlanilha, caminho);
        }
    }
}
