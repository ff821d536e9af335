/*
 * Represents one sale: fixed columns are typed properties, while the optional classification
 * fields live in an int array indexed through a static map. IniciaCamposVenda must run before any
 * sale is built, because each instance sizes its Campos array from the map's count when it is
 * created. The overrides list sales from a Database and pair them with sale items by matching
 * VendaProduto.VendaID to the sale ID, limited to the filtered lists or an inclusive issue-date
 * range when asked.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Venda : Entidade
{
    public static Dictionary<eTipo, int> CamposPosicao { get; private set; } = [];
    private string _nota = string.Empty;

    /// <summary>
    /// Replaces the map for all sales; sales built earlier keep arrays sized for the old map.
    /// </summary>
    public static void IniciaCamposVenda(Dictionary<eTipo, int> camposPosicao)
    {
        CamposPosicao = camposPosicao;
    }

    public int FilialID { get; init; }
    public int RepresentanteID { get; init; }
    public int ClienteID { get; init; }        
    public DateOnly Emissao { get; init; }
    public bool Devolucao { get; set; }
    /// <summary>
    /// The getter falls back to 1 when Regiao is not mapped, so with an empty map every sale
    /// reports region 1. The setter has no such guard and throws KeyNotFoundException then. The
    /// properties below follow the same pattern for their own field types.
    /// </summary>
    public int RegiaoID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Regiao)) return 1;
            return Campos[CamposPosicao[eTipo.Regiao]];
        }
        set => Campos[CamposPosicao[eTipo.Regiao]] = value;
    }
    public int GerenteID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Gerente)) return 1;
            return Campos[CamposPosicao[eTipo.Gerente]];
        }
        set => Campos[CamposPosicao[eTipo.Gerente]] = value;
    }
    public int CanalID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Canal)) return 1;
            return Campos[CamposPosicao[eTipo.Canal]];
        }
        set => Campos[CamposPosicao[eTipo.Canal]] = value;
    }
    public int SegmentoID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Segmento)) return 1;
            return Campos[CamposPosicao[eTipo.Segmento]];
        }
        set => Campos[CamposPosicao[eTipo.Segmento]] = value;
    }
    public int CoringaID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Coringa)) return 1;
            return Campos[CamposPosicao[eTipo.Coringa]];
        }
        set => Campos[CamposPosicao[eTipo.Coringa]] = value;
    }
    public int Campo1ID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Campo1)) return 1;
            return Campos[CamposPosicao[eTipo.Campo1]];
        }
        set => Campos[CamposPosicao[eTipo.Campo1]] = value;
    }
    public int Campo2ID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Campo2)) return 1;
            return Campos[CamposPosicao[eTipo.Campo2]];
        }
        set => Campos[CamposPosicao[eTipo.Campo2]] = value;
    }
    public int Campo3ID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Campo3)) return 1;
            return Campos[CamposPosicao[eTipo.Campo3]];
        }
        set => Campos[CamposPosicao[eTipo.Campo3]] = value;
    }
    public int Campo4ID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Campo4)) return 1;
            return Campos[CamposPosicao[eTipo.Campo4]];
        }
        set => Campos[CamposPosicao[eTipo.Campo4]] = value;
    }
    public int Campo5ID
    {
        get
        {
            if (!CamposPosicao.ContainsKey(eTipo.Campo5)) return 1;
            return Campos[CamposPosicao[eTipo.Campo5]];
        }
        set => Campos[CamposPosicao[eTipo.Campo5]] = value;
    }

    /// <summary>
    /// Derived from Devolucao: 2 means a return, and any other value stores false, so setting 3
    /// reads back as 1.
    /// </summary>
    public int TipoOperacaoID
    {
        get => Devolucao ? 2 : 1;
        set => Devolucao = value == 2;
    }
    /// <summary>
    /// With a map {Regiao:0, Canal:1}, each sale gets two slots.
    /// </summary>
    public int[] Campos { get; init; } = new int[CamposPosicao.Count];
    /// <summary>
    /// Writing the note also overwrites the base Nome.
    /// </summary>
    public string Nota
    {
        get
        {
            return _nota;
        }
        set
        {
            _nota = value;
            Nome = value;
        }
    }
    public override eTipo Tipo => eTipo.Venda;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Vendas;

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) => virtualDatabase.TodasVendas;

    /// <summary>
    /// Inner-joins items to sales, pairing each item with a new Venda carrying only ID and Nome;
    /// items whose sale is not in the chosen list drop out. Task.Run only builds the deferred
    /// query, and the join runs when the caller enumerates the result.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados) =>
        await Task.Run(() =>
            (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto).Join(
                apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas,
                vp => vp.VendaID, v => v.ID,
                (vendasProdutos, vendas) => new EntidadeVendaProduto { Entidade = new Venda { ID = vendas.ID, Nome = vendas.Nome }, VendaProduto = vendasProdutos }));

    /// <summary>
    /// Keeps a pair only when Emissao lies in the range with both ends inclusive, so a range ending
    /// on the 31st keeps sales issued on the 31st.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim) =>
        await Task.Run(() =>
            (apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto).Join(
                apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas,
                vp => vp.VendaID, v => v.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas })
            .Where(a => a.vendas.Emissao >= inicio && a.vendas.Emissao <= fim)
            .Select(a => new EntidadeVendaProduto { Entidade = new Venda { ID = a.vendas.ID, Nome = a.vendas.Nome }, VendaProduto = a.vendasProdutos }));

    /// <summary>
    /// Searches all sales, not the filtered list; a sale with three items appears three times after
    /// the join and once after Distinct.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto) =>
            vendasProduto.Join(virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => v)
            .Distinct();

    /// <summary>
    /// Uses only the passed lists, and the pairs hold the full Venda objects.
    /// </summary>
    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados) =>
            vendasProdutos.Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new EntidadeVendaProduto { Entidade = venda, VendaProduto = vendaProduto });

    /// <summary>
    /// Nome is copied first, then the Nota setter overwrites it with the note. Campos is assigned
    /// by reference, so clone and source share one array.
    /// </summary>
    public override Entidade Clone()
    {
        return new Venda
        {
            ID = ID,
            Nome = Nome,
            Visivel = Visivel,
            VisivelForaDoPeriodo = VisivelForaDoPeriodo,
            FilialID = FilialID,
            RepresentanteID = RepresentanteID,
            ClienteID = ClienteID,
            Emissao = Emissao,
            Nota = Nota,
            Campos = Campos,
            Devolucao = Devolucao,
        };
    }

    /// <summary>
    /// Returns the given sales unchanged.
    /// </summary>
    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas) =>
            vendas;
}
