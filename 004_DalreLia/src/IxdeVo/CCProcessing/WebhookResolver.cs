using PX.CCProcessingBase.Interfaces.V2;

namespace IxdeVo.CCProcessing
{
    /// <summary>
    /// Handed out by both plug-ins' CreateProcessor; neither gateway sends webhooks.
    /// </summary>
    public class WebhookResolver : ICCWebhookResolver
    {
    }
}
