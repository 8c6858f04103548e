/*
 * Keeps a polled OPC subscription alive for a changing set of variables, driven by a Stateless
 * state machine that runs on one background task. Start fires Start into Idle. After that, the
 * entry actions of Idle, Subscribe, Poll, Resubscribe, Unsubscribe and Error each fire the next
 * trigger, so control loops through Idle, Subscribe and a repeatedly re-entered Poll. The running
 * flag is set by Start and cleared by Stop, and Idle and Poll check it to route the machine
 * through Unsubscribe to Exit. Variable changes and a five-minute age limit trigger Resubscribe.
 * Any failure goes to Error, which waits 5 s and returns to Idle.
 */
using EvreRen.OPC.Client.Interfaces;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;

using State = EvreRen.OPC.Client.Subscription.State;
using Trigger = EvreRen.OPC.Client.Subscription.Trigger;
using Result = EvreRen.OPC.Client.Subscription.Result;
using Stateless;
using Stateless.Graph;
using EvreRen.OPC.Client.XMLDANEW;

namespace EvreRen.OPC.Client
{
    public class Subscription : SubscriptionBase, ISubscription
    {
        #region Local types
        public enum State
        {
            Init, Idle, Subscribe, Poll, Resubscribe, Unsubscribe, Exit, Error
        }

        public enum Trigger
        {
            Start, DoNotCare, Stop, NumberofVarsGreaterZero, NoError, SubscribeError, PollError, UnsubscribeError, NumberofVarsChanged, NumberofVarsZero, SubscriptionAutoRestart
        };

        public enum Result
        {
            Success, Timeout, Error, ConnectFailure, NoVariables, UnknownException, UnknownWebException, InvalidServerHandles
        };
        #endregion

        #region Local fields
        readonly IClientBase client;
        /// <summary>
        /// Time since the last polled refresh. Poll calls the server only once this exceeds
        /// HoldTime + WaitTime, and restarts it after each refresh.
        /// </summary>
        readonly Stopwatch lastPollTimer;
        /// <summary>
        /// Restarted by AddVariable and by each RemoveVariable that finds a match, and reset to
        /// zero by Subscribe and Resubscribe. Poll reads it to fold a burst of changes into one
        /// resubscribe.
        /// </summary>
        readonly Stopwatch variableRemovedOrAddedTimer;
        /// <summary>
        /// Age of the current server subscription. Poll forces a resubscribe once it passes five
        /// minutes.
        /// </summary>
        readonly Stopwatch subscriptionStartTimer;
        /// <summary>
        /// Keys are fresh Guids, so adding the same variable twice stores it twice. The names sent
        /// to the server are made distinct by RelativeUrl.
        /// </summary>
        readonly ConcurrentDictionary<Guid, IVariable> variables;

        readonly StateMachine<State, Trigger> stateMachine;

        int errorCounter;

        /// <summary>
        /// Subscribe raises Connected only while this is true, and Error raises Disconnected only
        /// while it is false.
        /// </summary>
        bool offline;
        /// <summary>
        /// Set by Start and cleared by Stop. Idle and Poll read it to head for Exit.
        /// </summary>
        bool running;

        /// <summary>
        /// Wraps the whole state-machine run begun by Start; Stop waits on it.
        /// </summary>
        Task task;

        static readonly NLog.Logger Logger = LogManager.GetCurrentClassLogger();
        #endregion

