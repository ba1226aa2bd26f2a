using System;

namespace SharedLibrary
{
    /// <summary>
    /// One open lot of a position; a class, so closing fills decrement Quantity in place.
    /// </summary>
    public class ProductOpenFill
    {
        public string OrderID = "";
        public DateTime FillTime = new DateTime();
        public int Price;
        public int Quantity;
    }
}
