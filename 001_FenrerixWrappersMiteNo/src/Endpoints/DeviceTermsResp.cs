/*
 * Envelope holding a list of Deviceterm items plus an Errors map, with no meta.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class DeviceTermsResp
    {
        public List<Deviceterm> deviceterms { get; set; }
        public Errors errors { get; set; }
    }
}
