/*
 * Singleton proxy whose single instance is created in the static constructor; the private
 * constructor prevents other instances. Deliver passes each message straight to the subscription.
 */
namespace TinyMessenger
{
 public sealed class DefaultTinyMessageProxy
 : ITinyMessageProxy
 {
  private static readonly DefaultTinyMessageProxy _Instance;

  static DefaultTinyMessageProxy()
  {
   _Instance = new DefaultTinyMessageProxy();
  }

  public static DefaultTinyMessageProxy Instance
  {
   get
   {
    return _Instance;
   }
  }

  private DefaultTinyMessageProxy()
  {
  }

  public void Deliver(ITinyMessage message, ITinyMessageSubscription subscription)
  {
   subscription.Deliver(message);
  }
 }
}
