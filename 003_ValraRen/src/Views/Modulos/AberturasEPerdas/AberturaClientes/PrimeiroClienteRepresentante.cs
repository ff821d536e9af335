/*
 * Pairs a client ID with its first representative and the date of its first sale, all taken from
 * the primary constructor and still writable afterwards.
 */
using System;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;

public class PrimeiroClienteRepresentante(
    int clienteID,
    Representante primeiroRepresentante,
    DateOnly primeiraVenda)
{
    public int ClienteID { get; set; } = clienteID;
    public Representante PrimeiroRepresentante { get; set; } = primeiroRepresentante;
    /// <summary>
    /// DateOnly keeps only the calendar day of that sale, with no time of day.
    /// </summary>
    public DateOnly PrimeiraVenda { get; set; } = primeiraVenda;
}
