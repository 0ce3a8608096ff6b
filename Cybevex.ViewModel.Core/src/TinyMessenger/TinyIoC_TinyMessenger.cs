using System;
using System.Linq;

namespace TinyMessenger
{
    /// <summary>
    /// Simple messenger hub for Publish/Subscribe messaging.
    /// </summary>
    public interface ITinyMessengerHub
    {
        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with default reference type (Strong) and using the default thread reference (StrongThreadAction).
        /// All messages of this type will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with delivery action and default reference type (Strong).
        /// All messages of this type will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="proxy">Thread dispatcher</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, ITinyMessageProxy proxy) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with default thread reference (StrongThreadAction).
        /// All messages of this type will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="useStrongReferences">Use strong references to destination and deliveryAction </param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, bool useStrongReferences) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with delivery action.
        /// All messages of this type will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="useStrongReferences">Use strong references to destination and deliveryAction. </param>
        /// <param name="proxy">Thread dispatcher</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, bool useStrongReferences, ITinyMessageProxy proxy) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with the given filter and default thread reference (StrongThreadAction).
        /// Only messages of this type that pass the filter will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="messageFilter">Message filter.</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> or <c>messageFilter</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, Func<TMessage, bool> messageFilter) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with the given filter and default thread reference (StrongThreadAction).
        /// Only messages of this type that pass the filter will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="messageFilter">Message filter.</param>
        /// <param name="proxy">Thread Dispatcher reference</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> or <c>messageFilter</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, Func<TMessage, bool> messageFilter, ITinyMessageProxy proxy) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with the given filter.
        /// Only messages of this type that pass the filter will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="messageFilter">Message filter.</param>
        /// <param name="useStrongReferences">Use strong references to destination and deliveryAction. </param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> or <c>messageFilter</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, Func<TMessage, bool> messageFilter, bool useStrongReferences) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Subscribe to a message type with the given destination and delivery action with the given filter.
        /// Only messages of this type that pass the filter will be delivered.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="deliveryAction">Delivery action.</param>
        /// <param name="messageFilter">Message filter.</param>
        /// <param name="useStrongReferences">Use strong references to destination and deliveryAction. </param>
        /// <param name="proxy">Thread Dispatcher</param>
        /// <returns>TinyMessageSubscription used to unsubscribing from message delivery.</returns>
        /// <exception cref="ArgumentNullException"><c>deliveryAction</c> or <c>messageFilter</c> is null.</exception>
        TinyMessageSubscriptionToken Subscribe<TMessage>(Action<TMessage> deliveryAction, Func<TMessage, bool> messageFilter, bool useStrongReferences, ITinyMessageProxy proxy) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Unsubscribe from a particular message type.
        /// 
        /// Does not throw an exception if the subscription is not found.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="subscriptionToken">Subscription token received from Subscribe.</param>
        /// <exception cref="ArgumentNullException"><c>subscriptionToken</c> is null.</exception>
        void Unsubscribe<TMessage>(TinyMessageSubscriptionToken subscriptionToken) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Publish a message to any subscribers.
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="message">Message to deliver.</param>
        void Publish<TMessage>(TMessage message) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Publish a message to any subscribers asynchronously
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="message">Message to deliver.</param>
        void PublishAsync<TMessage>(TMessage message) where TMessage : class, ITinyMessage;

        /// <summary>
        /// Publish a message to any subscribers asynchronously
        /// </summary>
        /// <typeparam name="TMessage">Type of message.</typeparam>
        /// <param name="message">Message to deliver.</param>
        /// <param name="callback">Callback invoked when publishing completes.</param>
        void PublishAsync<TMessage>(TMessage message, AsyncCallback callback) where TMessage : class, ITinyMessage;
    }

    /// <summary>
    /// Subscriber error handler.  Implementors of this interface are called when a subscriber action
    /// delivery throws an exception.
    /// </summary>
    public interface ISubscriberErrorHandler
    {
        /// <summary>
        /// Handle the error
        /// </summary>
        /// <param name="message">message being delivered</param>
        /// <param name="exception">exception to handle</param>
        void Handle(ITinyMessage message, Exception exception);
    }

    /// <summary>
    /// Tiny message interface.
    /// </summary>
    public interface ITinyMessage
    {
        /// <summary>
        /// Sender of this message
        /// </summary>
        object Sender { get; }
    }

    /// <summary>
    /// Manages the subscription and delivery of the message.
    /// </summary>
    public interface ITinyMessageSubscription
    {
        /// <summary>
        /// Subscription token.
        /// </summary>
        TinyMessageSubscriptionToken SubscriptionToken { get; } // Unique ID

        /// <summary>
        /// Should attempt delivery of the message for the pipeline.
        /// </summary>
        /// <param name="message">Message.</param>
        /// <returns>Should attempt delivery for the pipeline.</returns>
        bool ShouldAttemptDelivery(ITinyMessage message);
        
        /// <summary>
        /// Deliver the message.
        /// </summary>
        /// <param name="message">Message to deliver.</param>
        /// <exception cref="ArgumentNullException"><c>message</c> is null.</exception>
        void Deliver(ITinyMessage message);
    }

    /// <summary>
    /// Message proxy interface.
    /// </summary>
    /// <remarks>
    /// Use this to implement your own messaging proxy.
    /// It enables you to optionally deliver your messages via a thread of your choice.
    /// For example, the UI thread for Windows Presentation Foundation applications.
    /// </remarks>
    public interface ITinyMessageProxy
    {
        /// <summary>
        /// Deliver the specified message.
        /// </summary>
        /// <param name="message">Message to deliver.</param>
        /// <param name="subscription">Subscription.</param>
        void Deliver(ITinyMessage message, ITinyMessageSubscription subscription);
    }
}
