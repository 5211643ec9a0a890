/*
 * Envelope holding a list of Contact items and the Errors map, without meta.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class ContactsReqResp
    {
        public List<Contact> contacts { get; set; }
        public Errors errors { get; set; }
    }
}
