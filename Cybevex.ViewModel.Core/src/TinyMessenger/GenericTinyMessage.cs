/*
 * Messages that carry typed content along with a weakly held sender from TinyMessageBase, which
 * rejects a null sender. The cancellable variant also carries a cancel action, which must be
 * non-null or construction throws ArgumentNullException.
 */
using System;

namespace TinyMessenger
{
 public class GenericTinyMessage<TContent>
 : TinyMessageBase
 {
  public TContent Content
  {
   get;
   protected set;
  }

  public GenericTinyMessage(object sender, TContent content)
  : base(sender)
  {
   Content = content;
  }
 }
 public class CancellableGenericTinyMessage<TContent>
 : TinyMessageBase
 {
  public Action Cancel { get; protected set; }
  public TContent Content
  {
   get;
   protected set;
  }

  public CancellableGenericTinyMessage(object sender, TContent content, Action cancelAction)
  : base(sender)
  {
    if (cancelAction == null)
    {
      throw new ArgumentNullException("cancelAction");
    }

    Content = content;
    Cancel = cancelAction;
  }
 }
}
