/*
 * Two device platforms: iOS, which is 0 and the default, and Android, which is 1.
 */
namespace Cybevex.Model
{
    public enum DeviceType
    {
        iOS = 0,
        Android = 1
    }
}
