/*
 * Keeps a back/forward navigation history of items, like a browser. A list and a current index are
 * shared by all members. Voltar and Avancar move the index and return the item there. Incluir
 * appends an item after cutting off the entries ahead of the current one. Each of these refreshes
 * the two enabled flags and raises ListaAtualizadaEvent.
 */
using System;
using System.Collections.Generic;

namespace ValraRen.Helpers;

public class HistoricoManager<T>
{
    List<T> _historico;
    /// <summary>
    /// Index of the current item. It starts at 0 even while the list is empty.
    /// </summary>
    int posicaoAtual;

    public bool VoltarHabilitado { get; private set; }
    public bool AvancarHabilitado { get; private set; }

    public event EventHandler ListaAtualizadaEvent;

    public HistoricoManager()
    {
        _historico = new List<T>();
        posicaoAtual = 0;
    }

    /// <summary>
    /// Throws when already at the first entry. Check VoltarHabilitado before calling.
    /// </summary>
    public T Voltar()
    {
        if (posicaoAtual <= 0)
        {
            throw new Exception("Não é possível voltar");
        }
        posicaoAtual--;

        ListaAtualizada();

        return _historico[posicaoAtual];
    }

    public T Avancar()
    {
        if (posicaoAtual + 1 >= _historico.Count)
        {
            throw new Exception("Não é possível avançar");
        }

        posicaoAtual++;
        ListaAtualizada();

        return _historico[posicaoAtual];
    }

    /// <summary>
    /// Peeks at the neighbours without moving, returning default(T) past either end.
    /// </summary>
    public T GetItemAnterior() => posicaoAtual <= 0 ? default : _historico[posicaoAtual - 1];

    public T GetProximoItem() => posicaoAtual + 1 >= _historico.Count ? default : _historico[posicaoAtual + 1];

    /// <summary>
    /// With [A,B,C] at position 1 (B), Incluir(D, true) drops C, giving [A,B,D] at position 2. With
    /// false, the position stays on B and D becomes the item Avancar returns.
    /// </summary>
    public void Incluir(T itemHistorico, bool avancarParaNovaPosicao)
    {
        void ExcluiProximasPosicoes()
        {
            // Nothing is cut when the list is empty or the current item is already the last one.
            if (_historico.Count == 0 || posicaoAtual + 1 == _historico.Count)
                return;

            _historico.RemoveRange(posicaoAtual + 1, _historico.Count - posicaoAtual - 1);
        }

        ExcluiProximasPosicoes();
        _historico.Add(itemHistorico);

        if (avancarParaNovaPosicao)
            posicaoAtual = _historico.Count - 1;

        ListaAtualizada();
    }

    /// <summary>
    /// The flags are set before the event fires so handlers read current values.
    /// </summary>
    void ListaAtualizada()
    {
        VoltarHabilitado = posicaoAtual > 0;
        AvancarHabilitado = _historico.Count > posicaoAtual + 1;

        ListaAtualizadaEvent?.Invoke(this, EventArgs.Empty);
    }
}
