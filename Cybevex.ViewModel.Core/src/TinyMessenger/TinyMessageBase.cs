/*
 * Base message that holds its sender through a WeakReference, so the message does not keep the
 * sender alive. Sender returns null once the sender is collected; a null sender is rejected.
 */
using System;

namespace TinyMessenger
{
 public abstract class TinyMessageBase
 : ITinyMessage
 {
  private readonly WeakReference _Sender;

  public object Sender
  {
   get
   {
    return (_Sender != null) ? _Sender.Target : null;
   }
  }

  public TinyMessageBase(object sender)
  {
   if (sender == null)
   {
    throw new ArgumentNullException("sender");
   }

   _Sender = new WeakReference(sender);
  }
 }
}
