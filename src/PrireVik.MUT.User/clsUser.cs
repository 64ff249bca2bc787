/*
 * Represents one user and routes all of its database work through the clsSQL object given in SQL,
 * which must be set before any method that uses it is called. ValidateUser checks Password against
 * the decrypted stored password and, on success, sets the access level, access rights, validated,
 * active and developer state. ReadUsersFile replaces the database users with those of an XML file,
 * except the developer, admin and current users, and WriteUsersFile writes the fetched users to
 * such a file. Options and form values live in objects created by the constructor, are loaded by
 * the Fetch methods and are saved only while their Modified flag is set.
 */
using PrireVik.General.Encrypt_Decrypt;
using PrireVik.MUT.RLC_SQL_Services;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Xml;
namespace PrireVik.MUT.User
{
	public class clsUser
	{
		/// <summary>
		/// Message from the last handled failure, exposed through CurrentError; successful calls do
		/// not clear it.
		/// </summary>
		private string mstrCurrentError;

		private string mstrUserName;
		/// <summary>
		/// Filled by ValidateUser from the last character of the MeterAccessDesc column, so it
		/// holds a single digit.
		/// </summary>
		private int mintUserAccessLevelRights;
		private string mstrPassword;

		//Option Values
		private clsUserOptions mobjUserOptions;
		private clsFormValues mobjFormValues;
		/// <summary>
		/// Set only by FetchUserOptions after a complete load; SaveUserOptions does not check it.
		/// </summary>
		private bool mblnOptionsFetched;

		public enum enAccessLevelRights
		{
			Level1 = 1,
			Level2 = 2,
			Level3 = 3,
			Level4 = 4
		}

		/// <summary>
		/// Numbers stored as a user's level id. The role names are aliases with the same values, so
		/// a switch on Omnipotance_al also matches SuperUser_AL.
		/// </summary>
		public enum enAccessLevels
		{
			Omnipotance_al = 99,
			Level3_al = 3,
			Level2_al = 2,
			Level1_al = 1,
			SuperUser_AL = Omnipotance_al,
			MeterTech_AL = Level3_al,
			Operator_R_W = Level2_al,
			Anonymous = Level1_al
		}
		#region " Read/Write Methods "

