/*
 * Holds a user's saved window positions for the main, IO and object forms, two file paths and a
 * recent-files string, plus a Modified flag. clsUser.FetchFormValues fills it from the database
 * and clears Modified. clsUser.SaveFormValues writes it back only while Modified is true. Unlike
 * clsUserOptions, the setters here never set the flag.
 */
using Microsoft.VisualBasic;
namespace PrireVik.MUT.User
{
	public class clsFormValues
	{
		private int mintMainLeft;
		public int MainLeft {
			get { return mintMainLeft; }
			set { mintMainLeft = value; }
		}
		
		private int mintMainTop;
		public int MainTop {
			get { return mintMainTop; }
			set { mintMainTop = value; }
		}
		
		private int mintIOLeft;
		public int IOLeft {
			get { return mintIOLeft; }
			set { mintIOLeft = value; }
		}
		
		private int mintIOTop;
		public int IOTop {
			get { return mintIOTop; }
			set { mintIOTop = value; }
		}
		
		private int mintObjectTop;
		public int ObjectLeft {
			get { return mintObjectLeft; }
			set { mintObjectLeft = value; }
		}
		private int mintObjectLeft;
		public int ObjectTop {
			get { return mintObjectTop; }
			set { mintObjectTop = value; }
		}
		
		private bool mblnModified;
		public bool Modified {
			get { return mblnModified; }
			set { mblnModified = value; }
		}
		
		private string mstrCbmPath;
		public string CbmPath {
			get { return mstrCbmPath; }
			set { mstrCbmPath = value; }
		}
		
		private string mstrMucPath;
		public string MucPath {
			get { return mstrMucPath; }
			set { mstrMucPath = value; }
		}
		
		private string mstrRecentFiles;
		public string RecentFiles {
			get { return mstrRecentFiles; }
			set { mstrRecentFiles = value; }
		}
		
		/// <summary>
		/// Starts as modified so that an instance never loaded from the database still passes the
		/// save check.
		/// </summary>
		public clsFormValues()
		{
			mblnModified = true;
		}
	}
}
