/*
 * Brings a SQL Server database into an attached state from an .mdf file shipped with the
 * application, using SMO over a SQL-login connection built in the constructor. InitialiseDatabase
 * first asks the server whether a database of the configured name exists. If it does and the
 * application's .mdf is present, it detaches it, backs up the current data and log files, moves
 * the application's .mdf into the data location and reattaches with a rebuilt log; if it does not,
 * the same steps run without the detach, and backups are skipped when no .mdf is yet in the data
 * location. MoveDataFile chooses whether that location is the server's install data directory or a
 * DATA folder beside the application's .mdf. Failures are not thrown but stored in a shared
 * last-error field read through LastError, progress messages go out through evtCurrentActivity,
 * and UpdateDatabase separately restores a backup file over the database.
 */
using System;
using System.IO;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

namespace PrireVik.Database.SMOAttach
{
	/// <summary>
	/// Result of the existence check; CheckFailed means enumerating the server's databases threw,
	/// and InitialiseDatabase then does nothing further.
	/// </summary>
	internal enum enuAttachReturnCodes
	{
		Attached=0,
		Detached=1,
		CheckFailed=2
	}
	
	/// <summary>
	/// Methods report success as a bool and leave the reason for a failure in mexLastError rather
	/// than throwing.
	/// </summary>
	public class clsAttachDb
	{
		private ServerConnection mclsSqlConnection;
		private Server mclsSqlServer;
		/// <summary>
		/// Only reset in the constructor, so it can still hold an earlier step's error after a
		/// later call succeeds; DeleteFile also sets it while returning true.
		/// </summary>
		private System.Exception mexLastError;

		private string mstrServerName;
		private string mstrDbName;
		private string mstrUsername;
		private string mstrPassword;
		/// <summary>
		/// Every data, log and backup path below is derived from this one path.
		/// </summary>
		private string mstrPathToApplicationsMdf;

        //Move the data file to single data file location
		private bool mblnMoveDataFile=true;
		
		public delegate void delCurrentActivity(string strCurrentActivity);
		public event delCurrentActivity evtCurrentActivity;

		/// <summary>
		/// Read at call time by every path helper, so it must be set before InitialiseDatabase.
		/// </summary>
		public bool MoveDataFile{get{return mblnMoveDataFile;} set{mblnMoveDataFile=value;}}
		
		public clsAttachDb(string strServerName, string strDbName, string strUsername, string strPassword, string strPathToApplicationsMdf)
		{
			mstrServerName=strServerName;
			mstrDbName=strDbName;
			mstrUsername=strUsername;
			mstrPassword=strPassword;
			mstrPathToApplicationsMdf=strPathToApplicationsMdf;
			mexLastError=null;
			
			mclsSqlConnection=new ServerConnection(mstrServerName, mstrUsername, mstrPassword);
			mclsSqlServer=new Server(mclsSqlConnection);
			// Turning off secure login makes SMO authenticate with the supplied username and
			// password instead of Windows authentication.
			mclsSqlServer.ConnectionContext.LoginSecure=false;
		}

		/// <summary>
		/// Disconnects the SMO connection only if it is still open when the object is finalised.
		/// </summary>
		~clsAttachDb()
		{
			if (mclsSqlServer!=null)
			{
				if (mclsSqlServer.ConnectionContext.IsOpen)
				{
					mclsSqlServer.ConnectionContext.Disconnect();
				}
				
				mclsSqlServer=null;
			}
			
			mclsSqlConnection=null;
			
			mstrServerName=null;
			mstrDbName=null;
			mstrUsername=null;
			mstrPassword=null;
			mstrPathToApplicationsMdf=null;
		}
		
