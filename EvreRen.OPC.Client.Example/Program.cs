/*
 * Console example that runs one OPC client end to end from its command-line arguments, all through
 * the IClientBase interface, so the same sequence serves every protocol. The client is connected
 * with Init, which must succeed first. It then browses, reads, writes back and subscribes for a
 * few seconds between Start and Stop. It removes the variable, asks for history and queries
 * ClientFunctions before Term.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using EvreRen.OPC.Client.DA;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.OPC.Client.Mock;
using EvreRen.OPC.Client.UA;
using EvreRen.OPC.Client.XMLDA;
using EvreRen.OPC.Client.XMLDANEW;
using EvreRen.PhysicalQuantity;

namespace EvreRen.OPC.Client.Example
{
    /// <summary>
    ///     Connects one OPC client to a server and runs it through its jobs: browse, read, write, subscribe, history,
    ///     and the plant-structure queries of <see cref="ClientFunctions" />.
    ///     Usage: OPCClientExample ua|da|xmlda|xmldanew|mock URL [LOOP] [QUANTITIES_FILE]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            // Too few arguments ends the run with exit code 2 after the usage text.
            if (args.Length < 2)
            {
                Console.WriteLine("usage: OPCClientExample ua|da|xmlda|xmldanew|mock URL [LOOP] [QUANTITIES_FILE]");
                Console.WriteLine("  e.g. ua opc.tcp://localhost:4840 Objects/BF_1/Temp | da opcda://localhost/Simulated.Plant BF_1.Temp");
                return 2;
            }

            var kind = args[0];
            // Any first argument other than ua, da, xmlda or xmldanew falls through to the mock
            // client.
            IClientBase client = kind == "ua" ? new ClientUABase() : kind == "da" ? new ClientDABase() : kind == "xmlda" ? new ClientXMLDABase()
                : kind == "xmldanew" ? new ClientXMLDANEWBase() : (IClientBase)new ClientMockBase();
            // UA paths use slashes and the other clients use dots; the separator builds the unit,
            // PV and SP paths below.
            var separator = kind == "ua" ? "/" : ".";
            var loop = args.Length > 2 ? args[2] : kind == "ua" ? "Objects/BF_1/Temp" : "BF_1.Temp";
            // The unit is the loop path up to its last separator, e.g. Objects/BF_1/Temp gives
            // Objects/BF_1 and BF_1.Temp gives BF_1; a loop without the separator makes
            // LastIndexOf return -1 and Substring throw.
            var unit = loop.Substring(0, loop.LastIndexOf(separator, StringComparison.Ordinal));

            // A false result from Init ends the run with exit code 1, printing the client's
            // ErrorMessage.
            if (!client.Init("OPCClientExample", args[1], "OPCClientExample", "", ""))
            {
                Console.WriteLine($"Init failed: {client.ErrorMessage}");
                return 1;
            }

            // The optional fourth argument names a quantities file; the Manager is set after Init
            // and before CreateVariable runs.
            if (args.Length > 3)
                client.QuantityManager = new Manager(args[3]);
            Console.WriteLine($"Connected to {client.ServerUrl}, online: {client.IsOnline}");

            var domains = new List<string>();
            client.BrowseDomains(unit, ref domains, false);
            Console.WriteLine($"Domains of {unit}: {string.Join(", ", domains)}");
            var items = new List<string>();
            client.BrowseItems(loop, ref items, false);
            Console.WriteLine($"Items of {loop}: {string.Join(", ", items)}");

            var pv = loop + separator + "PV";
            var sp = loop + separator + "SP";
            client.Read(pv, out var value);
            Console.WriteLine($"Read {pv}: {value.Value} ({value.Quality}, {value.Timestamp:u})");
            client.ReadValues(new[] { pv, sp }, out var values);
            // If ReadValues leaves values null, an empty array is joined, so nothing prints after
            // the colon.
            Console.WriteLine($"ReadValues PV, SP: {string.Join(", ", values ?? new object[0])}");
            // The write result is printed, then SP is read back into the same value variable to
            // show whether 37 took effect.
            Console.WriteLine($"Write {sp} = 37: {client.Write(sp, 37.0)}");
            client.Read(sp, out value);
            Console.WriteLine($"Read back {sp}: {value.Value}");

            var variable = client.CreateVariable(pv);
            // CreateVariable can return null, and then subscription and history are both skipped.
            if (variable != null)
            {
                Console.WriteLine($"Variable {pv}: EU '{variable.EU}', quantity '{variable.Quantity}', value {variable.Value}");
                // The handler is attached before AddVariable and Start, so no change after Start
                // is missed.
                variable.ValueChanged += v => Console.WriteLine($"  {v.RelativeUrl} = {v.Value} ({v.Quality}) at {v.Timestamp:HH:mm:ss}");
                client.AddVariable(variable);
                client.Start();
                Console.WriteLine("Subscribed for 6 s:");
                // The main thread only sleeps while the handler prints; Stop and RemoveVariable
                // then end the subscription before history is asked for.
                Thread.Sleep(6000);
                client.Stop();
                client.RemoveVariable(variable);

                // History is asked from one hour back to an open end; completion is polled through
                // HistoryLoaded at most 50 times 100 ms, about 5 s, after which whatever History
                // holds is printed.
                client.ReadHistory(variable, DateTime.UtcNow.AddHours(-1), null, false);
                for (var i = 0; i < 50 && !variable.HistoryLoaded; i++)
                    Thread.Sleep(100);
                var history = variable.History;
                // Values may be null, which prints 0 samples; the last value and timestamp are
                // added only when there is at least one sample.
                Console.WriteLine($"History of {pv}: {history.Values?.Length ?? 0} samples" +
                                  (history.Values?.Length > 0 ? $", last {history.Values.Last()} at {history.Timestamps.Last():HH:mm:ss}" : ""));
            }

            // ClientFunctions wraps the same client, with units 1 and 2 and the unit path from
            // above as its procedure path.
            var functions = new ClientFunctions(client) { Units = new[] { 1, 2 }, ProcedurePath = unit };
            Console.WriteLine($"ClientFunctions: devices in units 1, 2: {functions.DeviceAvailableUnit(functions.Units, "Temp")}, " +
                              $"mediums: {functions.Mediums.Length}, temperature ports: {functions.NumberOfTemperaturePorts}");

            // Term closes the client before the run returns 0.
            client.Term();
            return 0;
        }
    }
}
