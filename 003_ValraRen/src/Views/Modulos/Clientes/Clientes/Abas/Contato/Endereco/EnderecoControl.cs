/*
 * A WPF user control that turns a client record and the in-memory database into display text for
 * an address and contact view. Setting any of its four dependency properties runs Atualiza, which
 * recomputes the address line, observations, labelled data list and shortened site from scratch.
 * Nothing is computed until both Cliente and VirtualDatabase are set, so the binding order does
 * not matter. A click handler opens the site in the system's default handler, but only for http or
 * https addresses.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Helpers;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.Endereco;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;

namespace Views.Modulos.Clientes.Clientes.Abas.Contato.Endereco;

public partial class EnderecoControl : UserControl, INotifyPropertyChanged {
    public static readonly DependencyProperty VirtualDatabaseProperty = DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(EnderecoControl), new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));

    public Database VirtualDatabase {
        get => (Database)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }

    public static readonly DependencyProperty ClienteProperty = DependencyProperty.Register(nameof(Cliente), typeof(Cliente), typeof(EnderecoControl), new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));

    public Cliente Cliente {
        get => (Cliente)GetValue(ClienteProperty);
        set => SetValue(ClienteProperty, value);
    }

    public static readonly DependencyProperty GoogleMapsURLProperty = DependencyProperty.Register(nameof(GoogleMapsURL), typeof(string), typeof(EnderecoControl), new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));

    public string GoogleMapsURL {
        get => (string)GetValue(GoogleMapsURLProperty);
        set => SetValue(GoogleMapsURLProperty, value);
    }

    public static readonly DependencyProperty SiteProperty = DependencyProperty.Register(nameof(Site), typeof(string), typeof(EnderecoControl), new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));

    public string Site {
        get => (string)GetValue(SiteProperty);
        set => SetValue(SiteProperty, value);
    }

    /// <summary>
    /// Shared change callback for all four dependency properties, so a change to any one of them
    /// recomputes every derived value, not just the one that depends on it.
    /// </summary>
    private static void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) {
        if (dependencyObject is EnderecoControl enderecoControl) {
            enderecoControl.Atualiza();
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    public string Endereco { get; private set; } = string.Empty;
    public List<DadoCliente> Dados { get; private set; } = new();
    public string Observacoes { get; private set; } = string.Empty;
    public string SiteFormatado { get; private set; } = string.Empty;

    public EnderecoControl() {
        InitializeComponent();
    }

    /// <summary>
    /// Returns early while either input is still null, so a partially bound control keeps its
    /// previous values instead of throwing. Site may be null here, which GetSiteFormatado handles.
    /// </summary>
    public void Atualiza() {
        if (Cliente == null || VirtualDatabase == null) {
            return;
        }

        Endereco = GetEndereco(Cliente, VirtualDatabase);
        Observacoes = Cliente.Observacoes;
        Dados = GetDadosCliente(Cliente, VirtualDatabase);
        SiteFormatado = GetSiteFormatado(Site);
    }

    /// <summary>
    /// First throws if the client's CidadeID, or that city's EstadoID, has no matching row, so an
    /// address is only built for clients whose city and state exist in the database.
    /// </summary>
    private static string GetEndereco(Cliente cliente, Database virtualDatabase) {
        var endereco = cliente.Endereco;
        var cidade = virtualDatabase.TodasCidades.First(x => x.ID == cliente.CidadeID);
        var estado = virtualDatabase.TodosEstados.First(x => x.ID == cidade.EstadoID);

        var cidadeEstado = GetCidadeEstado(cidade.Nome, estado.Nome);
        var cep = string.IsNullOrWhiteSpace(cliente.CEP) ? "" : $"CEP {cliente.CEP}";

        // The blank parts are dropped before joining. For example, street "Rua A", a blank
        // district, city "X", state "Y" and CEP "123" give "Rua A. X - Y. CEP 123."
        var enderecoCompleto = new List<string> { endereco, cliente.BairroLocalizado, cidadeEstado, cep }.Where(x => !string.IsNullOrWhiteSpace(x));

        // Joins city and state with " - " only when both are present, so a missing half never
        // leaves a stray separator.
        string GetCidadeEstado(string nomeCidade, string nomeEstado) {
            if (string.IsNullOrWhiteSpace(nomeCidade) && string.IsNullOrWhiteSpace(nomeEstado)) {
                return "";
            }

            if (string.IsNullOrWhiteSpace(nomeCidade)) {
                return nomeEstado;
            }

            if (string.IsNullOrWhiteSpace(nomeEstado)) {
                return nomeCidade;
            }

            return $"{nomeCidade} - {nomeEstado}";
        }

        // When every part is blank, this returns an empty string instead of a lone period.
        if (!enderecoCompleto.Any()) return "";

        return $"{string.Join(". ", enderecoCompleto)}.";
    }

    /// <summary>
    /// Entries are added in a fixed order: CNPJ/CPF first, then fields 1 to 5. Each is skipped when
    /// its value is blank.
    /// </summary>
    private static List<DadoCliente> GetDadosCliente(Cliente cliente, Database virtualDatabase) {
        var dados = new List<DadoCliente>();

        var cpfCnpj = Cliente.GetCnpjFormatado(cliente.CnpjTotal);
        if (!string.IsNullOrWhiteSpace(cpfCnpj)) {
            dados.Add(new DadoCliente
            {
                Titulo = "CNPJ/CPF",
                Valor = cpfCnpj,
            });
        }

        var campo1 = GetValorCampo(cliente.Campo1ID, eTipo.ClienteCampo1, virtualDatabase.TodosClientesCampos1.ToHashSet<Entidade>());
        if (campo1 != null) {
            dados.Add(new DadoCliente
            {
                Titulo = campo1.Value.Titulo,
                Valor = campo1.Value.Valor,
            });
        }

        var campo2 = GetValorCampo(cliente.Campo2ID, eTipo.ClienteCampo2, virtualDatabase.TodosClientesCampos2.ToHashSet<Entidade>());
        if (campo2 != null) {
            dados.Add(new DadoCliente
            {
                Titulo = campo2.Value.Titulo,
                Valor = campo2.Value.Valor,
            });
        }

        var campo3 = GetValorCampo(cliente.Campo3ID, eTipo.ClienteCampo3, virtualDatabase.TodosClientesCampos3.ToHashSet<Entidade>());
        if (campo3 != null) {
            dados.Add(new DadoCliente
            {
                Titulo = campo3.Value.Titulo,
                Valor = campo3.Value.Valor,
            });
        }

        var campo4 = GetValorCampo(cliente.Campo4ID, eTipo.ClienteCampo4, virtualDatabase.TodosClientesCampos4.ToHashSet<Entidade>());
        if (campo4 != null) {
            dados.Add(new DadoCliente
            {
                Titulo = campo4.Value.Titulo,
                Valor = campo4.Value.Valor,
            });
        }

        var campo5 = GetValorCampo(cliente.Campo5ID, eTipo.ClienteCampo5, virtualDatabase.TodosClientesCampos5.ToHashSet<Entidade>());
        if (campo5 != null) {
            dados.Add(new DadoCliente
            {
                Titulo = campo5.Value.Titulo,
                Valor = campo5.Value.Valor,
            });
        }

        // Rebuilds each entry with EhUltimoItem set only on the final index. With three entries,
        // only index 2 gets true. An empty list stays empty.
        return dados.Select((x, i) => new DadoCliente { Titulo = x.Titulo, Valor = x.Valor, EhUltimoItem = i == dados.Count - 1 }).ToList();

        // An ID of 0 means the field is unset and is skipped. Any other ID must exist in the
        // table, or First throws. The title comes from the database's singular description of the
        // field type, not from the row.
        DadoCliente? GetValorCampo(int campoValorID, eTipo tipoCampo, HashSet<Entidade> tabela) {
            if (campoValorID == 0) {
                return null;
            }

            var descricao = virtualDatabase.DescricaoTipoSingular(tipoCampo);
            var nome = tabela.First(x => x.ID == campoValorID).Nome;

            if (string.IsNullOrWhiteSpace(nome)) {
                return null;
            }

            return new DadoCliente { Titulo = descricao, Valor = nome };
        }
    }

    /// <summary>
    /// Null or empty input gives an empty string. Text that does not parse as an absolute URI is
    /// shown unchanged, including whitespace-only text. An absolute address is reduced to its host,
    /// so scheme, path and query are hidden.
    /// </summary>
    private string GetSiteFormatado(string? site) {
        if (site == null || string.IsNullOrEmpty(site)) {
            return "";
        }

        if (!Uri.TryCreate(site, UriKind.Absolute, out var uri)) {
            return site;
        }

        return uri.Host;
    }

    private void VisitarSite_Click(object sender, RoutedEventArgs e) {
        if (string.IsNullOrWhiteSpace(Site)) {
            return;
        }

        // The site is trimmed before parsing because surrounding spaces would make both URI
        // attempts fail.
        var endereco = GetEnderecoWeb(Site.Trim());
        if (endereco == null) {
            return;
        }

        // UseShellExecute lets the operating system pass the URL to the default browser rather
        // than treating it as an executable path.
        Process.Start(new ProcessStartInfo(endereco.AbsoluteUri) { UseShellExecute = true });
    }

    private static Uri? GetEnderecoWeb(string site) {
        if (!Uri.TryCreate(site, UriKind.Absolute, out var uri) && !Uri.TryCreate("http://" + site, UriKind.Absolute, out uri)) {
            return null;
        }

        // Any scheme other than http or https returns null, even when the text parses, so schemes
        // such as file or mailto are never opened.
        if (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps) {
            return null;
        }

        return uri;
    }
}
