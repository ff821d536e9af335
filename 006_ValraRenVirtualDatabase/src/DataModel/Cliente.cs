using Dapper;
using Cyreren.Services.Helpers;
using ValraRen.VirtualDatabase.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Cliente : Entidade
{
    public string CnpjInicio {get;set;}
    /// <summary>
    /// Equals compares clients by this value alone, ignoring ID. GetCnpjFormatado formats it only
    /// when it holds exactly 12 numeric characters.
    /// </summary>
    public string CnpjTotal {get;set;}
    public int CidadeOriginalID {get;set;}
    public string Endereco {get;set;}
    public string Telefone {get;set;}
    public string Email {get;set;}
    public string Observacoes {get;set;}
    /// <summary>
    /// Kept as text. PossuiGeolocalizacao treats both "" and "0" as a missing coordinate.
    /// </summary>
    public string Latitude {get;set;}
    public string Longitude {get;set;}
    public PrecisaoLocalizacao PrecisaoLocalizacaoID {get;set;}
    public DateTime DataUltimaLocalizacao {get;set;}
    public DateTime DataUltimaTentativa {get;set;}
    
    public StatusLocalizacao StatusUltimaTentativa {get;set;}


    public string GooglePlaceID {get;set;}

    public string CEP {get;set;}
    public string Numero {get;set;}
    public string Rua {get;set;}
    public int CidadeID {get;set;}
    public string BairroLocalizado {get;set;}
    public int Campo1ID {get;set;}
    public int Campo2ID {get;set;}
    public int Campo3ID {get;set;}
    public int Campo4ID {get;set;}
    public int Campo5ID {get;set;}

    public StatusLocalizacao StatusLocalizacaoID { get; set; }


    public override Cyreren.Services.Model.eTipo Tipo => Cyreren.Services.Model.eTipo.Cliente;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase) => virtualDatabase.Clientes;
    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) =>virtualDatabase.TodosClientes;


    public static async Task<LocalizacaoGoogleMaps> GetGeolocalizacaoGoogleMaps(string connectionString, string chaveLicenca, int clienteID)
    {
        // The using declaration disposes the connection when the method returns, after the query
        // has been awaited.
        using var conexao = Cyreren.Services.Helpers.DatabaseHelpers.GetConnection(connectionString, chaveLicenca);

        string sql = $"Select RuaLocalizada, NumeroLocalizado, CEPLocalizado, CidadeLocalizadaID From Cliente Where ID = @clienteID LIMIT 1;";
        var parametros = new { clienteID = clienteID };
        // Dapper maps the selected columns onto LocalizacaoGoogleMaps properties by name.
        // QueryFirstAsync throws if no client has this ID, so the caller gets an exception, never
        // null.
        var retorno = await conexao.QueryFirstAsync<LocalizacaoGoogleMaps>(sql, parametros);

        return retorno;
    }
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        // The joins are lazy LINQ queries, so Task.Run only builds them. The real matching happens
        // later, wherever the caller enumerates the result.
        return await Task.Run(() =>
        {
            IEnumerable<VendaProduto> vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            IEnumerable<Venda> vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
            var vendasProdutosEvendas = vendasProdutos
                .Join(vendas, vendasProdutos => vendasProdutos.VendaID, venda => venda.ID, (vendasProdutos, venda) => new { vendasProdutos, venda });
            IEnumerable<Cliente> clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;

            // Both joins are inner joins. In filtered mode, an item is dropped unless its sale and
            // that sale's client are also in the filtered sets.
            return vendasProdutosEvendas.Join(clientes, vendaProdutoEVendas => vendaProdutoEVendas.venda.ClienteID, cliente => cliente.ID, (vendaProdutoEVendas, cliente) => new EntidadeVendaProduto { Entidade = cliente, VendaProduto = vendaProdutoEVendas.vendasProdutos});
        });
    }
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            IEnumerable<VendaProduto> vendasProdutos = apenasFiltrados ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            IEnumerable<Venda> vendas = apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;
            var vendasProdutosEvendas = vendasProdutos
                .Join(vendas, vendasProdutos => vendasProdutos.VendaID, venda => venda.ID, (vendasProdutos, venda) => new { vendasProdutos, venda });
            IEnumerable<Cliente> clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;

            return vendasProdutosEvendas.Join(clientes, vendaProdutoEVendas => vendaProdutoEVendas.venda.ClienteID, cliente => cliente.ID, (vendaProdutoEVendas, cliente) => new { vendaProdutoEVendas, cliente })
                .Where(a => a.vendaProdutoEVendas.venda.Emissao >= inicio && a.vendaProdutoEVendas.venda.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto { Entidade = a.cliente, VendaProduto = a.vendaProdutoEVendas.vendasProdutos});
        });
    }

    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
            // Only the client set comes from the database. The sales and items are the lists
            // passed in, and they are matched from clients to sales to items.
            IEnumerable<Cliente> clientes = apenasFiltrados ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;
            return clientes
                .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new {cliente, venda})
                .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto { Entidade = a.cliente, VendaProduto = vendaProduto});
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
        => vendasProduto.Join(virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => new 
            {
                vp, 
                v
            }).
            Join(virtualDatabase.TodosClientes, a => a.v.ClienteID, c => c.ID, (a, c) => c).Distinct();

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    => vendas.Join(virtualDatabase.TodosClientes, venda => venda.ClienteID, c => c.ID, (venda, c) => c).Distinct();

    public override Entidade Clone()
    {
        // Builds a new Cliente property by property. A property not listed here is left at its
        // default in the copy, so new properties must be added to this list.
        return new Cliente
        {
            ID = this.ID,
            Nome = this.Nome,
            Visivel = this.Visivel,
            VisivelForaDoPeriodo = this.VisivelForaDoPeriodo,
            CnpjInicio = this.CnpjInicio,
            CnpjTotal = this.CnpjTotal,
            CidadeOriginalID = this.CidadeOriginalID,
            Endereco = this.Endereco,
            Telefone = this.Telefone,
            Email = this.Email,
            Observacoes = this.Observacoes,
            Latitude = this.Latitude,
            Longitude = this.Longitude,
            PrecisaoLocalizacaoID = this.PrecisaoLocalizacaoID,
            DataUltimaLocalizacao = this.DataUltimaLocalizacao,
            DataUltimaTentativa = this.DataUltimaTentativa,
            StatusUltimaTentativa = this.StatusUltimaTentativa,
            GooglePlaceID = this.GooglePlaceID,
            CEP = this.CEP,
            Numero = this.Numero,
            Rua = this.Rua,
            BairroLocalizado = this.BairroLocalizado,
            CidadeID = this.CidadeID,
            Campo1ID = this.Campo1ID,
            Campo2ID = this.Campo2ID,
            Campo3ID = this.Campo3ID,
            Campo4ID = this.Campo4ID,
            Campo5ID = this.Campo5ID,
            StatusLocalizacaoID = this.StatusLocalizacaoID,
            
        };
    }

    public override bool Equals(object? obj)
    {
        var cliente = obj as Cliente;
        // A null argument or one that is not a Cliente compares unequal, because this is never
        // null.
        if (cliente == null)
            return  this == null;

        return this.CnpjTotal == cliente.CnpjTotal;
    }

    public static string GetCnpjFormatado(string cnpjTotal)
    {
        // Input that is not numeric or not 12 characters long comes back unchanged. Any conversion
        // error inside the try does the same.
        if (!cnpjTotal.IsNumeric())
            return cnpjTotal;

        if (cnpjTotal.Length != 12)
            return cnpjTotal;

        try
        {
            var cnpj = Convert.ToUInt64(cnpjTotal);

            // For example, "112223330001" becomes "11.222.333/0001", then "-" and the digits from
            // CalculaDigCNPJ, giving "11.222.333/0001-81". Leading zeros lost in the ulong
            // conversion are restored by the format's zero placeholders.
            return cnpj.ToString(@"00\.000\.000\/0000") + "-" + CalculaDigCNPJ(cnpjTotal);
        }
        catch (Exception e)
        {
            return cnpjTotal;
        }
    }


    public static bool PossuiGeolocalizacao(Cliente cliente)
    {
        if (cliente is null)
            throw new ArgumentNullException(nameof(cliente));

        // && binds tighter than ||, so the client counts as located if either coordinate alone is
        // set.
        if (cliente.Latitude != "" && cliente.Latitude != "0" || cliente.Longitude != "" && cliente.Longitude != "0")
            return true;
        else
            return false;
    }

    /// <summary>
    /// Returns the two CNPJ check digits for a 12-digit base. The method keeps only the digit
    /// characters, pads them to 12 with leading zeros, and returns "" if more than 12 digits
    /// remain. Input with no digits at all makes Convert.ToInt64 throw.
    /// </summary>
    public static string CalculaDigCNPJ(string cnpj)
    {
        bool ehDigito(string digito)
        {
            return int.TryParse(digito, out int _);
        }

        string digitoRetorno = "", cnpjSemDocumento = "";

        int[] multiplicador = { 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };

        for (int i = 0; i < cnpj.Length; i++)
        {
            if (ehDigito(cnpj.Substring(i, 1)))
                cnpjSemDocumento += cnpj.Substring(i, 1);
        }

        int soma;
        int resto;

        // Parsing and then formatting with D12 turns a shorter base such as "12345" into
        // "000000012345".
        long valor = Convert.ToInt64(cnpjSemDocumento);

        cnpjSemDocumento = valor.ToString("D12");

        if (cnpjSemDocumento.Length > 12)
            return "";

        soma = 0;
        for (int i = 0; i < cnpjSemDocumento.Length; i++)
            soma += Convert.ToInt32(cnpjSemDocumento.Substring(i, 1)) * multiplicador[i];

        // For "112223330001" the weighted sum is 102. 102 % 11 = 3, so the first digit is 11 - 3 =
        // 8. A remainder of 0 or 1 gives "0" instead.
        resto = (soma % 11);

        digitoRetorno += (resto < 2) ? "0" : (11 - resto).ToString();

        cnpjSemDocumento += digitoRetorno;

        // The second digit uses 13 weights because the first check digit now takes part in the
        // sum.
        multiplicador = new int[] { 6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };

        soma = 0;
        for (int i = 0; i < cnpjSemDocumento.Length; i++) 
            soma += Convert.ToInt32(cnpjSemDocumento.Substring(i, 1)) * multiplicador[i];

        // Continuing the example, the 13-digit "1122233300018" sums to 120. 120 % 11 = 10, so the
        // second digit is 1 and the method returns "81".
        resto = (soma % 11);

        digitoRetorno += (resto < 2) ? "0" : (11 - resto).ToString();

        return digitoRetorno;
    }
}
