using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Status;

/// <summary>
/// The client's activity state at the end of one month of the overview.
/// </summary>
public record StatusMes(Periodo Mes, eTipoAtividade Status)
{
    public string Descricao => $"{DateTimeHelpers.GetNomeMesAbreviado(Mes.Inicial.Month)}/{Mes.Inicial.Year}: {Status.GetDescription()}";

    /// <summary>
    /// The client's state at the end of each month of the selected period (the months of the
    /// overview's chart; the last one on the selected final date), by AtividadeService's rules over
    /// the client's filtered sales of the whole loaded period.
    /// </summary>
    public static List<StatusMes> UltimosMeses(Database database, int clienteID, ConfiguracoesAtividade configuracoes, bool desconsiderarDevolucoes)
    {
        var vendas = database.VendasForaPeriodo.Where(venda => venda.ClienteID == clienteID).ToList();
        var cliente = new ValraRen.Model.Elemento.Cliente(database);

        // RangeMeses clips the last month to the selected final date.
        return database.DataInicialSelecionada.RangeMeses(database.DataFinalSelecionada)
                       .Select(mes =>
                       {
                           var atividade = AtividadeService.GetAtividadeNaData(vendas, [], cliente, configuracoes, mes.Final, desconsiderarDevolucoes).FirstOrDefault();
                           return new StatusMes(mes, atividade?.TipoAtividade ?? eTipoAtividade.NaoComprou);
                       })
                       .ToList();
    }
}
