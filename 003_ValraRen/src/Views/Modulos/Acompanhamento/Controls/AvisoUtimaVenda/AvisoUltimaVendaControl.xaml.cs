using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Storages;
using Cyreren.Helpers;
using Cyreren.Services;
using Cyreren.Services.Helpers;
using ValraRen.VirtualDatabase.DataModel;
namespace Views.Modulos.Acompanhamento.Controls.AvisoUtimaVenda
{
    public class AvisoUltimaVendaControl : UserControl, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector
    {
        private bool _controleVisivel;
        private DateTime _ultimaAtualizacao;
        private string _descricaoCompleta;
        private string _descricaoResumida;
        private bool _ehBancoNuvem;
        private bool _contentLoaded;
        public static readonly DependencyProperty VirtualDatabaseProperty = DependencyProperty.Register("VirtualDatabase", typeof(Database), typeof(AvisoUltimaVendaControl), new FrameworkPropertyMetadata(null, PropriedadeAlterada));
        public Database? VirtualDatabase
        {
            get
            {
                return (Database)this.GetValue(VirtualDatabaseProperty);
            }
            set
            {
                SetValue(VirtualDatabaseProperty, value);
            }
        }
        public bool ControleVisivel
        {
            get
            {
                return _controleVisivel;
            }
            private set
            {
                if (_controleVisivel == value)
                {
                    return;
                }
                _controleVisivel = value;
                OnPropertyChanged(new PropertyChangedEventArgs("ControleVisivel"));
            }
        }
        public DateTime UltimaAtualizacao
        {
            get
            {
                return _ultimaAtualizacao;
            }
            private set
            {
                if (DateTime.Equals(_ultimaAtualizacao, value))
                {
                    return;
                }
                _ultimaAtualizacao = value;
                OnPropertyChanged(new PropertyChangedEventArgs("UltimaAtualizacaoAntiga"));
                OnPropertyChanged(new PropertyChangedEventArgs("InstrucoesVisiveis"));
                OnPropertyChanged(new PropertyChangedEventArgs("UltimaAtualizacao"));
            }
        }
        public string DescricaoCompleta
        {
            get
            {
                return _descricaoCompleta;
            }
            private set
            {
                if (string.Equals(_descricaoCompleta, value, StringComparison.Ordinal))
                {
                    return;
                }
                _descricaoCompleta = value;
                OnPropertyChanged(new PropertyChangedEventArgs("DescricaoCompleta"));
            }
        }
        public string DescricaoResumida
        {
            get
            {
                return _descricaoResumida;
            }
            private set
            {
                if (string.Equals(_descricaoResumida, value, StringComparison.Ordinal))
                {
                    return;
                }
                _descricaoResumida = value;
                OnPropertyChanged(new PropertyChangedEventArgs("DescricaoResumida"));
            }
        }
        public bool UltimaAtualizacaoAntiga
        {
            get
            {
                return UltimaAtualizacao < DateTime.Today.AddDays(-1.0);
            }
        }
        public bool InstrucoesVisiveis
        {
            get
            {
                return UltimaAtualizacao < DateTime.Today.AddDays(-3.0);
            }
        }
        public bool EhBancoNuvem
        {
            get
            {
                return _ehBancoNuvem;
            }
            private set
            {
                if (_ehBancoNuvem == value)
                {
                    return;
                }
                _ehBancoNuvem = value;
                OnPropertyChanged(new PropertyChangedEventArgs("EhBancoNuvem"));
            }
        }
        public AvisoUltimaVendaControl()
        {
            InitializeComponent();
        }
        private static void PropriedadeAlterada(DependencyObject? dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            AvisoUltimaVendaControl a = dependencyObject as AvisoUltimaVendaControl;
            if (a == null || e.NewValue == null)
            {
                return;
            }
            a.Atualiza();
        }
        public event PropertyChangedEventHandler? PropertyChanged;

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }
        private void Atualiza()
        {
            EhBancoNuvem = SessionSettings.BancoCaminho?.Equals(CloudDatabaseServices.GetCloudDatabasePath()) ?? false;
            UltimaAtualizacao = GetDataFinal(EhBancoNuvem);
            DescricaoResumida = DateTimeHelpers.GetEllapsedTimeDescription(UltimaAtualizacao, null).ToLower();
            DescricaoCompleta = GetDescricaoCompleta(EhBancoNuvem, UltimaAtualizacao);
            ControleVisivel = !SessionSettings.EhDemonstracao;
            DateTime GetDataFinal(bool ehBancoNuvem)
            {
                if (SessionSettings.EhDemonstracao)
                {
                    return DateTime.Today;
                }
                if (!ehBancoNuvem)
                {
                    DateOnly final = VirtualDatabase.PeriodoPermitido.Final;
                    TimeOnly minValue = TimeOnly.MinValue;
                    return final.ToDateTime(minValue);
                }
                return CloudDatabaseConfig.GetCloudDatabaseConfig().data;
            }
            string GetDescricaoCompleta(bool ehBancoNuvem, DateTime dataFinal)
            {
                if (SessionSettings.EhDemonstracao)
                {
                    return "";
                }
                return (ehBancoNuvem ? "Informações recebidas" : "Última venda registrada") + " " + DateTimeHelpers.GetEllapsedTimeDescription(dataFinal, null).ToLower() + ".";
            }
        }

        private void CorrigirAtraso_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.MessageBox.Show("As instruções para correção será aberta em uma nova janela de internet.", "Suporte", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
            Process.Start(new ProcessStartInfo("https://www.suporte.example/manual/ajuda/duvidas-frequentes/vendas-desatualizadas/?utm_source=bi-aviso-atraso")
            {
                UseShellExecute = true
            });
        }

        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "8.0.1.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }
            _contentLoaded = true;
            Application.LoadComponent(this, new Uri("/Cyreren BI;V88.0.0.3;component/views/modulos/acompanhamento/controls/avisoutimavenda/avisoultimavendacontrol.xaml", UriKind.Relative));
        }
        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "8.0.1.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    ((AvisoUltimaVendaControl)target).Loaded += UserControl_Loaded;
                    return;
                case 2:
                    ((Button)target).Click += CorrigirAtraso_Click;
                    return;
                default:
                    _contentLoaded = true;
                    return;
            }
        }
        [GeneratedCode("PropertyChanged.Fody", "4.1.0.0")]
        [DebuggerNonUserCode]
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            this.PropertyChanged?.Invoke(this, eventArgs);
        }

    }
}
