/*
 * Carrega reads every record from HistoricoRepository, sorts by Data descending and wraps each one
 * in a HistoricoItem. That item's Tipo and Situacao depend only on the record's Sucesso flag.
 * OnRegistroSelecionadoChanged then loads the rejected rows of the chosen record, looked up by its
 * ID, into Erros.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Cyreren.Integrador.Repositories;
using Serilog;

namespace Cyreren.Integrador.Views.Historico
{
    public enum eTipoCaracteristica
    {
        Comum,
        Sucesso,
        Erro
    }

    /// <summary>
    /// One line of the history list.
    /// </summary>
    public class HistoricoItem
    {
        public HistoricoItem(RegistroHistorico registro)
        {
            Registro = registro;
        }

        public RegistroHistorico Registro { get; }

        /// <summary>
        /// Only Sucesso or Erro come out of this property; Comum is never produced here.
        /// </summary>
        public eTipoCaracteristica Tipo => Registro.Sucesso ? eTipoCaracteristica.Sucesso : eTipoCaracteristica.Erro;

        public string Situacao => Registro.Sucesso ? "Sucesso" : "Erro";
    }

    /// <summary>
    /// History tab of the main window: the imports and deletions recorded in historico.db, newest
    /// first; selecting one lists its rejected rows.
    /// </summary>
    public partial class UC_Historico : UserControl, INotifyPropertyChanged
    {
        public UC_Historico()
        {
            InitializeComponent();
        }

        public List<HistoricoItem> Registros { get; private set; }

        public HistoricoItem RegistroSelecionado { get; set; }

        public List<ErroLinha> Erros { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A null selection clears Erros to null. If the repository throws, the error is only
        /// logged, with no message to the user, and Erros keeps the previous record's rows.
        /// </summary>
        public void OnRegistroSelecionadoChanged()
        {
            try
            {
                Erros = RegistroSelecionado == null ? null : HistoricoRepository.GetErros(RegistroSelecionado.Registro.ID);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Histórico]: Erro ao carregar erros");
            }
        }

        public void Carrega()
        {
            try
            {
                // On failure Registros keeps its previous list, and the exception message is both
                // logged and shown in a dialog.
                Registros = HistoricoRepository.GetAll().OrderByDescending(x => x.Data).Select(x => new HistoricoItem(x)).ToList();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Histórico]: Erro ao carregar");
                MessageBox.Show("Desculpe, não foi possível carregar o histórico.\n\nDetalhes: " + ex.Message, "Histórico", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Refresh reloads the whole list from the repository.
        /// </summary>
        private void BotaoAtualizar_Click(object sender, RoutedEventArgs e)
        {
            Carrega();
        }
    }
}
