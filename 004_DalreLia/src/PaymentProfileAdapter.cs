/*
 * Adapters expose a payment profile, or a profile detail, together with its PXCache through the
 * ICCPaymentProfileAdapter and ICCPaymentProfileDetailAdapter interfaces. The two plain adapters
 * only hold whatever values callers assign. GenericCCPaymentProfileAdapter instead reads Current
 * and Cache live from a wrapped data view, so it follows that view's state.
 */
using System;
using System.Collections.Generic;
using PX.Data;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects.AR.CCPaymentProcessing.Interfaces;

public class PaymentProfileAdapter : ICCPaymentProfileAdapter
{
    public ICCPaymentProfile Current { get; set; }
    public PXCache Cache { get; set; }
}

public class PaymentProfileDetailAdapter : ICCPaymentProfileDetailAdapter
{
    public ICCPaymentProfileDetail Current { get; set; }
    public PXCache Cache { get; set; }
    public IEnumerable<Tuple<ICCPaymentProfileDetail, ICCPaymentMethodDetail>> Select(params object[] arguments)
    {
        // Detail rows cannot be enumerated through this adapter; any call throws, whatever the
        // arguments.
        throw new NotSupportedException();
    }
}

/// <summary>
/// T must be a DAC that also implements ICCPaymentProfile, so the view's current row can be
/// returned as the interface.
/// </summary>
public class GenericCCPaymentProfileAdapter<T> : ICCPaymentProfileAdapter
    where T : class, IBqlTable, ICCPaymentProfile, new()
{
    private readonly PXSelectBase<T> dataView;

    public GenericCCPaymentProfileAdapter(PXSelectBase<T> dataView)
    {
        this.dataView = dataView;
    }

    public ICCPaymentProfile Current
    {
        // Read at call time, so it reflects whatever record the view currently points to; no
        // setter is offered.
        get { return this.dataView.Current; }
    }

    public PXCache Cache
    {
        get { return this.dataView.Cache; }
    }
}