        #region Constructors
        public Subscription(IClientBase client, string name)
        {
            Name = name;
            this.client = client;

            SubscriptionPingRate = client.SubscriptionPingRate;
            SamplingRate = client.SamplingRate;

            DeadBand = 0.0f;
            EnableBuffering = false;
            // HoldTime and WaitTime have no setters. With both at 1000 ms, Poll asks the server
            // for a refresh only when more than 2000 ms have passed since the last one.
            HoldTime = 1000U;
            WaitTime = 1000U;

            // "Unknown" marks that no server handle is held.
            ServerHandle = "Unknown";

            variableRemovedOrAddedTimer = new Stopwatch();
            lastPollTimer = new Stopwatch();
            subscriptionStartTimer = new Stopwatch();
            variables = new ConcurrentDictionary<Guid, IVariable>();

            // Init goes to Idle on Start. Idle loops until variables exist, then moves through
            // Subscribe to Poll. Poll re-enters itself on each pass and leaves for Resubscribe,
            // Unsubscribe or Error. Error always returns to Idle.
            stateMachine = new StateMachine<State, Trigger>(State.Init);

            stateMachine.Configure(State.Init)
                .OnEntry(OnInit, "Init")
                .Permit(Trigger.Start, State.Idle)
                .OnExit(() => { });

            stateMachine.Configure(State.Idle)
                .OnEntry(OnIdle, "Idle")
                .PermitReentry(Trigger.NumberofVarsZero)
                .Permit(Trigger.NumberofVarsGreaterZero, State.Subscribe)
                .Permit(Trigger.Stop, State.Exit)
                .OnExit(() => { });

            stateMachine.Configure(State.Subscribe)
                .OnEntry(OnSubscribe, "Subscribe")
                .Permit(Trigger.NoError, State.Poll)
                .Permit(Trigger.SubscribeError, State.Error)
                .OnExit(() => { });

            stateMachine.Configure(State.Poll)
                .OnEntry(OnPoll, "Poll")
                .PermitReentry(Trigger.NumberofVarsGreaterZero)
                .Permit(Trigger.NumberofVarsChanged, State.Resubscribe)
                .Permit(Trigger.SubscriptionAutoRestart, State.Resubscribe)
                .Permit(Trigger.Stop, State.Unsubscribe)
                .Permit(Trigger.PollError, State.Error)
                .OnExit(() => { });

            stateMachine.Configure(State.Resubscribe)
                .OnEntry(OnResubscribe, "Resubscribe")
                .Permit(Trigger.NoError, State.Poll)
                .Permit(Trigger.NumberofVarsZero, State.Idle)
                .Permit(Trigger.SubscribeError, State.Error)
                .Permit(Trigger.UnsubscribeError, State.Error)
                .OnExit(() => { });

            stateMachine.Configure(State.Unsubscribe)
                .OnEntry(OnUnsubscribe, "Unsubscribe")
                .Permit(Trigger.NoError, State.Idle)
                .Permit(Trigger.UnsubscribeError, State.Error)
                .OnExit(() => { });

            // Exit permits only Start, so a stopped subscription can be started again.
            stateMachine.Configure(State.Exit)
                .OnEntry(OnExit, "Exit")
                .Permit(Trigger.Start, State.Idle)
                .OnExit(() => { });

            stateMachine.Configure(State.Error)
                .OnEntry(OnError, "Error")
                .Permit(Trigger.DoNotCare, State.Idle)
                .OnExit(() => { });

            // Builds a Graphviz DOT rendering of the machine with a red title holding the current
            // time. It strips the entry and exit prefixes from the state labels and sets Arial
            // fonts.
            var header = $"Subscription {DateTime.Now}";
            var foreGround = "<font face='Arial' color='Red' point-size='36'><b>" + header + "</b></font>";
            var digraph = "digraph {\r\nlabel = <" + foreGround + ">;\r\nlabelloc = \"t\";";
            var graph = stateMachine.GetInfo();
            var formatGraph = UmlDotGraph.Format(graph);
            var formatGraph1 = formatGraph.Replace("|entry / ", "|");
            var formatGraph2 = formatGraph1.Replace("exit / Function", string.Empty);
            var formatGraph3 = formatGraph2.Replace("digraph {", digraph);
            var formatGraph4 = formatGraph3.Replace("[style=\"solid\",", "[style=\"solid\" fontname=Arial,");
            var formatGraph5 = formatGraph4.Replace("node [shape=Mrecord]", "node [shape=Mrecord fontname=Arial]");
        }
        #endregion

        #region ISubscription interface
        public event ConnectionStateChangedEventHandler ConnectionStateChanged;

        public float DeadBand { get; set; }

        public bool EnableBuffering { get; set; }

        public uint HoldTime { get; }

        public string Name { get; }

        public int SamplingRate { get; set; }

        public string ServerHandle { get; private set; }

        public int SubscriptionPingRate { get; set; }

        public uint WaitTime { get; }

        public bool Restart { get; set; }

