/*
 * Init-only row pairing a data-model Cliente with its opening date, lifetime figure, Fidelizacao
 * and decimal total.
 */
using System;
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaClientes;

public class ListaItem
{
    public Cliente Cliente { get; init; }
    public DateOnly DataAbertura { get; init; }
    public int TempoDeVida { get; init; }
    public Fidelizacao Fidelizacao { get; init; }
    public decimal ValorTotal { get; init; }
}
