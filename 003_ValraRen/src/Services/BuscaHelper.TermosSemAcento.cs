/*
 * Lowercases a search phrase, strips accents per character, trims it and splits on spaces; an
 * empty phrase gives one empty term.
 */
using Cyreren.Helpers.Functions;
using System;
using System.Linq;

namespace ValraRen.Services
{
	public class BuscaHelper
	{
		public string[] Termos { get; private set; }


		public BuscaHelper(string termoBusca)
		{
			string termoSimplificado = string.Concat(from u in termoBusca select FuncoesString.RemoverAcentos(u, false).ToLower());
			Termos = termoSimplificado.Trim().Split(' ');
		}
	}
}
