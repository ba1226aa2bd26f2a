/*
 * An exception carrying the OrderInput that failed and the errors found in it; the constructor
 * also logs each error at error level.
 */
using System;
using System.Collections.Generic;

namespace ElnoRio
{
    namespace Trading
    {
        /// <summary>Exception for OrderInput objects.</summary>
        ///
        public class OrderInputException : Exception
        {
            /// <value>The associated <c>OrderInput</c>.</value>
            /// 
            public OrderInput OrderInput
            {
                get;
                private set;
            }

            /// <value>A collection of errors with the <c>OrderInput</c>.</value>
            /// 
            public IEnumerable<OrderInputErrorType> Errors
            {
                get;
                private set;
            }

            /// <summary>
            /// String concatenation writes orderInput through its ToString, and writes an empty
            /// string for null.
            /// </summary>
            internal OrderInputException(OrderInput orderInput
                                        ,IEnumerable<OrderInputErrorType> errors)
            : base("ElnoRio.Trading.OrderInputException(" + orderInput + ")")
            {
                OrderInput = orderInput;
                Errors = errors;

                // Logger.Error(object) calls ToString on each error, and a null errors sequence
                // makes this loop, and so the constructor, throw.
                foreach (var error in errors)
                {
                    Logger.Error(error);
                }
            }
        }
    }
}
