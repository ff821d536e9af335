using Dapper;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    /// <summary>
    /// Classe base para todas as entidades do modelo de dados.
    /// Representa um registro principal (como Cliente, Produto, Venda) com identificação única e dados filtráveis.
    /// </summary>
    public abstract class Entidade : IComparable<Entidade>
    {
        /// <summary>
        /// Tipo lógico da entidade (ex: eTipo.Cliente).
        /// </summary>
        public abstract eTipo Tipo { get; }

        /// <summary>
        /// Identificador único da entidade (chave primária).
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// Nome descritivo da entidade. Utilizado em listagens e seleções.
        /// </summary>
        public string Nome { get; set; } = string.Empty;

        /// <summary>
        /// Indica se a entidade deve ser exibida nas listagens e filtros visuais.
        /// </summary>
        public bool Visivel { get; set; } = true;

        /// <summary>
        /// Indica se a entidade deve ser exibida mesmo fora do período selecionado.
        /// </summary>
        public bool VisivelForaDoPeriodo { get; set; } = true;

        /// <summary>
        /// Propriedade virtual que pode ser utilizada para segmentação, categorização ou agrupamento visual da entidade.
        /// Por padrão retorna o par de ID e Nome.
        /// </summary>
        public virtual (int, string)[] Filtros => [(ID, Nome)];

        /// <summary>
        /// Protected so only derived entity types can be created.
        /// </summary>
        protected Entidade() { }

        /// <inheritdoc/>
        public override int GetHashCode() => ID;

        /// <inheritdoc/>
        public override bool Equals(object? obj)
        {
            // Equality uses ID only, matching GetHashCode, so two instances with the same ID but
            // different Nome or type are equal in sets and dictionaries.
            if (obj is Entidade e)
                return ID.Equals(e.ID);
            // Any object that is not an Entidade, including null, is never equal.
            return false;
        }

        /// <summary>
        /// Retorna a primeira entidade com o nome especificado. 
        /// Lança exceção se não encontrar.
        /// </summary>
        public Entidade GetFirst(Database virtualDatabase, string nome) =>
            ListaTodos(virtualDatabase).First(entidade => entidade.Nome.Equals(nome, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Retorna a primeira entidade com o nome especificado ou null se não encontrar.
        /// </summary>
        public Entidade? GetFirstOrDefault(Database virtualDatabase, string nome) =>
            ListaTodos(virtualDatabase).FirstOrDefault(entidade => entidade.Nome.Equals(nome, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Monta e executa uma query de listagem das entidades permitidas (com base em permissões e filtros do usuário).
        /// </summary>
        /// <typeparam name="T">Tipo derivado de <see cref="Entidade"/>.</typeparam>
        /// <param name="stringConexao">String de conexão com o banco de dados.</param>
        /// <param name="tipo">Tipo da entidade.</param>
        /// <param name="conjuntosPermissoes">Conjuntos de permissões do usuário logado.</param>
        /// <param name="todosOsTipos">Lista de todos os tipos disponíveis no sistema.</param>
        /// <param name="chaveLicenca">Chave de licença necessária para acesso ao banco.</param>
        /// <param name="nomesColunas">Colunas específicas que devem ser retornadas (opcional).</param>
        public async Task<IEnumerable<T>> ListaAsync<T>(string stringConexao, Tipo tipo, IEnumerable<ConjuntoPermissao> conjuntosPermissoes, IEnumerable<Tipo> todosOsTipos, string chaveLicenca, string[]? nomesColunas = null) where T : Entidade
        {
            // Materializes the permission sets once, because they are counted, indexed and walked
            // several times below.
            var conjuntosPermissoesList = conjuntosPermissoes.ToList();
            // Every permission type that appears in any set; each one decides below whether its
            // table must be joined so the WHERE clause can refer to it.
            HashSet<eTipo> tiposPermissoes = [.. conjuntosPermissoesList.SelectMany(x => x.Select(y => y.Tipo)).Distinct()];

            // With no permission sets there is nothing to restrict, so the whole table is listed
            // without joins or filters.
            if (conjuntosPermissoesList.Count == 0)
                return await DatabaseServices.ListaAsync<T>(stringConexao, tipo.Tabela, chaveLicenca, nomesColunas);

            // Columns are qualified with the entity's table name because the joins below bring in
            // other tables with the same column names, such as ID. With no columns given, every
            // column of that table is returned.
            string colunasString = nomesColunas == null || nomesColunas.Length == 0 ? $"{tipo.Tabela}.*" : string.Join(", ", nomesColunas.Select(nomeColuna => $"{tipo.Tabela}.{nomeColuna}"));

            // The query always starts from Venda, so only entities reachable from a sale are
            // listed; joins are inner, so a sale missing any joined row drops out.
            string sql = $"Select {colunasString} From Venda ";

            #region Joins
            // A table is needed either because it is the entity being listed or because some
            // permission filters on it.
            bool isCliente = tipo.TipoColuna == eTipo.Cliente || tiposPermissoes.Contains(eTipo.Cliente);
            bool isClienteCampo1 = tipo.TipoColuna == eTipo.ClienteCampo1 || tiposPermissoes.Contains(eTipo.ClienteCampo1);
            bool isClienteCampo2 = tipo.TipoColuna == eTipo.ClienteCampo2 || tiposPermissoes.Contains(eTipo.ClienteCampo2);
            bool isClienteCampo3 = tipo.TipoColuna == eTipo.ClienteCampo3 || tiposPermissoes.Contains(eTipo.ClienteCampo3);
            bool isClienteCampo4 = tipo.TipoColuna == eTipo.ClienteCampo4 || tiposPermissoes.Contains(eTipo.ClienteCampo4);
            bool isClienteCampo5 = tipo.TipoColuna == eTipo.ClienteCampo5 || tiposPermissoes.Contains(eTipo.ClienteCampo5);
            bool isProduto = tipo.TipoColuna == eTipo.Produto || tiposPermissoes.Contains(eTipo.Produto);
            bool isProdutoCampo1 = tipo.TipoColuna == eTipo.ProdutoCampo1 || tiposPermissoes.Contains(eTipo.ProdutoCampo1);
            bool isProdutoCampo2 = tipo.TipoColuna == eTipo.ProdutoCampo2 || tiposPermissoes.Contains(eTipo.ProdutoCampo2);
            bool isProdutoCampo3 = tipo.TipoColuna == eTipo.ProdutoCampo3 || tiposPermissoes.Contains(eTipo.ProdutoCampo3);
            bool isProdutoCampo4 = tipo.TipoColuna == eTipo.ProdutoCampo4 || tiposPermissoes.Contains(eTipo.ProdutoCampo4);
            bool isProdutoCampo5 = tipo.TipoColuna == eTipo.ProdutoCampo5 || tiposPermissoes.Contains(eTipo.ProdutoCampo5);
            bool isVendaCampo1 = tipo.TipoColuna == eTipo.VendaCampo1 || tiposPermissoes.Contains(eTipo.VendaCampo1);
            bool isVendaCampo2 = tipo.TipoColuna == eTipo.VendaCampo2 || tiposPermissoes.Contains(eTipo.VendaCampo2);
            bool isVendaCampo3 = tipo.TipoColuna == eTipo.VendaCampo3 || tiposPermissoes.Contains(eTipo.VendaCampo3);
            bool isVendaCampo4 = tipo.TipoColuna == eTipo.VendaCampo4 || tiposPermissoes.Contains(eTipo.VendaCampo4);
            bool isVendaCampo5 = tipo.TipoColuna == eTipo.VendaCampo5 || tiposPermissoes.Contains(eTipo.VendaCampo5);
            bool isGerente = tipo.TipoColuna == eTipo.Gerente || tiposPermissoes.Contains(eTipo.Gerente);
            bool isRegiao = tipo.TipoColuna == eTipo.Regiao || tiposPermissoes.Contains(eTipo.Regiao);
            bool isFilial = tipo.TipoColuna == eTipo.Filial || tiposPermissoes.Contains(eTipo.Filial);
            bool isCoringa = tipo.TipoColuna == eTipo.Coringa || tiposPermissoes.Contains(eTipo.Coringa);
            bool isCanal = tipo.TipoColuna == eTipo.Canal || tiposPermissoes.Contains(eTipo.Canal);
            bool isRepresentante = tipo.TipoColuna == eTipo.Representante || tiposPermissoes.Contains(eTipo.Representante);
            bool isSegmento = tipo.TipoColuna == eTipo.Segmento || tiposPermissoes.Contains(eTipo.Segmento);
            bool isCidade = tipo.TipoColuna == eTipo.Cidade || tiposPermissoes.Contains(eTipo.Cidade);
            bool isEstado = tipo.TipoColuna == eTipo.Estado || tiposPermissoes.Contains(eTipo.Estado);
            bool isGrupo = tipo.TipoColuna == eTipo.Grupo || tiposPermissoes.Contains(eTipo.Grupo);
            bool isLinha = tipo.TipoColuna == eTipo.Linha || tiposPermissoes.Contains(eTipo.Linha);
            bool isMarca = tipo.TipoColuna == eTipo.Marca || tiposPermissoes.Contains(eTipo.Marca);
            bool isSubGrupo = tipo.TipoColuna == eTipo.Subgrupo || tiposPermissoes.Contains(eTipo.Subgrupo);
            bool isVendaProduto = tipo.TipoColuna == eTipo.VendaProduto || tiposPermissoes.Contains(eTipo.VendaProduto);

            if (isSubGrupo)
                sql += "Inner Join Subgrupo ON Produto.SubgrupoID = Subgrupo.ID ";
            if (isSegmento)
                sql += "Inner Join Segmento ON Venda.SegmentoID = Segmento.ID ";
            if (isRepresentante)
                sql += "Inner Join Representante ON Venda.RepresentanteID = Representante.ID ";
            if (isRegiao)
                sql += "Inner Join Regiao ON Venda.RegiaoID = Regiao.ID ";
            if (isMarca)
                sql += "Inner Join Marca ON Produto.MarcaID = Marca.ID ";
            if (isLinha)
                sql += "Inner Join Linha ON Produto.LinhaID = Linha.ID ";
            if (isGrupo)
                sql += "Inner Join Grupo ON Produto.GrupoID = Grupo.ID ";
            if (isGerente)
                sql += "Inner Join Gerente ON Venda.GerenteID = Gerente.ID ";
            if (isFilial)
                sql += "Inner Join Filial ON Venda.FilialID = Filial.ID ";
            if (isCoringa)
                sql += "Inner Join Coringa ON Venda.CoringaID = Coringa.ID ";
            if (isCanal)
                sql += "Inner Join Canal ON Venda.CanalID = Canal.ID ";
            if (isEstado)
                sql += "Inner Join Estado ON Cidade.EstadoID = Estado.ID ";
            // Cidade is joined for Estado as well, since Estado is reached only through Cidade.
            if (isCidade || isEstado)
                sql += "Inner Join Cidade ON Cliente.CidadeID = Cidade.ID ";
            // Cliente is the only path from Venda to Cidade, Estado and the ClienteCampo tables,
            // so any of them forces this join.
            if (isCliente || isCidade || isEstado || isClienteCampo1 || isClienteCampo2 || isClienteCampo3 || isClienteCampo4 || isClienteCampo5)
                sql += "Inner Join Cliente ON Venda.ClienteID = Cliente.ID ";
            // Every product-side table goes through VendaProduto, so it is joined for Produto and
            // for each table hanging off Produto.
            if (isVendaProduto || isProduto || isSubGrupo || isGrupo || isLinha || isMarca || isProdutoCampo1 || isProdutoCampo2 || isProdutoCampo3 || isProdutoCampo4 || isProdutoCampo5)
                sql += "Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID ";
            // Produto is the link to Subgrupo, Grupo, Linha, Marca and the ProdutoCampo tables, so
            // any of them requires it.
            if (isProduto || isSubGrupo || isGrupo || isLinha || isMarca || isProdutoCampo1 || isProdutoCampo2 || isProdutoCampo3 || isProdutoCampo4 || isProdutoCampo5)
                sql += "Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID ";
            if (isProdutoCampo1)
                sql += "Inner Join ProdutoCampo1 ON Produto.Campo1ID = ProdutoCampo1.ID ";
            if (isProdutoCampo2)
                sql += "Inner Join ProdutoCampo2 ON Produto.Campo2ID = ProdutoCampo2.ID ";
            if (isProdutoCampo3)
                sql += "Inner Join ProdutoCampo3 ON Produto.Campo3ID = ProdutoCampo3.ID ";
            if (isProdutoCampo4)
                sql += "Inner Join ProdutoCampo4 ON Produto.Campo4ID = ProdutoCampo4.ID ";
            if (isProdutoCampo5)
                sql += "Inner Join ProdutoCampo5 ON Produto.Campo5ID = ProdutoCampo5.ID ";
            if (isClienteCampo1)
                sql += "Inner Join ClienteCampo1 ON Cliente.Campo1ID = ClienteCampo1.ID ";
            if (isClienteCampo2)
                sql += "Inner Join ClienteCampo2 ON Cliente.Campo2ID = ClienteCampo2.ID ";
            if (isClienteCampo3)
                sql += "Inner Join ClienteCampo3 ON Cliente.Campo3ID = ClienteCampo3.ID ";
            if (isClienteCampo4)
                sql += "Inner Join ClienteCampo4 ON Cliente.Campo4ID = ClienteCampo4.ID ";
            if (isClienteCampo5)
                sql += "Inner Join ClienteCampo5 ON Cliente.Campo5ID = ClienteCampo5.ID ";
            if (isVendaCampo1)
                sql += "Inner Join VendaCampo1 ON Venda.Campo1ID = VendaCampo1.ID ";
            if (isVendaCampo2)
                sql += "Inner Join VendaCampo2 ON Venda.Campo2ID = VendaCampo2.ID ";
            if (isVendaCampo3)
                sql += "Inner Join VendaCampo3 ON Venda.Campo3ID = VendaCampo3.ID ";
            if (isVendaCampo4)
                sql += "Inner Join VendaCampo4 ON Venda.Campo4ID = VendaCampo4.ID ";
            if (isVendaCampo5)
                sql += "Inner Join VendaCampo5 ON Venda.Campo5ID = VendaCampo5.ID ";
            #endregion

            #region Where
            // Sets are ORed together and the types inside one set are ANDed. For example, one set
            // with Regiao values 1 and 2 and another with Filial value 5 give "( Regiao.<col> IN
            // ('1','2') ) OR ( Filial.<col> IN ('5') )", where <col> is each type's
            // NomeColunaValor.
            string principalString = "(";
            for (int i = 0; i < conjuntosPermissoesList.Count; i++)
            {
                var conjuntoPermissao = conjuntosPermissoesList[i];
                // Closes the previous set's group and opens the next, so the outer parentheses
                // opened above and closed after the loop wrap the whole expression.
                if (i > 0)
                    principalString += ") OR (";

                // Distinct so a type with several values in one set yields a single IN list
                // instead of repeated conditions.
                var tiposPermissoesConjunto = conjuntoPermissao.Select(x => x.Tipo).Distinct().ToList();

                for (int j = 0; j < tiposPermissoesConjunto.Count; j++)
                {
                    var tipoFiltro = tiposPermissoesConjunto[j];
                    // The table and value column of a permission type come from the list of all
                    // types; the first match on TipoColuna is used.
                    var tipoAtual = todosOsTipos.FirstOrDefault(t => t.TipoColuna == tipoFiltro);
                    // A permission type with no matching entry in the list of all types adds no
                    // condition.
                    if (tipoAtual != null)
                    {
                        if (!principalString.EndsWith('('))
                            principalString += " AND ";

                        // Collects all values of this type within the current set only; values
                        // from other sets never mix into this IN list.
                        var permissoesFiltradas = conjuntoPermissao.Where(f => f.Tipo == tipoAtual.TipoColuna);
                        // Each value is converted to a string, embedded single quotes are doubled,
                        // and the value is wrapped in quotes, so numeric keys are compared as text
                        // literals.
                        principalString += $" {tipoAtual.Tabela}.{tipoAtual.NomeColunaValor} IN ({string.Join(",", permissoesFiltradas.Select(f => "'" + Convert.ToString(f.Valor)?.Replace("'", "''") + "'"))}) ";
                    }
                }
                // A set whose types all lack a match adds no condition, so its group holds an always-true one.
                if (principalString.EndsWith('('))
                    principalString += " 1=1 ";
            }

            if (principalString != "")
                sql += " Where " + principalString + ")";

            // Grouping by the entity's ID collapses the one-row-per-sale (or per sale item) result
            // of the joins into one row per entity.
            sql += $" Group By {tipo.Tabela}.ID ";
            #endregion

            // Dapper maps the selected columns onto T by name, so the column list must match T's
            // properties.
            return await DatabaseServices.QueryAsync<T>(stringConexao, sql, chaveLicenca);
        }

        /// <summary>
        /// Compara duas entidades pelo campo Nome, alfabeticamente.
        /// </summary>
        public int CompareTo(Entidade? other) => string.Compare(Nome, other!.Nome);

        /// <inheritdoc/>
        public override string ToString() => Nome?.ToString() ?? "";

        /// <summary>
        /// Retorna a relação de VendaID, ProdutoID e Valor de cálculo, com possibilidade de filtro apenas nos itens selecionados.
        /// </summary>
        public abstract Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados);

        /// <summary>
        /// Retorna a relação de VendaID, ProdutoID e Valor de cálculo no período informado, com possibilidade de filtro apenas nos itens selecionados.
        /// </summary>
        public abstract Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim);

        /// <summary>
        /// Retorna a relação de VendaID, ProdutoID e Valor de cálculo, com possibilidade de filtro apenas nos itens selecionados.
        /// </summary>
        public abstract IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados);

        /// <summary>
        /// Lista entidades em memória que possuem itens de VendaProduto vinculados.
        /// Útil para agregações ou filtros internos.
        /// </summary>
        public abstract IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto);

        /// <summary>
        /// Lista entidades em memória que possuem itens de VendaProduto vinculados.
        /// Útil para agregações ou filtros internos.
        /// </summary>
        public abstract IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas);

        /// <summary>
        /// Lista todas as entidades permitidas para o usuário atual, de acordo com as permissões e filtros ativos.
        /// </summary>
        public abstract IEnumerable<Entidade> Lista(Database virtualDatabase);

        /// <summary>
        /// Lista todas as entidades do banco de dados, sem considerar permissões ou filtros.
        /// </summary>
        public abstract IEnumerable<Entidade> ListaTodos(Database virtualDatabase);

        /// <summary>
        /// Retorna uma cópia da entidade atual.
        /// </summary>
        public abstract Entidade Clone();
    }
}
