/*
 * Result of a sales import: the period that was imported and the sync outcomes for cloud and for
 * mobile.
 */
using System.Windows.Threading;

using Cyreren.Core.Model;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.ColunaDestino;
using Cyreren.Integrador.Views;

namespace Cyreren.Integrador.Services;

public struct ImportarVendasResultado
{
    public Periodo PeriodoImportado;
    public eSincronizacaoBanco Cloud;
    public eSincronizacaoBanco Mobile;
}