        /// <summary>
        /// Every call, including one with null, restarts the change timer. Poll resubscribes once
        /// more than 1000 ms pass with no further add or remove.
        /// </summary>
        public void AddVariable(IVariable variable)
        {
            if (variable != null)
            {
                // A freshly generated Guid key makes this fail only if that key is already
                // present.
                if (!variables.TryAdd(Guid.NewGuid(), variable))
                {
                    Logger.Error("Client '{0}', variable '{1}' could not be added to subscription", client.ClientRequestHandle, variable.RelativeUrl);
                }
            }

            variableRemovedOrAddedTimer.Restart();
        }

        public void OnConnectionStateChanged(ConnectionState connectionState)
        {
            ConnectionStateChanged?.Invoke(connectionState);
        }

        /// <summary>
        /// Only the first entry holding the variable is removed, so a variable added twice stays in
        /// once. The change timer restarts only when a match is found.
        /// </summary>
        public void RemoveVariable(IVariable variable)
        {
            if (variables.Values.Contains(variable))
            {
                var key = variables.FirstOrDefault(x => x.Value == variable).Key;

                if (!variables.TryRemove(key, out IVariable _))
                {
                    Logger.Error("Client '{0}', variable '{1}' could not be removed from  subscription", client.ClientRequestHandle, variable.RelativeUrl);
                }

                variableRemovedOrAddedTimer.Restart();
            }
        }

        /// <summary>
        /// running is set before the task is started so that OnIdle sees it as true. A second Start
        /// while running only logs a warning.
        /// </summary>
        public void Start()
        {
            if (running)
            {
                Logger.Warn("Client '" + client.ClientRequestHandle + "', unable to start, subscription already started");
                return;
            }

            Logger.Info("Client '" + client.ClientRequestHandle + "', starting subscription");

            running = true;

            // The returned task keeps running while entry actions chain trigger after trigger,
            // ending when Exit is entered.
            task = Task.Run(() =>
            {
                return stateMachine.FireAsync(Trigger.Start);
            });
        }
        /// <summary>
        /// Clearing running only asks for the stop. The machine acts on it at its next Idle or Poll
        /// pass, unsubscribing first if it was polling.
        /// </summary>
        public void Stop()
        {
            if (!running)
            {
                Logger.Warn("Client '" + client.ClientRequestHandle + "', unable to stop, subscription not started");
                return;
            }

            Logger.Info("Client '" + client.ClientRequestHandle + "', stopping subscription");

            running = false;

            // Waits at most 10 s and returns whether or not Exit was reached. A pass through Error
            // alone pauses 5 s before Idle can see the flag.
            task?.Wait(TimeSpan.FromSeconds(10));

            Logger.Info("Client '" + client.ClientRequestHandle + "', stopped subscription");
        }

        public bool ContainsVariable(IVariable variable)
        {
            return variables.Values.Contains(variable);
        }

        public override string ToString()
        {
            return $"Name:'{Name}' Variables:{variables.Count}";
        }

        private void OnInit()
        {
            Logger.Warn("*** Init");
            OnConnectionStateChanged(ConnectionState.Disconnected);
            offline = true;
        }

        private void OnIdle()
        {
            // Not running: Stop leads straight to Exit, because Idle holds no server subscription.
            if (!running)
            {
                stateMachine.Fire(Trigger.Stop);
                return;
            }

            if (variables.Count > 0)
            {
                stateMachine.Fire(Trigger.NumberofVarsGreaterZero);
            }
            else if (variables.Count == 0)
            {
                Task.Delay(2000).Wait();
                stateMachine.Fire(Trigger.NumberofVarsZero);
            }
        }

        /// <summary>
        /// The cancel and the subscribe are tried separately. If the cancel throws,
        /// UnsubscribeError is fired and the subscribe step is skipped.
        /// </summary>
        private void OnResubscribe()
        {
            //
            // first unsubscribe to current subscription
            //
            try
            {
                // Reset leaves the change timer at zero and stopped, so Poll does not fire
                // NumberofVarsChanged again until a new add or remove restarts it.
                variableRemovedOrAddedTimer.Reset();

                var names = variables.Values.Select(v => v.RelativeUrl).Distinct().ToArray();

                Logger.Debug(string.Format("Client '{0}', unsubscribe {1}({2}) items, server handle '{3}'", client.ClientRequestHandle, variables.Count, names.Length, ServerHandle));

                client.SubscriptionCancel(ServerHandle);
                // The handle is cleared only after the cancel succeeds. If the cancel throws, the
                // old handle stays and the machine goes to Error without subscribing.
                ServerHandle = "Unknown";

                subscriptionStartTimer.Stop();
            }
            catch (Exception ex)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', unsubscribe exception '" + ex.Message + "'");
                stateMachine.Fire(Trigger.UnsubscribeError);
                return;
            }

