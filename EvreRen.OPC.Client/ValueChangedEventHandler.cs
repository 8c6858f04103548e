using EvreRen.OPC.Client.Interfaces;

namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Defines the event handler for value changed event
    /// </summary>
    public delegate void ValueChangedEventHandler(IVariable variable);
}
