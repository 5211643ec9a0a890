/*
 * Envelope pairing one Deviceterm with the Errors map of the call.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class DeviceTermResp
    {
        public Deviceterm deviceterm { get; set; }
        public Errors errors { get; set; }
    }
}
