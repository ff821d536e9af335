/*
 * Edits or deletes one ObservacaoCliente record from a window. The constructor copies the record's
 * text, date, Privado flag and time into bindable properties, with hour and minute as separate
 * two-digit strings. Saving first checks the time text, then writes the values back into the same
 * record object and sends it to ObservacaoClienteServices.Update. Deleting asks for confirmation
 * and calls Delete by ID. Both actions do nothing without a session token, and they set Atualizado
 * and close the window only when the service call succeeds.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ValraRen.Services.ObservacaoCliente;
using ValraRen.Storages;
using Serilog;

namespace ValraRen.Views.Janelas {
    public partial class EditarObservacaoCliente : Window, INotifyPropertyChanged {
        /// <summary>
        /// The caller's own record object, which Save changes in place before sending it.
        /// </summary>
        private ObservacaoCliente _observacaoCliente;

        public bool PodeEditar { get; private set; }

        public string Observacao { get; set; }

        public DateTime Data { get; set; }

        public string Hora { get; set; }

        public string Minuto { get; set; }

        public bool Privado { get; set; }

        public bool Processando { get; private set; }

        /// <summary>
        /// False for null, empty or whitespace-only text such as "   ".
        /// </summary>
        public bool PodeSalvar => !string.IsNullOrWhiteSpace(Observacao);

        /// <summary>
        /// Becomes true only after a successful update or delete, so it can be read once the window
        /// has closed.
        /// </summary>
        public bool Atualizado { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public EditarObservacaoCliente(ObservacaoCliente observacaoCliente, bool podeEditar) {
            _observacaoCliente = observacaoCliente;
            PodeEditar = podeEditar;
            Observacao = observacaoCliente.Observacao;
            Data = observacaoCliente.Data;
            // The time is edited as two text fields, so 9:05 becomes "09" and "05".
            Hora = FormataHorario(observacaoCliente.Data.Hour);
            Minuto = FormataHorario(observacaoCliente.Data.Minute);
            Privado = observacaoCliente.Privado;

            InitializeComponent();
        }

        /// <summary>
        /// Pads 0 to 9 with a leading zero, so 7 gives "07" while 12 stays "12".
        /// </summary>
        private static string FormataHorario(int numero) {
            if (numero >= 10) return numero.ToString();
            return $"0{numero}";
        }

        private async void BotaoSalvar_Click(object sender, RoutedEventArgs e) {
            if (SessionSettings.Token == null) return;
            // Checked before anything is touched, so that Convert.ToInt32 below gets only text
            // that parses into range.
            if (!ValidaHorario()) {
                MessageBox.Show("Por favor, valide se o horário digitado é válido e tente novamente.", "Horário inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            try {
                Processando = true;
                // These fields are assigned before Update is awaited, so the record already holds
                // the edited values if the call throws.
                _observacaoCliente.Observacao = Observacao;
                // The day comes from Data and the time from the text fields, with seconds reset.
                // For example, Hora "14" and Minuto "30" give 14:30:00 on Data's day.
                _observacaoCliente.Data = new DateTime(Data.Year, Data.Month, Data.Day, Convert.ToInt32(Hora), Convert.ToInt32(Minuto), 0);
                _observacaoCliente.Privado = Privado;
                await ObservacaoClienteServices.Update(_observacaoCliente, SessionSettings.Token);
                Log.Information("[Observações de cliente]: Salva");
                Processando = false;
                Atualizado = true;
                Close();
            } catch (Exception erro) {
                // The window stays open with the user's edits so the save can be retried.
                Processando = false;
                Log.Error(erro, "[Salvar observações de cliente]: Erro");
                MessageBox.Show("Desculpe, não foi possível salvar as observações deste cliente.\n\nVerifique sua conexão à internet e tente novamente.",
                    "Erro ao salvar", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Rejects blank, non-numeric or out-of-range text. "24" and "60" fail, while a single
        /// digit such as "7" passes.
        /// </summary>
        private bool ValidaHorario() {
            if (string.IsNullOrWhiteSpace(Hora)) return false;
            if (string.IsNullOrWhiteSpace(Minuto)) return false;
            if (!int.TryParse(Hora, out var hora)) return false;
            if (!int.TryParse(Minuto, out var minuto)) return false;

            if (hora is < 0 or > 23) return false;
            if (minuto is < 0 or > 59) return false;

            return true;
        }

        private async void Delete_Click(object sender, RoutedEventArgs e) {
            if (SessionSettings.Token == null) return;
            var result = MessageBox.Show("Deseja realmente excluir a observação do cliente?", "Confirmar exclusão",
                MessageBoxButton.YesNo, MessageBoxImage.Question);

            // Closing the box or answering No cancels the delete.
            if (result != MessageBoxResult.Yes) return;

            try {
                Processando = true;
                // Only the ID is sent, and any unsaved edits in the window are discarded.
                await ObservacaoClienteServices.Delete(_observacaoCliente.ID, SessionSettings.Token);
                Processando = false;
                Atualizado = true;
                Log.Information("[Observações de cliente]: Excluída");
                Close();
            } catch (Exception erro) {
                Processando = false;
                Log.Error(erro, "[Observações de cliente]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao excluir essa observação.\n\nVerifique sua conexão à internet e tente novamente.",
                    "Erro ao excluir", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
