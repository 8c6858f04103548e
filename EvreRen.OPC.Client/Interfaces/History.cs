/*
 * Holds a trend series as parallel arrays of values and timestamps.
 */
using System;

namespace EvreRen.OPC.Client.Interfaces
{
    public class History
    {
        public double[] Values { get; set; }
        public DateTime[] Timestamps { get; set; }
    }
}
