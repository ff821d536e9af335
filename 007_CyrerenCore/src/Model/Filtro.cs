namespace Cyreren.Core.Model
{
    public class Filtro
    {
        public eTipoColuna Tipo { get; private set; }

        public int? Id { get; private set; }

        public string Valor { get; private set; }

        /// <summary>
        /// Id is declared nullable, but this constructor always sets it.
        /// </summary>
        public Filtro(eTipoColuna tipo, int id, string valor)
        {
            this.Tipo = tipo;
            this.Id = id;
            this.Valor = valor;
        }

        /// <summary>
        /// Two filters are equal when Tipo and Valor match; Id is ignored. Comparing with null or
        /// with a non-Filtro returns false.
        /// </summary>
        public override bool Equals(object obj)
        {
            var item = obj as Filtro;

            if (item != null)
                return this.Tipo.Equals(item.Tipo) && this.Valor.Equals(item.Valor);
            else
                return false;
        }

        /// <summary>
        /// The hash uses the same two fields as Equals, so equal filters land in the same bucket.
        /// </summary>
        public override int GetHashCode()
        {
            int hashCode = -761150184;

            hashCode = hashCode * -1521134295 + this.Tipo.GetHashCode();
            hashCode = hashCode * -1521134295 + System.Collections.Generic.EqualityComparer<string>.Default.GetHashCode(Valor);

            return hashCode;
        }
    }
}
