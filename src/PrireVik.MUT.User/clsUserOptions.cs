/*
 * Holds one user's display, info-tip, serial port, sign-on and date/time options. Every setter
 * marks the object modified, which clsUser.SaveUserOptions requires before it writes anything, and
 * clsUser.FetchUserOptions clears the flag after loading. Two getters supply defaults instead of
 * raw field values: CommPort turns 0 into 1 and FlagPassword turns null into an empty string.
 */
using Microsoft.VisualBasic;
namespace PrireVik.MUT.User
{
	public class clsUserOptions
	{
		private bool mblnModified;
		public bool Modified {
			get { return mblnModified; }
			set { mblnModified = value; }
		}

		
		private bool mblnAlwaysOnTop;
		public bool AlwaysOnTop {
			get { return mblnAlwaysOnTop; }
			set {
				mblnAlwaysOnTop = value;
				mblnModified = true;
			}
		}

		
		private bool mblnInfoTips;
		public bool InfoTips {
			get { return mblnInfoTips; }
			set {
				mblnInfoTips = value;
				mblnModified = true;
			}
		}

		
		private short mshtInfoTipStyle;
		public short InfoTipStyle {
			get { return mshtInfoTipStyle; }
			set {
				mshtInfoTipStyle = value;
				mblnModified = true;
			}
		}

		
		private int mintInfoTipForeColour;
		public int InfoTipForeColour {
			get { return mintInfoTipForeColour; }
			set {
				mintInfoTipForeColour = value;
				mblnModified = true;
			}
		}

		
		private int mintInfoTipBackColour;
		public int InfoTipBackColour {
			get { return mintInfoTipBackColour; }
			set {
				mintInfoTipBackColour = value;
				mblnModified = true;
			}
		}

		
		private short mshtCommPort;
		public short CommPort {
			get {
				// A port of 0, the field's default, is stored back as 1 without marking the object
				// modified, so reading the default never enables a save.
				if (mshtCommPort == 0) mshtCommPort = 1;
				return mshtCommPort;
			}
			set {
				mshtCommPort = value;
				mblnModified = true;
			}
		}

		
		private short mshtBaudRate;
		public short BaudRate {
			get { return mshtBaudRate; }
			set {
				mshtBaudRate = value;
				mblnModified = true;
			}
		}

		
		private string mstrFlagPassword;
		public string FlagPassword {
			get {
				// Replaces null with an empty string without setting Modified, so reading it never
				// enables a save.
				if (mstrFlagPassword == null) mstrFlagPassword = "";
				return mstrFlagPassword;
			}
			set {
				mstrFlagPassword = value;
				mblnModified = true;
			}
		}

		
		private int mintSignOnDelay;
		public int SignOnDelay {
			get { return mintSignOnDelay; }
			set {
				mintSignOnDelay = value;
				mblnModified = true;
			}
		}

		
		private bool mblnUseTopLeftAnchoring;
		public bool UseTopLeftAnchoring {
			get { return mblnUseTopLeftAnchoring; }
			set
			{
				mblnUseTopLeftAnchoring = value;
				mblnModified = true;
			}
		}

		
		private string mstrDateFormat;
		public string DateFormat {
			get { return mstrDateFormat; }
			set
			{
				mstrDateFormat = value;
				mblnModified = true;
			}
		}

		
		private string mstrTimeFormat;
		public string TimeFormat {
			get { return mstrTimeFormat; }
			set
			{
				mstrTimeFormat = value;
				mblnModified = true;
			}
		}

		
		private bool mblnStickyWindowPosition;
		public bool StickyWindowPosition {
			get { return mblnStickyWindowPosition; }
			set
			{
				mblnStickyWindowPosition = value;
				mblnModified = true;
			}
		}

		
		/// <summary>
		/// Starts modified so that a new set of options can be saved before any fetch.
		/// </summary>
		public clsUserOptions()
		{
			mblnModified = true;
		}

		
	}
}
