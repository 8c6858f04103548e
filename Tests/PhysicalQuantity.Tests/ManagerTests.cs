/*
 * Checks that Manager, built from the quantities XML shipped beside the test assembly, lists
 * Temperature and converts values both ways between a unit and the quantity's default unit. It
 * also checks that a missing file leaves only Unknown, which passes values through unchanged.
 */
using System.IO;
using EvreRen.PhysicalQuantity;
using Xunit;

namespace EvreRen.PhysicalQuantity.Tests
{
    public class ManagerTests
    {
        [Fact]
        public void ConvertsFromUnitToDefaultAndBackWithTheShippedFile()
        {
            string file = Path.Combine(Path.GetDirectoryName(typeof(Manager).Assembly.Location), "EvreRen.PhysicalQuantities.xml");
            var manager = new Manager(file);

            Assert.Contains("Temperature", manager.Quantities());
            // The trailing 6 compares to six decimal places, because the Fahrenheit conversion is
            // not exact in floating point.
            Assert.Equal(37.0, manager.DefaultFromUnit("Temperature", "DegF", 98.6), 6);
            Assert.Equal(98.6, manager.DefaultToUnit("Temperature", "DegF", 37.0), 6);
            Assert.Equal(1000.0, manager.DefaultFromUnit("Temperature", "DegC", 5000.0));
            Assert.Equal(-23.15, manager.DefaultFromUnit("Temperature", "K", 250.0), 6);
        }

        [Fact]
        public void FallsBackToTheUnknownQuantityWhenTheFileIsMissing()
        {
            var manager = new Manager(Path.Combine(Path.GetTempPath(), "no-such-quantities.xml"));

            Assert.Equal(new[] { "Unknown" }, manager.Quantities());
            Assert.Equal(12.5, manager.DefaultFromUnit("Unknown", "Unknown", 12.5));
        }
    }
}
