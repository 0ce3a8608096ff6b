/*
 * Two device environments: Production, which is 0 and the default, and Sandbox, which is 1.
 */
namespace Cybevex.Model
{
    public enum DeviceEnvironment
    {
        Production = 0,
        Sandbox = 1
    }
}
