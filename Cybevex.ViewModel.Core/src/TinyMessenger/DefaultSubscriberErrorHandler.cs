/*
 * Error handler whose Handle method is empty, so exceptions passed to it are discarded.
 */
using System;

namespace TinyMessenger
{
 public class DefaultSubscriberErrorHandler
 : ISubscriberErrorHandler
 {
  public void Handle(ITinyMessage message, Exception exception)
  {
  }
 }
}
