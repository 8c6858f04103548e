/*
 * Lists the quality states a variable value can carry, grouped as bad, then uncertain, then good,
 * with the same names and numbers as the qualityBits enums.
 */
namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Variable Quality
    /// </summary>
    public enum QualityType
    {
        /// <summary>
        /// Numbering is implicit from 0, so inserting or reordering members would break the value
        /// match with qualityBits, where good is 14.
        /// </summary>
        bad,
        badConfigurationError,
        badNotConnected,
        badDeviceFailure,
        badSensorFailure,
        badLastKnownValue,
        badCommFailure,
        badOutOfService,
        badWaitingForInitialData,
        uncertain,
        uncertainLastUsableValue,
        uncertainSensorNotAccurate,
        uncertainEUExceeded,
        uncertainSubNormal,
        good,
        goodLocalOverride
    }
}
