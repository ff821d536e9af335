/*
 * Holds a double value paired with a float percentage, and its text form shows only the value.
 */
namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes
{
   public class GraficoValorPercentual
   {
      public GraficoValorPercentual(double valor, float percentual)
      {
         Valor     = valor;
         Percentual = percentual; 
      }

      public double Valor        { get; set; }

      public float Percentual    { get; set; }

      public override string ToString()
      {
         // Formats with the current culture and leaves Percentual out of the text.
         return Valor.ToString();
      }
   }
}
