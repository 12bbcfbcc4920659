/*
 * Mutable carrier for one account record with no logic of its own; the three dates are nullable,
 * and the type is held both as a string and as an AccountType value.
 */
using System;

namespace BrasaVik.API.Entities
{
    public class AccountData
    {
        public long Id { get; set; }
        public string Name { get; set; }
        public DateTime? DateCreated { get; set; }
        public DateTime? DateUpdated { get; set; }
        public DateTime? DateExpires { get; set; }
        public string Email { get; set; }
        public string Type { get; set; }
        public int Quantity { get; set; }
        /// <summary>
        /// No code here keeps Quantity at or below MaxQuantity.
        /// </summary>
        public int MaxQuantity { get; set; }
        public AccountType TypeValue { get; set; }
    }
}
