/*
 * Holds one order as a plain data object: each public get/set property reads and writes its own
 * private field, with no validation or derived values.
 */
using System;

namespace InfoPathWebServiceSample
{
    /// <summary>
    /// A data type that represents a single order (of a particular product).
    /// </summary>
    public class Order
    {
        private int orderID;
        private string customerName;
        private DateTime orderDate;
        private DateTime shippedDate;
        private decimal total;
        private float averageDiscount;
        /// <summary>
        /// Leaves every field at its default (OrderID 0, CustomerName null, both dates
        /// DateTime.MinValue, Total 0, AverageDiscount 0); XML serialization needs this public
        /// parameterless constructor to rebuild the object.
        /// </summary>
        public Order()
        {
        }

        #region Properties

        public int OrderID
        {
            get
            {
                return orderID;
            }
            set
            {
                orderID = value;
            }
        }

        public string CustomerName
        {
            get
            {
                return customerName;
            }
            set
            {
                customerName = value;
            }
        }

        public DateTime OrderDate
        {
            get
            {
                return orderDate;
            }
            set
            {
                orderDate = value;
            }
        }

        /// <summary>
        /// The setter never compares against OrderDate, so a shipped date earlier than the order
        /// date is stored as given.
        /// </summary>
        public DateTime ShippedDate
        {
            get
            {
                return shippedDate;
            }
            set
            {
                shippedDate = value;
            }
        }

        public Decimal Total
        {
            get
            {
                return total;
            }
            set
            {
                total = value;
            }
        }

        /// <summary>
        /// No range is enforced, so any float value is stored as given.
        /// </summary>
        public float AverageDiscount
        {
            get
            {
                return averageDiscount;
            }
            set
            {
                averageDiscount = value;
            }
        }

        #endregion
    }
}
