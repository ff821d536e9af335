/*
 * Ranks selection types by how long they were used, from timed records kept newest first.
 * IniciaUsoTipo starts timing a type. FinalizaUsoTipo, a later IniciaUsoTipo or Dispose closes it,
 * prepends a record and passes the list to the update callback. The caller's list is held and
 * changed in place.
 */
using Serilog;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services
{
    public class TiposRecomendacoesManager
    {
        private List<TipoTempo> _tiposTempos;
        private ILogger _log;
        private Action<List<TipoTempo>> _tiposTemposAtualizados;
        private TipoAtual? _tipoAtual;

        public TiposRecomendacoesManager(List<TipoTempo> tiposTempos, Action<List<TipoTempo>> tiposTemposAtualizados, ILogger log)
        {
            _tiposTempos = tiposTempos;
            _tiposTemposAtualizados = tiposTemposAtualizados;
            _log = log;
        }
        public List<eTipoSelecao> GetRecomendados(int maximoItensRetorno)
        {
            try
            {
                // Weight is seconds*2/position, with the newest at position 1, summed per type.
                // For example, [A 30s, B 10s, A 3s] gives A 60+2=62 and B 10, so A comes first. A
                // lone 3 s record scores 1.2 at position 5 and is kept, but 1.0 at position 6 and
                // is dropped.
                var tiposMaisUsados = _tiposTempos
                    .Select((tipoTempo, i) => new TipoPeso(tipoTempo.Tipo, CalculaPesoUso(tipoTempo.TempoEmSegundos, i + 1)))
                    .GroupBy(tipoPeso => tipoPeso.Tipo)
                    .Select(group => new TipoPeso(group.Key, group.Sum(tipoPeso => tipoPeso.Peso)))
                    .OrderByDescending(tipoPeso => tipoPeso.Peso)
                    .Where(tipoPeso => tipoPeso.Peso >= 1.2)
                    .Take(maximoItensRetorno)
                    .Select(tipoPeso => tipoPeso.Tipo)
                    .ToList();

                _log?.Information($"[Tipos mais usados]: {tiposMaisUsados.Count} tipos recuperados");

                return tiposMaisUsados;
            }
            catch (Exception ex)
            {
                _log?.Warning(ex, $"[Tipos mais usados]: Erro ao recurerar tipos mais usados");
                // Any failure yields an empty list rather than an exception.
                return new();
            }
        }

        internal static double CalculaPesoUso(int tempoEmSegundos, int posicao)
        {
            return (Convert.ToDouble(tempoEmSegundos) * 2) / posicao;
        }

        public void FinalizaUsoTipo()
        {
            if(_tipoAtual == null)
            {
                return;
            }

            // Elapsed UTC time is rounded to whole seconds. The callback runs even when the record
            // is discarded as too short.
            var tempoTotal = Convert.ToInt32(DateTime.UtcNow.Subtract(_tipoAtual.Inicio).TotalSeconds);
            AdicionaRegistroUso(new()
            {
                Tipo = _tipoAtual.Tipo,
                TempoEmSegundos = tempoTotal,
            });

            _tiposTemposAtualizados?.Invoke(_tiposTempos);
            _tipoAtual = null;
        }

        public void IniciaUsoTipo(eTipoSelecao tipo)
        {
            if(_tipoAtual != null)
            {
                // A running type is closed first, even when it is the same type.
                FinalizaUsoTipo();
            }
            _tipoAtual = new(tipo, DateTime.UtcNow);
        }

        public void Dispose()
        {
            try
            {
                FinalizaUsoTipo();
            }
            catch (Exception ex)
            {
                _log?.Warning(ex, $"[Tipos mais usados]: Erro ao finalizar uso de tipo");
            }
        }

        private void AdicionaRegistroUso(TipoTempo novoRegistro)
        {
            try
            {
                // Uses under 3 seconds are skipped, and longer ones are capped, so 45 s is stored
                // as 30.
                if(novoRegistro.TempoEmSegundos < 3)
                {
                    return;
                }

                // With 30 records, removing index 29 drops the oldest before the front insert,
                // keeping 30.
                if (_tiposTempos.Count >= 30)
                {
                    _tiposTempos.RemoveAt(29);
                }

                var tempoFinal = int.Min(novoRegistro.TempoEmSegundos, 30);
                _tiposTempos.Insert(0, new()
                {
                    Tipo = novoRegistro.Tipo,
                    TempoEmSegundos = tempoFinal,
                });

                _log?.Information($"[Tipos mais usados]: Registro de uso adicionado");
            }
            catch (Exception ex)
            {
                _log?.Warning(ex, $"[Tipos mais usados]: Erro ao adicionar registro de uso");
            }
        }
    }
}