            //
            // then subscribe for a new subscription
            //
            try
            {
                // Names are recomputed after the cancel, so variables added or removed in between
                // are included.
                var names = variables.Values.Select(v => v.RelativeUrl).Distinct().ToArray();

                // If every variable was removed, NumberofVarsZero leads back to Idle, which waits
                // until variables reappear.
                if (names.Length > 0)
                {
                    ServerHandle = client.Subscribe(names, SubscriptionPingRate, SamplingRate, DeadBand, EnableBuffering);

                    lastPollTimer.Restart();
                    subscriptionStartTimer.Restart();

                    Logger.Debug(string.Format("Client '{0}', subscription renewed, {1}({2}) items, server handle '{3}', ping rate {4}, sampling rate {5}, dead band {6}, buffering {7}, hold time {8}, wait time {9}", 
                        client.ClientRequestHandle, variables.Count, names.Length, ServerHandle, SubscriptionPingRate, SamplingRate, DeadBand, EnableBuffering, HoldTime, WaitTime));

                    stateMachine.Fire(Trigger.NoError);
                }
                else
                {
                    Logger.Debug("Client '" + client.ClientRequestHandle + "', subscription not renewed, no variables");
                    stateMachine.Fire(Trigger.NumberofVarsZero);
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', subscribe exception '" + ex.Message + "'");
                stateMachine.Fire(Trigger.SubscribeError);
            }
        }
        /// <summary>
        /// Entered from Idle only when at least one variable exists. The handle is cleared first,
        /// so a failing Subscribe leaves it at "Unknown".
        /// </summary>
        private void OnSubscribe()
        {
            try
            {
                variableRemovedOrAddedTimer.Reset();

                ServerHandle = "Unknown";

                var names = variables.Values.Select(v => v.RelativeUrl).Distinct().ToArray();

                ServerHandle = client.Subscribe(names, SubscriptionPingRate, SamplingRate, DeadBand, EnableBuffering);

                lastPollTimer.Restart();
                subscriptionStartTimer.Restart();

                Logger.Debug(string.Format("Client '{0}', subscription started, {1}({2}) items, server handle '{3}', ping rate {4}, sampling rate {5}, dead band {6}, buffering {7}, hold time {8}, wait time {9}",
                    client.ClientRequestHandle, variables.Count, names.Length, ServerHandle, SubscriptionPingRate, SamplingRate, DeadBand, EnableBuffering, HoldTime, WaitTime));

                // Connected is raised only when coming back from offline: on the first start, or
                // after Error or Unsubscribe.
                if (offline)
                {
                    OnConnectionStateChanged(ConnectionState.Connected);
                }

                offline = false;

                stateMachine.Fire(Trigger.NoError);
            }
            catch (Exception ex)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', subscribe exception '" + ex.Message + "'");
                stateMachine.Fire(Trigger.SubscribeError);
            }
        }

