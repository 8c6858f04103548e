namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC function method parameters
    /// </summary>
    public struct FunctionParameter
    {
        /// <summary>
        ///     Functionparameter name
        /// </summary>
        public string Name;

        /// <summary>
        ///     Functionparameter value
        /// </summary>
        public object Value;
    }
}
