/*
 * Parameterless exception whose type alone signals the condition, with no custom message.
 */
namespace ValraRen.VirtualDatabase.Model
{
    public class EmptyDatabaseException : Exception
    {
        public EmptyDatabaseException() : base()
        {
        }
    }
}
