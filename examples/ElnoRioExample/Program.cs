// Connects to the ElnoRio server named in App.config, lists the accounts, looks up an instrument,
// subscribes to its market data, opens a trading context and places, replaces and cancels an
// order, writing every event.
using System;
using System.Linq;
using System.Threading;
using ElnoRio;
using ElnoRio.MarketData;
using ElnoRio.Trading;

namespace ElnoRioExample
{
    static class Program
    {
        static AutoResetEvent _event = new AutoResetEvent(false);

        static void Wait(string what)
        {
            if (!_event.WaitOne(10000)) throw new TimeoutException(what);
        }

        static void Write(object text)
        {
            Console.WriteLine(text);
        }

        static int Main(string[] args)
        {
            Configuration.Initialize();
            Logger.Configure((level, message) => { if (level <= LogLevel.Warning) Write(message); }, args.Length > 0 ? args[0] : null, args.Length > 0 ? LogLevel.ALL : LogLevel.Warning);
            using (var client = new Client())
            {
                var loggedIn = false;
                client.Connect((session, status) => { Write("session: " + status); if (status.IsConnected && !loggedIn) { loggedIn = true; _event.Set(); } });
                Wait("login");
                var session = client.Session;
                foreach (var a in session.Accounts) Write("account: " + a.Name + " (" + a.AccountType + ", " + a.Currency + ")");

                IInstrument instrument = null;
                session.GetInstrument((s, i) => { instrument = i; _event.Set(); }, (s, e) => { Write(e); _event.Set(); }, "ESZ6");
                Wait("instrument");
                Write("instrument: " + instrument.Symbol + " " + instrument.Description + ", tick " + instrument.TickSize + ", " + instrument.Exchange.Name);

                var subscription = session.MakeMarketDataSubscription((s, status) => Write("feed: " + status), ElnoRio.MarketData.EventFilters.Book | ElnoRio.MarketData.EventFilters.Trade);
                subscription.OnBookReset = (s, e) => Write(e);
                subscription.OnMarketBidLevel = (s, e) => Write(e);
                subscription.OnMarketAskLevel = (s, e) => Write(e);
                subscription.OnMarketBid = (s, e) => Write(e);
                subscription.OnMarketAsk = (s, e) => Write(e);
                subscription.OnMarketTrade = (s, e) => { Write(e); _event.Set(); };
                subscription.Start();
                subscription.Add(instrument);
                Wait("market data");

                var account = session.Accounts.First();
                var context = session.MakeTradingContext(account, (c, status) => Write("trading: " + status));
                context.OnEndOfReplay = c => { Write("end of replay: " + c); _event.Set(); };
                context.OnBalanceEvent = (b, e) => Write(e);
                context.OnPositionEvent = (p, e) => Write(e);
                context.OnOrderRequest = (o, e) => Write(e);
                context.OnOrderAcknowledged = (o, e) => { Write(e); _event.Set(); };
                context.OnReplaceRequest = (o, e) => Write(e);
                context.OnOrderReplaced = (o, e) => { Write(e); _event.Set(); };
                context.OnCancelRequest = (o, e) => Write(e);
                context.OnOrderCanceled = (o, e) => { Write(e); _event.Set(); };
                context.OnOrderRejected = (o, e) => { Write(e); _event.Set(); };
                context.OnOrderExecution = (o, e) => Write(e);
                context.Open();
                Wait("end of replay");

                var order = context.MakeOrder(instrument, OrderType.Limit, Side.Buy, 2, instrument.MakePrice(4499.00), null, TimeInForce.Day, true, LicenseType.RealTrader);
                order.Send();
                Wait("acknowledged");
                order.Replace(context.MakeOrderInput(instrument, OrderType.Limit, Side.Buy, 3, instrument.MakePrice(4499.25), null, TimeInForce.Day, true, LicenseType.RealTrader));
                Wait("replaced");
                order.Cancel();
                Wait("canceled");
                Write("order: " + order);

                subscription.Stop();
            }
            Logger.Close();
            return 0;
        }
    }
}
