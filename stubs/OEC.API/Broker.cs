// Stand-in for the OEC trade server behind the outside client library: an in-process broker started at a
// host:port, whose users, accounts, contracts with their book and start-of-day positions come from a world
// file (OECWorld.txt). Orders fill against the book by a plain rule (see Match); positions and balances
// follow from the fills. Every event goes to each logged-in client of the order's account. Requests are
// carried out one at a time on the broker's own thread, which also raises the events, as the network thread
// of a client library would.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Collections.Concurrent;
using OEC.Data;

namespace OEC.API
{
    public class Broker
    {
        private static readonly Dictionary<string, Broker> running = new Dictionary<string, Broker>();

        private readonly string address;
        private readonly Dictionary<string, string[]> users = new Dictionary<string, string[]>();   // name -> password, accounts...
        private readonly Dictionary<string, Account> accounts = new Dictionary<string, Account>();
        private readonly List<Contract> contracts = new List<Contract>();
        private readonly List<Order> orders = new List<Order>();
        private readonly List<OECClient> sessions = new List<OECClient>();
        private int lastOrderID = 1000, lastTempID;
        private readonly BlockingCollection<Action> requests = new BlockingCollection<Action>();
        private readonly Thread worker;

        /// <summary>Loads the world file and listens at host:port for clients in this process.</summary>
        public static Broker Start(string host, int port, string worldFile)
        {
            Broker broker = new Broker(host + ":" + port, worldFile);
            lock (running) { running[broker.address] = broker; }
            return broker;
        }

        internal static Broker Find(string host, int port)
        {
            Broker broker;
            lock (running) { running.TryGetValue(host + ":" + port, out broker); }
            return broker;
        }

        /// <summary>Stops listening; every logged-in client is disconnected.</summary>
        public void Stop()
        {
            lock (running) { running.Remove(address); }
            if (requests.IsAddingCompleted) return;
            requests.Add(() =>
            {
                foreach (OECClient client in sessions)
                {
                    client.broker = null;
                    try { client.RaiseDisconnected(true); }
                    catch (Exception ex) { client.RaiseError(ex); }
                }
                sessions.Clear();
            });
            requests.CompleteAdding();
            if (Thread.CurrentThread != worker) worker.Join();
        }

        /// <summary>Queues a client's request; an exception it throws goes to that client's OnError.</summary>
        internal void Post(OECClient client, Action request)
        {
            requests.Add(() =>
            {
                try { request(); }
                catch (Exception ex) { client.RaiseError(ex); }
            });
        }

        private void Run()
        {
            foreach (Action request in requests.GetConsumingEnumerable()) request();
        }

        private Broker(string address, string worldFile)
        {
            this.address = address;
            worker = new Thread(Run) { IsBackground = true, Name = "OEC broker " + address };
            CultureInfo inv = CultureInfo.InvariantCulture;
            foreach (string line in File.ReadAllLines(worldFile))
            {
                string[] f = line.Split('#')[0].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (f.Length == 0) continue;
                switch (f[0])
                {
                    case "user":
                        users[f[1]] = f.Skip(2).ToArray();
                        break;
                    case "account":
                        Account account = new Account { Name = f[1], MaxQuantity = int.Parse(f[3]) };
                        account.Balances.Add(new Balance { account = account, openingCash = double.Parse(f[2], inv) });
                        accounts[f[1]] = account;
                        break;
                    case "contract":
                        double tick = double.Parse(f[4], inv), bid = double.Parse(f[6], inv), ask = double.Parse(f[7], inv);
                        int levels = int.Parse(f[8]);
                        uint size = uint.Parse(f[9]);
                        contracts.Add(new Contract
                        {
                            Symbol = f[1], Exchange = new Exchange { Name = f[2] }, BaseContract = new BaseContract { Name = f[3] },
                            TickSize = tick, PointValue = double.Parse(f[5], inv),
                            DOM = new DOM
                            {
                                BidLevels = Enumerable.Range(0, levels).Select(i => bid - i * tick).ToArray(),
                                AskLevels = Enumerable.Range(0, levels).Select(i => ask + i * tick).ToArray(),
                                BidSizes = Enumerable.Range(1, levels).Select(i => size * (uint)i).ToArray(),
                                AskSizes = Enumerable.Range(1, levels).Select(i => size * (uint)i).ToArray()
                            }
                        });
                        break;
                    case "position":
                        PositionOf(accounts[f[1]], ContractOf(f[2])).Add(new PositionFill { Quantity = int.Parse(f[3]), Price = double.Parse(f[4], inv) });
                        break;
                }
            }
            worker.Start();
        }

