/*
 * Builds the drop-down of card terminals for a string field, filtered by the processing center
 * read from another field of the same row. A cached TerminalsDefinition slot groups every
 * VCPBoltTerminal record by processing center, mapping HSN to terminal name, with one placeholder
 * entry per center. On each RowSelected the attribute takes the row's center, lists its terminals
 * (or only the placeholder), appends terminals from other active sharing centers when the row's
 * center shares terminals, and sets that list on the row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PX.Common;
using PX.Data;
using PX.Objects.CA;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;

namespace DalreLia.Attributes.CardPresent
{
    public class VCPBoltTerminalListAttribute : PXStringListAttribute, IPXRowSelectedSubscriber
    {
        #region Ctor
        /// <summary>
        /// Field type whose Name is used to read the processing center ID from the row; given
        /// through the constructor.
        /// </summary>
        public System.Type _CCProcessingCenter;

        public VCPBoltTerminalListAttribute(System.Type ProcessingCenter)
        {
            this._CCProcessingCenter = ProcessingCenter;
        }
        #endregion

        #region TerminalsDefinition
        public class TerminalsDefinition : IPrefetchable, IPXCompanyDependent
        {
            /// <summary>
            /// Processing center ID to (HSN to terminal name); each inner dictionary starts with
            /// the "xxx" placeholder so it appears first.
            /// </summary>
            public Dictionary<string, Dictionary<string, string>> list = new Dictionary<string, Dictionary<string, string>>();

            public void Prefetch()
            {
                list.Clear();
                var qry = PXDatabase.SelectRecords<VCPBoltTerminal>();
                // Distinct keeps each center to one Add call, since Dictionary.Add throws on a
                // duplicate key.
                var processingCenters = qry.Select(r => r.ProcessingCenterID).Distinct();
                foreach (var pc in processingCenters)
                {
                    list.Add(pc, new Dictionary<string, string>());
                    list[pc].Add("xxx", "Not Selected");
                }
                foreach (var row in qry)
                {
                    // Indexer assignment, so two records with the same HSN in one center leave the
                    // later record's name.
                    list[row.ProcessingCenterID][row.Hsn] = row.Name;
                }
            }
        }
        #endregion

        #region Implementation

        public void RowSelected(PXCache sender, PXRowSelectedEventArgs e)
        {
            var row = e.Row;
            if (row != null)
            {
                // Trimmed so a padded key value still matches the dictionary keys.
                string pc = sender.GetValue(row, _CCProcessingCenter.Name)?.ToString()?.Trim();
                var ccpc = VCPCCProcessingCenterCP.PK.Find(sender.Graph, pc);
                var ccpcext = ccpc?.GetExtension<VCPCCProcessingCenterCP>();
                if (pc != null)
                {
                    var terminalsDefinition = PXDatabase.GetSlot<TerminalsDefinition>(typeof(TerminalsDefinition).Name, typeof(TerminalsDefinition));
                    List<String> allowedValues = new List<String>();
                    List<String> allowedLabels = new List<String>();
                    // A center with no terminals offers only the placeholder.
                    if (terminalsDefinition?.list?.ContainsKey(pc) == true)
                    {
                        allowedValues.AddRange(terminalsDefinition.list[pc].Keys.ToArray());
                        allowedLabels.AddRange(terminalsDefinition.list[pc].Values.ToArray());
                    }
                    else
                    {
                        allowedValues.Add("xxx");
                        allowedLabels.Add("Not Selected");
                    }
                    // Sharing runs only when the row's own center has UsrTerminalSharing set;
                    // other centers must also be active and sharing.
                    if (terminalsDefinition.list.Count > 0 && ccpcext?.UsrTerminalSharing == true)
                    {
                        foreach (string key in terminalsDefinition.list.Keys.Where(k => k != pc).ToArray())
                        {
                            var c = VCPCCProcessingCenterCP.PK.Find(sender.Graph, key);
                            var cext = c.GetExtension<VCPCCProcessingCenterCP>();
                            if (c.IsActive == true && cext.UsrTerminalSharing == true)
                            {
                                // Other centers' placeholders are skipped so the combined list
                                // keeps a single "Not Selected" entry, taken from the row's own
                                // center.
                                allowedValues.AddRange(terminalsDefinition.list[key].Keys.Where(k => k != "xxx").ToArray());
                                allowedLabels.AddRange(terminalsDefinition.list[key].Values.Where(k => k != "Not Selected").ToArray());
                            }
                        }
                    }
                    // Passing the row sets the list for this record only, so rows with different
                    // centers show different terminals.
                    PXStringListAttribute.SetList(sender, row, this._FieldName, allowedValues.ToArray(), allowedLabels.ToArray());
                }
            }
        }

        #endregion
    }
}
