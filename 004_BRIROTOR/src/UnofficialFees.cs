/*
 * Holds one fee definition together with a decimal quantity, as a plain settable pair.
 */
using System.ComponentModel.DataAnnotations;

namespace BRIROTOR
{
    public class UnofficialFees
    {
        public POCO_Entities.FeeDefinition feeDefinition { get; set; }
        public decimal quantity { get; set; }
        /// <summary>
        /// Takes the quantity first and the fee second, storing each as given with no null check on
        /// Fee.
        /// </summary>
        public UnofficialFees(decimal Quantity, POCO_Entities.FeeDefinition Fee)
        {
            quantity = Quantity;
            feeDefinition = Fee;

        }
    }

}
