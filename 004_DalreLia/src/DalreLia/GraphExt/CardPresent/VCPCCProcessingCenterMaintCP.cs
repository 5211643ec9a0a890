/*
 * Keeps a card processing center's card-present terminal list in step with the terminals its
 * gateway reports, and drives the card-present fields on the processing center screen. The refresh
 * action captures the current center ID and starts a long operation. That operation builds a fresh
 * graph, asks the CardConnect Bolt or FenrerixConnect client for its terminals, inserts rows for
 * new ones and deletes rows the gateway no longer reports. Saving a terminal resets the shared
 * terminal-list slot. Row selection shows or hides fields by processing type name, and inserts or
 * updates of a center fill any blank card-present option with its field default.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DalreLia;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Data;
using PX.Data.Update;
using PX.Objects.CA;
using PX.Objects.GL;
using PX.Objects.GraphExtensions.CCProcessingCenterMaintExt;
using DalreLia.Attributes.CardPresent;
using DalreLia.GraphExt.CardPresent;
using IxdeVo.Wrappers.CardConnectApi.Bolt;
using Fenrerix.Wrappers.MiteNo;

namespace DalreLia.GraphExt.CardPresent
{
	public class VCPCCProcessingCenterMaintCP : PXGraphExtension<CCProcessingCenterMaint>
	{
		#region Views

		/// <summary>
		/// Terminal rows stored under the processing center that is currently selected.
		/// </summary>
		public PXSelect<VCPBoltTerminal,
			Where<VCPBoltTerminal.processingCenterID, Equal<Current<CCProcessingCenter.processingCenterID>>>> Terms;

		/// <summary>
		/// The same current processing center row, seen through a separate view so CheckCPSetup can
		/// reach its cache and card-present extension.
		/// </summary>
		public
			PXSelect<CCProcessingCenter, Where<CCProcessingCenter.processingCenterID, Equal<Current<CCProcessingCenter.processingCenterID>>>>
				TermOptions;
		public PXAction<CCProcessingCenter> UpdateTerms;
		#endregion

		#region Feature Enabled

		/// <summary>
		/// The extension is active only when the card-present license feature is on; any exception
		/// from the licensing check counts as inactive.
		/// </summary>
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>();

			}
			catch
			{
				return false;
			}
		}

		#endregion

		#region Helpers
		/// <summary>
		/// Value of the detail whose ID matches "MERCHANTID" ignoring case, because the ID is
		/// upper-cased before comparing.
		/// </summary>
		private string MerchantId
		{
			get
			{
				return Base.Details.Select().RowCast<CCProcessingCenterDetail>().FirstOrDefault(s => s.DetailID.ToUpper() == "MERCHANTID").Value;
			}
		}

		/// <summary>
		/// Value of the detail whose ID is exactly "LocationID"; unlike MerchantId, this match is
		/// case-sensitive.
		/// </summary>
		private string LocationId
		{
			get
			{
				return Base.Details.Select().RowCast<CCProcessingCenterDetail>().FirstOrDefault(s => s.DetailID == "LocationID").Value;
			}
		}
		#endregion

		#region Actions

		[PXButton(CommitChanges = true)]
		[PXUIField(DisplayName = "Referesh Terminals", Visible = true)]
		public IEnumerable updateTerms(PXAdapter adapter)
		{
			// The ID is read here on the request side and passed in, because the delegate works on
			// its own graph rather than on this screen's current row.
			String pc = Base.ProcessingCenter.Current.ProcessingCenterID;
			PXLongOperation.StartOperation(Base, delegate
			{
				RefreshTerms(pc);
			});
			return adapter.Get();
		}

		/// <summary>
		/// Static so the long operation depends on nothing from the calling graph; it loads the
		/// center by ID into a new CCProcessingCenterMaint and works through that graph's
		/// extension.
		/// </summary>
		protected static void RefreshTerms(string ProcessingCenterID)
		{
			CCProcessingCenterMaint g = PXGraph.CreateInstance<CCProcessingCenterMaint>();
			VCPCCProcessingCenterMaintCP maintExt = g.GetExtension<VCPCCProcessingCenterMaintCP>();
			g.ProcessingCenter.Current = g.ProcessingCenter.Search<CCProcessingCenter.processingCenterID>(ProcessingCenterID);

			CCProcessingCenter pc = g.ProcessingCenter.Current;

			// The branch is chosen by a substring of the processing type name; if neither
			// "CardConnect" nor "FenrerixConnect" appears, no terminals change and only the final
			// save runs.
			if (pc.ProcessingTypeName.Contains("CardConnect"))
			{
				var ixdeVoObj = StaticObjects.CardConnect_V2_Initialize(g, VCPCCProcessingCenter.SettingsValues(g, pc.ProcessingCenterID));
				Bolt bolt = ixdeVoObj?.bolt;

				bolt.UpdateDevices();
				// If Devices is null, an empty list is used, so the removal pass below deletes
				// every stored terminal.
				var r = bolt?.Devices ?? new List<string>(); ;

				maintExt.Terms.Select();

				// Adds a row only for an HSN with no stored match, so a repeated refresh does not
				// create duplicates.
				foreach (var s in r)
				{
					PXTrace.WriteInformation("Checking HSN {0}", s);
					var count = maintExt.Terms.Search<VCPBoltTerminal.hsn>(s).Count;
					PXTrace.WriteInformation("HSN Count {0}", count);
					if (count == 0)
					{
						var vcpBoltTerminal = new VCPBoltTerminal
						{
							ProcessingCenterID = ProcessingCenterID,
							Hsn = s,
							Name = s,
							MerchantId = maintExt.MerchantId,
							CreatedByID = g.Accessinfo.UserID,
							LastModifiedByID = g.Accessinfo.UserID,
							CreatedByScreenID = g.Accessinfo.ScreenID,
							LastModifiedByScreenID = g.Accessinfo.ScreenID,
							CreatedDateTime = DateTime.Now,
							LastModifiedDateTime = DateTime.Now,
							Noteid = Guid.NewGuid()
						};
						// Insert returns null when the cache rejects the row; each accepted row is
						// saved at once.
						if (maintExt.Terms.Insert(vcpBoltTerminal) != null)
						{
							PXTrace.WriteInformation("Adding HSN {0}", s);
							g.Actions.PressSave();
						}
						else
						{
							PXTrace.WriteInformation("Insert failed");
						}
					}
				}

				var l = maintExt.Terms.Select().RowCast<VCPBoltTerminal>().ToList();
				foreach (VCPBoltTerminal term in l)
				{
					// Removes any stored terminal whose HSN the gateway did not return. Example:
					// devices [A, B] with stored [B, C] inserts A and deletes C.
					if (r.Where(s => s == term.Hsn).Count() == 0)
					{
						PXTrace.WriteInformation("Removing HSN {0}", term.Hsn);
						maintExt.Terms.Delete(term);
					}
				}
			}
			else if (pc.ProcessingTypeName.Contains("FenrerixConnect"))
            {
				// FenrerixConnect terminals are stored with the location ID in the MerchantId
				// column.
				var ixdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(g, VCPCCProcessingCenter.SettingsValues(g, pc.ProcessingCenterID));
				Client client = ixdeVoObj?.fenrerixCon;

				// Terminals come from the location whose id matches the LocationID detail;
				// FenrerixConnect terminals use their id as the HSN and their title as the name.
				var r = client?.GetLocationInfo()?.locationinfos.FirstOrDefault(loc => loc.id == maintExt.LocationId)?.terminals;

				maintExt.Terms.Select();

				foreach (var s in r)
				{
					PXTrace.WriteInformation("Checking HSN {0}", s.id);
					var count = maintExt.Terms.Search<VCPBoltTerminal.hsn>(s.id).Count;
					PXTrace.WriteInformation("HSN Count {0}", count);
					if (count == 0)
					{
						var vcpBoltTerminal = new VCPBoltTerminal
						{
							ProcessingCenterID = ProcessingCenterID,
							Hsn = s.id,
							Name = s.title,
							MerchantId = maintExt.LocationId,
							CreatedByID = g.Accessinfo.UserID,
							LastModifiedByID = g.Accessinfo.UserID,
							CreatedByScreenID = g.Accessinfo.ScreenID,
							LastModifiedByScreenID = g.Accessinfo.ScreenID,
							CreatedDateTime = DateTime.Now,
							LastModifiedDateTime = DateTime.Now,
							Noteid = Guid.NewGuid()
						};
						if (maintExt.Terms.Insert(vcpBoltTerminal) != null)
						{
							PXTrace.WriteInformation("Adding HSN {0}", s.id);
							g.Actions.PressSave();
						}
						else
						{
							PXTrace.WriteInformation("Insert failed");
						}
					}
				}

				var l = maintExt.Terms.Select().RowCast<VCPBoltTerminal>().ToList();
				foreach (VCPBoltTerminal term in l)
				{
					// Matches stored HSNs against the terminal ids of the matched location;
					// terminals of other locations are removed.
					if (r.Where(s => s.id == term.Hsn).Count() == 0)
					{
						PXTrace.WriteInformation("Removing HSN {0}", term.Hsn);
						maintExt.Terms.Delete(term);
					}
				}
			}


			// Deletions are only marked in the cache by the loops above; this save writes them to
			// the database.
			g.Actions.PressSave();

		}

		/// <summary>
		/// After any terminal row is written, the cached terminal definition behind
		/// VCPBoltTerminalListAttribute is reset so that lists built from it are rebuilt with the
		/// change.
		/// </summary>
		protected void VCPBoltTerminal_RowPersisted(PXCache sender, PXRowPersistedEventArgs e)
		{
			VCPBoltTerminal terminal = (VCPBoltTerminal)e.Row;
			if (terminal != null)
			{
				PXDatabase.ResetSlot<VCPBoltTerminalListAttribute.TerminalsDefinition>(typeof(VCPBoltTerminalListAttribute.TerminalsDefinition).Name,
					typeof(VCPBoltTerminalListAttribute.TerminalsDefinition));
			}


		}
		#endregion

		#region Event Handlers
		/// <summary>
		/// Visibility is recomputed on every row selection; the switch below runs last, so it
		/// decides the final visibility of the terminal sharing field.
		/// </summary>
		protected void CCProcessingCenter_RowSelected(PXCache sender, PXRowSelectedEventArgs e)
		{
			var row = (CCProcessingCenter)e.Row;
			if (row != null)
			{
				var ext = row.GetExtension<VCPCCProcessingCenterCP>();

				// Card-present fields and the refresh action show only for processing types whose
				// name contains "IxdeVo".
				PXUIFieldAttribute.SetVisible<VCPCCProcessingCenterCP.usrIxdeVoCardPresent>(sender, row, row.ProcessingTypeName?.Contains("IxdeVo") ?? false);
				PXUIFieldAttribute.SetVisible<VCPCCProcessingCenterCP.usrTerminalSharing>(sender, row, row.ProcessingTypeName?.Contains("IxdeVo") ?? false);
				UpdateTerms.SetVisible(row.ProcessingTypeName?.Contains("IxdeVo") ?? false);

				// The switch uses the text after the last dot of the type name. For example,
				// "A.B.CardConnectProcessingPlugin" gives "CardConnectProcessingPlugin", which
				// turns the card-present options flag on and shows terminal sharing; a null name
				// gives "" and falls to default.
				switch (row.ProcessingTypeName?.Split('.').LastOrDefault() ?? "")
				{
					case "FenrerixConnectProcessingPlugin":
						ext.UsrIxdeVoCardPresentOptions = false;
						PXUIFieldAttribute.SetVisible<VCPCCProcessingCenterCP.usrTerminalSharing>(sender, row, false);
						break;
					case "CardConnectProcessingPlugin":
						ext.UsrIxdeVoCardPresentOptions = true;
						PXUIFieldAttribute.SetVisible<VCPCCProcessingCenterCP.usrTerminalSharing>(sender, row, true);
						break;
					default:
						ext.UsrIxdeVoCardPresentOptions = false;
						PXUIFieldAttribute.SetVisible<VCPCCProcessingCenterCP.usrTerminalSharing>(sender, row, false);
						break;
				}

			}
		}
		#endregion

		#region Data Handlers

		/// <summary>
		/// New centers get their card-present option defaults as soon as they are inserted.
		/// </summary>
		protected virtual void _(Events.RowInserted<CCProcessingCenter> e)
		{
			CheckCPSetup();
		}

		protected virtual void _(Events.RowUpdating<CCProcessingCenter> e)
		{
			// On update, the default fill runs inside a connection scope.
			using (new PXConnectionScope())
			{
				CheckCPSetup();
			}
		}

		#endregion

		#region Helpers
		/// <summary>
		/// Fills only the card-present options that are still null or blank, each taken from its
		/// own FieldDefaulting result, so values a user has already set are kept.
		/// </summary>
		private void CheckCPSetup()
		{


			// Nothing is filled until the current center has a non-blank ID and the options view
			// has a current row.
			if (!string.IsNullOrWhiteSpace(Base.ProcessingCenter.Current?.ProcessingCenterID))
				if (TermOptions.Current != null)
				{
					var processingCenter = TermOptions.Current;
					var processingCenterExtension = processingCenter.GetExtension<VCPCCProcessingCenterCP>();
					object tempVal;

					if (!processingCenterExtension.UsrConfirmAmount.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrConfirmAmount>(processingCenter, out tempVal);
						processingCenterExtension.UsrConfirmAmount = (bool)tempVal;
					}

					if (string.IsNullOrWhiteSpace(processingCenterExtension.UsrAid))
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrAid>(processingCenter, out tempVal);
						processingCenterExtension.UsrAid = (string)tempVal;
					}

					if (!processingCenterExtension.UsrBeep.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrBeep>(processingCenter, out tempVal);
						processingCenterExtension.UsrBeep = (bool)tempVal;
					}

					if (!processingCenterExtension.UsrIncludeAmountDisplay.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrIncludeAmountDisplay>(processingCenter, out tempVal);
						processingCenterExtension.UsrIncludeAmountDisplay = (bool)tempVal;
					}

					if (!processingCenterExtension.UsrIncludeAVS.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrIncludeAVS>(processingCenter, out tempVal);
						processingCenterExtension.UsrIncludeAVS = (bool)tempVal;
					}

					if (!processingCenterExtension.UsrIncludePIN.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrIncludePIN>(processingCenter, out tempVal);
						processingCenterExtension.UsrIncludePIN = (bool)tempVal;
					}

					if (!processingCenterExtension.UsrIncludeSig.HasValue)
					{
						TermOptions.Cache.RaiseFieldDefaulting<VCPCCProcessingCenterCP.usrIncludeSig>(processingCenter, out tempVal);
						processingCenterExtension.UsrIncludeSig = (bool)tempVal;
					}
				}
		}
		#endregion
	}
}
