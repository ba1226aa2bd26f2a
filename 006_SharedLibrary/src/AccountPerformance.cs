/*
 * Tracks per-symbol fill statistics for one account and sums them into account totals.
 * UpdatePerformance ignores fills from other accounts. For a matching fill it creates a
 * ProductPerformance for that symbol the first time the symbol appears, with the continuous flag
 * set, and then forwards the fill to it. The total, net and overnight properties are worked out on
 * every read by walking the per-symbol entries, so they always reflect the latest fills.
 */
using System.Collections.Generic;

namespace SharedLibrary
{
    public class AccountPerformance
    {
        private string accountName;
        private SortedList<string,ProductPerformance> productPerformance;

        public string AccountName
        {
            get { return accountName; }
        }
        public SortedList<string, ProductPerformance> Performance
        {
            get { return productPerformance; }
        }
        public AccountPerformance(string _accountName)
        {
            accountName = _accountName;
            productPerformance = new SortedList<string, ProductPerformance>();
        }
        public double TotalAccountProfitLoss
        {
            get
            {
                double profitLoss = 0.0;
                foreach(ProductPerformance pp in productPerformance.Values)
                {
                    profitLoss += pp.ProfitLoss;
                }
                return profitLoss;
            }
        }
        /// <summary>
        /// Each product's net figure already takes off that product's own commission, so this is
        /// the sum of per-product nets.
        /// </summary>
        public double NetAccountProfitLoss
        {
            get
            {
                double profitLoss = 0.0;
                foreach (ProductPerformance pp in productPerformance.Values)
                {
                    profitLoss += pp.NetProfitLoss;
                }
                return profitLoss;
            }
        }
        public bool CarriedOvernightPosition
        {
            get
            {
                int maxOvernightPosition = 0;
                foreach (ProductPerformance pp in productPerformance.Values)
                {
                    // The assignment inside the test keeps the first nonzero value before the loop
                    // stops, so any single product that held a position across a session change
                    // makes this true.
                    if ((maxOvernightPosition = pp.MaxOvernightPosition) != 0)
                        break;
                }
                return (maxOvernightPosition != 0);
            }
        }
        public void UpdatePerformance(SimTrade fill,double commissionRate)
        {
            if (fill.AccountName == accountName)
            {
                ProductPerformance performance;
                if (!productPerformance.TryGetValue(fill.Symbol,out performance))
                {
                    // The new entry only copies identity and tick settings from the fill, so the
                    // same fill is still applied below and is counted once.
                    performance = new ProductPerformance(fill,true,commissionRate);
                    productPerformance.Add(fill.Symbol,performance);
                }
                performance.UpdatePerformance(fill);
            }
        }
    }
}