        /// <summary>
        /// Refreshes values when due and checks for a timeout. It then decides the next trigger in
        /// this order: error, stop, variable change, auto-restart, otherwise another pass after 500
        /// ms.
        /// </summary>
        private void OnPoll()
        {
            Result ret = Result.Success;

            try
            {
                // Passes are about 500 ms apart, so with the 2000 ms threshold a refresh at t=0 is
                // skipped at roughly 0.5, 1.0, 1.5 and 2.0 s and repeated near 2.5 s.
                if (lastPollTimer.ElapsedMilliseconds > HoldTime + WaitTime)
                {
                    // The out value reports the call's outcome. Anything other than Success leads
                    // to PollError below.
                    var itemList = client.SubscriptionPolledRefresh(new[] { ServerHandle }, HoldTime, WaitTime, out ret);

                    lastPollTimer.Restart();

                    foreach (var items in itemList)
                    {
                        foreach (var item in items)
                        {
                            // Several stored variables can share one RelativeUrl. Each receives
                            // the same value, quality and UTC timestamp.
                            foreach (var variable in variables.Values.Where(v => v.RelativeUrl == item.Name))
                            {
                                variable.Quality = item.Quality;
                                variable.QualityGood = item.Quality == QualityType.good;
                                variable.Timestamp = item.Timestamp.ToUniversalTime();
                                variable.Value = item.Value;
                            }
                        }
                    }
                }

                // Compares the time since the last refresh against the ping rate. When it is
                // exceeded with variables present, the result becomes non-Success and the machine
                // goes to Error.
                if (variables.Count > 0 && lastPollTimer.ElapsedMilliseconds > SubscriptionPingRate)
                {
                    Logger.Error(string.Format("Client '{0}', {1} timed out", client.ClientRequestHandle, variables.Count));
                    ret = Result.NoVariables;
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', subscription exception '" + ex.Message + "' '" + ex.StackTrace + "'");
                ret = Result.UnknownException;
            }

            // Errors are checked before running, so a failed poll goes to Error even after Stop.
            // The stop is then noticed in Idle.
            if (ret != Result.Success)
            {
                stateMachine.Fire(Trigger.PollError);
                return;
            }

            if (!running)
            {
                stateMachine.Fire(Trigger.Stop);
                return;
            }

            // For example, with an add at time t, passes before t+1000 ms keep polling, and the
            // first pass after that fires the resubscribe.
            if (variableRemovedOrAddedTimer.ElapsedMilliseconds > 1000)
            {
                Logger.Info("Client '" + client.ClientRequestHandle + "', variables were added or removed");
                stateMachine.Fire(Trigger.NumberofVarsChanged);
                return;
            }

            // Measured from the last successful Subscribe or Resubscribe.
            if (subscriptionStartTimer.Elapsed > new TimeSpan(0, 5, 0))
            {
                Logger.Info("Client '" + client.ClientRequestHandle + "', subscription auto restart");
                stateMachine.Fire(Trigger.SubscriptionAutoRestart);
                return;
            }

            // This pause sets the pace of the polling loop between passes.
            Task.Delay(500).Wait();
            stateMachine.Fire(Trigger.NumberofVarsGreaterZero);
        }

        /// <summary>
        /// Reached from Poll after Stop. On success it marks the subscription offline, raises
        /// Disconnected and returns to Idle, which sees running false and fires Stop to reach Exit.
        /// </summary>
        private void OnUnsubscribe()
        {
            try
            {
                var names = variables.Values.Select(v => v.RelativeUrl).Distinct().ToArray();

                Logger.Debug(string.Format("Client '{0}', unsubscribe {1}({2}) items, server handle '{3}'", client.ClientRequestHandle, variables.Count, names.Length, ServerHandle));

                client.SubscriptionCancel(ServerHandle);

                subscriptionStartTimer.Stop();

                offline = true;

                OnConnectionStateChanged(ConnectionState.Disconnected);

                stateMachine.Fire(Trigger.NoError);
            }
            catch (Exception ex)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', unsubscribe exception '" + ex.Message + "'");
                stateMachine.Fire(Trigger.UnsubscribeError);
            }
        }

        /// <summary>
        /// Reports Disconnected only if the subscription was online, and reinitialises the service
        /// client when the client is the XML-DA kind. It then waits 5 s, so retries through Idle
        /// and Subscribe are at least that far apart.
        /// </summary>
        private void OnError()
        {
            Logger.Warn("*** Error");

            if (!offline)
            {
                OnConnectionStateChanged(ConnectionState.Disconnected);
            }

            if (client is ClientXMLDANEWBase clientXMLDANEW)
            {
                clientXMLDANEW.InitServiceClient();
            }

            offline = true;

            Task.Delay(5000).Wait();

            stateMachine.Fire(Trigger.DoNotCare);
        }

        /// <summary>
        /// Logs any variables still held, using each variable's ToString, then deactivates the
        /// machine so no further trigger is processed.
        /// </summary>
        private void OnExit()
        {
            Logger.Info($"Client '{client.ClientRequestHandle}', OnExit, terminating gracefully, variables in subscription: {variables.Count}");

            if (variables.Count > 0)
            {
                Logger.Error("Client '" + client.ClientRequestHandle + "', OnExit, remaining variables: '" + string.Join(", ", variables.Values) + "'");
            }

            stateMachine.Deactivate();
        }
        #endregion
    }
}
