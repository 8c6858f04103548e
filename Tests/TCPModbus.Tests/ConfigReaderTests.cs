/*
 * Writes a small TCPModbusOPC.xml beside the test assembly, has clsCfgRdr read it, and checks the
 * controller and loops it builds before deleting the file. The XML holds two TCP_DEVICE sections,
 * each followed by a LOOPS section. The test expects loops to attach to the device just before
 * them, and a device whose DeviceID is not a number to be dropped along with its loops.
 */
using System.IO;
using TCPModbus;
using Xunit;

namespace TCPModbus.Tests
{
    public class ConfigReaderTests
    {
        [Fact]
        public void ReadsControllersLoopsAndItemsAndSkipsNonNumericDeviceId()
        {
            string file = Path.Combine(Path.GetDirectoryName(typeof(clsCfgRdr).Assembly.Location), "TCPModbusOPC.xml");
            File.WriteAllText(file,
                "<TCPModbusOPC>" +
                "<TCP_DEVICE><item key=\"DeviceName\" value=\"Reactor1\"/><item key=\"DeviceID\" value=\"1\"/>" +
                "<item key=\"HostName\" value=\"127.0.0.1\"/><item key=\"TCPPort\" value=\"502\"/></TCP_DEVICE>" +
                "<LOOPS><item key=\"1\" value=\"Temp\"/><item key=\"2\" value=\"pH\"/></LOOPS>" +
                "<TCP_DEVICE><item key=\"DeviceName\" value=\"Broken\"/><item key=\"DeviceID\" value=\"two\"/>" +
                "<item key=\"HostName\" value=\"127.0.0.2\"/></TCP_DEVICE>" +
                "<LOOPS><item key=\"1\" value=\"Stray\"/></LOOPS>" +
                "</TCPModbusOPC>");
            try
            {
                // The name passed here is not the file written, so the test passes only if the
                // reader opens TCPModbusOPC.xml from the assembly folder.
                var reader = new clsCfgRdr("ignored.xml");
                reader.ReadCfgFile();

                Assert.Single(reader.TCPControllers);
                clsTCPController ctrl = reader.GetTCPController(1);
                Assert.Equal("Reactor1", ctrl.ControllerName);
                Assert.Equal("127.0.0.1", ctrl.IPAddress);
                Assert.Equal(502, ctrl.TCPPort);
                Assert.Equal(2, ctrl.Loops.Count);
                Assert.Equal("pH", ctrl.GetLoopByNumber(2).LoopName);
                Assert.Null(ctrl.GetLoopByName("Stray"));
                clsNBSOPCItem sp = ctrl.GetLoopByName("Temp").GetOPCItem("SP");
                Assert.True(sp.Writeable);
                Assert.Equal(1, sp.LoopNum);
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
