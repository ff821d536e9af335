/*
 * Init-only value types: per-period opened, lost and recovered counts with a balance, and
 * per-event rows linking a date, client and activity.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using System;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao;

public struct MovimentacaoPeriodo
{
    public Periodo Periodo { get; init; }
    public int Abertos { get; init; }
    public int Perdidos { get; init; }
    public int Recuperados { get; init; }
    /// <summary>
    /// Set at init; nothing here derives it from the three counts.
    /// </summary>
    public int Saldo { get; init; }
}

public struct DetalheMovimentacao
{
    public DateOnly Data { get; init; }
    public Cliente Cliente { get; init; }
    public eTipoAtividade Atividade { get; init; }
    public string DescricaoTipo { get; init; }
}
