/*
 * Sets a payment method name for the current context for as long as a scope object lives. Nested
 * scopes stack, each Dispose restores the scope before it, and GetPaymentMethod reads the
 * innermost one or null.
 */
using PX.Common;
using System;

namespace DalreLia.Scopes
{
    public class VCPPaymentMethodScope : IDisposable
    {
        protected string _PaymentMethod;
        protected readonly VCPPaymentMethodScope _Previous;

        public VCPPaymentMethodScope(string PaymentMethod)
        {
            _PaymentMethod = PaymentMethod;
            _Previous = PXContext.GetSlot<VCPPaymentMethodScope>();

            PXContext.SetSlot<VCPPaymentMethodScope>(this);
        }

        public void Dispose()
        {
            PXContext.SetSlot<VCPPaymentMethodScope>(_Previous);
        }

        public static string GetPaymentMethod()
        {
            var scope = PXContext.GetSlot<VCPPaymentMethodScope>();
            return scope != null ? scope._PaymentMethod : null;
        }
    }
}
