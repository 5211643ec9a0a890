/*
 * Holds limits for debit, refund and credit, such as hold days, largest item, counts per day and
 * month, and daily and monthly aggregates; not every kind has every limit.
 */
namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class VelocitySettings
    {
        /// <summary>
        /// All limits are non-nullable ints, so an omitted limit reads as 0 and cannot be told
        /// apart from a limit of zero.
        /// </summary>
        public int debit_hold_days { get; set; }
        public int debit_items_per_day { get; set; }
        public int debit_daily_aggregate { get; set; }
        public int debit_items_per_month { get; set; }
        public int debit_monthly_aggregate { get; set; }
        public int refund_largest_item { get; set; }
        public int refund_items_per_day { get; set; }
        public int refund_daily_aggregate { get; set; }
        public int refund_items_per_month { get; set; }
        public int refund_monthly_aggregate { get; set; }
        public int refund_hold_days { get; set; }
        public int credit_largest_item { get; set; }
        public int credit_daily_aggregate { get; set; }
        public int credit_items_per_day { get; set; }
        public int credit_items_per_month { get; set; }
        public int credit_monthly_aggregate { get; set; }
    }
}
