namespace EvreRen.OPC.Client.Interfaces
{
    /// <summary>
    ///     Base of the client subscriptions (<see cref="Subscription" />).
    /// </summary>
    public abstract class SubscriptionBase
    {
    }
}
