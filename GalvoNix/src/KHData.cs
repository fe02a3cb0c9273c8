/*
 * Loads the database connection settings when a KHData instance is created. The constructor finds
 * the console and executable folder and looks for sam.ini there. It reads the file's [database]
 * keys with the Win32 GetPrivateProfileString and decrypts stored values with KDEncryption.
 * Depending on DBType, it either asks AzureAuthenticationEvent and AzureHandlerEvent subscribers
 * for Azure credentials, with encrypted ini keys as a fallback, or reads server, database, port
 * and login keys for SQL Server. Both paths end in GetEvlavelConnectionString, which uses
 * GetSQLConnectionProvider's registry probe to pick an OLE DB provider and caches the result in
 * msConnectionString. SetKHError records each stage before it starts and ClearKHError wipes it
 * once a connection string exists, so a remaining NoConnectionInfo error names the last stage
 * reached.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
namespace GalvoNix
{
	public partial class KHData : IDisposable
	{
		/// <summary>
		/// Runs the setup in a fixed order: reset the error state, look up the console and the
		/// executable path, find sam.ini, then read it. Any early return leaves the fields set so
		/// far, and the error state shows where it stopped. Passing false for bCheckForConsole
		/// skips the console lookup, so the "Cannot locate Console" error cannot arise.
		/// </summary>
		public KHData(bool bCheckForConsole)
		{
			// These defaults stay in place when no sam.ini is found or a read fails:
			// ReadUncommitted isolation and a command timeout of 0. The reads below overwrite them
			// only on success.
			moIsolationLevel = System.Data.IsolationLevel.ReadUncommitted;
			mnCommandTimeout = 0;
			msEvlavelUser = string.Empty;
			msEvlavelPassword = string.Empty;
			moExceptionList = new List<Exception>();
			// INITIALIZE ERROR OBJECTS
			ClearKHError();
			// msError is reset separately because later failures append to it rather than replace
			// it.
			msError = "";
			// RETRIEVE EVLAVEL CONSOLE LOCATION
			if (string.IsNullOrEmpty(msEvlavelConsole))
			{
				// The console is looked up only when the field is empty and the caller asked for
				// it. An error code set by EvlavelConsole ends construction at once.
				if (bCheckForConsole)
				{
					msEvlavelConsole = EvlavelConsole();
					if (mnErrorCode != 0)
					{
						return;
					}
					if (string.IsNullOrEmpty(msEvlavelConsole))
					{
						msEvlavelConsole = "";
						// Construction does not stop here. The error-code check after the
						// executable path sees code 3 and returns before sam.ini is read, so a
						// missing console also means no connection settings.
						mnErrorCode = 3;
						msError = "Cannot locate Console";
					}
				}
			}
			// RETRIEVE EVLAVEL EXECUTABLE PATH
			if (string.IsNullOrEmpty(msExePath))
			{
				msExePath = EvlavelExePath();
			}

			if (mnErrorCode != 0)
			{
				return;
			}
			if (string.IsNullOrEmpty(msExePath))
			{
				msExePath = "";
			}
			// sam.ini is looked for only in the executable folder. A backslash is added when
			// missing, so C:\App becomes C:\App\sam.ini, and the path is blanked if that file does
			// not exist, which sends control to the no-ini branch below.
			if (msExePath == "")
			{
				msEvlavelSAMIni = "";
			}
			else
			{
				if (string.IsNullOrEmpty(msEvlavelSAMIni))
				{
					msEvlavelSAMIni = msExePath;
					if (Strings.Right(msEvlavelSAMIni, 1) != @"\")
					{
						msEvlavelSAMIni += @"\";
					}
					msEvlavelSAMIni += @"sam.ini";
					if (!System.IO.File.Exists(msEvlavelSAMIni))
					{
						msEvlavelSAMIni = "";
					}
				}
			}
			mbWindowsLogon = false;
			// Without sam.ini every setting is blanked and no connection string is attempted, so
			// the instance has no connection information and no error code from this step.
			if (msEvlavelSAMIni == "")
			{
				msEvlavelServer = "";
				msGalvoNixbase = "";
				msEvlavelPort = "";
				msDocumentNamingMethod = "";
				msIsolationLevel = "READ UNCOMMITTED";
				mnCommandTimeout = 0;
				mbWindowsLogon = false;
			}
			else
			{
				int nSize;
				int nLength;
				string lpSectionName;
				string lpKeyName;
				string lpDefault;
				// READ SAM.INI FILE
				if (string.IsNullOrEmpty(msDBType))
				{
					try
					{
						// Every read here uses the same pattern. A 256-space buffer is passed by
						// reference to GetPrivateProfileString, which writes the value and returns
						// the number of characters copied, and Strings.Left trims the buffer to
						// that count. A missing key with an empty default gives length 0 and so an
						// empty string, and values longer than the buffer are cut short.
						msDBType = Strings.Space(256);
						nSize = 256;
						lpSectionName = "database";
						lpKeyName = "DBType";
						lpDefault = "";
						nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msDBType, nSize, ref msEvlavelSAMIni);
						msDBType = Strings.Left(msDBType, nLength);
					}
					catch (Exception ex)
					{
						// A failure here abandons construction without setting an error code; only
						// msError records it.
						msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
						msDBType = "";
						return;
					}
					// DBType is read only while the field is empty, and an absent key falls back
					// to SQL.
					if (string.IsNullOrEmpty(msDBType))
					{
						msDBType = "SQL";
					}
				}

				bool bAzure;
				if (string.IsNullOrEmpty(msDBType))
				{
					bAzure = false;
				}
				else
				{
					// Because of the |, this is true for any DBType other than exactly "SQL"
					// (case-sensitive), not only for "AzureSQL".
					bAzure = (msDBType != "SQL" | msDBType == "AzureSQL");
				}
				if (bAzure)
				{
					string sRestValue = string.Empty;
					string sAzureServer = string.Empty;
					string sAzurePort = string.Empty;
					string sAzureDBName = string.Empty;
					string sAzureDBUserName = string.Empty;
					string sAzureDBUserPwd = string.Empty;
					string sAzureHandler = string.Empty;
					string sAzureEmailAddress = string.Empty;
					// Setting the field to empty before the lookup means a failed lookup still
					// leaves it non-null, so the null test skips this block while the field keeps
					// that value.
					if (msAzureMaster == null)
					{
						msAzureMaster = string.Empty;
						try
						{
							sRestValue = Strings.Space(256);
							nSize = 256;
							lpSectionName = "database";
							lpKeyName = "RestAPI";
							lpDefault = "";
							nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sRestValue, nSize, ref msEvlavelSAMIni);
							sRestValue = Strings.Left(sRestValue, nLength);
						}
						catch (Exception)
						{
							sRestValue = string.Empty;
						}
						if (!string.IsNullOrEmpty(sRestValue))
						{
							// RestAPI and RestPort are stored encrypted. The decrypted values are
							// joined as host:port/, or as host/ when RestPort is absent.
							msAzureMaster = KDEncryption.Decrypt(sRestValue);
							try
							{
								sRestValue = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "RestPort";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sRestValue, nSize, ref msEvlavelSAMIni);
								sRestValue = Strings.Left(sRestValue, nLength);
							}
							catch (Exception)
							{
								sRestValue = string.Empty;
							}
							if (!string.IsNullOrEmpty(sRestValue))
							{
								sRestValue = KDEncryption.Decrypt(sRestValue);
								msAzureMaster = msAzureMaster + ":" + sRestValue;
							}
							msAzureMaster += "/";
						}
						if (!string.IsNullOrEmpty(msAzureMaster))
						{
							string sConnectionProvider = GetSQLConnectionProvider();
							// Subscribers get the base address and the provider name and fill the
							// ref strings. With no subscriber all of them stay empty and the base
							// address is cleared below. Only non-empty answers overwrite fields,
							// so a partial reply keeps earlier values for the rest.
							AzureAuthenticationEvent?.Invoke(msAzureMaster, sConnectionProvider, ref sAzureServer, ref sAzurePort, ref sAzureDBName, ref sAzureDBUserName, ref sAzureDBUserPwd, ref sAzureEmailAddress);
							if (!string.IsNullOrEmpty(sAzureServer))
							{
								msAzureServer = sAzureServer;
								if (!string.IsNullOrEmpty(sAzurePort))
								{
									msAzurePort = sAzurePort;
								}
								if (!string.IsNullOrEmpty(sAzureDBName))
								{
									msAzureDBName = sAzureDBName;
								}
								if (!string.IsNullOrEmpty(sAzureDBUserName))
								{
									msAzureDBUserName = sAzureDBUserName;
								}
								if (!string.IsNullOrEmpty(sAzureDBUserPwd))
								{
									msAzureDBUserPwd = sAzureDBUserPwd;
								}
								if (!string.IsNullOrEmpty(sAzureEmailAddress))
								{
									msAzureEmailAddress = sAzureEmailAddress;
								}
								// The handler lookup uses the e-mail the authentication subscriber
								// returned, which may be empty.
								AzureHandlerEvent?.Invoke(sAzureEmailAddress, ref sAzureHandler);
								if (!string.IsNullOrEmpty(sAzureHandler))
								{
									msAzureHandler = sAzureHandler;
								}
							}
							else
							{
								msAzureMaster = string.Empty;
							}
						}
					}
					// Each Azure field still missing is then taken from its encrypted sam.ini key.
					// SetKHError runs first so that, if no connection string results, the error
					// names the last field checked. Server and database names found this way are
					// also copied into msEvlavelServer and msGalvoNixbase, which the event path
					// does not do.
					if (string.IsNullOrEmpty(msAzureServer))
					{
						SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Azure Server");
						if (string.IsNullOrEmpty(sAzureServer))
						{
							try
							{
								sAzureServer = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "AzureServer";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sAzureServer, nSize, ref msEvlavelSAMIni);
								sAzureServer = Strings.Left(sAzureServer, nLength);
							}
							catch (Exception)
							{
								sAzureServer = string.Empty;
							}
						}
						if (!string.IsNullOrEmpty(sAzureServer))
						{
							msAzureServer = KDEncryption.Decrypt(sAzureServer);
							msEvlavelServer = msAzureServer;
						}
					}
					if (string.IsNullOrEmpty(msAzureDBName))
					{
						SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Azure DB Name");
						if (string.IsNullOrEmpty(sAzureDBName))
						{
							try
							{
								sAzureDBName = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "AzureDBName";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sAzureDBName, nSize, ref msEvlavelSAMIni);
								sAzureDBName = Strings.Left(sAzureDBName, nLength);
							}
							catch (Exception)
							{
								sAzureDBName = string.Empty;
							}
						}
						if (!string.IsNullOrEmpty(sAzureDBName))
						{
							msAzureDBName = KDEncryption.Decrypt(sAzureDBName);
							msGalvoNixbase = msAzureDBName;
						}
					}
					if (string.IsNullOrEmpty(msAzureDBUserName))
					{
						SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Azure DB Username");
						if (string.IsNullOrEmpty(sAzureDBUserName))
						{
							try
							{
								sAzureDBUserName = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "AzureDBUserName";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sAzureDBUserName, nSize, ref msEvlavelSAMIni);
								sAzureDBUserName = Strings.Left(sAzureDBUserName, nLength);
							}
							catch (Exception)
							{
								sAzureDBUserName = string.Empty;
							}
						}
						if (!string.IsNullOrEmpty(sAzureDBUserName))
						{
							msAzureDBUserName = KDEncryption.Decrypt(sAzureDBUserName);
						}
					}
					if (string.IsNullOrEmpty(msAzureDBUserPwd))
					{
						SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Azure User Password");
						if (string.IsNullOrEmpty(sAzureDBUserPwd))
						{
							try
							{
								sAzureDBUserPwd = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "AzureDBUserPwd";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sAzureDBUserPwd, nSize, ref msEvlavelSAMIni);
								sAzureDBUserPwd = Strings.Left(sAzureDBUserPwd, nLength);
							}
							catch (Exception)
							{
								sAzureDBUserPwd = string.Empty;
							}
						}
						if (!string.IsNullOrEmpty(sAzureDBUserPwd))
						{
							msAzureDBUserPwd = KDEncryption.Decrypt(sAzureDBUserPwd);
						}
					}
					// The Azure string is built as soon as a provider is found, even if some Azure
					// fields are still empty, so the error is cleared whenever any listed OLE DB
					// provider is registered.
					if (GetEvlavelConnectionString())
					{
						ClearKHError();
					}
				}
				else
				{
					string strValue = "0";
					// On the SQL Server path each step first records what it is about to read, so
					// after an early return the error text shows where it stopped. WindowsLogon
					// counts as true only for the exact value 1.
					SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Windows Logon Setting");
					try
					{
						strValue = Strings.Space(256);
						nSize = 256;
						lpSectionName = "database";
						lpKeyName = "WindowsLogon";
						lpDefault = "";
						nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref strValue, nSize, ref msEvlavelSAMIni);
						strValue = Strings.Left(strValue, nLength);
					}
					catch (Exception)
					{
						strValue = "0";
					}
					if (strValue == "1")
					{
						mbWindowsLogon = true;
					}
					SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check Evlavel User");
					string sEvlavelUser;
					try
					{
						sEvlavelUser = Strings.Space(256);
						nSize = 256;
						lpSectionName = "database";
						lpKeyName = "evlavel";
						lpDefault = "";
						nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sEvlavelUser, nSize, ref msEvlavelSAMIni);
						sEvlavelUser = Strings.Left(sEvlavelUser, nLength);
					}
					catch (Exception)
					{
						sEvlavelUser = string.Empty;
					}
					if (string.IsNullOrEmpty(sEvlavelUser))
					{
						msEvlavelUser = KDEncryption.Decrypt("");
					}
					else
					{
						msEvlavelUser = KDEncryption.Decrypt(sEvlavelUser);
					}
					SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Check TDF");
					string sTdf;
					try
					{
						sTdf = Strings.Space(256);
						nSize = 256;
						lpSectionName = "database";
						lpKeyName = "tdf";
						lpDefault = "";
						nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sTdf, nSize, ref msEvlavelSAMIni);
						sTdf = Strings.Left(sTdf, nLength);
					}
					catch (Exception)
					{
						sTdf = string.Empty;
					}
					// When tdf is absent, a built-in encrypted default is decrypted instead, so a
					// missing key still yields a password value.
					if (string.IsNullOrEmpty(sTdf))
					{
						msEvlavelPassword = KDEncryption.Decrypt("ENCRYPTED_DEFAULT_PASSWORD_PLACEHOLDER");
					}
					else
					{
						msEvlavelPassword = KDEncryption.Decrypt(sTdf);
					}
					SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Server");
					try
					{
						msEvlavelServer = Strings.Space(256);
						nSize = 256;
						lpSectionName = "database";
						lpKeyName = "server";
						lpDefault = "";
						nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msEvlavelServer, nSize, ref msEvlavelSAMIni);
						msEvlavelServer = Strings.Left(msEvlavelServer, nLength);
					}
					catch (Exception ex)
					{
						msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
						msEvlavelServer = "";
						return;
					}
					// An empty server stops reading here. Database, port, naming method, isolation
					// level and timeout are skipped, no connection string is built, and the note
					// is appended to msError without a line break.
					if (msEvlavelServer == "")
					{
						msError += "Read was not successful. No error returned.";
					}
					else
					{
						SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Database");
						try
						{
							msGalvoNixbase = Strings.Space(256);
							nSize = 256;
							lpSectionName = "database";
							lpKeyName = "database";
							lpDefault = "";
							nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msGalvoNixbase, nSize, ref msEvlavelSAMIni);
							msGalvoNixbase = Strings.Left(msGalvoNixbase, nLength);
						}
						catch (Exception ex)
						{
							msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
							msGalvoNixbase = "";
							return;
						}
						if (msGalvoNixbase == "")
						{
							msError += "Read was not successful. No error returned.";
						}
						else
						{
							SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Port");
							try
							{
								msEvlavelPort = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "port";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msEvlavelPort, nSize, ref msEvlavelSAMIni);
								msEvlavelPort = Strings.Left(msEvlavelPort, nLength);
							}
							catch (Exception)
							{
								msEvlavelPort = "";
							}
							SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method");
							try
							{
								// The document naming method comes from the [case] section, not
								// [database].
								nSize = 256;
								msDocumentNamingMethod = Strings.Space(256);
								lpSectionName = "case";
								lpKeyName = "documentnamingmethod";
								lpDefault = "";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msDocumentNamingMethod, nSize, ref msEvlavelSAMIni);
								msDocumentNamingMethod = Strings.Left(msDocumentNamingMethod, nLength);
							}
							catch (Exception ex)
							{
								msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
								msDocumentNamingMethod = "";
								return;
							}
							if (string.IsNullOrEmpty(msEvlavelServer))
							{
								msEvlavelServer = "";
							}
							if (string.IsNullOrEmpty(msGalvoNixbase))
							{
								msGalvoNixbase = "";
							}
							if (string.IsNullOrEmpty(msEvlavelPort))
							{
								msEvlavelPort = "";
							}
							if (string.IsNullOrEmpty(msDocumentNamingMethod))
							{
								msDocumentNamingMethod = "";
							}
							// The connection string is built before the isolation level and
							// timeout are read, since neither goes into it. bConnectionFound keeps
							// the outcome because the SetKHError calls below would otherwise leave
							// a stale error.
							bool bConnectionFound = false;
							if (GetEvlavelConnectionString())
							{
								bConnectionFound = true;
								ClearKHError();
							}
							SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Isolation Level");
							try
							{
								msIsolationLevel = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "ISOLATION_LEVEL";
								lpDefault = "READ UNCOMMITTED";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref msIsolationLevel, nSize, ref msEvlavelSAMIni);
								msIsolationLevel = Strings.Left(msIsolationLevel, nLength);
							}
							catch (Exception ex)
							{
								msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
								msIsolationLevel = "READ UNCOMMITTED";
							}
							// The comparison uses the upper-cased value, so "read committed" maps
							// to ReadCommitted. Any other text, including a present but blank key,
							// falls back to READ UNCOMMITTED in both the string and the enum.
							msIsolationLevel = msIsolationLevel.ToUpper();
							if (msIsolationLevel == "READ COMMITTED")
							{
								moIsolationLevel = System.Data.IsolationLevel.ReadCommitted;
							}
							else if (msIsolationLevel == "READ UNCOMMITTED")
							{
								moIsolationLevel = System.Data.IsolationLevel.ReadUncommitted;
							}
							else if (msIsolationLevel == "REPEATABLE READ")
							{
								moIsolationLevel = System.Data.IsolationLevel.RepeatableRead;
							}
							else if (msIsolationLevel == "SERIALIZABLE")
							{
								moIsolationLevel = System.Data.IsolationLevel.Serializable;
							}
							else if (msIsolationLevel == "SNAPSHOT")
							{
								moIsolationLevel = System.Data.IsolationLevel.Snapshot;
							}
							else
							{
								msIsolationLevel = "READ UNCOMMITTED";
								moIsolationLevel = System.Data.IsolationLevel.ReadUncommitted;
							}
							SetKHError(KHData.KHErrorCodes.NoConnectionInfo, "Trying to read Lock Timeout");
							string sLockTimeout = "0";
							try
							{
								sLockTimeout = Strings.Space(256);
								nSize = 256;
								lpSectionName = "database";
								lpKeyName = "LockTimeOut";
								lpDefault = "0";
								nLength = GetPrivateProfileString(ref lpSectionName, ref lpKeyName, ref lpDefault, ref sLockTimeout, nSize, ref msEvlavelSAMIni);
								sLockTimeout = Strings.Left(sLockTimeout, nLength);
							}
							catch (Exception ex)
							{
								msError = msError + "\r\n" + ex.ToString() + " - " + ex.Message;
								sLockTimeout = "0";
							}
							try
							{
								// LockTimeOut becomes the command timeout: "30" gives 30, while
								// "-5" or "0" give 0. Non-numeric text makes Conversions.ToInteger
								// throw; the exception is ignored, so the value stays at the 0 set
								// at the start.
								mnCommandTimeout = Conversions.ToInteger(sLockTimeout);
								if (!(mnCommandTimeout > 0))
								{
									mnCommandTimeout = 0;
								}
							}
							catch (Exception)
							{
							}
							if (bConnectionFound)
							{
								ClearKHError();
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Probes HKEY_CLASSES_ROOT for OLE DB provider names from newest to oldest and returns the
		/// first whose key opens. For example, it returns SQLNCLI11 when neither MSOLEDBSQL nor
		/// SQLNCLI12 is registered. An exception while opening a key counts as not found, the
		/// opened key is closed before returning, and an empty string means no provider was found.
		/// </summary>
		private string GetSQLConnectionProvider()
		{
			RegistryKey registryKey = null;
			string result = string.Empty;
			if (registryKey == null)
			{
				result = "MSOLEDBSQL";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLNCLI12";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLNCLI11";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLNCLI10";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLNCLI9";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLNCLI";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey == null)
			{
				result = "SQLOLEDB";
				try
				{
					registryKey = Registry.ClassesRoot.OpenSubKey(result, RegistryKeyPermissionCheck.ReadSubTree);
				}
				catch (Exception)
				{
					registryKey = null;
				}
			}
			if (registryKey != null)
			{
				registryKey.Close();
				registryKey.Dispose();
				registryKey = null;
				return result;
			}
			return "";
		}

		/// <summary>
		/// Builds msConnectionString once and returns true whenever a string exists; it returns
		/// false only when no provider is registered. The provider is cached in msProvider, so the
		/// registry is probed again only while msProvider is empty.
		/// </summary>
		private bool GetEvlavelConnectionString()
		{
			if (!string.IsNullOrEmpty(msConnectionString))
			{
				return true;
			}
			string sProvider = "";
			if (!string.IsNullOrEmpty(msProvider))
			{
				sProvider = msProvider;
			}
			else
			{
				sProvider = GetSQLConnectionProvider();
				msProvider = sProvider;
			}
			if (string.IsNullOrEmpty(sProvider))
			{
				return false;
			}
			if (!string.IsNullOrEmpty(msDBType))
			{
				if (msDBType != "SQL" | msDBType == "AzureSQL")
				{
					// The placeholders are {0} password, {1} user, {2} database, {3} server and
					// {4} port. The port is appended right after the server with no separator, so
					// msAzurePort is used exactly as stored.
					msConnectionString = string.Format("Provider=" + msProvider + ";Server=tcp:{3}{4};Initial Catalog={2};Persist Security Info=True;User ID={1};Password={0};MultipleActiveResultSets=True;Encrypt=True;TrustServerCertificate=False;Connection Timeout=30;Pooling=True;", new object[]
					{
						msAzureDBUserPwd,
						msAzureDBUserName,
						msAzureDBName,
						msAzureServer,
						msAzurePort
					});
					return true;
				}
			}
			// For example, server srv, port 1433, database db and Windows logon give
			// "Provider=MSOLEDBSQL;Server=srv,1433;Database=db;Trusted_Connection=Yes;MARS
			// Connection=True;". Without a port, the ",1433" part is left out.
			msConnectionString = "Provider=" + msProvider + ";Server=" + msEvlavelServer;
			if (!string.IsNullOrEmpty(msEvlavelPort))
			{
				msConnectionString = msConnectionString + "," + msEvlavelPort;
			}
			msConnectionString = msConnectionString + ";Database=" + msGalvoNixbase + ";";
			if (mbWindowsLogon)
			{
				msConnectionString += "Trusted_Connection=Yes;";
			}
			else
			{
				msConnectionString = msConnectionString + "Uid=" + msEvlavelUser + ";Pwd=" + msEvlavelPassword + ";";
			}
			// MARS is enabled only for MSOLEDBSQL and for provider names starting with SQLNCLI, so
			// SQLOLEDB gets no MARS keyword.
			if (msProvider == "MSOLEDBSQL" || msProvider.IndexOf("SQLNCLI") == 0)
			{
				msConnectionString += "MARS Connection=True;";
			}
			return true;
		}
		public string AzureError
		{
			get
			{
				return msAzureError;
			}
		}

		public string AzureIP
		{
			get
			{
				return msAzureIP;
			}
		}
	}
}
