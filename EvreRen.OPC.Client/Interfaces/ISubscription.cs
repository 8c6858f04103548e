namespace EvreRen.OPC.Client.Interfaces
{
    /// <summary>
    ///     An OPC classic Subscriptions
    /// </summary>
    public interface ISubscription
    {
        /// <summary>
        ///     Defines the event to be catched when the connection state changes
        /// </summary>
        event ConnectionStateChangedEventHandler ConnectionStateChanged;

        /// <summary>
        ///     Gets or sets the dead band
        /// </summary>
        float DeadBand { get; set; }

        /// <summary>
        ///     Gets or sets the enable buffering. only affects Opc-Classics
        /// </summary>
        bool EnableBuffering { get; set; }

        /// <summary>
        ///     Gets the hold time.  only affects Opc-Classics
        /// </summary>
        uint HoldTime { get; }

        /// <summary>
        ///     Gets the name.  only affects Opc-Classics
        /// </summary>
        string Name { get; }

        /// <summary>
        ///     Gets or sets the sampling rate.  only affects Opc-Classics
        /// </summary>
        int SamplingRate { get; set; }

        /// <summary>
        ///     Gets the server handle.  only affects Opc-Classics
        /// </summary>
        string ServerHandle { get; }

        /// <summary>
        ///     Gets or sets the subscription ping rate. only affects Opc-Classics
        /// </summary>
        int SubscriptionPingRate { get; set; }

        /// <summary>
        ///     Gets the wait time. only affects Opc-Classics
        /// </summary>
        uint WaitTime { get; }

        /// <summary>
        ///     Gets or sets whether the subscriptions restarts if wait time is zero. only affects Opc-Classics
        /// </summary>
        bool Restart { get; set; }

        #region methods

        /// <summary>
        ///     Adds a variable to the subscription
        /// </summary>
        /// <param name="variable">The variable to add</param>
        void AddVariable(IVariable variable);

        /// <summary>
        ///     Removes a variable from the subscription
        /// </summary>
        /// <param name="variable">The variable</param>
        void RemoveVariable(IVariable variable);

        /// <summary>
        ///     Enables event processing for this subscriptions if there are items
        ///     present in the subscription-list.
        /// </summary>
        /// <remarks>
        ///     Must be activated before any event is processed.
        ///     ie. no event will be raised if not activated.
        ///     Only affects Opc-Classics
        /// </remarks>
        void Start();

        /// <summary>
        ///     Disables event processing of this subscriptions.
        ///     Only affects Opc-Classics
        /// </summary>
        void Stop();

        /// <summary>
        ///     Determines whether the subscriptions contains the variable or not.
        ///     Only affects Opc-Classics
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /></param>
        /// <returns><c>true</c> if [contains variable] [the specified variable]; otherwise, <c>false</c>.</returns>
        bool ContainsVariable(IVariable variable);
        #endregion
    }
}
