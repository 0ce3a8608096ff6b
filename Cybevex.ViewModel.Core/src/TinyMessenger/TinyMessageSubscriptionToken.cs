/*
 * Token that unsubscribes itself from its hub when disposed. The hub is held weakly, so a
 * collected hub is skipped. The message type must implement ITinyMessage, or construction throws.
 */
using System;
using System.Reflection;

namespace TinyMessenger
{
 public sealed class TinyMessageSubscriptionToken
 : IDisposable
 {
  private readonly WeakReference _Hub;
  private readonly Type _MessageType;

  public TinyMessageSubscriptionToken(ITinyMessengerHub hub, Type messageType)
  {
   if (hub == null)
   {
    throw new ArgumentNullException("hub");
   }
   if (!typeof(ITinyMessage).GetTypeInfo().IsAssignableFrom(messageType.GetTypeInfo()))
   {
    throw new ArgumentOutOfRangeException("messageType");
   }

   _Hub = new WeakReference(hub);
   _MessageType = messageType;
  }

  public void Dispose()
  {
   if (_Hub.IsAlive)
   {
    var hub = _Hub.Target as ITinyMessengerHub;
    if (hub != null)
    {
     // Unsubscribe is generic, so the method closed over the stored message type is built by
     // reflection and invoked with this token.
     typeof(ITinyMessengerHub)
        .GetTypeInfo()
        .GetDeclaredMethod("Unsubscribe")
        .MakeGenericMethod(_MessageType)
        .Invoke(hub, new object[] { this });
    }
   }

   GC.SuppressFinalize(this);
  }
 }
}
