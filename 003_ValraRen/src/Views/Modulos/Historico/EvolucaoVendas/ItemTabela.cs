using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas;

public class ItemTabela : INotifyPropertyChanged
{
    public Periodo Periodo { get; init; }
    public object Valor { get; init; }
    
    // Este é o valor formatado para a tela (Ex: "R$ 200.000,00")
    public string ValorFormatado { get; init; }

    // Este é o valor numérico puro para ordenação (Ex: 200000) 
    public decimal ValorOrdenacao => Convert.ToDecimal(Valor is decimal ? (decimal)Valor : 0);
    
    public float Evolucao { get; init; }
    public object Diferenca { get; init; }
    public string DiferencaFormatada { get; init; }
    public object ValorAnoAnterior { get; init; }
    public string ValorAnoAnteriorFormatado { get; init; }
    public float EvolucaoAnoAnterior { get; init; }
    public object DiferencaAnoAnterior { get; init; }
    public string DiferencaAnoAnteriorFormatada { get; init; }
    public bool IsMouseOver { get; set; }

    public ItemTabela(
        Periodo periodo, 
        object valor, 
        string valorFormatado, 
        float evolucao,
        object diferenca,
        string diferencaFormatada,
        object valorAnoAnterior,
        string valorAnoAnteriorFormatado,
        float evolucaoAnoAnterior,
        object diferencaAnoAnterior,
        string diferencaAnoAnteriorFormatada)
    {
        Periodo = periodo;
        Valor = valor;
        ValorFormatado = valorFormatado;
        Evolucao = evolucao;
        Diferenca = diferenca;
        DiferencaFormatada = diferencaFormatada;
        ValorAnoAnterior = valorAnoAnterior;
        ValorAnoAnteriorFormatado = valorAnoAnteriorFormatado;
        EvolucaoAnoAnterior = evolucaoAnoAnterior;
        DiferencaAnoAnterior = diferencaAnoAnterior;
        DiferencaAnoAnteriorFormatada = diferencaAnoAnteriorFormatada;
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    [GeneratedCode("PropertyChanged.Fody", "4.1.0.0")]
    [DebuggerNonUserCode]
    protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        var propertyChangedEventHandler = PropertyChanged;
        if (propertyChangedEventHandler != null)
        {
            propertyChangedEventHandler(this, eventArgs);
        }
    }
}
