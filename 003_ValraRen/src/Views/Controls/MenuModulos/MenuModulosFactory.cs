/*
 * Builds the side menu's tree of module categories, each holding modules and optionally
 * subcategories, with titles, icons, colors, tooltips and search keywords. Icons and most colors
 * are looked up by key in the running WPF application's resources. Tooltip preview images are
 * loaded from pack URIs through an image converter. Each category's expanded state is read from
 * the supplied preferences object. Each category also gets a callback that writes a changed state
 * back to that object and saves it straight away, so the same preferences instance stays
 * referenced by every menu the factory returns.
 */
using ValraRen.Controls.MenuModulos;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Services;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Controls.MenuModulos
{
    /// <summary>
    /// Holds no fields, so nothing is cached between calls. Every call to GetAll rebuilds the whole
    /// tree and performs every resource lookup and image load again. The callers get new category
    /// and module objects each time, and two results never share menu items.
    /// </summary>
    public static class MenuModulosFactory
    {
        /// <summary>
        /// Preconditions: preferencias must not be null, because its properties are read while the
        /// first category is built. Application.Current must be set, with its resource dictionaries
        /// loaded. Every resource key used below must exist, because Application.FindResource
        /// throws when a key is not found. A failure at any point aborts the whole build, and no
        /// partial list is returned. Each AberturaAlterada lambda captures preferencias, so
        /// toggling a category later writes to the same instance passed here.
        /// </summary>
        public static List<MenuModuloCategoria> GetAll(IPreferencias preferencias)
        {
            // Five top-level categories in this order: Acompanhamento, Vendas, Clientes,
            // Representantes, Mapas. Vendas has two subcategories and Clientes has three, giving
            // 31 modules in total. Some titles repeat across categories: "Atividade" and "Curva
            // ABC" each appear under Clientes and under Mapas, and "Representantes" is both a
            // category and a module title. The eModulo value, not Titulo, is what tells such items
            // apart. A module's Categoria string is typed by hand and is not taken from its
            // parent. For example, modules under "Análise de vendas" carry "Análises", and the one
            // under "Comportamento" carries "Clientes".
            List<MenuModuloCategoria> menus = [
                new MenuModuloCategoria {
                    // The preference property that backs each category does not always share its
                    // title. This category reads and writes MenuResumoDeVendasAberto. Vendas uses
                    // MenuEvolucaoAberto, and Clientes uses MenuDesempenhoAberto. When adding a
                    // category, give it its own preference property for both Aberto and
                    // AberturaAlterada. Reusing another category's property would make the two
                    // share one saved expanded state. Each AberturaAlterada call sets the property
                    // and then calls Salvar, so every expand or collapse is persisted immediately
                    // rather than batched. The cast to SolidColorBrush throws if the resource
                    // under that key is some other kind of brush.
                    Titulo = "Acompanhamento",
                    Icone = GetResourceImage("IconeMenuAcompanhamento"),
                    DescricaoToolTip = "Tenha um panorama dos acontecimentos recentes no comercial de sua empresa",
                    Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloAcompanhamentoSolid"),
                    Aberto = preferencias.MenuResumoDeVendasAberto,
                    Visivel = true,
                    AberturaAlterada = (novaAbertura) => { preferencias.MenuResumoDeVendasAberto = novaAbertura; preferencias.Salvar(); },
                    Modulos = [
                        new() { Modulo = eModulo.ResumoVendasDia, Titulo = "Diário", Icone = GetResourceImage("IconeMenuDia"),
                            IconeSelecionado = GetResourceImage("IconeMenuDiaSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-resumo-dia.png"),
                            DescricaoToolTip = "Acompanhe diariamente o desempenho de suas vendas.",
                            Categoria = "Acompanhamento",
                            Keywords = ["painel", "dashboard", "resumo", "vendas", "acompanhamento", "dia", "diário", "painel", "recentes"]
                        },
                        new() { Modulo = eModulo.ResumoVendasSemana, Titulo = "Semanal", Icone = GetResourceImage("IconeMenuSemana"),
                            IconeSelecionado = GetResourceImage("IconeMenuSemanaSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-resumo-semana.png"),
                            DescricaoToolTip = "Um resumo da semana de vendas em sua empresa.",
                            Categoria = "Acompanhamento",
                            Keywords = ["painel", "dashboard", "resumo", "vendas", "acompanhamento", "semana", "semanal", "painel", "recentes"]
                        },
                        new() { Modulo = eModulo.ResumoVendasMes, Titulo = "Mensal", Icone = GetResourceImage("IconeMenuMes"),
                            IconeSelecionado = GetResourceImage("IconeMenuMesSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-resumo-mes.png"),
                            DescricaoToolTip = "Um compilado com as vendas e destaques do mês",
                            Categoria = "Acompanhamento",
                            Keywords = ["painel", "dashboard", "resumo", "vendas", "acompanhamento", "mês", "mensal", "painel", "recentes"]
                        },
                        new() { Modulo = eModulo.Metas, Titulo = "Metas", Icone = GetResourceImage("IconeMenuMeta"),
                            IconeSelecionado = GetResourceImage("IconeMenuMetaSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-metas.png"),
                            DescricaoToolTip = "Crie a acompanhe objetivos de vendas para você e sua equipe.",
                            Categoria = "Acompanhamento",
                            Keywords = ["desempenho", "metas", "objetivos", "valores", "meta de vendas", "abertura de clientes", "conquista", "dashboard", "painel", "acompanhamento"]
                        }
                    ]
                },
                new () {
                    Titulo = "Vendas",
                    AberturaAlterada = (novaAbertura) => { preferencias.MenuEvolucaoAberto = novaAbertura; preferencias.Salvar(); },
                    Icone = GetResourceImage("IconeMenuVendas"),
                    DescricaoToolTip = "Análises históricas de vendas",
                    Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloVendas"),
                    Aberto = preferencias.MenuEvolucaoAberto,
                    Visivel = true,
                    Modulos = [
                        new() { Modulo = eModulo.Pedidos, Titulo = "Pedidos", Icone = GetResourceImage("IconeModuloPedidos"), IconeSelecionado = GetResourceImage("IconeModuloPedidosSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-pedidos.png"),
                            DescricaoToolTip = "Todos os pedidos de vendas",
                            Categoria = "Vendas",
                            Keywords = ["pedidos", "vendas", "listagem"]
                        }
                    ],
                    SubCategorias = [
                        new() { Titulo = "Histórico", Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloVendas"),
                            Icone = GetResourceImage("IconeMenuEvolucao"), AberturaAlterada = (novaAbertura) => { preferencias.MenuVendasHistoricoAberto = novaAbertura; preferencias.Salvar();},
                            Aberto = preferencias.MenuVendasHistoricoAberto,
                            Modulos = [
                                new() { Modulo = eModulo.EvolucaoDeVendas, Titulo = "Evolução", Icone = GetResourceImage("IconeMenuEvolucaoDeVendas"), IconeSelecionado = GetResourceImage("IconeMenuEvolucaoDeVendasSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-total-por-data.png"),
                                    DescricaoToolTip = "Evolução histórica de valores",
                                    Categoria = "Histórico",
                                    Keywords = ["evolução", "histórico", "gráfico", "períodos", "datas", "crescimento", "queda"]
                                },
                                new() { Modulo = eModulo.RelatorioEvolucaoLinhaDoTempo, Titulo = "Evolução Detalhada", Icone = GetResourceImage("IconeMenuEvolucaoDetalhada"), IconeSelecionado = GetResourceImage("IconeMenuEvolucaoDetalhadaSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-linha-do-tempo.png"),
                                    DescricaoToolTip = "Uma visão da evolução agrupando as vendas por elementos, como representantes, clientes, cidades dentro outros.",
                                    Categoria = "Histórico",
                                    Keywords = ["evolução", "evolução detalhada", "histórico", "gráfico", "detalhado", "detalhada", "linha do tempo", "períodos", "datas", "crescimento", "queda"]
                                },
                                new() { Modulo = eModulo.ComparacaoDePeriodos, Titulo = "Comparação de Períodos", Icone = GetResourceImage("IconeComparacaoPeriodos"), IconeSelecionado = GetResourceImage("IconeComparacaoPeriodosSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-comparacao-periodos.png"),
                                    DescricaoToolTip = "Compare o crescimento de valores entre dois períodos.",
                                    Categoria = "Histórico",
                                    Keywords = ["evolução", "comparação", "períodos", "histórico", "comparativo", "datas", "comparação de períodos", "crescimento", "queda"]
                                }
                            ]
                        },
                        new() { Titulo = "Análise de vendas", Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloVendas"),
                            Icone = GetResourceImage("IconeMenuAnalise"),
                            Aberto = preferencias.MenuVendasAnaliseAberto,
                            AberturaAlterada = (novaAbertura) => { preferencias.MenuVendasAnaliseAberto = novaAbertura; preferencias.Salvar();},
                            Modulos = [
                                new() { Modulo = eModulo.DashboardVendas, Titulo = "Valores e KPIs",
                                    Icone = GetResourceImage("IconeHistoricoEKPIs"),
                                    IconeSelecionado = GetResourceImage("IconeHistoricoEKPIsSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-dashboard-vendas.png"),
                                    DescricaoToolTip = "Análise geral e histórica de valores, quantidades e indicadores.",
                                    Categoria = "Análises",
                                    Keywords = ["análise", "kpis", "indicadores", "valores", "histórico", "maiores", "quantidades", "dashboard", "painel"]
                                },
                                new() { Modulo = eModulo.RelatorioVendas, Titulo = "Totais de Vendas",
                                    Icone = GetResourceImage("IconeMenuRelatorioVendas"),
                                    IconeSelecionado = GetResourceImage("IconeMenuRelatorioVendasSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-relatorio-vendas.png"),
                                    DescricaoToolTip = "Relatórios com valores e KPIs organizados por Cliente, Produto, Representante ou qualquer outro elemento de suas vendas.",
                                    Categoria = "Análises",
                                    Keywords = ["análise", "relatório", "indicadores", "valores", "quantidades", "clientes", "produtos", "listagem", "vendas", "totais de vendas"]
                                },
                                new() { Modulo = eModulo.Ranking, Titulo = "Ranking",
                                    Icone = GetResourceImage("IconeMenuRanking"),
                                    IconeSelecionado = GetResourceImage("IconeMenuRankingSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-ranking.png"),
                                    DescricaoToolTip = "Ordena elementos analisados do maior para o menor.",
                                    Categoria = "Análises",
                                    Keywords = ["desempenho", "maiores", "valores", "top", "gráfico", "relatório", "ranking", "rankeamento"]
                                },
                                new() { Modulo = eModulo.Funil, Titulo = "Funil",
                                    Icone = GetResourceImage("IconeMenuFunil"),
                                    IconeSelecionado = GetResourceImage("IconeMenuFunilSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-funil.png"),
                                    DescricaoToolTip = "Crie análises aprofundadas do tipo 'cascata' ou 'drill down', clicando em cada elemento para visualizar mais detalhes.",
                                    Categoria = "Análises",
                                    Keywords = ["análise", "kpis", "indicadores", "valores", "funil", "cascata", "filtro", "segmento", "detalhe", "quantidades", "relatório", "drilldown"]
                                },
                                new() { Modulo = eModulo.TabelaDinamica, Titulo = "Tabela Dinâmica",
                                    Icone = GetResourceImage("IconeMenuTabelaDinamica"),
                                    IconeSelecionado = GetResourceImage("IconeMenuTabelaDinamicaSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-tabela-dinamica.png"),
                                    DescricaoToolTip = "Cria uma matriz de vendas com informações cruzadas entre linhas e colunas.",
                                    Categoria = "Análises",
                                    Keywords = ["análise", "relatório", "cubo", "olap", "tabela dinâmica", "cruzamento", "eixos", "detalhada"]
                                }
                            ]
                        }
                    ]
                },
                new () {
                    Titulo = "Clientes",
                    Icone = GetResourceImage("IconeMenuClientesTitulo"),
                    DescricaoToolTip = "Conheça em detalhes sua carteira de clientes",
                    Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloClientes"),
                    Aberto = preferencias.MenuDesempenhoAberto,
                    Visivel = true,
                    AberturaAlterada = (novaAbertura) => { preferencias.MenuDesempenhoAberto = novaAbertura; preferencias.Salvar(); },
                    Modulos = [
                        new() { Modulo = eModulo.Clientes, Titulo = "Clientes", Icone = GetResourceImage("IconeMenuClientes"), IconeSelecionado = GetResourceImage("IconeMenuClientesSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-clientes.png"),
                            DescricaoToolTip = "Um raio-x completo de cada cliente analisado de forma individual.",
                            Categoria = "Clientes",
                            Keywords = ["clientes", "raio-x", "geral", "análise", "vendas", "kpis", "valores", "histórico", "quantidades", "dashboard", "painel"]
                        }
                    ],
                    SubCategorias = [
                        new() {
                            // Subcategories are built from the same type as top-level categories
                            // but set fewer members. They give no Visivel and no DescricaoToolTip,
                            // so those keep whatever the type's initializers give them. Each
                            // subcategory still has its own preference property for its expanded
                            // state, here MenuClientesAnaliseAberto. The three modules below mark
                            // their Categoria as "Clientes" rather than this subcategory's title.
                            // Anything that groups or searches modules by Categoria will therefore
                            // place them with the parent category's module.
                            Titulo = "Análise de clientes",
                            Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloClientes"),
                            Icone = GetResourceImage("IconeMenuAnaliseClientes"),
                            Aberto = preferencias.MenuClientesAnaliseAberto,
                            AberturaAlterada = (novaAbertura) => { preferencias.MenuClientesAnaliseAberto = novaAbertura; preferencias.Salvar();},
                            Modulos = [
                                 new() { Modulo = eModulo.RelatorioAtividadeComposicaoCarteira, Titulo = "Atividade", Icone = GetResourceImage("IconeMenuComposicaoCarteira"),
                                    IconeSelecionado = GetResourceImage("IconeMenuComposicaoCarteiraSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-relatorio-atividade.png"),
                                    DescricaoToolTip = "Visualize clientes e cidades categorizados de acordo com a data desde a última venda.",
                                    Categoria = "Clientes",
                                    Keywords = ["saúde", "atividade", "clientes", "recente", "última compra", "ativos", "inativos", "quase inativos", "recuperados", "novos", "ativação", "carteira", "relatório", "composição"]
                                },
                                 new() { Modulo = eModulo.Avaliacao, Titulo = "Avaliação", Icone = GetResourceImage("IconeMenuAvaliacao"),
                                    IconeSelecionado = GetResourceImage("IconeMenuAvaliacaoSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-avaliacao.png"),
                                    DescricaoToolTip = "Clientes avaliados de acordo com a classificação RFV, que atribui uma nota de acordo com a atividade, frequencia e ticket médio do cliente.",
                                    Categoria = "Clientes",
                                    Keywords = ["desempenho", "avaliação", "classificação", "rfv", "maiores", "estrelas", "nota", "clientes", "ranking", "top", "relatório"]
                                },
                                new() { Modulo = eModulo.RelatorioCurvaABC, Titulo = "Curva ABC",
                                    Icone = GetResourceImage("IconeComposicaoCurvaABC"),
                                    IconeSelecionado = GetResourceImage("IconeComposicaoCurvaABCSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-relatorio-curvaabc.png"),
                                    DescricaoToolTip = "Clientes categorizados em classes A, B ou C, de acordo com seu total de vendas.",
                                    Categoria = "Clientes",
                                    Keywords = ["desempenho", "pareto", "paretto", "curva abc", "classificação", "clientes", "faixas", "maiores", "percentual", "percentagem", "porcentagem", "relatório"]
                                }
                            ]
                        },
                        new() { Titulo = "Aberturas e Perdas", Icone = GetResourceImage("IconeMenuAberturaClientes") , Cor =(SolidColorBrush)Application.Current.FindResource("CorModuloClientes"),
                            Aberto = preferencias.MenuClientesAberturasEPerdasAberto,
                            AberturaAlterada = (novaAbertura) => { preferencias.MenuClientesAberturasEPerdasAberto = novaAbertura; preferencias.Salvar();},
                            Modulos = [
                                new() { Modulo = eModulo.DashboardAtividade, Titulo = "Visão Geral", Icone = GetResourceImage("IconeMenuDashboardAtividade"),
                                    IconeSelecionado = GetResourceImage("IconeMenuDashboardAtividadeSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-dashboard-atividade.png"),
                                    DescricaoToolTip = "Uma visão geral de sua carteira incluindo status de clientes e cidades, aberturas mensais, churn rate e taxa de ativação.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["saúde", "atividade", "clientes", "recente", "última compra", "ativos", "inativos", "quase inativos", "recuperados", "novos", "ativação", "carteira", "dashboard", "painel", "visão geral", "churn", "ativação", "histórico"] },

                                 new() { Modulo = eModulo.Aquisicao, Titulo = "Clientes Abertos", Icone = GetResourceImage("IconeMenuTotalAberturas"),
                                    IconeSelecionado = GetResourceImage("IconeMenuTotalAberturasSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-total-aberturas.png"),
                                    DescricaoToolTip = "Descubra os compeões de aberturas de clientes em quantidade e fidelidade.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["clientes", "fideliza", "novo", "ativação", "carteira", "abertura", "conquista"]
                                },
                                new() { Modulo = eModulo.AberturaClientesView, Titulo = "Histórico de Aberturas",
                                    Icone = GetResourceImage("IconeMenuHistoricoAberturas"),
                                    IconeSelecionado = GetResourceImage("IconeMenuHistoricoAberturasSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-historico-ativacao.png"),
                                    DescricaoToolTip = "Visualize a evolução de clientes conquistados.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["atividade", "clientes", "recente", "primeira compra", "novos", "ativação", "carteira", "abertura", "conquista", "novo cliente", "novos clientes", "detalhado", "novos clientes"]
                                },
                                new() { Modulo = eModulo.RiscoDePerda, Titulo = "Risco de Perda", Icone = GetResourceImage("IconeMenuRiscoDePerda"),
                                    IconeSelecionado = GetResourceImage("IconeMenuRiscoDePerdaSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-risco-de-perda.png"),
                                    DescricaoToolTip = "Relação de clientes que estão deixando de comprar.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["atividade", "clientes", "perda", "última compra", "ativação", "carteira", "churn", "quase inativo", "perdido", "risco"]
                                },
                                new() { Modulo = eModulo.Movimentacao, Titulo = "Movimentação", Icone = GetResourceImage("IconeMovimentacao"),
                                    IconeSelecionado = GetResourceImage("IconeMovimentacaoSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-movimentacao.png"),
                                    DescricaoToolTip = "Acompanhe a abertura e perda de clientes da carteira ao longo do tempo.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["saúde", "atividade", "clientes", "recente", "última compra", "ativos", "inativos", "quase inativos", "recuperados", "novos", "ativação", "carteira", "movimentação", "histórico", "aberturas", "perdas", "recuperação", "saldo", "gráfico", "relatório", "evasão", "churn"]
                                },
                                new() { Modulo = eModulo.RelatorioAtividadeHistorico, Titulo = "Histórico de Clientes", Icone = GetResourceImage("IconeMenuHistoricoCarteira"),
                                    IconeSelecionado = GetResourceImage("IconeMenuHistoricoCarteiraSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-historico-atividade.png"),
                                    DescricaoToolTip = "Acompanhe cada mudança de status de atividade de seus clientes.",
                                    Categoria = "Aberturas e Perdas",
                                    Keywords = ["saúde", "atividade", "clientes", "recente", "última compra", "ativos", "inativos", "quase inativos", "recuperados", "novos", "ativação", "carteira", "extrato", "histórico", "diário", "histórico de atividade", "status", "datas", "dias"]
                                }
                            ]
                        },
                        new() { Titulo = "Comportamento", Cor = (SolidColorBrush)Application.Current.FindResource("CorModuloClientes"),
                            Icone = GetResourceImage("IconeMenuComportamento"),
                            Aberto = preferencias.MenuClientesComportamentoAberto,
                            AberturaAlterada = (novaAbertura) => { preferencias.MenuClientesComportamentoAberto = novaAbertura; preferencias.Salvar();},
                            Modulos = [
                                 new() { Modulo = eModulo.FrequenciaDeCompra, Titulo = "Frequência de compras", Novo = false,
                                    Icone = GetResourceImage("IconeMenuClienteFrequencia"), IconeSelecionado = GetResourceImage("IconeMenuClienteFrequenciaSelecionado"),
                                    ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-frequencia.png"),
                                    DescricaoToolTip = "Analise o ritmo de compra de seus clientes, identificando os mais constantes e os menos ativos.",
                                    Categoria = "Clientes",
                                    Keywords = ["relatório", "clientes", "frequência", "ritmo", "top", "constantes", "ativos", "dias", "tempo"]
                                }
                            ]
                        }
                    ],
                },
                new () {
                    Titulo = "Representantes",
                    Icone = GetResourceImage("IconeMenuRepresentantes"),
                    DescricaoToolTip = "Análise de vendedores externos",
                    Cor = "#F3996D".ToBrush(),
                    Aberto = preferencias.MenuRepresentantesAberto,
                    Visivel = true,
                    AberturaAlterada = (novaAbertura) => { preferencias.MenuRepresentantesAberto = novaAbertura; preferencias.Salvar(); },
                    Modulos = [
                        new() { Modulo = eModulo.Representantes, Titulo = "Representantes", Icone = GetResourceImage("IconeMenuRepresentantes"), IconeSelecionado = GetResourceImage("IconeMenuRepresentantesSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-representantes.png"),
                            DescricaoToolTip = "Analise individualmente a performance de cada vendedor de sua equipe.",
                            Categoria = "Representantes",
                            Keywords = ["representantes", "dashboard", "vendedores", "externos"],
                            Novo = false
                        },
                        new() { Modulo = eModulo.Atendimentos, Titulo = "Atendimentos", Icone = GetResourceImage("IconeMenuAtendimentos"), IconeSelecionado = GetResourceImage("IconeMenuAtendimentosSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-atendimentos.png"),
                            DescricaoToolTip = "Relatório com atendimentos, vendas e clientes de todos os representantes.",
                            Categoria = "Representantes",
                            Keywords = ["representantes", "atendimentos", "vendas", "clientes atendidos", "totais", "relatório", "listagem", "vendedores"],
                            Novo = false
                        },
                        new() { Modulo = eModulo.ComparativoDePerformance, Titulo = "Painel de Performance", Icone = GetResourceImage("IconeComparativoRepresentantes"),
                            IconeSelecionado = GetResourceImage("IconeComparativoRepresentantesSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-comparativo-representantes.png"),
                            DescricaoToolTip = "Painel com rankings comparativos de performance de vendedores.",
                            Categoria = "Representantes",
                            Keywords = ["representantes", "performance", "comparativo", "painel", "ranking", "gráficos", "top", "mais", "vendedores", "externos", "valores"],
                        }
                    ]
                },
                new () {
                    Titulo = "Mapas",
                    Icone = GetResourceImage("IconeMenuMapa"),
                    DescricaoToolTip = "Visualizações geográficas de vendas em mapas",
                    Cor = "#F58787".ToBrush(),
                    Aberto = preferencias.MenuMapasAberto,
                    Visivel = true,
                    AberturaAlterada = (novaAbertura) => { preferencias.MenuMapasAberto = novaAbertura; preferencias.Salvar(); },
                    Modulos = [
                        new() { Modulo = eModulo.MapaCalor, Titulo = "Calor", Icone = GetResourceImage("IconeMapaCalor"),
                            IconeSelecionado = GetResourceImage("IconeMapaCalorSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-mapa-vendas.png"),
                            DescricaoToolTip = "Regiões destacadas de acordo com valores em vendas.",
                            Categoria = "Mapas",
                            Keywords = ["mapas", "calor", "heatmap", "geolocalização", "vendas", "maps"]
                        },
                        new() { Modulo = eModulo.MapaAtividade, Titulo = "Atividade", Icone = GetResourceImage("IconeMapaAtividade"),
                            IconeSelecionado = GetResourceImage("IconeMapaAtividadeSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-mapa-atividade.png"),
                            DescricaoToolTip = "Visualize em um mapa os clientes ou cidades categorizadas de acordo com o tempo desde a última venda.",
                            Categoria = "Mapas",
                            Keywords = ["mapas", "atividade", "última compra", "geolocalização", "clientes", "carteira", "maps"]
                        },
                        new() { Modulo = eModulo.MapaRepresentantes, Titulo = "Representantes", Icone = GetResourceImage("IconeMapaRepresentante"),
                            IconeSelecionado = GetResourceImage("IconeMapaRepresentanteSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-mapa-representantes.png"),
                            DescricaoToolTip = "Seus clientes plotados em um mapa, e coloridos de acordo com seus representantes.",
                            Categoria = "Mapas",
                            Keywords = ["mapas", "representantes", "vendedores", "geolocalização", "maps"]
                        },
                        new() { Modulo = eModulo.MapaCurvaABC, Titulo = "Curva ABC", Icone = GetResourceImage("IconeMapaCurvaABC"),
                            IconeSelecionado = GetResourceImage("IconeMapaCurvaABCSelecionado"),
                            ImagemTooltip = GetUrlImage("pack://application:,,,/Images/menu-print-mapa-curvaabc.png"),
                            DescricaoToolTip = "Clientes categorizados em classes A, B ou C, de acordo com seu total de vendas.",
                            Categoria = "Mapas",
                            Keywords = ["mapas", "curva abc", "paretto", "total", "geolocalização", "clientes", "carteira", "maps"]
                        },
                    ]
                }
            ];

            // The collection expression with a spread copies the elements into a new
            // List<MenuModuloCategoria>. The category objects themselves are the same references
            // that were just built. Because menus is local and never stored, the copy gives no
            // extra isolation beyond what a fresh build already provides. Callers may add to or
            // remove from the returned list freely without affecting later calls.
            return [.. menus];
        }

        /// <summary>
        /// Fetches a menu icon by resource key from the application's resources. The key names used
        /// above, such as "IconeMenuDia" and "IconeMenuDiaSelecionado", must be defined in a
        /// dictionary reachable from Application.Current. When that is not so, FindResource throws
        /// and the whole GetAll call fails. Icons are required here, unlike tooltip images, which
        /// come from GetUrlImage.
        /// </summary>
        private static ImageSource GetResourceImage(string resourceName)
        {
            // The direct cast throws InvalidCastException if the key resolves to something that is
            // not an ImageSource. This makes a misconfigured resource fail loudly at menu build
            // time. It never produces a module with a null icon.
            return (ImageSource)Application.Current.FindResource(resourceName);
        }

        /// <summary>
        /// Turns a pack URI string into an image for the tooltip previews. The return type is
        /// nullable because the result is converted with 'as' rather than cast, so ImagemTooltip
        /// can end up null. Any code that shows ImagemTooltip must handle that case. Icon lookups,
        /// by contrast, never yield null.
        /// </summary>
        private static ImageSource? GetUrlImage(string urlSorce)
        {
            // A new ImageSourceConverter is created on every call, once per module, so 31
            // converters per GetAll. Nothing is shared or cached between conversions.
            TypeConverter converter = new ImageSourceConverter();
            return converter.ConvertFromString(urlSorce) as ImageSource;
        }
    }
}
