/*
 * Lets each user keep their own default card-present terminals on the profile screen when the
 * card-present license feature is on. The view delegate returns only rows whose user ID is the
 * signed-in user's, and new rows default their user ID to that same user, so the user's list holds
 * their own entries.
 */
using System.Collections;
using PX.Data;
using DalreLia;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt;
using DalreLia.Attributes.CardPresent;
using DalreLia.GraphExt.CardPresent;
using PX.SM;

namespace DalreLia.GraphExt.CardPresent
{
	public class VCPMyProfileMaintExt : PXGraphExtension<MyProfileMaint>
	{
		#region Views

		public PXSelect<VCPDefaultBoltTerminal> Terms;

		#endregion

		#region Feature Enabled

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

		#region Actions

		/// <summary>
		/// Replaces the plain Terms select, limiting the result to the current user's rows.
		/// </summary>
		public System.Collections.IEnumerable terms()
		{
			PXResultset<VCPDefaultBoltTerminal> retVal =
				PXSelectBase<VCPDefaultBoltTerminal, PXSelect<VCPDefaultBoltTerminal,
					Where<VCPDefaultBoltTerminal.userID, Equal<Required<VCPDefaultBoltTerminal.userID>>>>.Config>.Select(Base,
					Base.Accessinfo.UserID);
			foreach (PXResult<VCPDefaultBoltTerminal> t in retVal)
			{
				yield return t;
			}

		}

		/// <summary>
		/// Sets the owner of each new default terminal row to the signed-in user.
		/// </summary>
		protected void VCPDefaultBoltTerminal_UserID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e)
		{
			VCPDefaultBoltTerminal row = (VCPDefaultBoltTerminal)e.Row;
			if (row != null)
			{
				e.NewValue = Base.Accessinfo.UserID;

			}
		}


		#endregion
	}
}
