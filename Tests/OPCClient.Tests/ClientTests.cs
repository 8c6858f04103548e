/*
 * Drives the UA, DA and mock OPC clients through the IClientBase calls the program uses: Init,
 * browsing, reads and writes, subscriptions, history and unit conversion. Plant.Reload resets the
 * simulated plant at the start of each test that uses it, so writes made in one test do not carry
 * into the next. Subscription results arrive on other threads, so handlers lock their lists and
 * the tests poll with WaitFor. The last test's nested UnitTreeClient answers BrowseDomains from a
 * fixed list, so ClientFunctions' unit queries can be checked with no server.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using EvreRen.OPC.Client;
using EvreRen.OPC.Client.DA;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.OPC.Client.Mock;
using EvreRen.OPC.Client.UA;
using EvreRen.PhysicalQuantity;
using SimulatedPlant;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EvreRen.OPC.Client.Tests
{
    // The clients talk to the in-process stand-in servers (stubs/Opc.Ua, stubs/TitaniumAS) of the simulated plant.
    public class ClientTests
    {
        /// <summary>
        /// Polls every 100 ms, up to seconds × 10 times (150 for the default 15 s), then checks
        /// once more so the result reflects the final state.
        /// </summary>
        private static bool WaitFor(Func<bool> condition, int seconds = 15)
        {
            for (var i = 0; i < seconds * 10 && !condition(); i++)
                Thread.Sleep(100);
            return condition();
        }

        [Fact]
        public void UaClientConnectsBrowsesReadsWritesSubscribesAndReadsHistory()
        {
            Plant.Reload();
            var wrong = new ClientUABase();
            // Nothing listens on port 4999, so Init fails and ErrorMessage names the endpoint it
            // tried.
            Assert.False(wrong.Init("Tests", "opc.tcp://localhost:4999", "Tests", "", ""));
            Assert.Contains("4999", wrong.ErrorMessage);

            var client = new ClientUABase();
            Assert.True(client.Init("Tests", "opc.tcp://127.0.0.1:4840", "Tests", "", ""), client.ErrorMessage);
            var domains = new List<string>();
            Assert.True(client.BrowseDomains("Objects/BF_1", ref domains, false));
            // The children are returned in the server's order: Temp, pH, DO, Agit.
            Assert.Equal(new[] { "Objects/BF_1/Temp", "Objects/BF_1/pH", "Objects/BF_1/DO", "Objects/BF_1/Agit" }, domains);
            var items = new List<string>();
            client.BrowseItems("Objects/BF_2/pH", ref items, false);
            Assert.Contains("Objects/BF_2/pH/SP", items);

            Assert.True(client.Write("Objects/BF_1/Temp/SP", 37.0));
            Assert.True(client.Read("Objects/BF_1/Temp/SP", out var sp));
            Assert.Equal(37.0, sp.Value);
            Assert.Equal(QualityType.good, sp.Quality);
            client.ReadValues(new[] { "Objects/BF_1/Temp/SP", "Objects/BF_1/Temp/Mode" }, out var values);
            Assert.Equal(new object[] { 37.0, "Auto" }, values);
            Assert.True(client.Write(new[] { "Objects/BF_1/Temp/PGain", "Objects/BF_1/Temp/DeadBand" }, new object[] { 2.25, 0.75 }));
            client.ReadValues(new[] { "Objects/BF_1/Temp/PGain", "Objects/BF_1/Temp/DeadBand" }, out values);
            Assert.Equal(new object[] { 2.25, 0.75 }, values);
            // The server refuses a PV: a write that includes it fails.
            Assert.False(client.Write("Objects/BF_1/Temp/PV", 1.0));
            // A batch write that includes a refused item returns false as a whole.
            Assert.False(client.Write(new[] { "Objects/BF_1/Temp/DeadBand", "Objects/BF_1/Temp/PV" }, new object[] { 0.5, 1.0 }));
            // A second load of the dynamic values replaces the first.
            Assert.True(client.LoadDynamicValuesCache(new List<string> { "Objects/BF_1/Temp/SP" }));
            Assert.True(client.Write("Objects/BF_1/Temp/SP", 36.0));
            // Reloading after the write to 36 replaces the cached 37, so GetProperties returns 36.
            Assert.True(client.LoadDynamicValuesCache(new List<string> { "Objects/BF_1/Temp/SP" }));
            Assert.True(client.GetProperties("Objects/BF_1/Temp/SP", out var properties, PropertyValues.Dynamic));
            Assert.Equal(36.0, properties.Single(p => p.ID == PropertyID.Value).Value);

            var pv = client.CreateVariable("Objects/BF_1/Temp/PV");
            var changes = new List<double>();
            pv.ValueChanged += v => { lock (changes) changes.Add((double)v.Value); };
            client.AddVariable(pv);
            client.Start();
            // Waits for at least two PV changes whose latest is above zero, showing the
            // subscription delivers live values.
            Assert.True(WaitFor(() => { lock (changes) return changes.Count >= 2 && changes.Last() > 0; }));
            client.Stop();
            // A read of the subscription's values refreshes each variable.
            var setpoint = client.CreateVariable("Objects/BF_1/Temp/SP");
            client.AddVariable(setpoint);
            Assert.True(client.Write("Objects/BF_1/Temp/SP", 35.0));
            // Passing null reads the values of all variables added so far; setpoint shows the 35
            // written just before.
            client.ReadSubscriptionValues(null);
            Assert.Equal(35.0, setpoint.Value);

            client.ReadHistory(pv, DateTime.UtcNow.AddMinutes(-5), null, false);
            // ReadHistory returns before the data arrives, so the test waits for HistoryLoaded.
            Assert.True(WaitFor(() => pv.HistoryLoaded));
            Assert.True(pv.History.Values.Length >= 2);
            // The last live PV value also appears among the history values.
            Assert.Contains(changes.Last(), pv.History.Values);
            client.Term();
            Assert.False(client.IsOnline);
        }

        [Fact]
        public void DaClientConnectsBrowsesReadsWritesAndSubscribes()
        {
            Plant.Reload();
            var wrong = new ClientDABase();
            // Only localhost is served, so a connection to another host fails with an error
            // message.
            Assert.False(wrong.Init("Tests", "opcda://otherhost/Simulated.Plant", "Tests", "", ""));
            Assert.NotEmpty(wrong.ErrorMessage);

            var client = new ClientDABase();
            Assert.True(client.Init("Tests", "opcda://localhost/Simulated.Plant", "Tests", "", ""));
            var domains = new List<string>();
            Assert.True(client.BrowseDomains("BF_2", ref domains, false));
            // BF_2 has only the Temp and pH loops.
            Assert.Equal(new[] { "BF_2.Temp", "BF_2.pH" }, domains);
            var items = new List<string>();
            client.BrowseItems("BF_2.Temp", ref items, false);
            Assert.Contains("BF_2.Temp.SP", items);

            Assert.True(client.Write("BF_2.Temp.SP", 30.0));
            Assert.True(client.Read("BF_2.Temp.SP", out var sp));
            Assert.Equal(30.0, sp.Value);
            Assert.False(client.Write("BF_2.Temp.PV", 1.0, false));

            var pv = client.CreateVariable("BF_2.Temp.PV");
            Assert.Equal(AccessRightsType.Readable, pv.AccessRights);
            var changes = new List<object>();
            pv.ValueChanged += v => { lock (changes) changes.Add(v.Value); };
            client.AddVariable(pv);
            client.Start();
            // 20 s allowed, longer than the default; a positive double shows real values are
            // arriving.
            Assert.True(WaitFor(() => { lock (changes) return changes.OfType<double>().Any(v => v > 0); }, 20));
            Assert.True(pv.QualityGood);
            client.Stop();
            lock (changes) changes.Clear();
            // Restarting after Stop resumes delivery, as new positive values after the clear show.
            client.Start();
            Assert.True(WaitFor(() => { lock (changes) return changes.OfType<double>().Any(v => v > 0); }, 20));
            client.Stop();
            client.Term();
        }

        [Fact]
        public void MockClientAnswersAsWrittenAndClientFunctionsQueryAClientsUnits()
        {
            var mock = new ClientMockBase();
            Assert.True(mock.Init("Tests", "none", "Tests", "", ""));
            Assert.True(mock.Read("Unit 1/Guid", out var item));
            Assert.Null(item.Value);
            Assert.Null(mock.CreateVariable("Unit 1/Pump"));
            // The mock returns null values but still reports Success.
            Assert.Null(mock.SubscriptionPolledRefresh(new[] { "Main" }, 0, 0, out var result));
            Assert.Equal(Subscription.Result.Success, result);
            var empty = new ClientFunctions(mock) { Units = new[] { 1 }, ProcedurePath = "Procedure" };
            Assert.False(empty.DeviceAvailableUnit(1, "Pump"));
            // The mock browses no domains, so this ClientFunctions finds neither devices nor
            // mediums.
            Assert.Empty(empty.Mediums);

            var functions = new ClientFunctions(new UnitTreeClient()) { Units = new[] { 1, 2, 10 } };
            Assert.True(functions.DeviceAvailableUnit(2, "Pump"));
            Assert.False(functions.DeviceAvailableUnit(1, "Tank"));
            Assert.True(functions.ControllerAvailableUnit(1, "Pump"));
            Assert.False(functions.ControllerAvailableUnit(2, "Pump"));
            Assert.True(functions.SensorAvailableUnit(new[] { 1, 2 }, "Pump"));
            // Only Unit 1's Reactor cascade is returned, not Unit 10's pHCascade, because the
            // browse prefix ends with "/".
            Assert.Equal(new[] { "TempCascade" }, functions.GetCascadeDomains(1));
        }

        [Fact]
        public void UaVariableValueIsConvertedToTheSelectedUnitOfItsQuantity()
        {
            Plant.Reload();
            // Makes the DO loop report °C and hold 37 in SP and PV, so its PV converts as a
            // temperature.
            Plant.Find("BF_1.DO.Units").ItemValue = "°C";
            Plant.Write("BF_1.DO.SP", 37.0);
            Plant.Find("BF_1.DO.PV").ItemValue = 37.0;
            var file = Path.Combine(Path.GetTempPath(), "OPCClient.Tests.Quantities.xml");
            // Selected is DegF, so values are shown in °F; the DegF offset and slope convert back
            // to the DegC default.
            File.WriteAllText(file, "<Root><Temperature Fullname=\"Temperature\" Shortname=\"T\" Label=\"T\" Default=\"DegC\" Selected=\"DegF\">" +
                                    "<DegC Name=\"C\" MeasurementUnit=\"°C\" Min=\"-273.15\" Max=\"1000\" Decimals=\"1\" Offset=\"0\" Slope=\"1\" />" +
                                    "<DegF Name=\"F\" MeasurementUnit=\"°F\" Min=\"-459.67\" Max=\"1832\" Decimals=\"1\" Offset=\"-17.7777777777778\" Slope=\"0.555555555555556\" />" +
                                    "</Temperature></Root>");
            var client = new ClientUABase();
            Assert.True(client.Init("Tests", "opc.tcp://localhost:4840", "Tests", "", ""), client.ErrorMessage);
            client.QuantityManager = new Manager(file);

            var pv = client.CreateVariable("Objects/BF_1/DO/PV");
            Assert.Equal("Temperature", pv.Quantity);
            Assert.Equal("°F", pv.EU);
            Assert.Equal(98.6, (double)pv.Value, 3);
            Assert.Equal(37.0, pv.QuantityDefaultFromSelected(98.6), 3);
            client.Term();
        }

        /// <summary>A client whose server holds numbered units with devices, a controller, a sensor and a cascade.</summary>
        private class UnitTreeClient : ClientMockBase, IClientBase
        {
            /// <summary>
            /// Unit 10's entries share the text "Unit 1" with Unit 1's, which tests that browsing
            /// one unit does not match the other.
            /// </summary>
            private static readonly string[] Domains =
                { "Unit 1/Pump", "Unit 1/Pump/Controller", "Unit 1/Reactor", "Unit 1/Reactor/TempCascade", "Unit 2/Pump", "Unit 2/Pump/Sensor", "Unit 10/Reactor", "Unit 10/Reactor/pHCascade" };

            /// <summary>
            /// Redeclaring IClientBase on this class maps the interface's BrowseDomains to this
            /// method, so calls made through the interface reach it even though it only hides the
            /// base one.
            /// </summary>
            public new bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
            {
                // Only entries below the given path are returned, for example "Unit 1" + "/"
                // matches "Unit 1/Pump" but not "Unit 10/Reactor".
                list.AddRange(Domains.Where(d => d.StartsWith(relativeUrl + "/")));
                return true;
            }
        }
    }
}