		/// <summary>
		/// Replaces the database users with those in the XML file at strFilePath. It first deletes
		/// every database user other than developer, admin and the current UserName, then saves
		/// every other file row; all name comparisons ignore case. Returns true only if every
		/// SaveUser succeeds. Any exception, including a null UserName or a file with no table, is
		/// logged to the console and gives false, and deletions already made stay in place.
		/// </summary>
		public bool ReadUsersFile(string strFilePath)
		{
			System.Xml.XmlWriterSettings objWriterSettings = new System.Xml.XmlWriterSettings();
			System.Data.DataSet objDsUserFile = new System.Data.DataSet();
			System.Data.DataTable objDtUserFile = new System.Data.DataTable();
			System.Data.DataSet objDsUsers = new System.Data.DataSet();
			System.Data.DataTable objDtUsers = new System.Data.DataTable();
			System.Data.DataRow objDrUser = null;
			System.Data.DataRow objDrUserFile = null;
			General.Encrypt_Decrypt.clsEncDec objEncDecrypt = null;

			int intUserLevel = 0;
			int intUserAccessLevel = 0;
			bool blnRetVal = false;
			string strMessage = null;
			string strDbUserName = "";

			strMessage = "ReadUsersFile:";

			try
			{
				objEncDecrypt = new General.Encrypt_Decrypt.clsEncDec();

				//open xml file with users (an XmlTextReader keeps the control characters and CRs of encrypted passwords)
				using (System.Xml.XmlTextReader objReader = new System.Xml.XmlTextReader(strFilePath))
				{
					// Refusing DTDs and clearing the resolver keeps the reader from loading any
					// DTD or external resource named in the file.
					objReader.DtdProcessing = System.Xml.DtdProcessing.Prohibit;
					objReader.XmlResolver = null;
					objDsUserFile.ReadXml(objReader);
				}
				// Throws if the file produced no table; the catch below turns that into a false
				// result.
				objDtUserFile = objDsUserFile.Tables[0];

				if (!(objDtUserFile == null))
				{
					//get users from DB
					objDsUsers = FetchUsers();

					if (!(objDsUsers == null))
					{
						objDtUsers = objDsUsers.Tables[0];

						//remove all users except admin,dev and loggedon user
						foreach (DataRow objDrUser1 in objDtUsers.Rows) {
							strDbUserName = objDrUser1["UserName"].ToString();
							if (((strDbUserName.ToLower() == "developer") | (strDbUserName.ToLower() == "admin") || (strDbUserName.ToLower() == mstrUserName.ToLower())))
							{
								Console.WriteLine("Leave:" + strDbUserName);
							}
							else
							{
								// The delete result is ignored, so a failed delete does not change
								// the return value.
								if (DeleteUser(strDbUserName)){
								}
							}

						}
						// Starts true so that the loop below can AND in each SaveUser result.
						blnRetVal = true;
						//now add users from xml file
						foreach (DataRow objDrUserFile1 in objDtUserFile.Rows) {
							if (((objDrUserFile1["username"].ToString().ToLower() == "developer") | (objDrUserFile1["username"].ToString().ToLower() == "admin") || (objDrUserFile1["username"].ToString().ToLower() == mstrUserName.ToLower())))
							{
								Console.WriteLine("Leave:" + mstrUserName);
							}
							else
							{
								string strLevelName = objDrUserFile1["levelname"].ToString().ToLower();
								// Maps the file's level name onto enAccessLevels, e.g. "level 2"
								// gives 2. An unknown name gives 0, which is none of the enum's
								// values.
								switch (strLevelName)
								{
									case "omnipotence":
										intUserLevel = (int)enAccessLevels.Omnipotance_al;
										break;
									case "level 3":
										intUserLevel = (int)enAccessLevels.Level3_al;
										break;
									case "level 2":
										intUserLevel = (int)enAccessLevels.Level2_al;
										break;
									case "level 1":
										intUserLevel = (int)enAccessLevels.Level1_al;
										break;
									default:
										intUserLevel = 0;
										break;
								}
								// Reads the access description by column position 4, not by name,
								// and keeps only its last character as the rights number, e.g. a
								// value ending in "3" gives 3. An empty value or a non-digit
								// ending throws and ends the whole import.
								string strAccessDesc = objDrUserFile1[4].ToString();
								intUserAccessLevel = Conversions.ToInteger(strAccessDesc.Substring(strAccessDesc.Length - 1, 1));
								string strUsername = objDrUserFile1["username"].ToString();
								// The file carries passwords in encrypted form; they are decrypted
								// here because SaveUser encrypts them again before storing.
								string strUserPassword = objEncDecrypt.Decrypt(objDrUserFile1["password"].ToString());
								// SaveUser is called before the AND, so each remaining user is
								// still saved after an earlier failure.
								blnRetVal = SaveUser(ref strUsername, ref strUserPassword, ref intUserLevel, ref intUserAccessLevel) && blnRetVal;

							}

						}
					}
					else
					{
						// Thrown inside the try, so it is only logged and the method returns
						// false.
						throw new ApplicationException(strMessage + mobjSQL.CurrentError);
					}
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine("ReadUsersFile " + ex.Message.ToString());
				blnRetVal = false;
			}

			finally
			{
				objWriterSettings = null;
				objDsUserFile = null;
				objDtUserFile = null;
				objDrUserFile = null;
				objDsUsers = null;
				objDtUsers = null;
				objDrUser = null;
				objEncDecrypt = null;
			}

			return blnRetVal;

		}

		/// <summary>
		/// Writes the data set from FetchUsers to strFilePath with passwords as stored, which is
		/// the encrypted form ReadUsersFile expects. If FetchUsers returns null, the WriteXml call
		/// fails and the catch records the error and returns false.
		/// </summary>
		public bool WriteUsersFile(string strFilePath)
		{
			System.Xml.XmlWriterSettings objWriterSettings = new System.Xml.XmlWriterSettings();

			System.Data.DataSet objDsUserFile = null;
			bool blnRetVal = false;

			try
			{
				objDsUserFile = FetchUsers();
				objDsUserFile.WriteXml(strFilePath);
				blnRetVal = true;
			}
			catch (Exception ex)
			{
				mstrCurrentError = "Failed To Write User Names To File " + ex.Message;
				Console.WriteLine("WriteUsersFile " + ex.Message.ToString());
				blnRetVal = false;
			}

			finally
			{
				objWriterSettings = null;
				objDsUserFile = null;
			}

			return blnRetVal;

		}

		#endregion

		#region " Class User SQL Methods "


		#region " ValidateUser "

		/// <summary>
		/// Looks up UserName and compares the decrypted stored password with Password. An unknown
		/// user and a wrong password give the same message and false. A null data set throws, and
		/// because there is no catch, every database, decryption or conversion error reaches the
		/// caller.
		/// </summary>
		public bool ValidateUser()
		{
			DataSet objDSUser = null;
			DataRow objDrUser = null;
			General.Encrypt_Decrypt.clsEncDec objEncDecrypt = null;

			string strMessage = null;
			string strPassword = null;

			strMessage = "ValidateUser:";

			try
			{
				objEncDecrypt = new General.Encrypt_Decrypt.clsEncDec();

				objDSUser = mobjSQL.ValidateUser(mstrUserName);
				if (!(objDSUser == null))
				{
					if (objDSUser.Tables[0].Rows.Count > 0)
					{
						objDrUser = objDSUser.Tables[0].Rows[0];

						strPassword = objEncDecrypt.Decrypt(objDrUser["password"].ToString());

						if (strPassword == mstrPassword)
						{
							mblnValidated = true;
							mblnActive = true;
							// The cast does not check the number against enAccessLevels; an
							// unlisted value makes AccessLevelText return an empty string.
							menAccessLevel = (enAccessLevels)Conversions.ToInteger(objDrUser["user level id"].ToString());
							// Set only here; FetchUsers and FetchUserLevels pass this flag to the
							// database layer.
							mblnDeveloper = mstrUserName.ToLower() == "developer";
							string strAccessDesc = objDrUser["MeterAccessDesc"].ToString();
							// Takes the last character only, e.g. a description ending in "2"
							// gives rights 2; an empty description throws.
							mintUserAccessLevelRights = Conversions.ToInteger(strAccessDesc.Substring(strAccessDesc.Length - 1, 1));
							return true;
						}
						else
						{
							mstrCurrentError = "Invalid Username or Password";
							return false;
						}

					}
					else
					{
						mstrCurrentError = "Invalid Username or Password";

						return false;
					}
				}
				else
				{
					throw new ApplicationException(strMessage + mobjSQL.CurrentError);
				}
			}
			finally
			{
				objDSUser = null;
				objDrUser = null;
				objEncDecrypt = null;
			}
		}


		#endregion

		#region " DeleteUser "

		/// <summary>
		/// Refuses, ignoring case, to delete the current user, developer or admin, with the same
		/// error text for all three; other names go straight to the database layer.
		/// </summary>
		public bool DeleteUser(string strUsername)
		{
				if ((strUsername.ToLower() != mstrUserName.ToLower() & strUsername.ToLower() != "developer"& strUsername.ToLower() != "admin"))
				{
					return mobjSQL.DeleteUser(strUsername);
				}
				else
			{
				mstrCurrentError = "Cannot remove currently logged on user";
				return false;
			}
		}

		#endregion

		#region " FetchUserLanguage "

		public DataSet FetchUserLanguage()
		{
			// UserName is passed by ref, so any value the call assigns replaces it.
			return mobjSQL.FetchUserLanguage(ref mstrUserName);
		}
		#endregion

		#region " FetchUserLevels "

		public DataSet FetchUserLevels()
		{
			// Stays false until ValidateUser succeeds for the developer account.
			return mobjSQL.FetchUserLevels(mblnDeveloper);
		}

		#endregion

		#region " Fetch User AccessLevels "

		public DataSet FetchUserAccessLevels(int intUserLevel, int intAdmin)
		{
			return mobjSQL.FetchUserAccessLevels(intUserLevel, intAdmin);
		}

		#endregion



		#region " Save User Methods "

		//Save Any User
		public bool SaveUser(ref string strUsername, ref string strPassword, ref int intLevel, ref int intAccessLevel)
		{
			General.Encrypt_Decrypt.clsEncDec objEncDecrypt = null;
			bool blnRetVal = false;

			try
			{
				objEncDecrypt = new General.Encrypt_Decrypt.clsEncDec();
				// Encrypts before storing, so callers pass a plain password; any failure is kept
				// in CurrentError and gives false.
				string passwd = objEncDecrypt.Encrypt(strPassword);

				blnRetVal = mobjSQL.SaveUser(ref strUsername, ref passwd, ref intLevel, intAccessLevel);
			}
			catch (Exception ex)
			{
				mstrCurrentError = ex.Message.ToString();
				blnRetVal = false;
			}

			finally
			{
				objEncDecrypt = null;
			}

			return blnRetVal;
		}

		//Save Object Values
		public bool SaveUserOptions()
		{
			// Saves only while Modified is set. FetchUserOptions clears the flag, so after a load
			// only a setter call enables a save, and the flag is not cleared here after saving.
			if (mobjUserOptions.Modified)
			{
				return mobjSQL.SaveUserOptions(mstrUserName, mobjUserOptions.AlwaysOnTop, mobjUserOptions.InfoTips, mobjUserOptions.InfoTipStyle, mobjUserOptions.InfoTipForeColour, mobjUserOptions.InfoTipBackColour, mobjUserOptions.CommPort, mobjUserOptions.BaudRate, mobjUserOptions.FlagPassword, mobjUserOptions.SignOnDelay, mobjUserOptions.UseTopLeftAnchoring, mobjUserOptions.DateFormat, mobjUserOptions.TimeFormat, mobjUserOptions.StickyWindowPosition);
			}
			else
			{
				mstrCurrentError = "Could not save unmodified options";
				return false;
			}
		}

		//Save Form Values
		public bool SaveFormValues()
		{
			bool blnRetVal = false;
			string strMessage = null;
			strMessage = "SaveFormValues:";

			// Unmodified values give false with a message, but a failed database write throws
			// rather than returning false.
			if (mobjFormValues.Modified)
			{
				blnRetVal = mobjSQL.SaveFormValues(mstrUserName, mobjFormValues.MainTop, mobjFormValues.MainLeft, mobjFormValues.IOTop, mobjFormValues.IOLeft, mobjFormValues.ObjectTop, mobjFormValues.ObjectLeft, mobjFormValues.CbmPath, mobjFormValues.MucPath, mobjFormValues.RecentFiles);

				if (!blnRetVal)
					throw new ApplicationException(strMessage + mobjSQL.CurrentError);

				return true;
			}
			else
			{
				mstrCurrentError = "Could not save unmodified values";
				return false;
			}
		}


		#endregion

		#region " Fetch User Methods "

		public DataSet FetchUsers()
		{
			try
			{
				// mblnUsersFetched is set whenever this call returns, even if it returns null; an
				// exception instead leaves the flag as it was and gives null.
				DataSet objUsers = mobjSQL.FetchUsers(mblnDeveloper);
                mblnUsersFetched = true;
				return objUsers;
			}
			catch (Exception ex)
			{
				mstrCurrentError = ex.Message.ToString();
				return null;
			}
	}

	public bool FetchUserOptions()
	{
		DataSet objDsOptions = null;
		DataRow objDrOption = null;
		bool blnRetVal = false;
			try
			{
				// Only the first row is used; a missing row throws, which becomes false with the
				// message in CurrentError.
				objDsOptions = mobjSQL.FetchUserOptions(mstrUserName);

				objDrOption = objDsOptions.Tables[0].Rows[0];

				mobjUserOptions.AlwaysOnTop = Conversions.ToBoolean(objDrOption["Always On Top"]);
				mobjUserOptions.InfoTips = Conversions.ToBoolean(objDrOption["InfoTips"]);
				mobjUserOptions.InfoTipStyle = Conversions.ToShort(objDrOption["Infotip Style"]);
				mobjUserOptions.InfoTipForeColour = Conversions.ToInteger(objDrOption["Infotip Fore Colour"]);
				mobjUserOptions.InfoTipBackColour = Conversions.ToInteger(objDrOption["Infotip Back Colour"]);
				mobjUserOptions.CommPort = Conversions.ToShort(objDrOption["COMM Port"]);
				mobjUserOptions.BaudRate = Conversions.ToShort(objDrOption["Baud Rate"]);
				mobjUserOptions.FlagPassword = objDrOption["Flag Password"].ToString();
				mobjUserOptions.SignOnDelay = Conversions.ToInteger(objDrOption["Sign On Delay"]);
				mobjUserOptions.UseTopLeftAnchoring = Conversions.ToBoolean(objDrOption["Use Top Left Anchoring"]);
				mobjUserOptions.DateFormat = objDrOption["Date Format"].ToString();
				mobjUserOptions.TimeFormat = objDrOption["Time Format"].ToString();
				mobjUserOptions.StickyWindowPosition = Conversions.ToBoolean(objDrOption["Sticky Window Position"]);
				// Must follow the assignments above, since each clsUserOptions setter marks the
				// object modified.
				mobjUserOptions.Modified = false;
				mblnOptionsFetched = true;
				blnRetVal = true;

			}
			catch (Exception ex)
			{
				mstrCurrentError = ex.Message.ToString();
				blnRetVal = false;

			}

			finally
			{
				objDsOptions = null;
				objDrOption = null;
			}

			return blnRetVal;
		}

		public bool FetchFormValues()
		{
			DataSet objDsFormValues = null;
			DataRow objDrFormValues = null;

			try
			{
				// Only the first row is used; on failure the message goes to the console and
				// CurrentError is left unchanged.
				objDsFormValues = mobjSQL.FetchFormValues(mstrUserName);

				objDrFormValues = objDsFormValues.Tables[0].Rows[0];

				mobjFormValues.MainLeft = Conversions.ToInteger(objDrFormValues["main left"]);
				mobjFormValues.MainTop = Conversions.ToInteger(objDrFormValues["main top"]);
				mobjFormValues.IOLeft = Conversions.ToInteger(objDrFormValues["io left"]);
				mobjFormValues.IOTop = Conversions.ToInteger(objDrFormValues["io top"]);
				mobjFormValues.ObjectLeft = Conversions.ToInteger(objDrFormValues["object left"]);
				mobjFormValues.ObjectTop = Conversions.ToInteger(objDrFormValues["object top"]);
				mobjFormValues.CbmPath = objDrFormValues["cbm path"].ToString();
				mobjFormValues.MucPath = objDrFormValues["muc path"].ToString();
				mobjFormValues.RecentFiles = objDrFormValues["Recent Files"].ToString();
				// Clears the flag set by the clsFormValues constructor, so an unchanged set is not
				// saved back.
				mobjFormValues.Modified = false;
				return true;

			}

			catch (Exception ex)
			{
                Console.WriteLine("FetchFormValues " + ex.Message.ToString());
				return false;
			}

			finally
			{
				objDsFormValues = null;
				objDrFormValues = null;
			}
		}

		#endregion

		#endregion

		#region " Class Properties "

		/// <summary>
		/// Every database method calls through this object without a null check, so it must be set
		/// first.
		/// </summary>
		public RLC_SQL_Services.clsSQL SQL {
			get { return mobjSQL; }
			set { mobjSQL = value; }
		}
		private RLC_SQL_Services.clsSQL mobjSQL;
        public string CurrentError
		{
			get { return mstrCurrentError; }
		}


		public string UserName
		{
			get { return mstrUserName; }
			set { mstrUserName = value; }
		}
		
		public int UserAccessLevelRights
		{
			get { return mintUserAccessLevelRights; }
			set { mintUserAccessLevelRights = value; }
		}
		
		public string Password
		{
			get { return mstrPassword; }
			set { mstrPassword = value; }
		}
		
		public bool OptionsFetched
		{
			get { return mblnOptionsFetched; }
			set { mblnOptionsFetched = value; }
		}
		

        private bool mblnUsersFetched;
        public bool Usersfetched
		{
			get { return mblnUsersFetched; }
		}

		private enAccessLevels menAccessLevel;
		public enAccessLevels AccessLevel {
			get { return menAccessLevel; }
			set { menAccessLevel = value; }
		}
		/// <summary>
		/// Returns an empty string for any level outside the four listed, such as 0 before
		/// validation.
		/// </summary>
		public string AccessLevelText {
			get {
				string strRetval = "";
				switch (menAccessLevel) {
					case enAccessLevels.Omnipotance_al:
						strRetval = "Omnipotant";
						break;
					case enAccessLevels.Level3_al:
						strRetval = "Level 3";
						break;
					case enAccessLevels.Level2_al:
						strRetval = "Level 2";
						break;
					case enAccessLevels.Level1_al:
						strRetval = "Level 1";
						break;
				}
				return strRetval;
			}
		}


		private System.DateTime mdatCreation;
		public System.DateTime CreationDate {
			get { return mdatCreation; }
			set { mdatCreation = value; }
		}


		public clsUserOptions UserOptions {
			get { return mobjUserOptions; }
		}

		public clsFormValues FormValues {
			get { return mobjFormValues; }
		}

		
		/// <summary>
		/// Creates the options and form-value objects once; they are never replaced, so UserOptions
		/// and FormValues are never null.
		/// </summary>
		public clsUser()
		{
			//Init properties
			mobjUserOptions = new clsUserOptions();
			mobjFormValues = new clsFormValues();
		}

		
		private string mstrUserLanguage;
		public string UserLanguage {
			get { return mstrUserLanguage; }
			set { mstrUserLanguage = value; }
		}

		
		private bool mblnActive;
		public bool Active {
			get { return mblnActive; }
			set { mblnActive = value; }
		}
		
		private bool mblnDeveloper;
		/// <summary>
		/// Computed from the current UserName rather than from mblnDeveloper, so it follows later
		/// changes to UserName; a null name throws.
		/// </summary>
		public bool Developer {
			get {
				if (mstrUserName.ToLower() == "developer") {
					return true;
				} else {
					return false;
				}
			}
		}
		
		private bool mblnValidated;
		/// <summary>
		/// ValidateUser sets this to true on success but never back to false on failure.
		/// </summary>
		public bool UserValidated {
			get { return mblnValidated; }
			set { mblnValidated = value; }
		}

		#endregion

	}
}
