/*
 * Holds the customer ID that CrmApiServices reads from the licence lookup JSON.
 */
namespace Cyreren.Integrador.Services
{
    public class ClienteResponse
    {
        public int ID { get; set; }
    }
}