        private Contract ContractOf(string symbol)
        {
            return contracts.First(c => c.Symbol == symbol);
        }

        private static Position PositionOf(Account account, Contract contract)
        {
            Position position;
            if (!account.AvgPositions.TryGetValue(contract, out position))
            {
                position = new Position { Contract = contract };
                account.AvgPositions[contract] = position;
                account.DetailedPositions.Add(new PositionList { position });
            }
            return position;
        }

        private IEnumerable<OECClient> SessionsOf(Account account)
        {
            return sessions.Where(s => s.Accounts.Contains(account)).ToArray();
        }

        private static void Know(OECClient client, Contract contract)
        {
            if (!client.Contracts.Contains(contract)) client.Contracts.Add(contract);
        }

        internal void Login(OECClient client, string user, string password)
        {
            string[] record;
            if (!users.TryGetValue(user ?? "", out record) || record[0] != password)
            {
                client.RaiseLoginFailed(FailReason.InvalidUserOrPassword);
                return;
            }
            client.broker = this;
            client.userName = user;
            foreach (string name in record.Skip(1))
            {
                Account account = accounts[name];
                client.Accounts.Add(account);
                foreach (Contract contract in account.AvgPositions.Keys) Know(client, contract);
            }
            foreach (Order order in orders.Where(o => client.Accounts.Contains(o.Account)))
            {
                client.Orders.Add(order);
                Know(client, order.Contract);
            }
            sessions.Add(client);
            client.RaiseLoginComplete();
        }

        internal void Logout(OECClient client)
        {
            sessions.Remove(client);
            client.broker = null;
            client.RaiseDisconnected(false);
        }

        /// <summary>Every contract whose symbol starts with the search text.</summary>
        internal void Lookup(OECClient client, SymbolLookupCriteria criteria)
        {
            ContractList found = new ContractList();
            found.AddRange(contracts.Where(c => c.Symbol.StartsWith(criteria.SearchText ?? "", StringComparison.OrdinalIgnoreCase)));
            found.ForEach(c => Know(client, c));
            client.RaiseSymbolLookup(criteria, found);
        }

        /// <summary>Sends the trades since the given time now and each later trade as it happens.</summary>
        internal void SubscribeTicks(OECClient client, Contract contract, DateTime since)
        {
            client.tickSubscriptions[contract] = since;
            Fill[] trades = contract.Trades.Where(t => t.Timestamp >= since).ToArray();
            if (trades.Length > 0) client.RaiseTicks(contract, ToTicks(trades));
        }

        internal void SubscribeDOM(OECClient client, Contract contract)
        {
            client.domSubscriptions.Add(contract);
            client.RaiseDOMChanged(contract);
        }

        private static Ticks ToTicks(Fill[] trades)
        {
            return new Ticks
            {
                Timestamps = trades.Select(t => t.Timestamp).ToArray(),
                Prices = trades.Select(t => t.Price).ToArray(),
                Volumes = trades.Select(t => t.Quantity).ToArray()
            };
        }

        /// <summary>
        /// A new order goes New -> Pending -> Working under a temporary negative ID, is then confirmed
        /// with its broker ID and matched against the book. An order above the account's maximum
        /// quantity goes Pending -> Rejected and keeps its temporary ID.
        /// </summary>
        internal void Send(OECClient client, NewOrderDraft draft)
        {
            if (draft.GetInvalidParts() != OrderParts.None || !client.Accounts.Contains(draft.Account))
            {
                throw new ArgumentException("Invalid order draft");
            }
            Order order = new Order
            {
                ID = -(++lastTempID), Comments = draft.Comments, Contract = draft.Contract, Account = draft.Account,
                Trader = new Trader { Name = client.userName }, Side = draft.Side, Type = draft.Type, Flags = draft.Flags,
                Price = draft.Price, Price2 = draft.Price2, Quantity = draft.Quantity, CurrentState = OrderState.New,
                Timestamp = DateTime.UtcNow
            };
            order.Commands.Add(new Command { Type = CommandType.Create });
            orders.Add(order);
            foreach (OECClient s in SessionsOf(order.Account)) { s.Orders.Add(order); Know(s, order.Contract); }

            SetState(order, OrderState.Pending);
            if (order.Quantity > order.Account.MaxQuantity)
            {
                order.Commands.Last.State = CommandState.Failed;
                SetState(order, OrderState.Rejected);
                return;
            }
            SetState(order, OrderState.Working);
            int tempID = order.ID;
            order.ID = ++lastOrderID;
            order.Commands.Last.State = CommandState.Executed;
            foreach (OECClient s in SessionsOf(order.Account))
            {
                s.Orders.Rekey(tempID, order);
                s.RaiseOrderConfirmed(order, tempID);
            }
            Match(order);
        }