		/// <summary>
		/// Example for C:\App\App.mdf: with MoveDataFile set this gives the server's
		/// InstallDataDirectory plus \DATA\App.mdf, otherwise C:\App\DATA\App.mdf. On failure it
		/// returns an empty string, which makes callers' File.Exists checks false.
		/// </summary>
		private string AbsoluteFileNameOfSqlServerMdf()
		{
			try
			{
				string strFileName=System.IO.Path.GetFileName(this.mstrPathToApplicationsMdf);
				string strDir=System.IO.Path.GetDirectoryName(this.mstrPathToApplicationsMdf);
				
				if (strFileName!=null && strFileName!="")
				{
					if(MoveDataFile)
						return this.mclsSqlServer.InstallDataDirectory + @"\DATA\" + strFileName;
					else
						return strDir + @"\DATA\" + strFileName;
				}
				else
				{
					this.mexLastError=new Exception("Unable to extract the filename form the path: " + this.mstrPathToApplicationsMdf);
					return "";
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return "";
			}
		}
		
		/// <summary>
		/// Always uses the server's install data directory, whatever MoveDataFile says. Example:
		/// App.MDF is lower-cased to app.mdf, becomes app_log, then app_log.ldf.
		/// </summary>
		private string AbsoluteFileNameOfSqlServerLdf()
		{
			try
			{
				string strFileName=System.IO.Path.GetFileName(this.mstrPathToApplicationsMdf);
				
				if (strFileName!=null && strFileName!="")
				{
					strFileName=strFileName.ToLower();
					strFileName=strFileName.Replace(".mdf","_log");
					strFileName=strFileName+".ldf";
					
					return this.mclsSqlServer.InstallDataDirectory + @"\DATA\" +  strFileName;
				}
				else
				{
					this.mexLastError=new Exception("Unable to extract the filename form the path: " + this.mstrPathToApplicationsMdf);
					return "";
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return "";
			}
		}

		/// <summary>
		/// Subscribers run synchronously on the caller's thread before the step continues.
		/// </summary>
		private void UpdateCurrentActivity(string strActivity)
		{
			if (this.evtCurrentActivity!=null)
			{
				this.evtCurrentActivity(strActivity);
			}
		}
		
		/// <summary>
		/// An absent file counts as success because there is nothing to delete, though the missing
		/// file is still recorded as the last error.
		/// </summary>
		private bool DeleteFile(string strFileName)
		{
			UpdateCurrentActivity("Deleting file " + strFileName);
			
			bool blnReturn=false;
			
			if (File.Exists(strFileName))
			{
				try
				{
					File.Delete(strFileName);
					blnReturn=true;
				}
				catch(System.Exception exc)
				{
					this.mexLastError=exc;
					blnReturn=false;
				}
			}
			else
			{
				this.mexLastError=new Exception(string.Format("Unable to delete file. The file '{0}' does not exist",strFileName));
				return true;
			}
			
			return blnReturn;
		}
		
		/// <summary>
		/// With MoveDataFile set the file is renamed in place, so the original path is freed;
		/// otherwise it is copied into a BACKUP folder beside the application's .mdf and the
		/// original stays. Success means the destination file exists afterwards.
		/// </summary>
		private bool BackupFile(string strFileName)
		{
			UpdateCurrentActivity("Backing up file " + strFileName);
			
			if (File.Exists(strFileName))
			{
				try
				{
					string strFilePath=System.IO.Path.GetDirectoryName(strFileName);
					// The trailing space separates the timestamp from the original name. Because
					// it only has one-second resolution, a second backup of the same file within
					// that second hits an existing destination, the move or copy throws, and false
					// is returned.
					string strDateTime=DateTime.Now.ToString("MM-dd-yyyy HH-mm-ss ");
					string strBackupFileName=System.IO.Path.GetFileName(strFileName);
					
					strBackupFileName=strDateTime + strBackupFileName;
					string strAbsoluteDestFile=strFilePath + @"\" + strBackupFileName;

					//Move the data file to single data file location
                    //Note:if flag = true the files will be moved to SQL server data directory
                    //So, standard backup need to be used to backup the file
                    //but if flag = false ,the files will be moved to data directory of application install
					//So, file copy, instead of move need to be carried out for backup
					if(MoveDataFile)
					{
						File.Move(strFileName,strAbsoluteDestFile);
					}
					else
					{
						string AppDirPath = System.IO.Path.GetDirectoryName(this.mstrPathToApplicationsMdf);

						if(!System.IO.Directory.Exists(AppDirPath + @"\BACKUP\"))
							System.IO.Directory.CreateDirectory(AppDirPath + @"\BACKUP\");

						strAbsoluteDestFile=AppDirPath + @"\BACKUP\" + strBackupFileName;
						File.Copy(strFileName,strAbsoluteDestFile);
					}

					return File.Exists(strAbsoluteDestFile);
				}
				catch(System.Exception exc)
				{
					this.mexLastError=exc;
					return false;
				}
			}
			else
			{
				this.mexLastError=new Exception(string.Format("Unable to backup file. The file '{0}' does not exist", strFileName));
				return false;
			}
		}
		
		/// <summary>
		/// In move mode the log is backed up by renaming; otherwise the log in the application's
		/// DATA folder is deleted rather than backed up. There the name comes from a case-sensitive
		/// replace, so App.MDF becomes App_log.LDF.
		/// </summary>
		private bool BackupSqlServerLdf()
		{
			string strFileName=System.IO.Path.GetFileName(this.mstrPathToApplicationsMdf);
			string strDirName=System.IO.Path.GetDirectoryName(this.mstrPathToApplicationsMdf);

			string strFilePathAndName;
			if(MoveDataFile)
			{
				strFilePathAndName=AbsoluteFileNameOfSqlServerLdf();
				return BackupFile(strFilePathAndName);
			}
			else
			{
				strFilePathAndName = strDirName + @"\DATA\" + strFileName.Replace(".MDF","_log.LDF");
				return DeleteFile(strFilePathAndName);
			}
		}
		
		/// <summary>
		/// In the non-move branch the copy must succeed before the original is deleted, and the
		/// delete clears the target path so the later move into DATA does not find an existing
		/// file.
		/// </summary>
		private bool BackupSqlServerMdf()
		{
			string strFileName=System.IO.Path.GetFileName(this.mstrPathToApplicationsMdf);
			string strDirName=System.IO.Path.GetDirectoryName(this.mstrPathToApplicationsMdf);

			string strFilePathAndName;
			if(MoveDataFile)
			{
				strFilePathAndName=AbsoluteFileNameOfSqlServerMdf();
				return BackupFile(strFilePathAndName);
			}
			else
			{
				strFilePathAndName = strDirName + @"\DATA\" + strFileName;
				return BackupFile(strFilePathAndName) && DeleteFile(strFilePathAndName);
			}
		}

		/// <summary>
		/// The application's .mdf is moved, not copied, so once this succeeds the install directory
		/// no longer holds it. A later InitialiseDatabase on an attached database then returns true
		/// without detaching.
		/// </summary>
		private bool MoveMdfFileToSQLDataDirectory()
		{
			UpdateCurrentActivity("Moving mdf file to SQL server data directory");
			
			if (File.Exists(this.mstrPathToApplicationsMdf))
			{
				try
				{
					string strAbsoluteFileName;

					if(MoveDataFile)
					{
						strAbsoluteFileName=AbsoluteFileNameOfSqlServerMdf();
					}
					else
					{
						strAbsoluteFileName=System.IO.Path.GetDirectoryName(this.mstrPathToApplicationsMdf) + @"\DATA\" + System.IO.Path.GetFileName(this.mstrPathToApplicationsMdf);
					}
					
					File.Move(this.mstrPathToApplicationsMdf, strAbsoluteFileName);
					
					if (File.Exists(strAbsoluteFileName))
					{
						return true;
					}
					else
					{
						this.mexLastError=new Exception(string.Format("Failed to move file {0} to {1}", this.mstrPathToApplicationsMdf, strAbsoluteFileName));
						return false;
					}
				}
				catch(System.Exception exc)
				{
					this.mexLastError=exc;
					return false;
				}
			}
			else
			{
				this.mexLastError=new Exception(string.Format("File {0} does not exist", this.mstrPathToApplicationsMdf));
				return false;
			}
		}
		
		private bool ApplicationInstallDirectoryContainsMdfFile()
		{
			return File.Exists(this.mstrPathToApplicationsMdf);
		}
		
		private bool SqlDataDirectoryContainsMdfFile()
		{
			// An empty path from the helper makes this false, sending the detached path straight
			// to move-and-attach.
			return File.Exists(AbsoluteFileNameOfSqlServerMdf());
		}
		
		/// <summary>
		/// Names are compared case-insensitively by upper-casing both sides.
		/// </summary>
		private enuAttachReturnCodes DBIsAttached()
		{
			try
			{
				UpdateCurrentActivity("Checking database is attached");
				
				foreach(Microsoft.SqlServer.Management.Smo.Database clsCurrentDb in this.mclsSqlServer.Databases)
				{
					if (clsCurrentDb.Name.ToUpper()==this.mstrDbName.ToUpper())
					{
						return enuAttachReturnCodes.Attached;
					}
				}
				
				return enuAttachReturnCodes.Detached;
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return enuAttachReturnCodes.CheckFailed;
			}
		}
		
		private bool AttachDb()
		{
			try
			{
				UpdateCurrentActivity("Attaching database");
				
				string strAbsoluteFileName=AbsoluteFileNameOfSqlServerMdf();
				
				if (File.Exists(strAbsoluteFileName))
				{
					System.Collections.Specialized.StringCollection clsNewAttatch;
					clsNewAttatch=new System.Collections.Specialized.StringCollection();
					clsNewAttatch.Add(strAbsoluteFileName);
					
					// Only the .mdf is passed and RebuildLog asks the server to create a new log.
					// This matches the old log having been backed up or deleted beforehand.
					this.mclsSqlServer.AttachDatabase(this.mstrDbName, clsNewAttatch,"sa",AttachOptions.RebuildLog);
					
					// Success is confirmed by querying the server again; both Detached and
					// CheckFailed count as failure.
					if (DBIsAttached()== enuAttachReturnCodes.Attached)
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
				{
					this.mexLastError=new Exception(string.Format("The MDF File: {0} does not exist",strAbsoluteFileName));
					return false;
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}
		
		private bool DetachDb()
		{
			try
			{
				UpdateCurrentActivity("Detaching database");
				
				// The false argument tells SMO not to update statistics before detaching.
				this.mclsSqlServer.DetachDatabase(this.mstrDbName,false);
				
				return true;
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}
		
		/// <summary>
		/// Requires the application's .mdf to exist, because every path ends by moving it into the
		/// data location and attaching it.
		/// </summary>
		private bool DoDetachedChecksAndAttachDb()
		{
			try
			{
				//check the app install path contains the mdf file
				if (!ApplicationInstallDirectoryContainsMdfFile())
				{
					this.mexLastError=new Exception(string.Format("The applications mdf file '{0}' is missing.", this.mstrPathToApplicationsMdf));
					return false;
				}

				// With no file yet in the data location there is nothing to back up, so it moves
				// and attaches directly.
				if (!SqlDataDirectoryContainsMdfFile())
				{
					if (MoveMdfFileToSQLDataDirectory())
					{
						return AttachDb();
					}
					else
					{
						this.mexLastError=new Exception(string.Format("Failed to move MDF File to SQL Datadirectory: DetachedChecks"));
						return false;
					}
				}
				
				if (!BackupSqlServerMdf())
				{
					this.mexLastError=new Exception(string.Format("Failed to Backup MDF File: DetachedChecks"));
					return false;
				}
				
				if (!BackupSqlServerLdf())
				{
					this.mexLastError=new Exception(string.Format("Failed to Backup LDF File: DetachedChecks"));
					return false;
				}
				
				if (MoveMdfFileToSQLDataDirectory())
				{
					return AttachDb();
				}
				else
				{
					this.mexLastError=new Exception(string.Format("Failed to move MDF File to SQL Datadirectory: DetachedChecks"));
					return false;
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}

		/// <summary>
		/// With no application .mdf to install, the attached database is left untouched and
		/// reported as success.
		/// </summary>
		private bool DoAttachedChecksAndAttachAsRequired()
		{
			try
			{
				//check if there is an applications mdf
				if (!ApplicationInstallDirectoryContainsMdfFile())
				{
					//we don't need an applications mdf if the db is already attached...
					return true;
				}

				// Detaching first makes the server release the data and log files before they are
				// renamed, copied or deleted.
				if (DetachDb())
				{
					if (!BackupSqlServerMdf())
					{
						this.mexLastError=new Exception(string.Format("Failed to Backup MDF File: AttachedChecks"));
						return false;
					}
						
					if (!BackupSqlServerLdf())
					{
						this.mexLastError=new Exception(string.Format("Failed to Backup LDF File: AttachedChecks"));
						return false;
					}
					
					if (MoveMdfFileToSQLDataDirectory())
					{
						return AttachDb();
					}
					else
					{
						this.mexLastError=new Exception(string.Format("Failed to move MDF File to SQL Datadirectory: AttachedChecks"));
						return false;
					}
				}
				else
				{
					this.mexLastError=new Exception(string.Format("Failed to Detach Database: AttachedChecks"));
					return false;
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}

		/// <summary>
		/// ReplaceDatabase overwrites the existing database, and NoRecovery false leaves it online
		/// after the restore. SqlVerify then checks the backup file, and an empty or null error
		/// message is taken as success.
		/// </summary>
		public bool UpdateDatabase(string strFileName)
		{
			try
			{
				UpdateCurrentActivity("Updating database");
				
				Restore clsRestore=new Restore();
				
				clsRestore.Devices.AddDevice(strFileName, DeviceType.File);
				clsRestore.Database=this.mstrDbName;
				clsRestore.Action=RestoreActionType.Database;
				clsRestore.NoRecovery=false;
				clsRestore.PercentCompleteNotification=10;
				clsRestore.ReplaceDatabase=true;
				
				clsRestore.SqlRestore(this.mclsSqlServer);
				
				string strError="";
				clsRestore.SqlVerify(this.mclsSqlServer, out strError);
				
				if (strError==null || strError=="")
				{
					return true;
				}
				else
				{
					this.mexLastError=new Exception(strError);
					return false;
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}

		public bool InitialiseDatabase()
		{
			try
			{
				// A CheckFailed result returns false with the error already stored by
				// DBIsAttached.
				switch(DBIsAttached())
				{
					case enuAttachReturnCodes.Attached:
						return DoAttachedChecksAndAttachAsRequired();
						
					case enuAttachReturnCodes.Detached:
						return DoDetachedChecksAndAttachDb();
						
					case enuAttachReturnCodes.CheckFailed:
						return false;
						
					default: return false;
				}
			}
			catch(System.Exception exc)
			{
				this.mexLastError=exc;
				return false;
			}
		}

		/// <summary>
		/// Holds the most recent error from any step, or null if none has been recorded since
		/// construction.
		/// </summary>
		public Exception LastError
		{
			get
			{
				return mexLastError;
			}
		}
	}
}
