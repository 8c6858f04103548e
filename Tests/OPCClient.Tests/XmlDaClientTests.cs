/*
 * Runs one scenario against both XML-DA clients, the ASMX one and the WCF one, each on a different
 * unit and loop of the same server. The scenario fails to connect to an unused port, browses,
 * reads the current PV, writes a setpoint 10 above it, shows a PV write fails, then subscribes and
 * waits for rising values. The WCF test also checks that a write from a client whose Init failed
 * returns false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.OPC.Client.XMLDA;
using EvreRen.OPC.Client.XMLDANEW;
using Xunit;

namespace EvreRen.OPC.Client.Tests
{
    // The XML-DA clients talk to the XML-DA server stand-in (stubs/XmlDaServer), which .ci/run starts on 127.0.0.1:8090.
    public class XmlDaClientTests
    {
        private const string Url = "http://127.0.0.1:8090/";

        private static void ConnectsBrowsesReadsWritesAndSubscribes(Func<IClientBase> create, string unit, string loop)
        {
            var wrong = create();
            // Port 8099 has no server, so Init fails and ErrorMessage names the port.
            Assert.False(wrong.Init("Tests", "http://127.0.0.1:8099/", "Tests", "", ""));
            Assert.Contains("8099", wrong.ErrorMessage);

            var client = create();
            Assert.True(client.Init("Tests", Url, "Tests", "", ""), client.ErrorMessage);
            var domains = new List<string>();
            Assert.True(client.BrowseDomains(unit, ref domains, false));
            Assert.Equal(new[] { unit + ".Temp", unit + ".pH" }, domains.Take(2));
            var items = new List<string>();
            client.BrowseItems(loop, ref items, false);
            Assert.Contains(loop + ".SP", items);

            Assert.True(client.Read(loop + ".PV", out var pvNow));
            // A setpoint 10 above the current PV makes the written value differ from what the loop
            // held, and drives the PV upward.
            var sp = (double)pvNow.Value + 10.0;
            Assert.True(client.Write(loop + ".SP", sp));
            Assert.True(client.Read(loop + ".SP", out var read));
            Assert.Equal(sp, read.Value);
            Assert.Equal(QualityType.good, read.Quality);
            Assert.False(client.Write(loop + ".PV", 1.0));

            var pv = client.CreateVariable(loop + ".PV");
            Assert.Equal(AccessRightsType.Readable, pv.AccessRights);
            var changes = new List<double>();
            pv.ValueChanged += v => { lock (changes) changes.Add((double)v.Value); };
            client.AddVariable(pv);
            client.Start();
            // The subscribe reply gives one value; a second, higher one comes from a polled refresh.
            Func<int> risen = () => { lock (changes) return changes.Where(v => v > (double)pvNow.Value).Distinct().Count(); };
            // Waits up to 200 × 100 ms, 20 s.
            for (var i = 0; i < 200 && risen() < 2; i++)
                Thread.Sleep(100);
            client.Stop();
            client.Term();
            // Checked only after Stop and Term, so the client is shut down before a failure is
            // reported.
            Assert.True(risen() >= 2);
        }

        [Fact]
        public void AsmxClientConnectsBrowsesReadsWritesAndSubscribes()
        {
            ConnectsBrowsesReadsWritesAndSubscribes(() => new ClientXMLDABase(), "BF_1", "BF_1.pH");
        }

        [Fact]
        public void WcfClientConnectsBrowsesReadsWritesAndSubscribes()
        {
            ConnectsBrowsesReadsWritesAndSubscribes(() => new ClientXMLDANEWBase(), "BF_2", "BF_2.Temp");
            var unreachable = new ClientXMLDANEWBase();
            unreachable.Init("Tests", "http://127.0.0.1:8099/", "Tests", "", "");
            // Init against the unused port failed, so a write returns false rather than throwing.
            Assert.False(unreachable.Write("BF_2.Temp.SP", 40.0));
        }
    }
}