        /// <summary>A working order takes the new prices and quantity and is matched again.</summary>
        internal void Modify(OECClient client, ModifyOrderDraft draft)
        {
            Order order = draft.Order;
            Command command = new Command { Type = CommandType.Modify };
            order.Commands.Add(command);
            bool ok = order.CurrentState == OrderState.Working && draft.GetInvalidParts() == OrderParts.None;
            if (ok)
            {
                order.Price = draft.Price;
                order.Price2 = draft.Price2;
                order.Quantity = draft.Quantity;
            }
            command.State = ok ? CommandState.Executed : CommandState.Failed;
            foreach (OECClient s in SessionsOf(order.Account)) s.RaiseCommandUpdated(order, command);
            Match(order);
        }

        /// <summary>The cancel command is announced, then a working order is cancelled; any other order keeps its state.</summary>
        internal void Cancel(OECClient client, Order order)
        {
            Command command = new Command { Type = CommandType.Cancel };
            order.Commands.Add(command);
            foreach (OECClient s in SessionsOf(order.Account)) s.RaiseCommandUpdated(order, command);
            if (order.CurrentState == OrderState.Working)
            {
                command.State = CommandState.Executed;
                SetState(order, OrderState.Cancelled);
            }
            else
            {
                command.State = CommandState.Failed;
            }
        }

        private void SetState(Order order, OrderState state)
        {
            OrderState old = order.CurrentState;
            order.CurrentState = state;
            foreach (OECClient s in SessionsOf(order.Account)) s.RaiseOrderStateChanged(order, old);
        }

        /// <summary>
        /// The plain fill rule: a working order whose price reaches the best opposite level fills its
        /// whole open quantity there (buy at the best ask, sell at the best bid). Market fills at
        /// once; limit when the limit reaches that level; stop when that level is at or through the
        /// stop (Price); stop-limit when the stop is reached and the limit (Price2) reaches that level.
        /// </summary>
        private void Match(Order order)
        {
            if (order.CurrentState != OrderState.Working) return;
            bool buy = order.Side == OrderSide.Buy;
            double level = buy ? order.Contract.DOM.AskLevels[0] : order.Contract.DOM.BidLevels[0];
            Func<double, bool> reaches = p => buy ? p >= level : p <= level;
            Func<double, bool> stopped = p => buy ? level >= p : level <= p;
            bool fills = order.Type == OrderType.Market
                || (order.Type == OrderType.Limit && reaches(order.Price))
                || (order.Type == OrderType.Stop && stopped(order.Price))
                || (order.Type == OrderType.StopLimit && stopped(order.Price) && reaches(order.Price2));
            if (!fills) return;

            Fill fill = new Fill { Price = level, Quantity = order.Quantity - order.FilledQuantity, Contract = order.Contract, Timestamp = DateTime.UtcNow };
            order.Fills.Add(fill);
            order.Contract.Trades.Add(fill);
            Position position = PositionOf(order.Account, order.Contract);
            position.Add(new PositionFill { SourceFill = fill, Quantity = buy ? fill.Quantity : -fill.Quantity, Price = fill.Price });

            OrderState old = order.CurrentState;
            order.CurrentState = OrderState.Filled;
            foreach (OECClient s in SessionsOf(order.Account))
            {
                s.RaiseOrderFilled(order, fill);
                s.RaiseOrderStateChanged(order, old);
                s.RaisePositionChanged(order.Account, position);
            }
            foreach (OECClient s in sessions.Where(c => c.tickSubscriptions.ContainsKey(order.Contract)).ToArray())
            {
                s.RaiseTicks(order.Contract, ToTicks(new[] { fill }));
            }
        }
    }
}
