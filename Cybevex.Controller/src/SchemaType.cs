/*
 * Lists five schema kinds, each with a fixed integer value.
 */
namespace Cybevex.Controller
{
    public enum SchemaType
    {
        Design = 0,
        Produce = 1,
        Manage = 2,
        Json = 3,
        Denormalized = 4
    }
}
