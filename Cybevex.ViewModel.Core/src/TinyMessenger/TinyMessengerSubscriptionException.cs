using System;

namespace TinyMessenger
{
 public class TinyMessengerSubscriptionException
 : Exception
 {
  /// <summary>
  /// For example, typeof(SavedMessage) gives "Unable to add subscription for
  /// Talrarix.Messages.SavedMessage : " followed by the reason.
  /// </summary>
  private const string ERROR_TEXT = "Unable to add subscription for {0} : {1}";

  public TinyMessengerSubscriptionException(Type messageType, string reason)
  : base(String.Format(ERROR_TEXT, messageType, reason))
  {
  }

  public TinyMessengerSubscriptionException(Type messageType, string reason, Exception innerException)
  : base(String.Format(ERROR_TEXT, messageType, reason), innerException)
  {
  }
 }
}
