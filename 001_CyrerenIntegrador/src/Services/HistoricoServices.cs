/*
 * Writes import history entries through HistoricoRepository: one kind for a success, one for
 * validation failures with per-line errors, and one for a general error message. Every entry
 * stores the database's file name and full path, the operation, the input file, whether the run
 * was automatic, and the local time.
 */
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Repositories;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Cyreren.Integrador.Services
{
    public static class HistoricoServices
    {
        public static int IncluiHistoricoSucesso(string caminhoBanco, string operacao, string caminhoArquivo, bool automatico)
        {
            // The short name comes from Path.GetFileName; for example, C:\dados\loja.db is stored
            // as 'loja.db'. Success entries carry an empty error message.
            RegistroHistorico registro = new RegistroHistorico(
                banco: Path.GetFileName(caminhoBanco),
                caminhoCompleto: caminhoBanco,
                operacao: operacao,
                caminhoArquivo: caminhoArquivo,
                automatico: automatico,
                sucesso: true,
                data: DateTime.Now,
                mensagemErroGenerico: "");

            // Only this variant returns the repository's result to the caller.
            return HistoricoRepository.Incluir(registro);
        }

        public static void IncluiHistoricoErroValidacao(string caminhoBanco, string operacao, string caminhoArquivo, bool automatico, List<ErroImportacao> erros)
        {
            RegistroHistorico registro = new RegistroHistorico(
                banco: Path.GetFileName(caminhoBanco),
                caminhoCompleto: caminhoBanco,
                operacao: operacao,
                caminhoArquivo: caminhoArquivo,
                automatico: automatico,
                sucesso: false,
                data: DateTime.Now,
                mensagemErroGenerico: "Erro na validação do arquivo");

            // Each ErroImportacao is mapped field by field; ErroLinha takes the line number first,
            // then the description and the content.
            var errosHistorico = erros.Select(erro => new ErroLinha(erro.NumeroLinha, erro.Descricao, erro.Conteudo)).ToList();
            HistoricoRepository.Incluir(registro, errosHistorico);
        }

        public static void IncluiHistoricoErroGenerico(string caminhoBanco, string operacao, string caminhoArquivo, bool automatico, string mensagem)
        {
            RegistroHistorico registro = new RegistroHistorico(
                banco: Path.GetFileName(caminhoBanco),
                caminhoCompleto: caminhoBanco,
                operacao: operacao,
                caminhoArquivo: caminhoArquivo,
                automatico: automatico,
                sucesso: false,
                data: DateTime.Now,
                mensagemErroGenerico: mensagem);

            HistoricoRepository.Incluir(registro);
        }
    }
}
