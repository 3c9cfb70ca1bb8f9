/*
 * Keeps a local SQLite database of callsigns, passwords, gateway channels, network parameters, MPS
 * pairs, sysop records, post office queues, relay JSON and IMAP properties, all over the one
 * connection in objSQLconnection. Callers run SetParameters, then InitializeDatabase, which opens
 * or creates the file and runs strTableCommands; every query method relies on that connection.
 * PopulateTables fills several tables from a WinlinkInterop object inside explicit transactions.
 * Statements recorded between StartTransactions and EndTransactions go to the Transactions table;
 * MakeTransactionXML packs them for another server and ProcessTransactionUpdates replays such
 * packs. Errors pass through DbException into strLastException and a daily log file.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Remoting.Messaging;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using WinlinkServiceClasses;
using WinlinkInterop;
using MD5lib;
using XMLlib;

namespace RMSDatabaseLib
{
    /// <summary>
    /// One instance wraps one connection plus its own batch fields and post office lock. Nothing
    /// here is static apart from the port default and the table script, so two instances on the
    /// same file keep separate locks and separate batch counters.
    /// </summary>
    public class RMSDatabaseLib
    {
        #region Class variables and properties

        /// <summary>
        /// Written into DatabaseVersion as the single 'CurrentVersion' row each time CreateTables
        /// runs, replacing any earlier row.
        /// </summary>
        private int intDatabaseVersin = 1;						// every time the database is changed this version number is incremented;
        /// <summary>
        /// Taken by the post office and relay methods around reads and check-then-insert steps. It
        /// belongs to this instance, so it only orders threads that share the same object.
        /// </summary>
        private object objPoSyncDbLock = new object();
        /// <summary>
        /// Default port given to every new PoSyncStation by its constructor; being static, it is
        /// shared by all instances of this class.
        /// </summary>
        private static int intPoSyncDefPort = 8780;
        private string strSiteCallsign;
        /// <summary>
        /// Site service codes, split on single spaces by SetParameters and read by
        /// MatchServiceCodes. The field is null until SetParameters has run, and two spaces in a
        /// row leave an empty entry in it.
        /// </summary>
        private string[] aryServiceCodes;
        /// <summary>
        /// Public copy of the unsplit code string kept next to aryServiceCodes; assigning this
        /// field directly does not refresh the array.
        /// </summary>
        public string strSiteServiceCodes = "";
        /// <summary>
        /// SetParameters trims it and appends a backslash, because database paths are built by
        /// plain concatenation with strDatabaseName.
        /// </summary>
        private string strDataFolder;                           // data folder where the database is saved
        /// <summary>
        /// An empty value turns EventsLog into a no-op. The folder is joined directly to the log
        /// file name, so it must end with a path separator; SetLogsFolder stores it unchanged.
        /// </summary>
        private string strLogsFolder = "";                      // data folder for exceptions logging
        private string strDatabaseName = "Network.db";
        /// <summary>
        /// Used whenever a caller passes an empty challenge (PopulateTables, PopulatePasswords,
        /// SetPassword), and the only value GetHashcodeChallenge returns, so AddCallsign hashes
        /// every new password with it.
        /// </summary>
        private string strDefaultPasswordChallenge = "68633828";            // an arbitrary number a server uses to scarmble its password
        /// <summary>
        /// Batch context for RecordTransaction, filled by StartTransactions and cleared by
        /// EndTransactions; while the callsign is empty, nothing is recorded.
        /// </summary>
        private string strTransactionCallsign = "";
        private string strTransactionTimestamp = "";
        private object objLogLock = new object();
        /// <summary>
        /// Created by OpenDatabase and released by CloseDatabase. Almost every method uses it
        /// without a null check, so InitializeDatabase has to succeed first.
        /// </summary>
        private SQLiteConnection objSQLconnection;
        /// <summary>
        /// Built once in InitializeDatabase so that CreateTables can reuse it for every CREATE
        /// statement; CloseDatabase disposes it.
        /// </summary>
        private SQLiteCommand objSQLcommand;
        /// <summary>
        /// Set only for the duration of PopulateTables. The private Populate methods read it, and
        /// PopulateMPS falls back to it when no interop object is passed.
        /// </summary>
        private WinlinkInterop.WinlinkInterop objWL2KInterop;
        /// <summary>
        /// These access codes and strWebServiceKey are copied into a new WinlinkInterop object at
        /// the start of each PopulateTables call, so their setters must run before it.
        /// </summary>
        private string strMessageAccessCode = "MESSAGE_ACCESS_CODE_PLACEHOLDER";
        private string strMPSAccessCode = "MPS_ACCESS_CODE_PLACEHOLDER";
        private string strAccountAccessCode = "ACCOUNT_ACCESS_CODE_PLACEHOLDER";
        private string strPasswordAccessCode = "PASSWORD_ACCESS_CODE_PLACEHOLDER";
        /// <summary>
        /// Numbers the statements within one batch. StartTransactions sets it to 1, and each
        /// RecordTransaction call stores the current value and then increments it, so rows that
        /// share a callsign and timestamp keep their order.
        /// </summary>
        private int intTransactionSequence;
        private string strWebServiceKey = "";
        /// <summary>
        /// Most recent error text from DbException, returned by LastException; nothing resets it
        /// after a success.
        /// </summary>
        private string strLastException = "";

        #endregion

        #region Class constructor

        /// <summary>
        /// Does no work; SetParameters has to run before anything that touches the file or the
        /// service codes.
        /// </summary>
        public RMSDatabaseLib()
        {
        }

        #endregion

        #region External methods

        // Set class variables
        public bool SetParameters(string strCallsignArg, string strServiceCodesArg, string strDataFolderArg, string strDatabaseNameArg = "Network.db")
        {
            // Trim and Split run on the arguments directly, so none of them may be null. The
            // fields are assigned before validation, so a false result still leaves the new values
            // in place.
            strSiteCallsign = strCallsignArg.Trim();
            strSiteServiceCodes = strServiceCodesArg;
            // Example: "CODEA CODEB" becomes {"CODEA", "CODEB"}; an empty string becomes a single
            // empty entry.
            aryServiceCodes = strSiteServiceCodes.Split(' ');
            strDataFolder = strDataFolderArg.Trim();
            strDatabaseName = strDatabaseNameArg.Trim();

            // Checked after trimming, so an argument made only of blanks counts as empty. On
            // success a trailing backslash is added when it is missing, so D:\Data becomes
            // D:\Data\; only a backslash is tested for.
            if (strSiteCallsign == "" || strDataFolder == "" || strDatabaseName == "")
                return false;

            // Ensure strDataFolder terminated correctly
            if (!strDataFolder.EndsWith(@"\"))
                strDataFolder += @"\";

            return true;
        }

        /// <summary>
        /// A null argument is ignored and the old folder is kept; an empty string is stored and
        /// switches logging off.
        /// </summary>
        public void SetLogsFolder(string strFolder)
        {
            if (strFolder != null)
                strLogsFolder = strFolder;
        }

        public void SetApiServer(string strServer)
        {
        }

        /// <summary>
        /// Like the access-code setters below, this only takes effect on the next PopulateTables
        /// call, which passes the stored value to its new WinlinkInterop object.
        /// </summary>
        public void SetWebServiceKey(string strKey)
        {
            strWebServiceKey = strKey;
        }

        public void SetMPSAccessCode(string strAccessCode)
        {
            strMPSAccessCode = strAccessCode;
        }

        public void SetAccountAccessCode(string strAccessCode)
        {
            strAccountAccessCode = strAccessCode;
        }

        public void SetPasswordAccessCode(string strAccessCode)
        {
            strPasswordAccessCode = strAccessCode;
        }

        public void SetMessageAccessCode(string strAccessCode)
        {
            strMessageAccessCode = strAccessCode;
        }

        /// <summary>
        /// Returns true when the file is absent or was deleted; a failed delete is logged and gives
        /// false. The connection fields are not touched here; PopulateTables follows a delete with
        /// InitializeDatabase.
        /// </summary>
        public bool DeleteDatabase()
        {
            bool blnReturn = true;
            string strDatabase = strDataFolder + strDatabaseName;

            if (File.Exists(strDatabase))
            {
                try
                {
                    File.Delete(strDatabase);
                    blnReturn = true;
                }
                catch (Exception ex)
                {
                    DbException(ex, "DeleteDatabase");
                    blnReturn = false;
                }
            }
            return blnReturn;
        }

        /// <summary>
        /// Opens the file, creating the folder and file if needed, builds the shared command, then
        /// runs every CREATE statement. The statements use IF NOT EXISTS, so calling this on an
        /// existing database keeps its data and only adds missing tables or indexes.
        /// </summary>
        public bool InitializeDatabase()
        {
            if (!OpenDatabase())
                return false;

            // CreateTables runs on this command, so the command must exist before the table step.
            objSQLcommand = objSQLconnection.CreateCommand();

            // Create the tables
            if (!CreateTables())
                return false;

            return true;
        }

        /// <summary>
        /// Returns false when the empty file cannot be created or the connection cannot be opened.
        /// The two failures are logged with different notes, so the log shows which step failed.
        /// </summary>
        private bool OpenDatabase()
        {
            // Ensure database folder exists
            if (!Directory.Exists(strDataFolder))
                Directory.CreateDirectory(strDataFolder);

            // Create database if it doesn't already exist
            string strFilename = strDataFolder + strDatabaseName;
            // An existing file is left untouched so its data survives; only a missing one is
            // created empty.
            if (!File.Exists(strFilename))
            {
                try
                {
                    SQLiteConnection.CreateFile(strFilename);
                }
                catch (Exception ex)
                {
                    DbException(ex, "OpenDatabase1");
                    return false;
                }
            }

            // open the database
            try
            {
                objSQLconnection = new SQLiteConnection();
                // The connection string carries only the data source path, built from the data
                // folder and the database name.
                objSQLconnection.ConnectionString = "Data Source=" + strFilename + ";";
                objSQLconnection.Open();
            }
            catch (Exception ex)
            {
                DbException(ex, "OpenDatabase2");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Closes and disposes the connection and the shared command and sets both fields to null,
        /// so every query method needs InitializeDatabase again before use. Any exception, such as
        /// a null field when the database was never opened, is logged rather than thrown.
        /// </summary>
        public void CloseDatabase()
        {
            try
            {
                objSQLconnection.Close();
                Thread.Sleep(100);
                objSQLcommand.Dispose();
                objSQLconnection.Dispose();
                objSQLcommand = null;
                objSQLconnection = null;
                GC.Collect();
                Thread.Sleep(100);
            }
            catch (Exception ex)
            {
                DbException(ex, "CloseDatabase");
            }
        }

        /// <summary>
        /// Runs strTableCommands one text line at a time on the shared command. It stops at the
        /// first failing line, returning false and leaving the tables made so far. Lines follow the
        /// \n markers in that string, so a segment without one shares its line with the next
        /// statement.
        /// </summary>
        private bool CreateTables()
        {
            string sql;
            StringReader strRead = new StringReader(strTableCommands);

            while ((sql = strRead.ReadLine()) != null)
            {
                try
                {
                    objSQLcommand.CommandText = sql;
                    objSQLcommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex, "Exception on " + sql);
                    return false;
                }
            }

            // Save the version number of this release
            ExecuteNonQuery("DELETE FROM DatabaseVersion WHERE VersionType='CurrentVersion';");
            // Example: with intDatabaseVersin at 1, the row stored is ('CurrentVersion','1'). The
            // delete just before this keeps the table at one such row.
            ExecuteNonQuery("INSERT INTO DatabaseVersion (VersionType,Version) VALUES ('CurrentVersion','" + intDatabaseVersin.ToString() + "');");

            return true;
        }

        // Populate the database tables from the Winlink service
        public string PopulateTables(bool blnRecreateDatabase, string strServiceCodes, string strPasswordChallenge = "")
        {
            // Returns an empty string on success and a message otherwise. A missing internet
            // connection, a failed rebuild or a failed channel load stops at once. The later steps
            // all run regardless, and strError keeps only the last failure, so failures in both
            // passwords and MPS report just the MPS message.
            bool blnReturn;
            string strError = "";

            // Create instance of WinlinkInterop
            objWL2KInterop = new WinlinkInterop.WinlinkInterop(strSiteCallsign);
            // A fresh interop object is built for each call from the site callsign, and the stored
            // access codes and key are copied into it before any download.
            objWL2KInterop.SetAccountAccessCode(strAccountAccessCode);
            objWL2KInterop.SetPasswordAccessCode(strPasswordAccessCode);
            objWL2KInterop.SetMessageAccessCode(strMessageAccessCode);
            objWL2KInterop.SetMPSAccessCode(strMPSAccessCode);
            objWL2KInterop.SetWebServiceKey(strWebServiceKey);

            // Test for an internet connection
            if (!objWL2KInterop.HaveInternetConnection("Relay:PopulateTables", false))
                return "Your computer is not currently connected to the Internet.";

            // A rebuild deletes the file and then reinitializes. The DeleteDatabase result is not
            // checked; if the delete fails, InitializeDatabase reopens the old file and the IF NOT
            // EXISTS statements leave its tables and rows in place.
            if (blnRecreateDatabase)
            {
                DeleteDatabase();
                blnReturn = InitializeDatabase();
                if (!blnReturn)
                    return "Error initializing database";
            }

            // Read service codes of all RMS gateways into RMSChannel table
            blnReturn = PopulateChannels(strServiceCodes);
            // Channels load first, and a failure here returns before passwords and the other
            // tables are touched.
            if (!blnReturn)
                return "Error populating the RMSChannels table";

            // An empty challenge is replaced by the default; PopulatePasswords repeats the same
            // fallback for its other callers.
            if (strPasswordChallenge == "")
                strPasswordChallenge = strDefaultPasswordChallenge;

            blnReturn = PopulatePasswords(strPasswordChallenge);
            if (!blnReturn)
                strError = "Error populating Passwords table";

            blnReturn = PopulateGroupAddresses();
            if (!blnReturn)
                strError = "Error populating GroupAddresses table";

            blnReturn = PopulateMPS();
            if (!blnReturn)
                strError = "Error populating MPS table";

            blnReturn = PopulateRadioNetworkParameters(strServiceCodes);
            if (!blnReturn)
                strError = "Error populating RadioNetworkParameters table";

            blnReturn = PopulateSysopRecords();
            if (!blnReturn)
                strError = "Error populating SysopRecords table";

            // Dropping the reference ends the interop's use by the private Populate methods; a
            // later PopulateMPS call needs its own interop object passed in.
            objWL2KInterop = null;

            return strError;
        }

        // Read the HF channels of all RMS gateways into the RMSChannels table and give their sysops gateway access
        private bool PopulateChannels(string strServiceCodes)
        {
            // Downloads the HF channels for the given space-separated service codes with an empty
            // mode filter. Each channel is stored, and its gateway's base callsign is given
            // gateway access, all inside one transaction.
            List<GatewayChannelReportRecord> lstChannels = objWL2KInterop.GatewayChannelReportHF(strServiceCodes, "");

            // Wrapping the loop in BEGIN and END TRANSACTION makes all the per-row statements one
            // SQLite transaction; END TRANSACTION commits it.
            SQLiteCommand cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (GatewayChannelReportRecord objChannel in lstChannels)
            {
                // Strips the SSID, so N0CALL-10 becomes N0CALL, while a tactical name passes
                // through unchanged.
                string strBaseCallsign = BaseCallsign(objChannel.Callsign);
                // Power 100, height 25, gain 1 and direction 0 are fixed values, and the baud text
                // comes from the interop's ModeToBaud. The returned message is ignored, so a
                // channel rejected by PostGatewayChannelRecord for a bad callsign, grid or length
                // is skipped, while its base callsign still gets gateway access below.
                PostGatewayChannelRecord(strBaseCallsign, objChannel.Callsign, objChannel.Gridsquare, objChannel.Frequency, objChannel.Mode,
                    objWL2KInterop.ModeToBaud(objChannel.Mode).ToString(), 100, 25, 1, 0, objChannel.Hours, objChannel.ServiceCode);

                // A known callsign only has GatewayAccess set to 1. An unknown one gets a new
                // Callsigns row whose other fields come from the CallsignEntry defaults.
                if (CallsignKnown(strBaseCallsign))
                {
                    string strSQL = "UPDATE Callsigns SET GatewayAccess='1' WHERE Callsign=@p0;";
                    ExecuteParamNonQuery(strSQL, strBaseCallsign);
                }
                else
                {
                    Enumerations.CallsignEntry objCall = new Enumerations.CallsignEntry();
                    objCall.strCallsign = strBaseCallsign;
                    objCall.intGatewayAccess = 1;
                    AddCallsign(objCall);
                }
            }

            // Reached even when individual row statements failed, since those results are not
            // checked, so whatever rows succeeded are committed.
            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        // Download all passwords and store the hashes of the accounts with secure login
        private bool PopulatePasswords(string strPasswordChallenge = "")
        {
            // Downloads the full password list and the secure-login list. A hash is stored only
            // for callsigns in the secure list; every other callsign is written with an empty
            // hash, which SetPassword turns into SecureLogin 0.
            if (strPasswordChallenge == "")
                strPasswordChallenge = strDefaultPasswordChallenge;

            List<Enumerations.PasswordEntry> lstPasswords = objWL2KInterop.DownloadPasswords(strSiteCallsign, strPasswordChallenge, false, false, "");
            if (lstPasswords == null)
                return false;

            List<Enumerations.PasswordEntry> lstSecure = objWL2KInterop.DownloadPasswords(strSiteCallsign, strPasswordChallenge, false, true, "");
            if (lstSecure == null)
                return false;

            Dictionary<string, bool> dicSecure = new Dictionary<string, bool>();
            string strPasswordHash;
            SQLiteCommand cmd;

            // Dictionary.Add throws on a repeated key, so each callsign is expected once in
            // lstSecure. The dictionary is used only to test membership.
            foreach (Enumerations.PasswordEntry objEntry in lstSecure)
                dicSecure.Add(objEntry.strCallsign, true);

            cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (Enumerations.PasswordEntry objEntry in lstPasswords)
            {
                strPasswordHash = objEntry.strPasswordHash;
                // Example: if N0CALL appears in both lists, its downloaded hash is kept; if it
                // appears only in lstPasswords, its row is saved with an empty hash.
                if (!dicSecure.ContainsKey(objEntry.strCallsign))
                    strPasswordHash = "";

                if (!SetPassword(objEntry.strCallsign, strPasswordChallenge, strPasswordHash))
                {
                    // END TRANSACTION commits, so the rows written before the failure stay in the
                    // table; the method then reports false.
                    ExecuteNonQuery("END TRANSACTION;");
                    return false;
                }
            }

            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        /// <summary>
        /// An empty download counts as failure here and leaves GroupAddresses untouched, unlike
        /// PopulateMPS, which accepts an empty list.
        /// </summary>
        private bool PopulateGroupAddresses()
        {
            List<GroupAddressRecord> lstGroupAddresses = objWL2KInterop.DownloadGroupAddresses();
            if (lstGroupAddresses == null || lstGroupAddresses.Count == 0)
                return false;

            string strSQL;
            SQLiteCommand cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (GroupAddressRecord objEntry in lstGroupAddresses)
            {
                // Delete-then-insert on the (Callsign, Address) key replaces a matching row and
                // gives it a fresh timestamp; rows missing from the download are left alone.
                // Errors from these two statements are not checked.
                ExecuteParamNonQuery("DELETE FROM GroupAddresses WHERE (Callsign=@p0 AND Address=@p1);", objEntry.GroupCallsign, objEntry.Address);
                strSQL = "INSERT INTO GroupAddresses (Timestamp,Callsign,Address,SubjectFilter,EnteredBy) VALUES ('" + CurrentNetTime() + "',@p0,@p1,@p2,@p3);";
                ExecuteParamNonQuery(strSQL, objEntry.GroupCallsign, objEntry.Address, objEntry.SubjectContains, objEntry.EnteredBy);
            }

            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        /// <summary>
        /// Public so that MPS pairs can be refreshed outside PopulateTables by passing an interop
        /// object; without one, it uses the object PopulateTables holds.
        /// </summary>
        public bool PopulateMPS(WinlinkInterop.WinlinkInterop objInterop = null)
        {
            if (objInterop == null)
                objInterop = objWL2KInterop;

            // A null result is a download failure. An empty list is accepted and commits an empty
            // transaction.
            List<MessagePickupStationRecord> lstMPS = objInterop.GetAllMPS(strSiteCallsign);
            if (lstMPS == null)
                return false;

            string strSQL;
            SQLiteCommand cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (MessagePickupStationRecord objMPS in lstMPS)
            {
                // Only pairs present in the download are replaced. Pairs already stored but
                // missing from the download remain, because the table is never cleared here.
                ExecuteParamNonQuery("DELETE FROM Mps WHERE (Callsign=@p0 AND MPSCallsign=@p1);", objMPS.Callsign, objMPS.MpsCallsign);
                strSQL = "INSERT INTO Mps (Timestamp,Callsign,MPSCallsign) VALUES ('" + CurrentNetTime() + "',@p0,@p1);";
                if (!ExecuteParamNonQuery(strSQL, objMPS.Callsign, objMPS.MpsCallsign))
                {
                    ExecuteNonQuery("END TRANSACTION;");
                    return false;
                }
            }

            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        /// <summary>
        /// Returns the row count, -1 if the count query returned no row, and -2 after an exception.
        /// SQLite returns Count(*) as a 64-bit integer, so it is unboxed as long before being
        /// narrowed to int.
        /// </summary>
        public int MPSCount()
        {
            int intCount = 0;
            try
            {
                var cmd = new SQLiteCommand("SELECT Count(*) FROM Mps", objSQLconnection);
                var rdr = cmd.ExecuteReader();
                if (rdr.Read())
                    intCount = (int)(long)rdr[0];
                else
                    intCount = -1;

                rdr.Close();
                cmd = null;
            }
            catch (Exception ex)
            {
                DbException(ex, "MPSCount");
                intCount = -2;
            }
            return intCount;
        }

        // Store the network parameters of all callsigns whose RMS relay shares one of our service codes
        private bool PopulateRadioNetworkParameters(string strServiceCodes)
        {
            // Every parameter row is downloaded; MatchRMSServiceCodes then picks the callsigns
            // whose relays share a service code with strServiceCodes.
            List<ParamRecord> lstParams = objWL2KInterop.GetAllNetworkParameters();
            if (lstParams == null)
                return false;

            Dictionary<string, string> dicMatches = MatchRMSServiceCodes(lstParams, strServiceCodes);
            string strSQL;
            SQLiteCommand cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (ParamRecord objParam in lstParams)
            {
                // The delete runs for every downloaded row but the insert only for matching
                // callsigns. A parameter of a non-matching callsign is therefore removed from the
                // local table rather than refreshed.
                ExecuteParamNonQuery("DELETE FROM RadioNetworkParams WHERE (Callsign=@p0 AND Param=@p1);", objParam.Callsign, objParam.Param);
                // GLOBAL is always in dicMatches, so parameters stored under that callsign are
                // always kept.
                if (dicMatches.ContainsKey(objParam.Callsign))
                {
                    strSQL = "INSERT INTO RadioNetworkParams (Timestamp,Callsign,Param,Value) VALUES ('" + CurrentNetTime() + "',@p0,@p1,@p2);";
                    if (!ExecuteParamNonQuery(strSQL, objParam.Callsign, objParam.Param, objParam.Value))
                    {
                        ExecuteNonQuery("END TRANSACTION;");
                        return false;
                    }
                }
            }

            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        // Return the callsigns of RMS relays that registered a service code matching one of strServiceCodes, with their options
        private Dictionary<string, string> MatchRMSServiceCodes(List<ParamRecord> lstParameters, string strServiceCodes)
        {
            // Builds the set of callsigns to keep. An RMSRelayVersion value is split on '|' into
            // date, version, options, service codes and grid, the layout RegisterRMSRelay writes,
            // and field 3 is compared code by code with strServiceCodes. Example: the value
            // x|1.0|OPT|CODEA CODEB|FN42AB with strServiceCodes CODEB adds the callsign with
            // options OPT.
            string[] aryCodes = strServiceCodes.Split(' ');
            Dictionary<string, string> dicMatches = new Dictionary<string, string>();
            // Seeded before the loop so GLOBAL passes regardless of the downloaded values; the
            // "*C" string is stored as its options.
            dicMatches.Add("GLOBAL", "*C");

            string[] strFields, aryRMSCodes;
            bool blnMatch;
            foreach (ParamRecord objParam in lstParameters)
            {
                if (objParam.Param == "RMSRelayVersion")
                {
                    strFields = objParam.Value.Split('|');
                    // Values with fewer than four fields carry no service codes and are skipped.
                    if (strFields.Length >= 4)
                    {
                        aryRMSCodes = strFields[3].Split(' ');
                        blnMatch = false;
                        foreach (string strCode in aryRMSCodes)
                        {
                            if (aryCodes.Contains(strCode))
                            {
                                blnMatch = true;
                                break;
                            }
                        }
                        // Each callsign is added once; later matching rows for it keep the first
                        // options string.
                        if (blnMatch && !dicMatches.ContainsKey(objParam.Callsign))
                            dicMatches.Add(objParam.Callsign, strFields[2]);
                    }
                }
            }
            return dicMatches;
        }

        /// <summary>
        /// Each sysop record from the interop replaces any stored row for the same callsign by
        /// delete-then-insert, inside one transaction. Text fields pass through CleanQuote, so
        /// quote characters are dropped and outer blanks trimmed before storage.
        /// </summary>
        private bool PopulateSysopRecords()
        {
            SortedDictionary<string, SysopRecord> dicSysops = objWL2KInterop.GetSysops();
            if (dicSysops == null)
                return false;

            string strSQL;
            SQLiteCommand cmd = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            foreach (KeyValuePair<string, SysopRecord> kvp in dicSysops)
            {
                SysopRecord objSysop = kvp.Value;
                ExecuteParamNonQuery("DELETE FROM SysopRecords WHERE Callsign=@p0;", objSysop.Callsign);
                strSQL = "INSERT INTO SysopRecords (Timestamp,Callsign,GridSquare,SysopName,StreetAddress1,StreetAddress2,City,State,Country,PostalCode,EMail,Phones,WebSite,AdditionalData) VALUES ('" +
                    CurrentNetTime() + "',@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12);";
                // An insert failure commits the rows written so far and returns false; the result
                // of the delete is not checked.
                if (!ExecuteParamNonQuery(strSQL, objSysop.Callsign, objSysop.GridSquare, CleanQuote(objSysop.SysopName),
                        CleanQuote(objSysop.StreetAddress1), CleanQuote(objSysop.StreetAddress2), CleanQuote(objSysop.City),
                        CleanQuote(objSysop.State), CleanQuote(objSysop.Country), CleanQuote(objSysop.PostalCode), CleanQuote(objSysop.Email),
                        CleanQuote(objSysop.Phones), CleanQuote(objSysop.Website), CleanQuote(objSysop.Comments)))
                {
                    ExecuteNonQuery("END TRANSACTION;");
                    return false;
                }
            }

            cmd = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (cmd.ExecuteNonQuery() < 0)
                return false;

            return true;
        }

        /// <summary>
        /// Adds the note as a prefix when one is given and flattens line breaks, so each error is a
        /// single log line. Example: the note MPSCount with a two-line message gives MPSCount:
        /// followed by both lines joined by blanks.
        /// </summary>
        public void DbException(Exception ex, string strNote = "")
        {
            if (strNote != null && strNote != "")
                strLastException = strNote + ": " + ex.Message;
            else
                strLastException = ex.Message;
            strLastException = strLastException.Replace("\n", " ").Replace("\r", " ");
            EventsLog(strLastException);
        }

        /// <summary>
        /// Appends to one ASCII file per UTC day, named RMSDatabaseLib yyyyMMdd.log, in
        /// strLogsFolder, with each entry prefixed by TimestampEx. Passing blnAddCrLf as false
        /// leaves the line open, so the next entry continues it. The lock keeps entries from
        /// different threads whole, and any write failure is swallowed, so logging never throws to
        /// the caller.
        /// </summary>
        public void EventsLog(string strEvent, bool blnAddCrLf = true)
        {
            if (strLogsFolder == null || strLogsFolder == "")
                return;

            lock (objLogLock)
            {
                try
                {
                    if (blnAddCrLf == true)
                        File.AppendAllText(strLogsFolder + "RMSDatabaseLib " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log", TimestampEx() + " " + strEvent.Trim() + "\n", Encoding.ASCII);
                    else
                        File.AppendAllText(strLogsFolder + "RMSDatabaseLib " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log", TimestampEx() + " " + strEvent.Trim(), Encoding.ASCII);
                    return;
                }
                catch
                {
                    return;
                }
            }
        }
        
        // Timestamp for log entries
        private string TimestampEx()
        {
            // UTC time in yyyy/MM/dd HH:mm:ss form. In a .NET custom format, '/' stands for the
            // culture's date separator, so some cultures produce dots; the Replace turns those
            // back into slashes.
            string timestamp = DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss");      // create a new timestamp
            timestamp = timestamp.Replace(".", "/");
            return timestamp;
        }

        /// <summary>
        /// Returns the text of the most recent DbException call, or an empty string if none has
        /// happened.
        /// </summary>
        public string LastException()
        {
            return strLastException;
        }

        #endregion

        #region Common methods

        /// <summary>
        /// True when the parameterized query returns at least one row. An exception is logged with
        /// the SQL text and also gives false, so a missing table reads as no match.
        /// </summary>
        private bool ExistsQuery(string strSQL, params object[] aryValues)
        {
            bool blnReturn = false;
            try
            {
                SQLiteCommand cmd = CreateParamCommand(strSQL, aryValues);
                SQLiteDataReader dr = cmd.ExecuteReader();
                blnReturn = dr.HasRows;
                dr.Close();
                cmd.Dispose();
            }
            catch (Exception ex)
            {
                DbException(ex, strSQL);
                blnReturn = false;
            }
            return blnReturn;
        }
        /// <summary>
        /// Formats as yyyy-MM-dd-HH:mm:ss, with the time separator forced to ':' in cultures that
        /// use '.'. RegisterRMSRelay uses it for the first field of the relay value.
        /// </summary>
        public string FormatStandardDate(DateTime dttDate)
        {
            string strDate = dttDate.ToString("yyyy-MM-dd-HH:mm:ss");
            strDate = strDate.Replace('.', ':');
            return strDate;
        }

        /// <summary>
        /// Empty stays empty, and a tactical address is returned whole; any other callsign is cut
        /// at its first '-'. Example: N0CALL-10 gives N0CALL, while a letters-only name such as
        /// NETCTL-1 passes IsValidTacticalAddress and is kept as NETCTL-1.
        /// </summary>
        private string BaseCallsign(string strCallsign)
        {
            if (strCallsign == "")
                return "";

            // Is it tactical callsign
            if (IsValidTacticalAddress(strCallsign))
                return strCallsign;

            string[] strFields = strCallsign.Split('-');
            return strFields[0];
        }

        /// <summary>
        /// Checks shape only: 3 to 12 characters in total, at most one '-', upper-case letters and
        /// digits before it and digits after it. Example: N0CALL-10 passes, n0call fails on lower
        /// case, and N0CALL-1-2 fails on the second '-'.
        /// </summary>
        public bool IsValidCallsign(string strCallsign)
        {
            // Check if strCallsign is a valid callsign or callsign-ssid
            
            // First check the structure of the call sign

            // Must be between 3 and 10 characters in length, plus an optional -ssid up to 2 chars, for a total of 12 max
            if (strCallsign.Length < 3 || strCallsign.Length > 12)
                return false;

            string[] strFields = strCallsign.Split('-');
            if (strFields.Length > 2)
                return false;

            if (!Regex.IsMatch(strFields[0], @"^[A-Z0-9]*$"))
                return false;

            if (strFields.Length == 2 && !Regex.IsMatch(strFields[1], @"^[0-9]*$"))
                return false;

            return true;
        }

        /// <summary>
        /// Upper-cases the input first, so case does not matter. The part before '-' must be
        /// letters only and at least 3 long, the whole string at most 24 long, and the suffix
        /// letters or digits. N0CALL fails because of its digit, which is how BaseCallsign tells
        /// callsigns from tactical names.
        /// </summary>
        public bool IsValidTacticalAddress(string strCallsign, bool blnAllowSystem = true)
        {
            if (strCallsign == null || strCallsign == "")
                return false;
            strCallsign = strCallsign.ToUpper();

            string[] strFields = strCallsign.Split('-');
            if (strFields.Length > 2)
                return false;

            if (strFields[0].Length < 3 || strCallsign.Length > 24)
                return false;

            if (!Regex.IsMatch(strFields[0], @"^[A-Z]*$"))
                return false;

            if (strFields.Length == 2 && !Regex.IsMatch(strFields[1], @"^[A-Z0-9]*$"))
                return false;

            return true;
        }

        /// <summary>
        /// Requires exactly six characters: two upper-case letters, two digits and two upper-case
        /// letters. FN42AB passes; FN42ab fails, since no upper-casing is done.
        /// </summary>
        public bool IsValidGridSquare(string strGridSquare)
        {
            // A 6 character grid square is required
            if (strGridSquare.Length != 6)
                return false;

            Regex objRegex = new Regex("^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]");
            return objRegex.IsMatch(strGridSquare);
        }

        // Check if strServiceCodes matches one ore more of our service codes
        public bool MatchServiceCodes(string strServiceCodes)
        {
            // True if any space-separated code in the argument equals any site code, compared
            // case-sensitively. Example: site codes CODEA CODEB with the argument CODEC CODEB give
            // true. Needs SetParameters first, since aryServiceCodes is null before it runs.
            string[] strCodes = strServiceCodes.Split(' ');
            foreach (string strCode in strCodes)
            {
                foreach (string strSiteCode in aryServiceCodes)
                {
                    if (strSiteCode == strCode)
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Current UTC time in the 14-digit form used for the Timestamp columns this class writes.
        /// </summary>
        public string CurrentNetTime()
        {
            return FormatNetTime(DateTime.UtcNow);
        }

        /// <summary>
        /// Fixed-width yyyyMMddHHmmss, so plain string comparison orders values by time, which the
        /// Timestamp &lt; cutoff deletes rely on. DateTime.MinValue maps to fourteen zeros, which
        /// ParseNetTime reads back as MinValue.
        /// </summary>
        public string FormatNetTime(DateTime dttDateTime)
        {
            if (dttDateTime == DateTime.MinValue)
                return "00000000000000";
            return dttDateTime.ToString("yyyyMMddHHmmss");
        }

        /// <summary>
        /// Reverses FormatNetTime. A string whose length is not 14 gives the current UTC time or
        /// MinValue, depending on blnDefaultCurrent. A year of 0000 gives MinValue. Digits that do
        /// not form a valid date, such as month 13, are logged and give the same default.
        /// </summary>
        public DateTime ParseNetTime(string strNetTime, bool blnDefaultCurrent = true)
        {
            if (strNetTime.Length != 14)
            {
                if (blnDefaultCurrent)
                    return DateTime.UtcNow;
                return DateTime.MinValue;
            }

            if (strNetTime.Substring(0, 4) == "0000")
                return DateTime.MinValue;

            DateTime dttDateTime;
            try
            {
                int intYear = Convert.ToInt32(strNetTime.Substring(0, 4));
                int intMonth = Convert.ToInt32(strNetTime.Substring(4, 2));
                int intDay = Convert.ToInt32(strNetTime.Substring(6, 2));
                int intHours = Convert.ToInt32(strNetTime.Substring(8, 2));
                int intMinutes = Convert.ToInt32(strNetTime.Substring(10, 2));
                int intSeconds = Convert.ToInt32(strNetTime.Substring(12, 2));
                dttDateTime = new DateTime(intYear, intMonth, intDay, intHours, intMinutes, intSeconds);
            }
            catch (Exception ex)
            {
                DbException(ex, "ParseNetTime");
                string strX = ex.Message;

                if (blnDefaultCurrent)
                    dttDateTime = DateTime.UtcNow;
                else
                    dttDateTime = DateTime.MinValue;
            }

            return dttDateTime;
        }

        /// <summary>
        /// Returns null for any lookup failure; the exception is discarded without logging.
        /// </summary>
        public IPHostEntry DnsLookup(string strAddress)
        {
            IPHostEntry objEntry = null;
            try
            {
                objEntry = Dns.GetHostEntry(strAddress);
            }
            catch
            {
            }
            return objEntry;
        }

        #endregion

        #region Imap database functions

        /// <summary>
        /// Looks up one value with case-insensitive matching on user, property and item, after
        /// ImapFixUsername reduces the user to its upper-case local part. Returns strDefault when
        /// no row matches. The query runs before the try, so only errors while reading the row are
        /// caught and logged.
        /// </summary>
        public string ImapPropertyRead(string strUser, string strProperty, string strItem, string strDefault = "")
        {
            string strReturn = strDefault;
            string strSQL = @"SELECT User, Property, Item, Value FROM ImapProperties WHERE (User=@p0 COLLATE NOCASE AND Property=@p1 COLLATE NOCASE AND Item=@p2 COLLATE NOCASE);";
            SQLiteCommand cmd = CreateParamCommand(strSQL, ImapFixUsername(strUser), strProperty, strItem);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                if (rdr.Read())
                {
                    string strUserx = (string)rdr["User"];
                    string strPropertyx = (string)rdr["Property"];
                    string strItemx = (string)rdr["Item"];
                    strReturn = (string)rdr["Value"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "ImapPropertyRead");
            }
            return strReturn;
        }

        /// <summary>
        /// Maps each item to its value for one user and property. Dictionary.Add throws if two rows
        /// carry the same item text; ImapPropertyWrite avoids that by deleting before it inserts.
        /// </summary>
        public Dictionary<string, string> ImapPropertyGetUserItems(string strUser, string strProperty)
        {
            Dictionary<string, string> dicReturn = new Dictionary<string, string>();

            string strSQL = @"SELECT Item, Value FROM ImapProperties WHERE (User=@p0 COLLATE NOCASE AND Property=@p1 COLLATE NOCASE);";
            SQLiteCommand cmd = CreateParamCommand(strSQL, ImapFixUsername(strUser), strProperty);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                dicReturn.Add((string)rdr["Item"], (string)rdr["Value"]);
            }
            return dicReturn;
        }

        /// <summary>
        /// Replaces an item by deleting it and inserting a fresh row, so writes through here keep
        /// one row per user, property and item. On the delete path the user passes through
        /// ImapFixUsername twice, which changes nothing the second time. Errors are logged, not
        /// thrown.
        /// </summary>
        public void ImapPropertyWrite(string strUser, string strProperty, string strItem, string strValue)
        {
            try
            {
                ImapPropertyDelete(ImapFixUsername(strUser), strProperty, strItem);
                string strSQL = "INSERT INTO ImapProperties (Timestamp,User,Property,Item,Value) VALUES ('" + CurrentNetTime() + "',@p0,@p1,@p2,@p3);";
                SQLiteCommand cmd = CreateParamCommand(strSQL, ImapFixUsername(strUser), strProperty, strItem, strValue);
                int intRows = cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                DbException(ex, "ImapPropertyWrite");
            }
        }

        public void ImapPropertyDelete(string strUser, string strProperty, string strItem)
        {
            try
            {
                ExecuteParamNonQuery(@"DELETE FROM ImapProperties WHERE (User=@p0 COLLATE NOCASE AND Property=@p1 COLLATE NOCASE AND Item=@p2 COLLATE NOCASE);", ImapFixUsername(strUser), strProperty, strItem);
            } catch (Exception ex)
            {
                DbException(ex, "ImapPropertyDelete");
            }
        }

        /// <summary>
        /// Keeps the text before the first '@' and upper-cases it, so user@host gives USER. Null is
        /// returned as null.
        /// </summary>
        public string ImapFixUsername(string strUsername)
        {
            if (strUsername == null)
                return null;

            int intUsernameEnd = strUsername.IndexOf("@");
            if (intUsernameEnd >= 0)
                strUsername = strUsername.Substring(0, intUsernameEnd);

            return strUsername.ToUpper();
        }

        #endregion

        #region MPS methods

        /// <summary>
        /// Returns every MPS pair; timestamps that fail to parse come back as the current UTC time.
        /// </summary>
        public List<MessagePickupStationRecord> GetAllMPS()
        {
            MessagePickupStationRecord objMPS;
            List<MessagePickupStationRecord> lstMPS = new List<MessagePickupStationRecord>();

            var selectQuery = "SELECT * FROM Mps";
            var cmd = new SQLiteCommand(selectQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                objMPS = new MessagePickupStationRecord();
                objMPS.Callsign = (string)rdr["Callsign"];
                objMPS.MpsCallsign = (string)rdr["MPSCallsign"];
                objMPS.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                lstMPS.Add(objMPS);
            }
            return lstMPS;
        }

        /// <summary>
        /// An empty MPS callsign stores nothing and reports success. Otherwise the pair is replaced
        /// by delete-then-insert, and the insert's result is returned.
        /// </summary>
        public bool AddMPSEntry(string strUserCallsign, string strMPSCallsign)
        {
            if (strMPSCallsign != "")
            {
                ExecuteParamNonQuery(@"DELETE FROM Mps WHERE (Callsign=@p0 AND MPSCallsign=@p1)", strUserCallsign, strMPSCallsign);
                return ExecuteParamNonQuery(@"INSERT INTO Mps (Timestamp,Callsign,MPSCallsign) VALUES ('" + CurrentNetTime() + "',@p0,@p1);", strUserCallsign, strMPSCallsign);
            }
            return true;
        }

        public List<MessagePickupStationRecord> GetAllMPSForCallsign(string strUserCallsign)
        {
            MessagePickupStationRecord objMPS;
            List<MessagePickupStationRecord> lstMPS = new List<MessagePickupStationRecord>();

            var selectQuery = @"SELECT * FROM Mps WHERE (Callsign=@p0);";
            var cmd = CreateParamCommand(selectQuery, strUserCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                objMPS = new MessagePickupStationRecord();
                objMPS.Callsign = (string)rdr["Callsign"];
                objMPS.MpsCallsign = (string)rdr["MPSCallsign"];
                objMPS.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                lstMPS.Add(objMPS);
            }
            return lstMPS;
        }

        // strUserCallsign is the User's callsign requesting service.  strRMSCallsign is the callsign of the Message Pickup Station we are
        // tryimg to match with this callsign.  If get a match return true.
        public bool CheckMPSForCallsign(string strUserCallsign, string strRMSCallsign)
        {
            // The match is an exact, case-sensitive string comparison on the MPS callsign.
            List<MessagePickupStationRecord> lstMPS = GetAllMPSForCallsign(strUserCallsign);
            if (lstMPS != null && lstMPS.Count > 0)
            {
                foreach (MessagePickupStationRecord mps in lstMPS)
                {
                    if (mps.MpsCallsign == strRMSCallsign)
                        return true;
                }
            }

            return false;
        }

        public bool DeleteAllMPSForCallsign(string strUserCallsign)
        {
            return ExecuteParamNonQuery(@"DELETE FROM Mps WHERE (Callsign=@p0);", strUserCallsign);
        }

        #endregion

        #region Network parameters

        /// <summary>
        /// Refuses an empty callsign, version, options or codes; an empty grid is allowed. Strips
        /// ROUTINGTEST from the codes and stores date|version|options|codes|grid as the callsign's
        /// RMSRelayVersion parameter. Example: codes CODEA ROUTINGTEST become CODEA. Returns
        /// SetNetworkParameter's message, which is empty on success.
        /// </summary>
        public string RegisterRMSRelay(string strCallsign, string strVersion, string strOptions, string strServiceCodes, string strGridSquare)
        {
            if (strCallsign == "" || strVersion == "" || strOptions == "" || strServiceCodes == "")
                return "Error: Some parameter values are missing";

            strServiceCodes = strServiceCodes.Replace("ROUTINGTEST", "").Trim();

            string strValue = FormatStandardDate(DateTime.UtcNow) + "|" + strVersion + "|" + strOptions + "|" + strServiceCodes + "|" + strGridSquare;
            string strX = SetNetworkParameter(strCallsign, "RMSRelayVersion", strValue);
            return strX;
        }

        /// <summary>
        /// Replaces one parameter row. Values are written into the SQL text with quotes doubled
        /// (O'X becomes O''X) instead of being bound, because the same INSERT text is handed to
        /// RecordTransaction and must replay on its own elsewhere. The preceding delete runs with
        /// recording off, so only the INSERT enters a batch.
        /// </summary>
        public string SetNetworkParameter(string strCallsign, string strParameter, string strValue)
        {
            ExecuteNonQuery(@"DELETE FROM RadioNetworkParams WHERE (Callsign='" + DoubleQuote(strCallsign ?? "") + "' AND Param='" + DoubleQuote(strParameter ?? "") + "');", false);

            // Save this statement to the transactions table
            string strSQL = "INSERT INTO RadioNetworkParams (Timestamp,Callsign,Param,Value) VALUES ('" + CurrentNetTime() + "','" + DoubleQuote(strCallsign ?? "") + "','" + DoubleQuote(strParameter ?? "") + "','" + DoubleQuote(strValue ?? "") + "');";
            // Records nothing unless StartTransactions has set a batch callsign; the local insert
            // below runs either way.
            RecordTransaction(strSQL);

            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            int rows = cmd.ExecuteNonQuery();
            if (rows < 0)
                return "Received -1 from ExecuteNonQuery";

            return "";
        }

        /// <summary>
        /// A callsign of * removes the parameter for every callsign. The DELETE text is recorded in
        /// the current batch before it runs locally.
        /// </summary>
        public string DeleteNetworkParameter(string strCallsign, string strParameter)
        {
            string strSQL;

            if (strCallsign == "*")
                strSQL = @"DELETE FROM RadioNetworkParams WHERE (Param='" + strParameter + "');";
            else
                strSQL = @"DELETE FROM RadioNetworkParams WHERE (Callsign='" + strCallsign + "' AND Param='" + strParameter + "');";

            // Save this statement to the transactions table
            RecordTransaction(strSQL);

            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            int rows = cmd.ExecuteNonQuery();
            if (rows < 0)
                return "Received -1 from ExecuteNonQuery";

            return "";
        }

        /// <summary>
        /// A non-empty e-mail stores the PendingMessageNotification parameter, and an empty one
        /// deletes it. The delete's message is discarded, so the result is then an empty string.
        /// </summary>
        public string RegisterPendingMessageNotification(string strCallsign, string strEmail)
        {
            string strError = "";
            if (strEmail != "")
                strError = SetNetworkParameter(strCallsign, "PendingMessageNotification", strEmail);
            else
                DeleteNetworkParameter(strCallsign, "PendingMessageNotification");
            return strError;
        }

        /// <summary>
        /// Returns the stored e-mail, or null when the callsign has none.
        /// </summary>
        public string GetPendingMessageNotification(string strCallsign)
        {
            List<ParamRecord> lstParams = GetNetworkParameter(strCallsign, "PendingMessageNotification");
            if (lstParams == null || lstParams.Count == 0)
                return null;
            return lstParams[0].Value;
        }

        /// <summary>
        /// Uses the same store-or-delete pattern as RegisterPendingMessageNotification, under the
        /// AllowFreq parameter; the excluded, P3 and excluded-RMS variants below differ only in the
        /// parameter name.
        /// </summary>
        public string RegisterAllowedFrequencies(string strCallsign, string strFrequencies)
        {
            string strError = "";
            if (strFrequencies != "")
                strError = SetNetworkParameter(strCallsign, "AllowFreq", strFrequencies);
            else
                DeleteNetworkParameter(strCallsign, "AllowFreq");
            return strError;
        }

        public string RegisterExcludedFrequencies(string strCallsign, string strFrequencies)
        {
            string strError = "";
            if (strFrequencies != "")
                strError = SetNetworkParameter(strCallsign, "ExFreq", strFrequencies);
            else
                DeleteNetworkParameter(strCallsign, "ExFreq");
            return strError;
        }

        public string RegisterP3Frequencies(string strCallsign, string strFrequencies)
        {
            string strError = "";
            if (strFrequencies != "")
                strError = SetNetworkParameter(strCallsign, "P3Freq", strFrequencies);
            else
                DeleteNetworkParameter(strCallsign, "P3Freq");
            return strError;
        }

        public string RegisterExcludedRMS(string strCallsign, string strRMS)
        {
            string strError = "";
            if (strRMS != "")
                strError = SetNetworkParameter(strCallsign, "ExRMS", strRMS);
            else
                DeleteNetworkParameter(strCallsign, "ExRMS");
            return strError;
        }
        
        /// <summary>
        /// Parameters are keyed by (Callsign, Param), so the list holds at most one row.
        /// </summary>
        public List<ParamRecord> GetNetworkParameter(string strCallsign, string strParam)
        {
            List<ParamRecord> lstParams = new List<ParamRecord>();

            var selectQuery = @"SELECT * FROM RadioNetworkParams WHERE (Callsign=@p0 AND Param=@p1);";
            var cmd = CreateParamCommand(selectQuery, strCallsign, strParam);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                ParamRecord objParam = new ParamRecord();
                objParam.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                objParam.Callsign = (string)rdr["Callsign"];
                objParam.Param = (string)rdr["Param"];
                objParam.Value = (string)rdr["Value"];
                lstParams.Add(objParam);
            }
            return lstParams;
        }

        /// <summary>
        /// Returns one row per callsign holding the parameter; GetNetworkPendingNotifications
        /// builds its list from this.
        /// </summary>
        public List<ParamRecord> GetNetworkParameterAllCallsigns(string strParam)
        {
            List<ParamRecord> lstParams = new List<ParamRecord>();

            var selectQuery = @"SELECT * FROM RadioNetworkParams WHERE (Param=@p0);";
            var cmd = CreateParamCommand(selectQuery, strParam);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                ParamRecord objParam = new ParamRecord();
                objParam.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                objParam.Callsign = (string)rdr["Callsign"];
                objParam.Param = (string)rdr["Param"];
                objParam.Value = (string)rdr["Value"];
                lstParams.Add(objParam);
            }
            return lstParams;
        }

        public List<ParamRecord> GetNetworkParametersForCallsign(string strCallsign)
        {
            List<ParamRecord> lstParams = new List<ParamRecord>();

            var selectQuery = @"SELECT * FROM RadioNetworkParams WHERE (Callsign=@p0);";
            var cmd = CreateParamCommand(selectQuery, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                ParamRecord objParam = new ParamRecord();
                objParam.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                objParam.Callsign = (string)rdr["Callsign"];
                objParam.Param = (string)rdr["Param"];
                objParam.Value = (string)rdr["Value"];
                lstParams.Add(objParam);
            }
            return lstParams;
        }

        /// <summary>
        /// Reads every parameter row. A row whose cast fails, such as one with a NULL Value, is
        /// logged and skipped. An error from the reader itself ends the loop and returns the rows
        /// read so far.
        /// </summary>
        public List<ParamRecord> GetAllNetworkParameters()
        {
            List<ParamRecord> lstParams = new List<ParamRecord>();

            var selectQuery = @"SELECT * FROM RadioNetworkParams;";
            var cmd = new SQLiteCommand(selectQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    try
                    {
                        ParamRecord objParam = new ParamRecord();
                        string x = (string)rdr["Timestamp"];
                        objParam.Timestamp = ParseNetTime((string)rdr["Timestamp"]);
                        objParam.Callsign = (string)rdr["Callsign"];
                        objParam.Param = (string)rdr["Param"];
                        objParam.Value = (string)rdr["Value"];
                        lstParams.Add(objParam);
                    }
                    catch (Exception ex)
                    {
                        DbException(ex, "GetAllNetworkParameters1");
                        string m = ex.Message;
                    }
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "GetAllNetworkParameters2");
                string m = ex.Message;
            }
            return lstParams;
        }

        /// <summary>
        /// Deletes all parameters of one callsign, recording the statement in the current batch
        /// first.
        /// </summary>
        public string DelateAllNetworkParameters(string strCallsign)
        {
            string strSQL = @"DELETE FROM RadioNetworkParams WHERE (Callsign='" + strCallsign + "');";

            // Save this statement to the transactions table
            RecordTransaction(strSQL);

            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            int rows = cmd.ExecuteNonQuery();
            if (rows < 0)
                return "Received -1 from ExecuteNonQuery";

            return "";
        }

        #endregion


        #region Post office server

        /// <summary>
        /// Returns the station's Attributes text, or an empty string when the station is not
        /// listed.
        /// </summary>
        public string PoSyncGetStation(string strCallsign)
        {
            string strAttributes = "";

            lock (objPoSyncDbLock)
            {
                string strQuery = @"SELECT * FROM PoSyncServers WHERE Callsign=@p0;";
                SQLiteCommand cmd = CreateParamCommand(strQuery, strCallsign);
                SQLiteDataReader rdr = cmd.ExecuteReader();
                if (rdr.Read())
                {
                    strAttributes = (string)rdr["Attributes"];
                }
                rdr.Close();

                cmd = null;
            }

            return strAttributes;
        }

        /// <summary>
        /// Returns an empty list when no connection is open; read errors are logged, and the rows
        /// read so far are returned.
        /// </summary>
        public List<string> PoSyncGetAllStations()
        {
            List<string> lstStations = new List<string>();

            if (objSQLconnection == null)
                return lstStations;

            string strQuery = @"SELECT Attributes FROM PoSyncServers;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    while (rdr.Read())
                    {
                        string strAttributes = (string)rdr["Attributes"];
                        lstStations.Add(strAttributes);
                    }
                    rdr.Close();
                }
                catch (Exception ex)
                {
                    DbException(ex, "PoSyncGetAllStations");
                }

                cmd = null;
            }

            return lstStations;
        }

        /// <summary>
        /// Stores the time in 14-digit form; DateTime.MinValue becomes fourteen zeros.
        /// </summary>
        public void UpdateLastIncoming(string strCallsign, DateTime dttLastIncoming)
        {
            string strSQL = "UPDATE PoSyncServers SET LastIncoming='" + FormatNetTime(dttLastIncoming) + "' WHERE Callsign=@p0;";
            ExecuteParamNonQuery(strSQL, strCallsign);
        }

        // Return statistics about a POSTOFFICE server, or null if it is not in the database
        public PoSyncStats PoSyncGetStats(string strCallsign)
        {
            // Timestamps are parsed with blnDefaultCurrent false, so a stored run of zeros comes
            // back as DateTime.MinValue rather than now. The pending count is read inside the same
            // lock, from the station's Pending_ table. Returns null when the station is not in the
            // database.
            PoSyncStats objStats = null;

            string strQuery = @"SELECT * FROM PoSyncServers WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strCallsign);
            lock (objPoSyncDbLock)
            {
                SQLiteDataReader rdr = cmd.ExecuteReader();
                if (rdr.Read())
                {
                    objStats = new PoSyncStats();
                    objStats.intNumTries = (long)rdr["NumTries"];
                    objStats.dttLastSuccess = ParseNetTime((string)rdr["LastSuccess"], false);
                    objStats.dttLastTry = ParseNetTime((string)rdr["LastTry"], false);
                    objStats.dttLastIncoming = ParseNetTime((string)rdr["LastIncoming"], false);
                }

                rdr.Close();
                cmd = null;

                if (objStats != null)
                    objStats.intNumPending = PoSyncCountPendingRecords(strCallsign);
            }
            return objStats;
        }

        // Count the number of rows in the Pending file
        public long PoSyncCountPendingRecords(string strCallsign)
        {
            // An empty callsign counts the shared input queue, and any other counts Pending_ plus
            // the callsign, such as Pending_N0CALL. SQLite accepts the single-quoted name as a
            // table name. A missing table is logged and counted as 0.
            string strTable;
            if (strCallsign == "")      // Count table of incoming messages
                strTable = "PoSyncInputQueue";
            else
                strTable = "Pending_" + strCallsign;        // Count table of messages waiting to be sent out

            long intPending = 0;
            string strQuery = @"SELECT Count(*) FROM '" + strTable + "';";
            try
            {
                SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
                SQLiteDataReader rdr = cmd.ExecuteReader();
                if (rdr.Read())
                {
                    intPending = (long)rdr[0];
                }
                rdr.Close();
                cmd = null;
            }
            catch (Exception ex)
            {
                DbException(ex, "PoSyncCountPendingRecords");
            }
            return intPending;
        }


        // --- PostOffice server processes ---

        // Record that a sent message has been seen by a specific RMS gateway
        public bool PoSyncReachedRMS(string strMessageId, string strRMS, string strMPS)
        {
            // The key is the message ID and the RMS joined by '_', for example ABC_N0CALL. The
            // existence check and the insert sit in one lock, so threads sharing this object
            // cannot both insert the same key. Returns true when the row already exists.
            bool blnReturn = true;

            string strSQL;
            string strRow = strMessageId + "_" + strRMS;
            lock (objPoSyncDbLock)
            {
                if (!ExistsQuery("SELECT MessageId_RMS FROM PoSyncReachedRMS WHERE MessageId_RMS=@p0", strRow))
                {
                    strSQL = "INSERT INTO PoSyncReachedRMS (MessageId_RMS,Timestamp,MessageId,RMS,MPS) VALUES (@p0,'" + CurrentNetTime() + "',@p1,@p2,@p3);";
                    blnReturn = ExecuteParamNonQuery(strSQL, strRow, strMessageId, strRMS, strMPS);
                }
            }
            return blnReturn;
        }

        // Check if strMessageID has been seen by strRMS
        public bool PoSyncCheckReachedRMS(string strMessageId, string strRMS)
        {
            // Builds the same composite key as PoSyncReachedRMS, so the two have to stay in step.
            string strRow = strMessageId + "_" + strRMS;
            if (ExistsQuery("SELECT MessageId_RMS FROM PoSyncReachedRMS WHERE MessageId_RMS=@p0", strRow))
                return true;
            return false;
        }

        // Add one postoffice station to our list
        public string PoSyncAddStation(string strCallsign, bool blnEnabled, string strAttributes)
        {
            // Does the station already exist inn the table?
            if (ExistsQuery("SELECT Callsign FROM PoSyncServers WHERE Callsign=@p0", strCallsign))
                return "Specified post office node is already in the database: " + strCallsign;

            // The existence check runs before the lock, and the insert and table creation run
            // inside it. A new row starts with Enabled set from blnEnabled, zero tries and
            // all-zero timestamps. Then Pending_ and Sent_ tables named after the callsign are
            // created, such as Pending_N0CALL with index Pending_N0CALL_idx. If a table step
            // fails, the server row stays inserted.
            lock (objPoSyncDbLock)
            {
                bool blnOk = ExecuteParamNonQuery("INSERT INTO PoSyncServers (Callsign,Enabled,CMSgateway,HFgateway,NumTries,LastTry,LastSuccess,Attributes) VALUES (@p0,'"
                    + (blnEnabled ? "1" : "0") + "','0','0','0','00000000000000','00000000000000',@p1);", strCallsign, strAttributes);
                if (!blnOk)
                    return "Error return on database insert of new server";

                // Create table to keep list for pending messages for this POSTOFFICE
                string strTable = "Pending_" + strCallsign;
                // The two statements are separated by \n because ExecuteSQLCommands runs one line
                // as one statement.
                string strSQL = "CREATE TABLE IF NOT EXISTS '" + strTable + "' (TransactionNumber INTEGER PRIMARY KEY, TransactionID TEXT NOT NULL, Timestamp TEXT, Xml TEXT, MimeLength INTEGER DEFAULT 0, MIME BLOB);\n" +
                                "CREATE INDEX IF NOT EXISTS '" + strTable + "_idx' ON '" + strTable + "' (TransactionID);\n";
                blnOk = ExecuteSQLCommands(strSQL);
                if (!blnOk)
                    return "Error while creating database table to store pending messages for post office server";

                // Create table to keep list for messages sent to this POSTOFFICE
                strTable = "Sent_" + strCallsign;
                strSQL = "CREATE TABLE IF NOT EXISTS '" + strTable + "' (TransactionID TEXT PRIMARY KEY, Timestamp TEXT);\n" +
                                "CREATE INDEX IF NOT EXISTS '" + strTable + "_idx' ON '" + strTable + "' (Timestamp);\n";
                blnOk = ExecuteSQLCommands(strSQL);
                if (!blnOk)
                    return "Error while creating database table to store record of transactions for post office server.";
            }

            return "";
        }

        // Update or replace defintion of one station
        public string PoSyncUpdateStation(string strCallsign, bool blnEnabled, string strAttributes)
        {
            // Only Enabled and Attributes change; NumTries and the timestamps are kept.
            if (!ExistsQuery("SELECT Callsign FROM PoSyncServers WHERE Callsign=@p0", strCallsign))
                return "Post office server not in database: " + strCallsign;

            lock (objPoSyncDbLock)
            {
                bool blnOk = ExecuteParamNonQuery("UPDATE PoSyncServers SET Enabled='" + (blnEnabled ? "1" : "0") + "',Attributes=@p0 WHERE Callsign=@p1;", strAttributes, strCallsign);
                if (!blnOk)
                    return "Error on database UPDATE of PoSyncServers table";
            }

            return "";
        }

        /// <summary>
        /// Drops each index and table with IF EXISTS, so a station without tables still succeeds,
        /// then deletes its server row; the result of that delete is not checked.
        /// </summary>
        public bool PoSyncRemoveStation(string strCallsign)
        {
            lock (objPoSyncDbLock)
            {
                string strTable = "Pending_" + strCallsign;
                string strSQL = "DROP INDEX IF EXISTS '" + strTable + "_idx';\n" +
                                "DROP TABLE IF EXISTS '" + strTable + "';\n";
                if (!ExecuteSQLCommands(strSQL))
                    return false;

                strTable = "Sent_" + strCallsign;
                strSQL = "DROP INDEX IF EXISTS '" + strTable + "_idx';\n" +
                                "DROP TABLE IF EXISTS '" + strTable + "';\n";
                if (!ExecuteSQLCommands(strSQL))
                    return false;

                ExecuteParamNonQuery("DELETE FROM PoSyncServers WHERE Callsign=@p0", strCallsign);
            }
            return true;
        }
        
        
        // --- Post office and POSTOFFICE server processes table handling ---
       
        // Queue a transaction for future sending to another RadioGateway POSTOFFICE (strCallsign)
        public bool QueueOutgoingTransaction(string strCallsign, string strTransactionID, string strXml, byte[] bytMIME)
        {
            // A transaction already listed for this station in either Sent_ or Pending_ is
            // reported as queued without writing anything, so repeated calls with one ID add a
            // single row.
            if (PoSyncKnownTransaction(strCallsign, strTransactionID))
                return true;

            lock (objPoSyncDbLock)
            {
                long intMimeLength = 0;
                if (bytMIME != null)
                    intMimeLength = bytMIME.Length;

                // The counter is shared by every queue, so the numbers in one table have gaps but
                // still follow arrival order.
                long intTransactionNumber = GetNextTransactionNumber();         // Get sequence number to store with transaction to allow us to process entries in order received
                string strTable = "Pending_" + strCallsign;

                string strSQL = "INSERT INTO '" + strTable + "' (TransactionNumber,TransactionID,Timestamp,Xml,MimeLength,MIME) VALUES (@TransactionNumber,@TransactionID,@Timestamp,@Xml,@MimeLength,@MIME);";
                var cmd = objSQLconnection.CreateCommand();
                cmd.CommandText = strSQL;
                cmd.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
                cmd.Parameters.AddWithValue("@TransactionID", strTransactionID);
                cmd.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
                cmd.Parameters.AddWithValue("@Xml", strXml);
                cmd.Parameters.AddWithValue("@MimeLength", intMimeLength);
                cmd.Parameters.AddWithValue("@MIME", bytMIME);
                long intLine = -1;

                try
                {
                    intLine = cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex, "QueueOutgoingTransaction");
                    string strEx = ex.Message;
                    intLine = 0;
                }
                // A successful insert reports one row. Zero rows or an exception gives false
                // before anything is written to Sent_.
                if (intLine < 1)
                    return false;

                // The Sent_ row is written when the transaction is queued, not when it is
                // delivered. PoSyncKnownTransaction checks it, so the ID stays known after its
                // Pending_ row is deleted, until ExpireServerEntries drops it after five days.
                if (!PoSyncSentTransaction(strCallsign, strTransactionID))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Missing tables make ExistsQuery log and return false, so an unknown station reads as not
        /// knowing the ID.
        /// </summary>
        public bool PoSyncKnownTransaction(string strCallsign, string strTransactionID)
        {
            string strSQL = "Sent_" + strCallsign;
            if (ExistsQuery("SELECT TransactionID FROM '" + strSQL + "' WHERE TransactionID=@p0;", strTransactionID))
                return true;

            strSQL = "Pending_" + strCallsign;
            if (ExistsQuery("SELECT TransactionID FROM '" + strSQL + "' WHERE TransactionID=@p0;", strTransactionID))
                return true;

            return false;
        }

        public bool PoSyncSentTransaction(string strCallsign, string strTransactionID)
        {
            string strTable = "Sent_" + strCallsign;
            string strSQL = "INSERT INTO '" + strTable + "' (TransactionID,Timestamp) VALUES (@p0,'" + CurrentNetTime() + "');";
            if (!ExecuteParamNonQuery(strSQL, strTransactionID))
                return false;

            return true;
        }

        /// <summary>
        /// Resets the retry state after a good exchange: NumTries goes to 0, LastTry to zeros, and
        /// LastSuccess to the local clock read through DateTime.Now.
        /// </summary>
        public void PoSyncSuccess(string strCallsign)
        {
            string strTimestamp = FormatNetTime(System.DateTime.Now);
            ExecuteParamNonQuery("UPDATE PoSyncServers SET NumTries=0,LastSuccess='" + strTimestamp + "',LastTry='00000000000000' WHERE Callsign=@p0;", strCallsign);
        }

        // Bump tries count by one
        public void PoSyncFailed(string strCallsign)
        {
            // Adds one to NumTries inside SQL and stamps LastTry with the local clock; LastSuccess
            // is left unchanged.
            string strTimestamp = FormatNetTime(System.DateTime.Now);
            ExecuteParamNonQuery("UPDATE PoSyncServers SET NumTries=NumTries+1,LastTry='" + strTimestamp + "' WHERE Callsign=@p0;", strCallsign);
        }

        // Test the database.
        public bool Test()
        {
            // Compute next transaction sequence number
            long intTransactionNumber = GetNextTransactionNumber();
            // Inserts one row into PoSyncInputQueue whose Xml holds single quotes, double quotes
            // and a doubled quote, showing that bound parameters store them unchanged; true when a
            // row was written. The test row uses up the transaction number taken above and stays
            // in the queue until ExpireOurEntries removes it.
            string strTransactionID = "Test_" + intTransactionNumber;
            string strReceivedFrom = "TestRouting";
            string strXml = "one ' two \" three ''";

            // Create command
            var cmd = objSQLconnection.CreateCommand();
            cmd.CommandText = "INSERT INTO PoSyncInputQueue (TransactionNumber, TransactionID, ReceivedFrom, Timestamp, Xml) VALUES (@TransactionNumber,@TransactionID,@ReceivedFrom,@Timestamp,@Xml);";
            cmd.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
            cmd.Parameters.AddWithValue("@TransactionID", strTransactionID);
            cmd.Parameters.AddWithValue("@ReceivedFrom", strReceivedFrom);
            cmd.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
            cmd.Parameters.AddWithValue("@Xml", strXml);
            long intRows = -1;
            try
            {
                intRows = cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                DbException(ex);
                string m = ex.Message;
            }
            if (intRows > 0)
                return true;

            return false;
        }

        /// <summary>
        /// PoSyncProcessed, not the queue, decides whether an ID is new, so an ID is refused even
        /// after its queue row is deleted, until ExpireOurEntries removes it after five days. For a
        /// new ID, the queue row is inserted under the lock and the ID is then recorded as
        /// processed; the result of that second insert is not checked.
        /// </summary>
        public bool PoSyncQueueIncomingTransaction(string strReceivedFrom, string strTransactionID, string strIpAddress, string strXml, byte[] bytMIME)
        {
            // Do we already know about this transaction?
            if (PoSyncCheckProcessedTransaction(strTransactionID))
                return true;

            lock (objPoSyncDbLock)
            {
                // Compute next transaction sequence number
                long intTransactionNumber = GetNextTransactionNumber();
                long intMimeLength = 0;
                if (bytMIME != null)
                    intMimeLength = bytMIME.Length;

                var cmd = objSQLconnection.CreateCommand();
                cmd.CommandText = "INSERT INTO PoSyncInputQueue (TransactionNumber, TransactionID, ReceivedFrom, IPaddress, Timestamp, Xml, MimeLength, MIME) VALUES (@TransactionNumber,@TransactionID,@ReceivedFrom,@IPaddress,@Timestamp,@Xml,@MimeLength,@MIME);";
                cmd.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
                cmd.Parameters.AddWithValue("@TransactionID", strTransactionID);
                cmd.Parameters.AddWithValue("@ReceivedFrom", strReceivedFrom);
                cmd.Parameters.AddWithValue("@IPaddress", strIpAddress);
                cmd.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
                cmd.Parameters.AddWithValue("@Xml", strXml);
                cmd.Parameters.AddWithValue("@MimeLength", intMimeLength);
                cmd.Parameters.AddWithValue("@MIME", bytMIME);
                long intLine = -1;
                try
                {
                    intLine = cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex, "PoSyncQueueIncomingTransaction");
                    string m = ex.Message;
                    intLine = 0;
                }
                if (intLine < 1)
                    return false;

                // Put this transaction id in the list of transactions we have processed
                string strSQL = "INSERT INTO PoSyncProcessed (TransactionID, Timestamp) VALUES (@p0,'" + CurrentNetTime() + "');";
                ExecuteParamNonQuery(strSQL, strTransactionID);
            }
            return true;
        }

        /// <summary>
        /// True when the ID is in PoSyncProcessed; query errors also read as false.
        /// </summary>
        public bool PoSyncCheckProcessedTransaction(string strTransactionID)
        {
            // Does the transaction exist in the table?
            if (ExistsQuery("SELECT TransactionID FROM PoSyncProcessed WHERE TransactionID=@p0;", strTransactionID))
                return true;

            return false;
        }

        /// <summary>
        /// Ordered by TransactionNumber, which GetNextTransactionNumber hands out in increasing
        /// order, so IDs come back in arrival order.
        /// </summary>
        public List<string> GetPendingIncomingTransactions()
        {
            List<string> lstTransactions = new List<string>();

            string strQuery = @"SELECT TransactionID FROM PoSyncInputQueue ORDER BY TransactionNumber;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    while (rdr.Read())
                    {
                        string strTransactionID = (string)rdr["TransactionID"];
                        lstTransactions.Add(strTransactionID);
                    }
                    rdr.Close();

                    cmd = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetPendingIncomingTransactions");
                }
            }

            return lstTransactions;
        }

        // Return a list of pending transactions waiting to be sent out to other Radio Gateways (POSTOFFICE nodes)
        public List<string> GetPendingOutgoingTransactions(string strCallsign)
        {
            // Uses the same ordering on the station's Pending_ table; a missing table is logged
            // and gives an empty list.
            List<string> lstTransactions = new List<string>();

            string strTable = "Pending_" + strCallsign;
            string strQuery = @"SELECT TransactionID FROM '" + strTable + "' ORDER BY TransactionNumber;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    while (rdr.Read())
                    {
                        string strTransactionID = (string)rdr["TransactionID"];
                        lstTransactions.Add(strTransactionID);
                    }
                    rdr.Close();
                    cmd = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetPendingOutgoingTransactions");
                }
            }

            return lstTransactions;
        }

        /// <summary>
        /// An empty callsign reads the shared input queue, and any other the station's Pending_
        /// table. Returns null when the ID is absent or the read fails.
        /// </summary>
        public string GetTransactionXml(string strCallsign, string strTransactionID)
        {
            string strXml = null;
            string strTable;

            if (strCallsign == "")          // Get table of incoming messages
                strTable = "PoSyncInputQueue";
            else
                strTable = "Pending_" + strCallsign;        // Pending messages table

            string strQuery = @"SELECT Xml FROM '" + strTable + "' WHERE TransactionID=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strTransactionID);
            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    if (rdr.Read())
                    {
                        strXml = (string)rdr["Xml"];
                    }
                    rdr.Close();

                    cmd = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetTransactionXml");
                    strXml = null;
                }
            }
            return strXml;
        }

        /// <summary>
        /// Returns the blob only when MimeLength is non-zero, so a transaction queued without MIME,
        /// stored with length 0, returns null.
        /// </summary>
        public byte[] GetTransactionMIME(string strCallsign, string strTransactionID)
        {
            byte[] objMIME = null;
            string strTable;

            if (strCallsign == "")          // Get table of incoming messages
                strTable = "PoSyncInputQueue";
            else
                strTable = "Pending_" + strCallsign;        // Pending messages table

            string strQuery = @"SELECT MimeLength,MIME FROM '" + strTable + "' WHERE TransactionID=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strTransactionID);
            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    if (rdr.Read())
                    {
                        long intMimeLength = (long)rdr["MimeLength"];
                        if (intMimeLength != 0)
                            objMIME = (byte[])rdr["MIME"];
                    }
                    rdr.Close();

                    cmd = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetTransactionMIME");
                    objMIME = null;
                }
            }
            return objMIME;
        }

        /// <summary>
        /// Returns the sender stored with an incoming transaction, or an empty string when the ID
        /// is absent or the read fails.
        /// </summary>
        public string GetReceivedFrom(string strTransactionID)
        {
            string strReceivedFrom = "";

            string strQuery = @"SELECT ReceivedFrom FROM PoSyncInputQueue WHERE TransactionID=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strTransactionID);
            lock (objPoSyncDbLock)
            {
                try
                {
                    SQLiteDataReader rdr = cmd.ExecuteReader();
                    if (rdr.Read())
                    {
                        strReceivedFrom = (string)rdr["ReceivedFrom"];
                    }
                    rdr.Close();

                    cmd = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetReceivedFrom");
                    strReceivedFrom = "";
                }
            }
            return strReceivedFrom;
        }

        /// <summary>
        /// An empty callsign selects the input queue. The result is true whenever the statement
        /// runs, including when no row matched.
        /// </summary>
        public bool DeleteTransaction(string strCallsign, string strTransactionID)
        {
            bool blnReturn = true;
            string strTable;

            if (strCallsign == "")          // Get table of incoming messages
                strTable = "PoSyncInputQueue";
            else
                strTable = "Pending_" + strCallsign;       // Delete from Pending messages table

            string strQuery = @"DELETE FROM '" + strTable + "' WHERE TransactionID=@p0;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            lock (objPoSyncDbLock)
            {
                try
                {
                    blnReturn = ExecuteParamNonQuery(strQuery, strTransactionID);
                }
                catch (Exception ex)
                {
                    DbException(ex, "DeleteTransaction");
                    blnReturn = false;
                }
            }
            return blnReturn;
        }

        /// <summary>
        /// Empties the station's whole Pending_ table and resets NumTries and LastTry; LastSuccess
        /// and the Sent_ history are kept.
        /// </summary>
        public void DeletePendingMessages(string strCallsign)
        {
            string strTable = "Pending_" + strCallsign;
            string strSQL=@"DELETE FROM '" + strTable + "';";
            ExecuteNonQuery(strSQL);

            // Reset retry time and count
            string strTimestamp = FormatNetTime(System.DateTime.Now);
            ExecuteParamNonQuery("UPDATE PoSyncServers SET NumTries=0,LastTry='00000000000000' WHERE Callsign=@p0;", strCallsign);
        }

        /// <summary>
        /// A single-row PoSync table holds the next number. With no row, 1 is returned and a row
        /// holding 2 is inserted; otherwise the stored value is returned and one more is written
        /// back, so a stored 7 is returned and 8 is stored. Reading and updating are separate
        /// statements, so callers needing unique numbers across threads hold objPoSyncDbLock, as
        /// the queue methods do.
        /// </summary>
        public long GetNextTransactionNumber()
        {
            long intNextNumber;

            string strSQL = "SELECT NextTransactionNumber FROM PoSync;";
            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            var rdr = cmd.ExecuteReader();
            if (rdr.HasRows)
            {
                rdr.Read();
                intNextNumber = (long)rdr["NextTransactionNumber"];
                rdr.Close();
                cmd = null;
                ExecuteNonQuery("UPDATE PoSync SET NextTransactionNumber=" + (intNextNumber+1) + ";");
            }
            else
            {
                intNextNumber = 1;
                ExecuteNonQuery("INSERT INTO PoSync (NextTransactionNumber,Attributes) VALUES (2, '');");
            }

            return intNextNumber;
        }


        /// <summary>
        /// The cutoff is five days before now in 14-digit UTC form, compared as a string. Removing
        /// PoSyncProcessed rows lets PoSyncQueueIncomingTransaction accept those IDs again.
        /// </summary>
        public void ExpireOurEntries()
        {
            string strExpiration = FormatNetTime(DateTime.UtcNow.AddDays(-5));

            lock (objPoSyncDbLock)
            {
                // Expire transaction history table entries
                ExecuteNonQuery("DELETE FROM PoSyncProcessed WHERE Timestamp < '" + strExpiration + "';");

                // Expire local input queue entries
                ExecuteNonQuery("DELETE FROM PoSyncInputQueue WHERE Timestamp < '" + strExpiration + "';");

                // Expire PoSyncReachedRMS entries before strExpiration
                ExecuteNonQuery("DELETE FROM PoSyncReachedRMS WHERE Timestamp < '" + strExpiration + "';");
            }
        }

        /// <summary>
        /// Applies the same five-day cutoff to the station's Sent_ and Pending_ tables; once a
        /// Sent_ row is gone, PoSyncKnownTransaction no longer recognises that ID.
        /// </summary>
        public void ExpireServerEntries(string strCallsign)
        {
            string strExpiration = FormatNetTime(DateTime.UtcNow.AddDays(-5));

            lock (objPoSyncDbLock)
            {
                // Expire a remote server's transaction history
                string strTable = "Sent_" + strCallsign;
                ExecuteNonQuery("DELETE FROM '" + strTable + "' WHERE Timestamp < '" + strExpiration + "';");

                // Expire a remote server's pending queue
                strTable = "Pending_" + strCallsign;
                ExecuteNonQuery("DELETE FROM '" + strTable + "' WHERE Timestamp < '" + strExpiration + "';");
            }
        }

        /// <summary>
        /// Runs the caller's SQL as given; every row it returns must have a text Json column.
        /// </summary>
        public List<string> GetAllJson(string strSql)
        {
            List<string> lstJsonEntries = new List<string>();

            var cmd = new SQLiteCommand(strSql, objSQLconnection);
            lock (objPoSyncDbLock)
            {
                SQLiteDataReader rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    string strJson = (string)rdr["Json"];
                    lstJsonEntries.Add(strJson);
                }
                rdr.Close();

                cmd = null;
            }
            return lstJsonEntries;
        }

        /// <summary>
        /// Returns every LocalUser value in RelayLocalUsers, under the objPoSyncDbLock lock.
        /// </summary>
        public List<string> RelayGetAllLocalUsers()
        {
            List<string> lstJsonEntries = new List<string>();

            string strSQL = @"SELECT LocalUser FROM RelayLocalUsers;";

            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            lock (objPoSyncDbLock)
            {
                SQLiteDataReader rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    string strLocalUser = (string)rdr["LocalUser"];
                    lstJsonEntries.Add(strLocalUser);
                }
                rdr.Close();

                cmd = null;
            }
            return lstJsonEntries;
        }

        public List<string> RelayGetDestinations(string strMessageId="", string strDestination="")
        {
            List<string> lstJsonEntries = new List<string>();
            string strSQL;

            if (strMessageId == null || strMessageId == "")
            {
                if (strDestination == null || strDestination == "")
                    strSQL = @"SELECT Json FROM RelayDestinations;";
                else
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE Destination=@p1;";
            }
            else
            {
                if (strDestination != null && strDestination != "")
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE MessageId=@p0 AND Destination=@p1;";
                else
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE MessageId=@p0;";
            }

            var cmd = CreateParamCommand(strSQL, strMessageId, strDestination);
            lock (objPoSyncDbLock)
            {
                SQLiteDataReader rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    string strJson = (string)rdr["Json"];
                    lstJsonEntries.Add(strJson);
                }
                rdr.Close();

                cmd = null;
            }
            return lstJsonEntries;
        }

        /// <summary>
        /// Uses the same selection as RelayGetDestinations, limited to rows whose ForwardedTo is
        /// NULL or empty.
        /// </summary>
        public List<string> RelayGetDestinationsNotForwarded(string strMessageId = "", string strDestination = "")
        {
            List<string> lstJsonEntries = new List<string>();
            string strSQL;

            if (strDestination != null && strDestination != "")
                strSQL = (strMessageId == null || strMessageId == "") ? @"SELECT Json FROM RelayDestinations WHERE (ForwardedTo IS NULL OR ForwardedTo='') AND Destination=@p1;" : @"SELECT Json FROM RelayDestinations WHERE (ForwardedTo IS NULL OR ForwardedTo='') AND MessageId=@p0 AND Destination=@p1;";
            else
            {
                if (strMessageId == null || strMessageId == "")
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE ForwardedTo IS NULL OR ForwardedTo='';";
                else
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE (ForwardedTo IS NULL OR ForwardedTo='') AND MessageId=@p0;";
            }

            var cmd = CreateParamCommand(strSQL, strMessageId, strDestination);
            lock (objPoSyncDbLock)
            {
                SQLiteDataReader rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    string strJson = (string)rdr["Json"];
                    lstJsonEntries.Add(strJson);
                }
                rdr.Close();

                cmd = null;
            }
            return lstJsonEntries;
        }

        /// <summary>
        /// Returns the first stored JSON for the group callsign, or an empty string when there is
        /// none.
        /// </summary>
        public string GroupAddressFind(string strGroupCallsign)
        {
            // Find one group address in our database
            string strSQL = @"SELECT Json FROM RelayGroupAddresses WHERE GroupCallsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strGroupCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "GroupAddressFind");
            }
            return strReturn;
        }

        /// <summary>
        /// Read errors are logged, and the JSON strings read so far are returned.
        /// </summary>
        public List<string> GroupAddressGetAll()
        {
            // Return all group addresses in our database
            List<string> lstGroups=new List<string>();
            string strSQL = @"SELECT Json FROM RelayGroupAddresses;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstGroups.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "GroupAddressGetAll");
            }
            return lstGroups;
        }

        /// <summary>
        /// strTable goes into the SQL unquoted and unbound, so it must name an existing table with
        /// a Json column.
        /// </summary>
        public List<string> GetJsonList(string strTable)
        {
            List<string> lstJson = new List<string>();
            string strSQL = @"SELECT Json FROM " + strTable + ";";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstJson.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "GetJsonList " + strTable);
            }
            return lstJson;
        }

        /// <summary>
        /// Normalises before the lookup, so n0call-10 with surrounding blanks becomes N0CALL. An
        /// input of blanks returns an empty string without querying.
        /// </summary>
        public string PasswordFind(string strCallsign)
        {
            strCallsign = strCallsign.Trim().ToUpper();
            if (strCallsign == "")
                return "";

            // We keep base callsigns in our password table
            strCallsign = BaseCallsign(strCallsign);

            string strSQL = @"SELECT Json FROM RelayPasswords WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "PasswordFind " + strCallsign);
            }
            return strReturn;
        }

        public List<string> PasswordGetAll()
        {
            // Return all passwords in our database
            List<string> lstGroups = new List<string>();
            string strSQL = @"SELECT Json FROM RelayPasswords;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstGroups.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "PasswordGetAll");
            }
            return lstGroups;
        }

        /// <summary>
        /// All deletes share one transaction committed after the loop; each failing delete is
        /// logged and skipped. A null list entry is bound as an empty string.
        /// </summary>
        public void PasswordDeleteList(List<string> lstCallsigns)
        {
            int intErrors = 0;

            using (SQLiteCommand cmd = new SQLiteCommand(objSQLconnection))
            using (var transaction = objSQLconnection.BeginTransaction())
            {
                foreach (var strCallsign in lstCallsigns)
                {
                    try
                    {
                        cmd.Parameters.Clear();
                        cmd.CommandText = @"DELETE FROM RelayPasswords WHERE Callsign=@Callsign;";
                        cmd.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        DbException(ex, "PasswordDeleteList");
                        string y = ex.Message;
                        intErrors++;
                    }
                }
                transaction.Commit();
            }
        }

        // Replace/update each entry from list lstPasswords.
        public void PasswordAddList(string strAction, List<string> lstPasswords)
        {
            // Each entry is callsign|json|timestamp; entries with fewer than three fields are
            // skipped, and fields past the third are ignored. The action REPLACE updates existing
            // rows only, adding none for unknown callsigns. Any other action becomes the statement
            // verb, so INSERT gives INSERT INTO and INSERT OR REPLACE gives an upsert. Everything
            // runs in one transaction committed after the loop.
            if (strAction == null)
            {
                EventsLog("PasswordAddList Action null");
                return;
            }
            if (lstPasswords==null)
            {
                EventsLog("PasswordAddList list of passwords null");
                return;
            }

            int intCount = 0;
            int intErrors = 0;
            string strCallsign = "";

            using (SQLiteCommand cmd = new SQLiteCommand(objSQLconnection))
            using (var transaction = objSQLconnection.BeginTransaction())
            {
                foreach (var str in lstPasswords)
                {
                    try
                    {
                        string[] strFields = str.Split('|');
                        if (strFields.Length >= 3)
                        {
                            strCallsign = strFields[0];
                            cmd.Parameters.Clear();
                            if (strAction == "REPLACE")
                                cmd.CommandText = "UPDATE RelayPasswords SET Json=@Json,Timestamp=@Timestamp WHERE Callsign=@Callsign;";
                            else
                                cmd.CommandText = strAction + " INTO RelayPasswords (Callsign, Json, Timestamp) VALUES (@Callsign,@Json,@Timestamp);";
                            cmd.Parameters.AddWithValue("@Callsign", strCallsign);
                            cmd.Parameters.AddWithValue("@Json", strFields[1]);
                            cmd.Parameters.AddWithValue("@Timestamp", strFields[2]);
                            cmd.ExecuteNonQuery();
                            intCount++;
                        }
                    }
                    catch (Exception ex)
                    {
                        string v = ex.Message;
                        // A UNIQUE violation, which a plain INSERT hits for a callsign already
                        // present, is counted but not logged; other errors are logged with the
                        // callsign.
                        if (!v.Contains("UNIQUE constraint failed"))
                            DbException(ex, "PasswordAddList " + strCallsign);
                        intErrors++;
                    }
                }
                transaction.Commit();
            }
        }


        /// <summary>
        /// Returns the row count, -1 when the count query gives no row, and -2 after an exception.
        /// </summary>
        public long PasswordCount()
        {
            long intCount = 0;
            string strSQL = @"SELECT Count(*) FROM RelayPasswords";
            try
            {
                var cmd = new SQLiteCommand(strSQL, objSQLconnection);
                var rdr = cmd.ExecuteReader();
                if (rdr.Read())
                    intCount = (long)rdr[0];
                else
                    intCount = -1;

                rdr.Close();
                cmd = null;
            }
            catch (Exception ex)
            {
                DbException(ex, "PasswordCount");
                intCount = -2;
            }
            return intCount;
        }

        /// <summary>
        /// Returns the first JSON stored for the message ID, or an empty string.
        /// </summary>
        public string RegisterGet(string strMessageId)
        {
            // Find one Register entry
            string strSQL = @"SELECT Json FROM RelayRegister WHERE MessageId=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strMessageId);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "RegisterGet");
            }
            return strReturn;
        }

        /// <summary>
        /// Collects the JSON of every register entry whose Sender column equals strSender exactly.
        /// </summary>
        public List<string> RegisterGetSender(string strSender)
        {
            // Return all entries in the register table contributed by strSender
            List<string> lstEntries = new List<string>();
            string strSQL = @"SELECT Json FROM RelayRegister WHERE Sender=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strSender);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstEntries.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "RegisterGetSender");
            }
            return lstEntries;
        }

        // Return all entries in the Register table for /RMS command
        public List<string> RegisterGetAll()
        {
            // Reads errors are logged, and the entries read so far are returned.
            List<string> lstEntries = new List<string>();
            string strSQL = @"SELECT Json FROM RelayRegister;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstEntries.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "RegisterGetAll");
            }
            return lstEntries;
        }

        // Return list of all Register entries older then strOldDate
        public List<string> RegisterGetOld(string strOldDate)
        {
            // strOldDate is compared as text, so it must use the same format as the stored
            // Timestamp values for the cutoff to order correctly.
            List<string> lstJson = new List<string>();
            string strSQL = @"SELECT Json FROM RelayRegister WHERE Timestamp < @p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strOldDate);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstJson.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "RegisterGetOld");
            }
            return lstJson;
        }

        // Return all entries in the Message Log table for /RMS command
        public List<string> TrafficLogGetAll()
        {
            // Returns the JSON of every RelayMessageLog row; read errors are logged and the rows
            // read so far returned.
            List<string> lstEntries = new List<string>();
            string strSQL = @"SELECT Json FROM RelayMessageLog;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstEntries.Add((string)rdr["Json"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "TrafficLogGetAll");
            }
            return lstEntries;
        }

        /// <summary>
        /// Get all relay events from the table and then delete the entries.
        /// </summary>
        /// <returns>List of RelayEventobjects</returns>
        public List<RelayEvent> RelayEventGetAll()
        {
            // Reads every event, then empties the table with the same command object once its
            // reader has been closed.
            List<RelayEvent> lstEntries = new List<RelayEvent>();
            string strSQL = @"SELECT ReportType,Json FROM RelayEvent;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    RelayEvent objE = new RelayEvent();
                    objE.ReportType=(string)rdr["ReportType"];
                    objE.Json=(string)rdr["Json"];
                    lstEntries.Add(objE);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "RelayEventGetAll");
            }

            // Delete the entries we just read
            rdr.Close();
            rdr=null;
            cmd.CommandText = @"DELETE FROM RelayEvent;";
            cmd.ExecuteNonQuery();

            return lstEntries;
        }

        /// <summary>
        /// Uses the same text comparison as RegisterGetOld, so strOldDate must match the stored
        /// Timestamp format.
        /// </summary>
        public List<string>MidsSeenGetOld(string strOldDate)
        {
            List<string> lstJson = new List<string>();
            string strSQL = @"SELECT MessageId FROM RelayMidsSeen WHERE Timestamp < @p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strOldDate);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstJson.Add((string)rdr["MessageId"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "MidsSeenGetOld");
            }
            return lstJson;
        }

        /// <summary>
        /// Returns only the message IDs from RelayPending.
        /// </summary>
        public List<string> PendingGetAll()
        {
            List<string> lstPendings = new List<string>();
            string strSQL = @"SELECT MessageId FROM RelayPending;";
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            try
            {
                while (rdr.Read())
                {
                    lstPendings.Add((string)rdr["MessageId"]);
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "PendingGetAll");
            }
            return lstPendings;
        }

        /// <summary>
        /// Returns the first JSON stored for the callsign in RelayEmailAuthorized, or an empty
        /// string.
        /// </summary>
        public string EmailAuthorzedFind(string strCallsign)
        {
            // Find one e-mail authorization in our database
            string strSQL = @"SELECT Json FROM RelayEmailAuthorized WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "EmailAuthorzedFind");
            }
            return strReturn;
        }

        /// <summary>
        /// strTable is put into the SQL as given, so it must have Callsign and Json columns.
        /// Returns the first match, or an empty string.
        /// </summary>
        public string JsonFindCallsign(string strTable, string strCallsign)
        {
            // Find one callsign entry in our database
            string strSQL = @"SELECT Json FROM " + strTable + " WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "JsonFindCallsign");
            }
            return strReturn;
        }

        #endregion

        #region Local database table methods

        // Get the list of pending notifications as a space seperated list of callsigns.
        public string GetNetworkPendingNotifications()
        {
            // Joins the callsigns that hold a PendingMessageNotification parameter with single
            // spaces, such as N0CALL TEST1, or returns an empty string when there are none.
            string strCallsignList = "";
            List<ParamRecord> lstCallsigns = GetNetworkParameterAllCallsigns("PendingMessageNotification");
            if (lstCallsigns != null && lstCallsigns.Count > 0)
            {
                foreach (ParamRecord par in lstCallsigns)
                {
                    if (strCallsignList != "")
                        strCallsignList += " ";
                    strCallsignList += par.Callsign;
                }
            }

            return strCallsignList;
        }

        #endregion

        #region CallHistory methods

        /// <summary>
        /// Rows with an empty Json string are left out of the list.
        /// </summary>
        public List<string> GetCallHistory()
        {
            List<string> lstJson = new List<string>();

            string strQuery = @"SELECT Json FROM CallHistory;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
            string strJson = (string)rdr["Json"];
                if (strJson != null && strJson != "")
                    lstJson.Add(strJson);
            }
            return lstJson;
        }

        // Find one callsign entry in our database
        public string CallHistoryFind(string strCallsign)
        {
            // Returns the stored JSON for the callsign, or an empty string when it has no row.
            string strSQL = @"SELECT Json FROM CallHistory WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            string strReturn = "";
            try
            {
                if (rdr.Read())
                {
                    strReturn = (string)rdr["Json"];
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "CallHistoryFind");
            }
            return strReturn;
        }

        // Store a callsign station status
        public bool CallHistoryStore(string Callsign, string Json)
        {
            // A null or empty callsign or JSON stores nothing and returns false. An existing
            // callsign has its JSON and timestamp updated; otherwise a row is inserted.
            if (Callsign == null || Callsign == "" || Json == null || Json == "")
                return false;

            bool blnReturn;
            if (ExistsQuery("SELECT Json FROM CallHistory WHERE Callsign=@p0", Callsign))
            {
                string strSQL = @"UPDATE CallHistory SET Json=@p1, Timestamp='" + CurrentNetTime() + "' WHERE Callsign=@p0;";
                blnReturn = ExecuteParamNonQuery(strSQL, Callsign, Json);
            }
            else
            {
                string strSQL = "INSERT INTO CallHistory (Callsign, Json, Timestamp) VALUES (@p0,@p1,'" + CurrentNetTime() + "');";
                blnReturn = ExecuteParamNonQuery(strSQL, Callsign, Json);
            }
            return blnReturn;
        }

        // Delete old entries
        public bool CallHistoryExpire(int MaxDaysOld = 40)
        {
            // Removes entries whose stored timestamp sorts before the cutoff. With the default of
            // 40, the cutoff is 40 days before the local clock's now, formatted in 14-digit form.
            DateTime DaysOld;
            DaysOld = System.DateTime.Now.AddDays(-MaxDaysOld);
            string strSQL = "DELETE FROM CallHistory WHERE Timestamp < '" + FormatNetTime(DaysOld) + "';";
            return ExecuteNonQuery(strSQL);
        }

        #endregion

        #region RMS server side Master RMS methods

        // Methods to add and remove RMS servers from the Master RMS list
        // blnEnabled != 0 if this server is allowed in the table

        public bool AddMasterRMS(string strCallsign, string strServiceCodes, bool blnEnabled = true)
        {
            // An empty callsign, or a service code list sharing nothing with the site codes, is
            // refused. An existing callsign returns true without changing its Enabled flag. A new
            // one is inserted with LastUpdate all zeros and LastTransactionID 0, so
            // MakeTransactionXML would send it every recorded transaction.
            if (strCallsign == null || strCallsign == "")
                return false;

            // Only allow changes for service codes that match ours
            if (!MatchServiceCodes(strServiceCodes))
                return false;

            string strEnabled = "1";
            if (!blnEnabled)
                strEnabled = "0";

            string strSQL = @"SELECT Callsign FROM RMSMaster WHERE Callsign=@p0";
            var cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            if (rdr.HasRows)
                return true;

            strSQL = @"INSERT INTO RMSMaster (Callsign,Enabled,LastUpdate,LastTransactionID) VALUES (@p0,'" + strEnabled + "','00000000000000','0');\n";
            cmd = CreateParamCommand(strSQL, strCallsign);
            int rows = cmd.ExecuteNonQuery();
            return (rows > 0);
        }

        /// <summary>
        /// Returns false when no row matched the callsign.
        /// </summary>
        public bool EnableMasterRMS(string strCallsign, bool blnEnabled = true)
        {
            string strEnabled = "1";
            if (!blnEnabled)
                strEnabled = "0";

            string strSQL = @"UPDATE RMSMaster SET Enabled='" + strEnabled + "' WHERE Callsign=@p0;\n";
            var cmd = CreateParamCommand(strSQL, strCallsign);
            int rows = cmd.ExecuteNonQuery();
            return (rows > 0);
        }

        // Get list of master RMS servers
        public List<MasterRMS> GetMasterRMSList()
        {
            // Enabled is stored as text, and only '1' counts as enabled. A LastUpdate of zeros
            // parses to DateTime.MinValue.
            string strEnabled;
            string strLastUpdate;

            List<MasterRMS> lstMasters = new List<MasterRMS>();
            string strSQL = @"SELECT Callsign,Enabled,LastUpdate FROM RMSMaster;";
            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                MasterRMS objRMS = new MasterRMS();
                objRMS.strCallsign = (string)rdr["Callsign"];
                strEnabled = (string)rdr["Enabled"];
                if (strEnabled == "1")
                    objRMS.blnEnabled = true;
                else
                    objRMS.blnEnabled = false;
                strLastUpdate = (string)rdr["LastUpdate"];
                objRMS.dttLastUpdate = ParseNetTime(strLastUpdate);

                lstMasters.Add(objRMS);
            }

            return lstMasters;
        }

        /// <summary>
        /// True when the callsign has a row in RMSMaster, whatever its Enabled value.
        /// </summary>
        public bool IsMasterRMS(string strCallsign)
        {
            string strSQL = @"SELECT Callsign FROM RMSMaster WHERE Callsign=@p0";
            var cmd = CreateParamCommand(strSQL, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            if (rdr.HasRows)
                return true;
            return false;
        }

        // Parse through RadioNetworkParam table to get a list of RMS servers who have registered
        // a relay version parameter with their callsign.  Ignore any that do not match our service codes.
        public List<MasterRMS> GetKnownMasterRMS()
        {
            // Builds the list from RMSRelayVersion values rather than from RMSMaster. Each
            // accepted callsign is returned as enabled, carrying the parameter row's timestamp.
            List<MasterRMS> lstMasters = new List<MasterRMS>();
            string strSQL = @"SELECT Timestamp,Callsign,Param,Value FROM RadioNetworkParams WHERE Param='RMSRelayVersion';";
            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                string strCallsign = (string)rdr["Callsign"];
                string strValue = (string)rdr["Value"];
                string[] strFields = strValue.Split('|');
                if (strFields.Count() >= 5)
                {
                    string s = strFields[2];
                    // Keeps values with at least five '|' fields whose options field is at least 8
                    // characters long, starts with '*' and has 'P' at index 6; the service codes
                    // in field 3 must then match the site's.
                    if (s.Length >= 8 && s[0] == '*' && s[6] == 'P')
                    {
                        if (MatchServiceCodes(strFields[3]))
                        {
                            MasterRMS objRMS = new MasterRMS();
                            objRMS.strCallsign = strCallsign;
                            objRMS.dttLastUpdate = ParseNetTime((string)rdr["Timestamp"]);
                            objRMS.blnEnabled = true;
                            lstMasters.Add(objRMS);
                        }
                    }
                }
            }
            return lstMasters;
        }

        #endregion

        #region Database helper methods

        /// <summary>
        /// Runs each text line of strSQL as one statement and stops at the first failure, returning
        /// false; statements already run stay applied. blnRecordTransaction is passed on for every
        /// line.
        /// </summary>
        public bool ExecuteSQLCommands(string strSQL, bool blnRecordTransaction = false)
        {
            string strLine;
            StringReader strRead = new StringReader(strSQL);
            while ((strLine = strRead.ReadLine()) != null)
            {
                try
                {
                    if (!ExecuteNonQuery(strLine, blnRecordTransaction))
                        return false;
                }
                catch (Exception ex)
                {
                    DbException(ex, "ExecuteSQLCommands " + strSQL);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// When recording is asked for, the statement is stored in the batch before it runs, so a
        /// statement that then fails stays recorded. Returns true for any non-negative affected-row
        /// count, including zero.
        /// </summary>
        public bool ExecuteNonQuery(string sql, bool blnRecordTransaction = false)
        {
            if (blnRecordTransaction)
                RecordTransaction(sql);

            try
            {
                var cmd = new SQLiteCommand(sql, objSQLconnection);
                int intRows = cmd.ExecuteNonQuery();
                if (intRows >= 0)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                DbException(ex, "ExecuteNonQuery " + sql);
                string strX = ex.Message;
                return false;
            }
        }

        // Create a command whose values are bound to the parameters @p0, @p1, ...
        private SQLiteCommand CreateParamCommand(string strSQL, params object[] aryValues)
        {
            // Binds the i-th value to @pi, with null sent as an empty string. Example: the values
            // A and null bind @p0 to A and @p1 to an empty string.
            SQLiteCommand cmd = new SQLiteCommand(strSQL, objSQLconnection);
            for (int i = 0; i < aryValues.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i.ToString(), aryValues[i] ?? "");
            return cmd;
        }

        // Execute a statement whose values are bound to the parameters @p0, @p1, ...
        private bool ExecuteParamNonQuery(string sql, params object[] aryValues)
        {
            // Exceptions are logged with the SQL text and reported as false, so callers see one
            // failure signal whether the statement threw or returned a negative count.
            try
            {
                var cmd = CreateParamCommand(sql, aryValues);
                int intRows = cmd.ExecuteNonQuery();
                if (intRows >= 0)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                DbException(ex, "ExecuteNonQuery " + sql);
                return false;
            }
        }

        /// <summary>
        /// The reader is handed to the caller, who must read and close it.
        /// </summary>
        public SQLiteDataReader ExecuteQuery(string strSQL)
        {
            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            return rdr;
        }

        /// <summary>
        /// True when the raw SQL yields a row; errors are logged and give false.
        /// </summary>
        public bool RecordExists(string strSQL)
        {
            try
            {
                var cmd = new SQLiteCommand(strSQL, objSQLconnection);
                SQLiteDataReader rdr = cmd.ExecuteReader();
                return rdr.HasRows;
            }
            catch (Exception ex)
            {
                DbException(ex, "RecordExists " + strSQL);
                return false;
            }
        }

        /// <summary>
        /// Starts a batch. Later recorded statements carry this callsign and one shared timestamp
        /// (the given one, or now in UTC), with sequence numbers starting at 1.
        /// </summary>
        public void StartTransactions(string strCallsign, string strTimestamp = "")
        {
            strTransactionCallsign = strCallsign;
            if (strTimestamp != "")
                strTransactionTimestamp = strTimestamp;
            else
                strTransactionTimestamp = CurrentNetTime();
            intTransactionSequence = 1;
        }

        /// <summary>
        /// Quotes are doubled so the statement fits inside a SQL string literal, and SQLite stores
        /// it with single quotes again: VALUES ('x') is embedded as VALUES (''x'') and read back as
        /// VALUES ('x'). Returns false without writing when no batch callsign is set. TransactionID
        /// comes from AUTOINCREMENT, which gives MakeTransactionXML its send order.
        /// </summary>
        public bool RecordTransaction(string strSQL)
        {
            // Double the single quotes
            strSQL = DoubleQuote(strSQL);

            // Make sure we have a calsign set
            if (strTransactionCallsign == "")
                return false;

            // Save this statement to the transactions table
            string strInsert = @"INSERT INTO Transactions (Callsign,Timestamp,Sequence,SQLcommand) VALUES ('" +
                                strTransactionCallsign + "','" +
                                strTransactionTimestamp + "','" +
                                intTransactionSequence.ToString() + "','" +
                                strSQL + "')";
            // Incremented after the text is built, so the first statement of a batch gets sequence
            // 1.
            intTransactionSequence++;

            var cmd = new SQLiteCommand(strInsert, objSQLconnection);
            int rows = cmd.ExecuteNonQuery();
            return (rows >= 0);
        }

        /// <summary>
        /// Ends the batch; RecordTransaction records nothing until StartTransactions runs again.
        /// </summary>
        public void EndTransactions()
        {
            strTransactionCallsign = "";
            strTransactionTimestamp = "";
            intTransactionSequence = 0;
        }

        /// <summary>
        /// Packs all recorded statements newer than the RMS's LastTransactionID into one XML
        /// record, grouped into trans_set blocks by batch callsign and timestamp, then advances
        /// LastTransactionID to the highest ID packed. Returns an empty string when the RMS is not
        /// in RMSMaster or nothing is newer. The row is updated while the XML is built, so the
        /// statements count as sent whether or not the caller delivers it.
        /// </summary>
        public string MakeTransactionXML(string strRMSCallsign)
        {
            // Get last transaction id sent to this callsign
            long intLastTransactionID = GetLastTransactionForRMS(strRMSCallsign);
            if (intLastTransactionID < 0)
                return "";

            string strSQL = @"SELECT TransactionID,Timestamp,Callsign,Sequence,SQLCommand FROM Transactions WHERE (TransactionID > '" + intLastTransactionID.ToString() + "') ORDER BY TransactionID;";
            var cmd = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            if (!rdr.HasRows)
                return "";

            // Create XML file containing the newer transactions
            XMLclass objXML = new XMLclass();

            objXML.BeginRecord(2);				// Create a message tabular record in a new file
            objXML.BeginBlock("transaction_sync", "", "");

            // Start user info block
            objXML.BeginBlock("transaction_info", "", "");
            objXML.AddElement("sender", strSiteCallsign);
            objXML.AddElement("recipient", strRMSCallsign);
            objXML.AddElement("timestamp", CurrentNetTime());
            objXML.EndBlock();

            objXML.BeginBlock("database_transactions", "", "");

            // Walk through each table row.
            long intRowTransactionID;
            long intMaxTransactionID = 0;
            string strRowTimestamp, strRowCallsign, strRowSQLcommand;
            long intRowSequence;
            string strPrevCallsign = "";
            string strPrevTimestamp = "";
            while (rdr.Read())
            {
                intRowTransactionID = (long)rdr["TransactionID"];
                if (intRowTransactionID > intMaxTransactionID)
                    intMaxTransactionID = intRowTransactionID;
                strRowTimestamp = (string)rdr["Timestamp"];
                strRowCallsign = (string)rdr["Callsign"];
                intRowSequence = (long)rdr["Sequence"];
                strRowSQLcommand = (string)rdr["SQLCommand"];

                // Add the new block if we have to
                if (strRowCallsign != strPrevCallsign || strRowTimestamp != strPrevTimestamp)
                {
                    // A new trans_set opens whenever the callsign or timestamp differs from the
                    // previous row, and the previous set's transactions and trans_set blocks are
                    // closed first. Example: rows (A,t1), (A,t1), (B,t1) give two sets, the first
                    // holding two sql elements.
                    if (strPrevCallsign != "")
                    {
                        objXML.EndBlock();
                        objXML.EndBlock();
                    }
                    strPrevCallsign = strRowCallsign;
                    strPrevTimestamp = strRowTimestamp;

                    objXML.BeginBlock("trans_set", "", "");

                    // Start user info block
                    objXML.BeginBlock("trans_station", "", "");
                    objXML.AddElement("callsign", strRowCallsign);
                    objXML.AddElement("timestamp", strRowTimestamp);
                    objXML.EndBlock();

                    // Add message headers here
                    objXML.BeginBlock("transactions", "", "");
                }

                // Add this transaction
                objXML.AddElement("sql", strRowSQLcommand);
            }

            objXML.EndBlock();          // Close the previous block
            objXML.EndBlock();          // Close the transaction set block
            objXML.EndBlock();          // close the database_transactions block
            objXML.EndBlock();          // closes the transaction_sync block

            // Update the record of the last transaction sent to this RMS
            strSQL = @"UPDATE RMSMaster SET LastTransactionID='" + intMaxTransactionID.ToString() + "', LastUpdate='" + CurrentNetTime() + "' WHERE (Callsign=@p0);";
            // Example: packing IDs 5 to 9 stores 9, so the next call starts above 9.
            cmd = CreateParamCommand(strSQL, strRMSCallsign);
            int rows = cmd.ExecuteNonQuery();

            string strXml = objXML.EndRecord();
            return strXml;
        }

        // Process XML file containing database transaction updates
        public string ProcessTransactionUpdates(string strXml)
        {
            // Applies each trans_set in order. A set whose timestamp is not later than the last
            // one stored for its callsign in TransactionHistory is skipped, so replaying the same
            // XML does nothing. A non-DELETE statement that touches no rows returns a message at
            // once, leaving earlier sets and commands applied and no history for the current set.
            XMLclass objXML = new XMLclass();

            XMLelement elTrans = objXML.Parse(strXml, true);          // Parse the XML file
            if (elTrans == null)
                return "Error parsing XML file";

            XMLelement elDbTrans = elTrans.Find("database_transactions");      // Get block containing database messages
            if (elDbTrans == null)
                return "Missing database_transactions block";

            // Search for each set of database transactions
            foreach (XMLelement elSet in elDbTrans.Elements(""))
            { 
                XMLelement elStation = elSet.Find("trans_station");
                if(elStation==null)
                    return "Missing trans_station block";
                string strCallsign = elStation.ValueOf("callsign", "");
                string strTimestamp = elStation.ValueOf("timestamp", "");

                string strLastTransactionStamp = LastTransactionsFromCallsign(strCallsign);
                // Timestamps are 14-digit strings, so String.Compare gives time order; an empty
                // last stamp means nothing has been applied from that callsign yet.
                if (strLastTransactionStamp != "" && String.Compare(strTimestamp, strLastTransactionStamp) <= 0)        // Have we started a newer set?
                    continue;           // no

                XMLelement elCommandBlock = elSet.Find("transactions");
                if(elCommandBlock == null)
                    return "Missing transactions block";
                string strCommand;
                foreach(XMLelement elCommand in elCommandBlock.Elements(""))
                {
                    strCommand = elCommand.ValueOf("", "");

                    var mySQLCommand = new SQLiteCommand(strCommand, objSQLconnection);
                    int nSQLRows = mySQLCommand.ExecuteNonQuery();

                    // A DELETE may match nothing, so only other statements must affect at least
                    // one row.
                    if (!strCommand.ToUpper().StartsWith("DELETE") && nSQLRows < 1)
                        return "SQL command failed: " + strCommand;
                }

                // Store the transaction timestamp record
                ExecuteParamNonQuery("DELETE FROM TransactionHistory WHERE Callsign=@p0;", strCallsign);
                // History keeps one row per callsign: the delete clears the old stamp before the
                // new one is stored.
                strCommand = "INSERT INTO TransactionHistory (Callsign,TransactionTimestamp,Timestamp) VALUES (@p0,@p1,'" + CurrentNetTime() + "');";
                // A failed history insert is reported, and the commands already run for this set
                // stay applied.
                if(!ExecuteParamNonQuery(strCommand, strCallsign, strTimestamp))
                    return "Error updating TransactionHistory";
            }

            return "";
        }

        /// <summary>
        /// Sorting in descending order puts the newest stamp first, and only that row is read.
        /// Returns an empty string when the callsign has no history.
        /// </summary>
        private string LastTransactionsFromCallsign(string strCallsign)
        {
            string strResult = "";
            string strQuery = @"SELECT TransactionTimestamp FROM TransactionHistory WHERE Callsign=@p0 ORDER BY TransactionTimestamp DESC;";
            var cmd = CreateParamCommand(strQuery, strCallsign);
            var rdr = cmd.ExecuteReader();
            if (rdr.HasRows)
            {
                // Need the last/max time stamp.  These are logically date/time values so string comparison works fine
                if (rdr.Read())
                    strResult = (string)rdr["TransactionTimestamp"];      // fetch highest logtime
            }
            return strResult;
        }

        // Delete old entries in our transaction history tables. 
        public void DeleteOldTransactions()
        {
            // Find first transaction ID to use
            string strQuery = @"SELECT Callsign,LastTransactionID FROM RMSMaster;";
            // Finds the lowest LastTransactionID over all RMS rows and deletes transactions at or
            // below it, since every listed RMS has already been sent them.
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();

            // Find smalles transactionID in the RMSmaster table
            long intMinTransaction = 9223372036854775806L;
            // The starting value is larger than any real ID, so with no RMS rows every transaction
            // up to that value is removed.
            while (rdr.Read())
            {
                long intTransactionID = (long)rdr["LastTransactionID"];
                if (intTransactionID < intMinTransaction)
                    intMinTransaction = intTransactionID;
            }

            ExecuteNonQuery(@"DELETE FROM Transactions WHERE (TransactionID <= '" + intMinTransaction.ToString() + "');");
        }

        // Return the TransactionID of the last transaction sent to a specified RMS
        private long GetLastTransactionForRMS(string strRMSCallsign)
        {
            // Returns -1 when the RMS has no row, which MakeTransactionXML treats as nothing to
            // send.
            string strQuery = @"SELECT Callsign,LastTransactionID FROM RMSMaster WHERE (Callsign=@p0);";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strRMSCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();

            // Query should return just one row
            if (!rdr.HasRows)
                return -1;
            rdr.Read();

            long intTransactionID = (long)rdr["LastTransactionID"];

            return intTransactionID;
        }

        /// <summary>
        /// Replaces the sysop row for the callsign by delete-then-insert; every text field except
        /// the callsign and grid passes through CleanQuote. Returns an empty string on success.
        /// </summary>
        public string RegisterSysopCallsign(string strCallsign, string strPassword, string strCity, string strComments, string strCountry, string strEmail, string strGridSquare,
            string strPhoneNumber, string strPostalCode, string strState, string strAddress1, string strAddress2, string strSysopName, string strWebSiteUrl)
        {
            ExecuteParamNonQuery(@"DELETE FROM SysopRecords WHERE Callsign=@p0;", strCallsign);
            string strSQL = "INSERT INTO SysopRecords (Timestamp,Callsign,GridSquare,SysopName,StreetAddress1,StreetAddress2,City,State,Country,PostalCode,EMail,Phones,WebSite,AdditionalData) VALUES ('" +
                                                    CurrentNetTime() + "',@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12);";
            if (!ExecuteParamNonQuery(strSQL, strCallsign, strGridSquare, CleanQuote(strSysopName), CleanQuote(strAddress1), CleanQuote(strAddress2),
                                                    CleanQuote(strCity), CleanQuote(strState), CleanQuote(strCountry), CleanQuote(strPostalCode),
                                                    CleanQuote(strEmail), CleanQuote(strPhoneNumber), CleanQuote(strWebSiteUrl), CleanQuote(strComments)))
                return "RegisterSysopCallsign: Number of rows < 0";

            return "";
        }

        /// <summary>
        /// VACUUM rebuilds the file to reclaim free pages; SQLite refuses it inside an open
        /// transaction.
        /// </summary>
        public bool Vacuum()
        {
            return ExecuteNonQuery("VACUUM;");
        }

        /// <summary>
        /// Doubles each single quote so the text can sit inside a SQL literal, so it's becomes
        /// it''s. Double quotes are left untouched.
        /// </summary>
        private string DoubleQuote(string strSql)
        {
            string strResult = "";
            for (int y = 0; y < strSql.Length; y++)
            {
                strResult += strSql[y];
                if (strSql[y] == '\'')
                    strResult += '\'';
            }
            return strResult;
        }

        /// <summary>
        /// Removes every single and double quote and trims the outer blanks, so a'b"c becomes abc.
        /// </summary>
        private string CleanQuote(string strString)
        {
            // Remove quotation marks
            strString = strString.Replace("\'", "");
            strString = strString.Replace("\"", "");

            return strString.Trim();
        }

        #endregion

        #region Internal database functions using WL2K interop class

        /// <summary>
        /// An empty mode string is replaced by the HF mode list, and the HF frequency limits from
        /// Enumerations are passed on.
        /// </summary>
        public List<GatewayChannelReportRecord> GatewayChannelReportHF(string strServiceCodes, string strModes = "")
        {
            if (strModes == "")
                strModes = Enumerations.strModesHF;

            return GatewayChannelReport(Enumerations.intFrequencyMinHF, Enumerations.intFrequencyMaxHF, strServiceCodes, strModes);
        }

        /// <summary>
        /// Reads the whole RMSChannels table and keeps rows whose service code appears in the
        /// space-separated strServiceCodes and whose mode number appears in the comma-separated
        /// strModes. Example: modes 0,1,51 with codes CODEA keep only CODEA channels in those three
        /// modes.
        /// </summary>
        public List<GatewayChannelReportRecord> GatewayChannelReport(int intFrequencyMinimum, int intFrequencyMaximum, string strServiceCodes, string strModes)
        {
            List<GatewayChannelReportRecord> lstChannels = new List<GatewayChannelReportRecord>();
            GatewayChannelReportRecord objChannel;
            string[] aryCodes = strServiceCodes.Split(' ');
            string[] aryModes = strModes.Split(',');
            int[] aryIntModes = new int[aryModes.Length];
            for (int i = 0; i < aryModes.Length; i++)
            {
                // Convert.ToInt32 throws on a non-numeric entry, so every mode in the list must be
                // a whole number; blanks around a number are accepted.
                aryIntModes[i] = Convert.ToInt32(aryModes[i]);
            }


                SortedDictionary<string, GatewayStatusRecord> dicStatus = new SortedDictionary<string, GatewayStatusRecord>();
                string strQuery;

                // Read entire RMSChannels table, a large table, then copy matching records to the list
                strQuery = @"SELECT Timestamp, Callsign, BaseCallsign, GridSquare, Frequency, Mode, Baud, Hours, ServiceCode FROM RMSChannels";
                var cmd = new SQLiteCommand(strQuery, objSQLconnection);
                var rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    string strSC = (string)rdr["ServiceCode"];
                    if (!aryCodes.Contains(strSC))
                        continue;

                    int intM = (int)(long)rdr["Mode"];
                    if (!aryIntModes.Contains(intM))
                        continue;

                    DateTime dttTimestamp = ParseNetTime((string)rdr["Timestamp"]);
                    long intFrequency = (long)rdr["Frequency"];
                    string strBaud = (string)rdr["Baud"];
                    string strCallsign = (string)rdr["Callsign"];

                    objChannel = new GatewayChannelReportRecord();
                    objChannel.Callsign = strCallsign;
                    objChannel.Frequency = (int)intFrequency;
                    objChannel.Gridsquare = (string)rdr["GridSquare"];
                    objChannel.ServiceCode = strSC;
                    objChannel.Mode = intM;
                    objChannel.Hours = (string)rdr["Hours"];
                    objChannel.Mode = intM;
                    lstChannels.Add(objChannel);
                }

            return lstChannels;
        }

        /// <summary>
        /// Maps a mode number to a baud rate through the table below; any number not listed gives
        /// 0.
        /// </summary>
        public int ModeToBaud(int intMode)
        {
            int intBaud = 0;
            switch (intMode)
            {
                case 00: intBaud = 1200; break;
                case 01: intBaud = 2400; break;
                case 02: intBaud = 4800; break;
                case 03: intBaud = 9600; break;
                case 04: intBaud = 19200; break;
                case 05: intBaud = 38400; break;
                case 51: intBaud = 1200; break;
                case 52: intBaud = 9600; break;
            }
            return intBaud;
        }

        /// <summary>
        /// Builds one entry per base callsign, so N0CALL and N0CALL-1 rows fold together and the
        /// first row read wins. Rows whose callsign reduces to empty are skipped.
        /// </summary>
        public SortedDictionary<string, SysopRecord> GetSysops()
        {
            SortedDictionary<string, SysopRecord> dicSysops = new SortedDictionary<string, SysopRecord>();
            SysopRecord objRecord;

            string strQuery = @"SELECT Callsign, EMail, SysopName FROM SysopRecords";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                string strCallsign = BaseCallsign((string)rdr["Callsign"]);

                // Check if we have a valid callsign
                if (strCallsign != "" && !dicSysops.ContainsKey(strCallsign))
                {
                    objRecord = new SysopRecord();
                    objRecord.Callsign = strCallsign;
                    objRecord.Email = (string)rdr["EMail"];
                    objRecord.SysopName = (string)rdr["SysopName"];
                    dicSysops.Add(strCallsign, objRecord);
                }
            }
            return dicSysops;
        }

        /// <summary>
        /// An unknown callsign returns NewUser, and a blocked one returns LockedOut, before any
        /// password step is reached; both lookups use the base callsign.
        /// </summary>
        public Enumerations.AccountValidationCodes ValidateWinlinkLogon(string strUserCallsign, string strUserPassword)
        {
            Enumerations.AccountValidationCodes intCode;

            intCode = AccountExists(strUserCallsign);
            if (intCode != Enumerations.AccountValidationCodes.OK)
                return intCode;

            intCode = AccountLockedOut(strUserCallsign);
            if (intCode != Enumerations.AccountValidationCodes.OK)
                return intCode;

            // See if this user has secure logon
            intCode = AccountSecureLogon(strUserCallsign);
            if (intCode != Enumerations.AccountValidationCodes.PasswordNotSet)
                return Enumerations.AccountValidationCodes.OK;

            if (intCode != Enumerations.AccountValidationCodes.SecureAccount)
                return intCode;

            intCode = AccountPasswordValidate(strUserCallsign, strUserPassword);
            return intCode;
        }

        /// <summary>
        /// Stores the callsign in upper-case base form. When a password is given, its hash is
        /// computed with GetHashcodeChallenge and the MD5 library, overwriting the entry's hash and
        /// challenge. The row is replaced by delete-then-insert; text fields are bound, and the
        /// integer flags are written into the SQL text.
        /// </summary>
        public bool AddCallsign(Enumerations.CallsignEntry objCall)
        {
            string strSQL;

            string strCallsign = BaseCallsign(objCall.strCallsign.Trim().ToUpper());
            if (objCall.strPassword != "")
            {
                MD5 objMd5 = new MD5();
                objCall.strPasswordChallenge = GetHashcodeChallenge();
                objCall.strPasswordHash = objMd5.ChallengedPasswordString(objCall.strPasswordChallenge, objCall.strPassword);
            }

            ExecuteParamNonQuery(@"DELETE FROM Callsigns WHERE Callsign=@p0;", strCallsign);
            strSQL = "INSERT INTO Callsigns (Timestamp,Callsign,Prefix,Suffix,PasswordHash,PasswordChallenge,SecureLogin,Tactical,NoPurge,UseWhitelist,Attachments,GatewayAccess,Options,HF) VALUES ('" +
                    CurrentNetTime() + "',@p0,@p1,@p2,@p3,@p4,'" + 
                    objCall.intSecureLogin + "','" + objCall.intTactical.ToString() + "','" + objCall.intNoPurge.ToString() + "','" + objCall.intUseWhiteList.ToString() + "','" + objCall.intAttachments.ToString() + "','" + objCall.intGatewayAccess.ToString() + "','" +
                    objCall.intOptions + "','" + objCall.intHF + "');";
            return ExecuteParamNonQuery(strSQL, strCallsign, objCall.strPrefix, objCall.strSuffix, objCall.strPasswordHash, objCall.strPasswordChallenge);
        }

        /// <summary>
        /// Removes by base callsign, so N0CALL-10 removes the N0CALL row.
        /// </summary>
        public bool RemoveCallsign(string strCallsign)
        {
            return ExecuteParamNonQuery(@"DELETE FROM Callsigns WHERE Callsign=@p0;", BaseCallsign(strCallsign));
        }

        // Account validation methods
        public Enumerations.AccountValidationCodes AccountExists(string strUserCallsign)
        {
            // A present row means OK and an absent one NewUser, judged on the base callsign.
            Enumerations.AccountValidationCodes intCode;
            if (ExistsQuery("SELECT 1 FROM Callsigns WHERE Callsign=@p0 LIMIT 1", BaseCallsign(strUserCallsign)))
                intCode = Enumerations.AccountValidationCodes.OK;
            else
                intCode = Enumerations.AccountValidationCodes.NewUser;
            return intCode;
        }

        /// <summary>
        /// A row in BlockedCallsigns for the base callsign gives LockedOut.
        /// </summary>
        public Enumerations.AccountValidationCodes AccountLockedOut(string strUserCallsign)
        {
            Enumerations.AccountValidationCodes intCode;
            if (ExistsQuery("SELECT 1 FROM BlockedCallsigns WHERE Callsign=@p0 LIMIT 1", BaseCallsign(strUserCallsign)))
                intCode = Enumerations.AccountValidationCodes.LockedOut;
            else
                intCode = Enumerations.AccountValidationCodes.OK;
            return intCode;
        }

        /// <summary>
        /// Returns SecureAccount only when GetPasswordCode finds a SecureLogin row with a non-empty
        /// hash; otherwise returns PasswordNotSet.
        /// </summary>
        public Enumerations.AccountValidationCodes AccountSecureLogon(string strUserCallsign)
        {
            Enumerations.AccountValidationCodes intCode;
            Enumerations.PasswordEntry objEntry = GetPasswordCode(BaseCallsign(strUserCallsign));
            if (objEntry != null && objEntry.strPasswordHash != "")
                intCode = Enumerations.AccountValidationCodes.SecureAccount;
            else
                intCode = Enumerations.AccountValidationCodes.PasswordNotSet;

            return intCode;
        }

        public Enumerations.AccountValidationCodes AccountPasswordValidate(string strUserCallsign, string strUserPassword)
        {
            Enumerations.AccountValidationCodes intCode;
            Enumerations.PasswordEntry objEntry = GetPasswordCode(BaseCallsign(strUserCallsign));
            if (objEntry != null && objEntry.strPasswordHash != "")
                intCode = Enumerations.AccountValidationCodes.SecureAccount;
            else
                intCode = Enumerations.AccountValidationCodes.PasswordNotSet;

            return intCode;
        }

        // Post version parameters for a user account, and application names
        public string PostVersionRecord(string strCallsign, string strProgramName, string strProgramVersion, string strProgramOptions="")
        {
            // Keeps one row per callsign and program by deleting before inserting. Returns an
            // empty string on success.
            string strSQL;

            ExecuteParamNonQuery(@"DELETE FROM Versions WHERE (Callsign=@p0 AND Program=@p1);", strCallsign, strProgramName);
            strSQL = "INSERT INTO Versions (Timestamp,Callsign,Program,Version,Options) VALUES ('" +
                CurrentNetTime() + "',@p0,@p1,@p2,@p3);";
            if (!ExecuteParamNonQuery(strSQL, strCallsign, strProgramName, strProgramVersion, strProgramOptions))
                return "Received -1 from ExecuteNonQuery";

            return "";
        }

        // Delete all channels of RMS gateway strCallsign
        public string PurgeChannels(string strRMSBaseCallsign)
        {
            if (!ExecuteParamNonQuery(@"DELETE FROM RMSChannels WHERE (Callsign=@p0);", strRMSBaseCallsign))
                return "Received -1 from ExecuteNonQuery";
            return "";
        }

        // Post gateway channel record including ServiceCodes
        public string PostGatewayChannelRecord(string strUserCallsign, string strChannelCallsign, string strGridSquare, int intFrequency, int intMode, string strBaud, int intPower, int intAntennaHeight, int intAntennaGain, int intAntennaDirection, string strHours, string strServiceCode)
        {
            // Verify channel callsign syntax
            if (!IsValidCallsign(strChannelCallsign))
                return "Invalid callsign/ssid specified: " + strChannelCallsign;

            // Only handle GridSquare with 6 characters
            if (!IsValidGridSquare(strGridSquare))
                return "Invalid format of GridSquare: " + strGridSquare;

            // Verify service code string is valid
            if (strServiceCode.Length > 16)
                return "Max length of 16 exceeded on ServiceCode: " + strServiceCode;

            // Verify hours field
            if (strHours.Length > 255)
                return "Max length of 255 exceeded on Hours: " + strHours;

            // The checks run in order, and the first failure is returned as a message: channel
            // callsign, six-character grid, service code of at most 16 characters, hours of at
            // most 255, and a frequency of at least 1. Example: the grid FN42 fails the grid check
            // before the frequency is looked at.
            if (intFrequency < 1)
                return "Invalid channel frequency: " + intFrequency.ToString();

			string strX;
            string strBaseCallsign=BaseCallsign(strUserCallsign);

            // An empty service code is stored as PUBLIC, which then has to be among the site codes
            // for the row to be inserted.
            if (strServiceCode == "")
                strServiceCode = "PUBLIC";

            // The existing row for this callsign, frequency and mode is always deleted, but the
            // insert runs only for a matching service code, so a channel whose code no longer
            // matches disappears from the table.
            ExecuteParamNonQuery(@"DELETE FROM RMSChannels WHERE (Callsign=@p0 AND Frequency='" + intFrequency.ToString() + "' AND Mode='" + intMode.ToString() + "');", strChannelCallsign);

            // Filter out the record if it doesn't match our service codes
            if (MatchServiceCodes(strServiceCode))
			{
				strX = "INSERT INTO RMSChannels (Timestamp,Callsign,BaseCallsign,GridSquare,Frequency,Mode,Baud,Power,Height,Gain,Direction,Hours,ServiceCode) VALUES ('" + 
					CurrentNetTime() + "',@p0,@p1,@p2,'" + intFrequency.ToString() + "','" + 
					intMode.ToString() + "',@p3,'" + intPower.ToString() + "','" + intAntennaHeight.ToString() + "','" + intAntennaGain.ToString() + "','" + 
					intAntennaDirection.ToString() + "',@p4,@p5);";

                if (!ExecuteParamNonQuery(strX, strChannelCallsign, strBaseCallsign, strGridSquare, strBaud, strHours, strServiceCode))
                    return "Received -1 from ExecuteNonQuery";
            }

            return "";
        }

        // Remove Gateway channel
        public string RemoveGatewayChannelRecord(string strUserCallsign, string strChannelCallsign, int intFrequency, int intMode)
        {
            // Deletes by channel callsign, frequency and mode; an unmatched row still returns an
            // empty string.
            string strX = @"DELETE FROM RMSChannels WHERE (Callsign=@p0 AND Frequency='" + intFrequency.ToString() + "' AND Mode='" + intMode.ToString() + "');";
            if (!ExecuteParamNonQuery(strX, strUserCallsign))
                return "Received -1 from ExecuteNonQuery";

            return "";
        }

        /// <summary>
        /// True only when ValidateWinlinkLogon returns OK.
        /// </summary>
        public bool ValidatePassword(string strCallsign, string strPassword)
        {
            Enumerations.AccountValidationCodes intCode = ValidateWinlinkLogon(strCallsign, strPassword);
            if (intCode == Enumerations.AccountValidationCodes.OK)
                return true;
            return false;
        }

        // Update secure password record
        public bool SetPassword(string strCallsign, string strPasswordChallenge, string strPasswordHash)
        {
            // A non-empty hash sets SecureLogin to 1 and an empty one to 0, and an empty challenge
            // becomes the default. A known callsign gets its hash, challenge and flag updated. An
            // unknown one is added with HF 1 and with GatewayAccess, Tactical, NoPurge, Options
            // and UseWhiteList all 0.
            bool blnReturn = true;
            int intSecure = 0;

            // Set the secure password flag is strPasswordHash is not blank
            if (strPasswordHash != "")
                intSecure = 1;

            if (strPasswordChallenge == "")
                strPasswordChallenge = strDefaultPasswordChallenge;

            if (CallsignKnown(strCallsign))
            {
                // Call is known, just update the password
                string strQuery = @"UPDATE Callsigns SET PasswordHash=@p0,PasswordChallenge=@p1,SecureLogin='" + intSecure.ToString() + "' WHERE Callsign=@p2;";
                blnReturn = ExecuteParamNonQuery(strQuery, strPasswordHash, strPasswordChallenge, strCallsign);
            }
            else
            {
                // New call, so add it
                Enumerations.CallsignEntry objCall = new Enumerations.CallsignEntry();
                objCall.dttTimestamp = DateTime.UtcNow;
                objCall.intGatewayAccess = 0;
                objCall.intHF = 1;
                objCall.intNoPurge = 0;
                objCall.intOptions = 0;
                objCall.intSecureLogin = intSecure;
                objCall.intTactical = 0;
                objCall.intUseWhiteList = 0;
                objCall.strCallsign = strCallsign;
                objCall.strPasswordChallenge = strPasswordChallenge;
                objCall.strPasswordHash = strPasswordHash;
                blnReturn = AddCallsign(objCall);
            }
            return blnReturn;
        }

        // Return passward from our database
        public Enumerations.PasswordEntry GetPasswordCode(string strCallsign)
        {
            // Returns null when the callsign has no row or its SecureLogin is not 1, so the stored
            // hash of a non-secure account is not returned.
            string strQuery = @"SELECT Callsign,PasswordHash,PasswordChallenge,SecureLogin FROM Callsigns WHERE (Callsign=@p0);";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            Enumerations.PasswordEntry objPw = null;
            if (rdr.Read() && (long)rdr["SecureLogin"] == 1)
            {
                objPw = new Enumerations.PasswordEntry();
                objPw.strCallsign = strCallsign;
                objPw.strChallenge = (string)rdr["PasswordChallenge"];
                objPw.strPasswordHash = (string)rdr["PasswordHash"];
            }
            return objPw;
        }

        /// <summary>
        /// Callsigns are sorted by the query and keyed by their stored form; the primary key keeps
        /// the keys unique.
        /// </summary>
        public Dictionary<string, Enumerations.CallsignEntry> GetAllCallsigns()
        {
            Dictionary<string, Enumerations.CallsignEntry> dicCallsigns=new Dictionary<string, Enumerations.CallsignEntry>();

            string strQuery = @"SELECT * FROM Callsigns ORDER BY Callsign;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                Enumerations.CallsignEntry objRecord = new Enumerations.CallsignEntry();
                objRecord.strCallsign = (string)rdr["Callsign"]; 
                objRecord.strPasswordHash = (string)rdr["PasswordHash"];
                objRecord.strPasswordChallenge = (string)rdr["PasswordChallenge"];
                objRecord.dttTimestamp = ParseNetTime((string)rdr["Timestamp"]);
                objRecord.strPrefix = (string)rdr["Prefix"];
                objRecord.strSuffix = (string)rdr["Suffix"];
                objRecord.intAttachments = (long)rdr["Attachments"];
                objRecord.intGatewayAccess = (long)rdr["GatewayAccess"];
                objRecord.intHF = (long)rdr["HF"];
                objRecord.intNoPurge = (long)rdr["NoPurge"];
                objRecord.intOptions = (long)rdr["Options"];
                objRecord.intSecureLogin = (long)rdr["SecureLogin"];
                objRecord.intTactical = (long)rdr["Tactical"];
                objRecord.intUseWhiteList = (long)rdr["UseWhiteList"];
                dicCallsigns.Add(objRecord.strCallsign, objRecord);
            }

            return dicCallsigns;
        }

        // Check if a callsign exists in the database
        public bool CallsignKnown(string strCallsign)
        {
            // Wraps GetCallsignInfo; the lookup uses the callsign exactly as given, with no
            // base-callsign conversion.
            if (GetCallsignInfo(strCallsign) != null)
                return true;
            return false;
        }

        /// <summary>
        /// Returns null when the callsign has no row; the reader is closed before returning.
        /// </summary>
        public Enumerations.CallsignEntry GetCallsignInfo(string strCallsign)
        {
            string strQuery = @"SELECT * FROM Callsigns WHERE Callsign=@p0;";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            Enumerations.CallsignEntry objRecord = null;
            if (rdr.Read())
            {
                objRecord = new Enumerations.CallsignEntry();
                objRecord.strCallsign = (string)rdr["Callsign"];
                objRecord.strPasswordHash = (string)rdr["PasswordHash"];
                objRecord.strPasswordChallenge = (string)rdr["PasswordChallenge"];
                objRecord.dttTimestamp = ParseNetTime((string)rdr["Timestamp"]);
                objRecord.strPrefix = (string)rdr["Prefix"];
                objRecord.strSuffix = (string)rdr["Suffix"];
                objRecord.intAttachments = (long)rdr["Attachments"];
                objRecord.intGatewayAccess = (long)rdr["GatewayAccess"];
                objRecord.intHF = (long)rdr["HF"];
                objRecord.intNoPurge = (long)rdr["NoPurge"];
                objRecord.intOptions = (long)rdr["Options"];
                objRecord.intSecureLogin = (long)rdr["SecureLogin"];
                objRecord.intTactical = (long)rdr["Tactical"];
                objRecord.intUseWhiteList = (long)rdr["UseWhiteList"];
            }
            rdr.Close();
            return objRecord;
        }

        // Return a dictionary of user's callsigns that have gateway access
        public Dictionary<string, bool> GetGatewayAccess()
        {
            // Returns every callsign whose GatewayAccess is 1, each mapped to true.
            Dictionary<string, bool> dicGatewayAccess = new Dictionary<string, bool>();

            string strQuery = @"SELECT Callsign, GatewayAccess FROM Callsigns WHERE GatewayAccess='1';";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                string strCallsign = (string)rdr["Callsign"];
                dicGatewayAccess.Add(strCallsign, true);
            }

            return dicGatewayAccess;
        }

        /// <summary>
        /// Looks up the base callsign and returns true only when a row exists with a non-zero
        /// GatewayAccess; at most one row is read.
        /// </summary>
        public bool AccountGatewayAccessGet(string strCallsign)
        {
            strCallsign = BaseCallsign(strCallsign);
            string strQuery = @"SELECT GatewayAccess FROM Callsigns WHERE (Callsign=@p0);";
            SQLiteCommand cmd = CreateParamCommand(strQuery, strCallsign);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            bool blnReturn = false;
            while (rdr.Read())
            {
                if ((long)rdr["GatewayAccess"] == 0)
                    break;
                else
                    blnReturn = true;
                break;
            }
            return blnReturn;
        }

        public bool AddGroupAddress(string strCallsign, string strAddress, string strEnteredBy, string strSubjectContains)
        {
            if (strCallsign == "")
                return true;

            string strSQL;

            // If we have a non-empty list, add it
            if (strAddress != "")
            {
                ExecuteParamNonQuery(@"DELETE FROM GroupAddresses WHERE (Callsign=@p0 AND Address=@p1);", strCallsign, strAddress);
                strSQL = "INSERT INTO GroupAddresses (Timestamp,Callsign,Address,SubjectFilter,EnteredBy) VALUES ('" + CurrentNetTime() + "',@p0,@p1,@p2,@p3);";
            }
            else
                strSQL = "DELETE FROM GroupAddresses WHERE (Callsign=@p0);";

            return ExecuteParamNonQuery(strSQL, strCallsign, strAddress, strSubjectContains, strEnteredBy);
        }

        /// <summary>
        /// Returns the fixed default challenge, so every hash computed by AddCallsign shares it.
        /// </summary>
        public string GetHashcodeChallenge()
        {
            return strDefaultPasswordChallenge;
        }

        // Return a list of callsigns with a password hash
        public List<Enumerations.PasswordEntry> DownloadPasswords()
        {
            // Lists only rows with a non-empty hash, whatever their SecureLogin flag.
            List<Enumerations.PasswordEntry> lstPasswords = new List<Enumerations.PasswordEntry>();
            Enumerations.PasswordEntry objEntry;

            string strQuery = @"SELECT Callsign,PasswordHash,PasswordChallenge,SecureLogin FROM Callsigns;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                string strPasswordHash = (string)rdr["PasswordHash"];
                if (strPasswordHash != "")
                {
                    objEntry = new Enumerations.PasswordEntry();
                    objEntry.strCallsign = (string)rdr["Callsign"];
                    objEntry.strPasswordHash = strPasswordHash;
                    objEntry.strChallenge = (string)rdr["PasswordChallenge"];
                    lstPasswords.Add(objEntry);
                }
            }
            return lstPasswords;
        }

        // Return all group addresses in our database
        public List<GroupAddressRecord> GetGroupAddresses()
        {
            // Maps each GroupAddresses row to a record, with the Callsign column as GroupCallsign
            // and SubjectFilter as SubjectContains.
            List<GroupAddressRecord> lstGroupAddresses = new List<GroupAddressRecord>();
            GroupAddressRecord objEntry;

            string strQuery = @"SELECT * FROM GroupAddresses;";
            SQLiteCommand cmd = new SQLiteCommand(strQuery, objSQLconnection);
            SQLiteDataReader rdr = cmd.ExecuteReader();
            while (rdr.Read())
            {
                objEntry = new GroupAddressRecord();
                objEntry.Address = (string)rdr["Address"];
                objEntry.EnteredBy = (string)rdr["EnteredBy"];
                objEntry.GroupCallsign = (string)rdr["Callsign"];
                objEntry.SubjectContains = (string)rdr["SubjectFilter"];
                lstGroupAddresses.Add(objEntry);
            }

            return lstGroupAddresses;
        }
        #endregion

        #region External records

        /// <summary>
        /// Filled by GetMasterRMSList and GetKnownMasterRMS; a LastUpdate of zeros reads as
        /// DateTime.MinValue.
        /// </summary>
        public class MasterRMS
        {
            public string strCallsign;
            public bool blnEnabled;
            public DateTime dttLastUpdate;
        }

        #endregion

        #region Database table formats

        #region PoSync server

        /// <summary>
        /// Holds per-station settings and runtime state in memory. The constructor sets the default
        /// port, a next-send time of MinValue, which sorts before any real time, and a session
        /// start of MaxValue.
        /// </summary>
        public class PoSyncStation
        {
            public bool blnEnable = true;
            public string strCallsign = "";
            public string strAddress = "";
            public int intPort;
            public string strIP = "";
            public string strPassword = "";
            public string strNote = "";
            public DateTime dttNextSend;
            /// <summary>
            /// Each station carries its own lock object, separate from objPoSyncDbLock.
            /// </summary>
            public object objDbLock=new object();
            public string strLatitude = "";
            public string strLongitude = "";
            public Thread thrOutgoingThread;
            public bool blnIncomingActive;
            public PoSyncStation objIncomingStation;
            public bool blnOutgoingSuccessful;
            public DateTime dttOutgoingSessionStart;

            public PoSyncStation()
            {
                intPort = intPoSyncDefPort;
                dttNextSend = DateTime.MinValue;
                dttOutgoingSessionStart = DateTime.MaxValue;
            }
        }

        /// <summary>
        /// Filled by PoSyncGetStats. The MinValue defaults match the value that zero timestamps
        /// parse to.
        /// </summary>
        public class PoSyncStats
        {
            public long intNumTries;
            public long intNumPending;
            public DateTime dttLastTry;
            public DateTime dttLastSuccess;
            public DateTime dttLastIncoming;

            public PoSyncStats()
            {
                dttLastTry = DateTime.MinValue;
                dttLastSuccess = DateTime.MinValue;
                dttLastIncoming = DateTime.MinValue;
            }
        }

        #endregion

        /// <summary>
        /// Each segment ends in \n so that CreateTables reads one statement per line; the
        /// BlockedCallsigns and Mps index segments have no \n and share a line with the following
        /// statement. The primary keys here are what the delete-then-insert updates elsewhere rely
        /// on, and every statement uses IF NOT EXISTS, so reruns keep existing data.
        /// </summary>
        private static string strTableCommands =
            // Tables for general use

            "CREATE TABLE IF NOT EXISTS DatabaseVersion (VersionType TEXT NOT NULL,Version INTEGER NOT NULL);\n" +

            // Create table of blocked callsigns. 
            "CREATE TABLE IF NOT EXISTS BlockedCallsigns (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL PRIMARY KEY);" +

            // Create table of callsigns with miscellaneous attributes
            "CREATE TABLE IF NOT EXISTS GroupAddresses (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Address TEXT NOT NULL, SubjectFilter TEXT NOT NULL, EnteredBy TEXT NOT NULL, PRIMARY KEY (Callsign, Address));\n" +
            "CREATE TABLE IF NOT EXISTS Callsigns (Timestamp TEXT NOT NULL, Callsign TEXT PRIMARY KEY, Prefix TEXT NOT NULL DEFAULT '', Suffix TEXT NOT NULL DEFAULT '', PasswordHash TEXT DEFAULT '', PasswordChallenge TEXT DEFAULT '', Tactical INTEGER NOT NULL DEFAULT 0, NoPurge INTEGER NOT NULL DEFAULT 0, UseWhitelist INTEGER NOT NULL DEFAULT 0, Attachments INTEGER NOT NULL DEFAULT 0, GatewayAccess INTEGER NOT NULL DEFAULT 0, SecureLogin INTEGER NOT NULL DEFAULT 0, Options INTEGER NOT NULL DEFAULT 0, HF INTEGER NOT NULL DEFAULT 0);\n" +
            "CREATE INDEX IF NOT EXISTS GroupAddresses_Callsign_idx ON GroupAddresses (Callsign);\n" +

            // Create table of MPS entries
            "CREATE TABLE IF NOT EXISTS Mps (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, MPSCallsign TEXT NOT NULL, PRIMARY KEY (Callsign, MPSCallsign));\n" +
            "CREATE INDEX IF NOT EXISTS Mps_Callsign_idx ON Mps (Callsign);" +

            // Send/receive parameters
            "CREATE TABLE IF NOT EXISTS RadioNetworkParams (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Param TEXT NOT NULL, Value TEXT, PRIMARY KEY (Callsign, Param));\n" +
            "CREATE TABLE IF NOT EXISTS Versions (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Program TEXT NOT NULL, Version TEXT, Options TEXT, PRIMARY KEY (Callsign, Program));\n" +

            // This is the list of all RMS channels
            "CREATE TABLE IF NOT EXISTS RMSChannels (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, BaseCallsign TEXT NOT NULL, GridSquare TEXT NOT NULL, Frequency INTEGER NOT NULL DEFAULT 0, Mode INTEGER NOT NULL DEFAULT 0, Baud TEXT NOT NULL DEFAULT '0', Power INTEGER NOT NULL DEFAULT 0, Height INTEGER NOT NULL DEFAULT 0, Gain INTEGER NOT NULL DEFAULT 0, Direction INTEGER NOT NULL DEFAULT 0, Hours TINYTEXT NOT NULL, ServiceCode TEXT NOT NULL, PRIMARY KEY (Callsign, Frequency, Mode));\n" +
            "CREATE INDEX IF NOT EXISTS RMSChannels_Callsign_idx ON RMSChannels (Callsign);\n" +
            "CREATE INDEX IF NOT EXISTS RMSChannels_Frequency_idx ON RMSChannels (Frequency);\n" +
            "CREATE INDEX IF NOT EXISTS RMSChannels_Timestamp_idx ON RMSChannels (Timestamp);\n" +

            // This is the table of Sysop records
            "CREATE TABLE IF NOT EXISTS SysopRecords (Timestamp TEXT NOT NULL, Callsign TEXT PRIMARY KEY, GridSquare TEXT NOT NULL, SysopName TEXT NOT NULL, StreetAddress1 TEXT NOT NULL, StreetAddress2 TEXT NOT NULL, City TEXT NOT NULL, State TEXT NOT NULL, Country TEXT NOT NULL, PostalCode TEXT NOT NULL, EMail TEXT NOT NULL, Phones TEXT NOT NULL, WebSite TEXT NOT NULL, AdditionalData TEXT NOT NULL);\n" +

            // Master list of transactions by sequential number
            "CREATE TABLE IF NOT EXISTS Transactions (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Sequence INTEGER, SQLCommand TEXT);\n" +
            "CREATE INDEX IF NOT EXISTS Transactions_Callsign_idx ON Transactions (Callsign);\n" +

            // This is the table of RMS servers that we transfer information to
            // Last transaction ID is the last transaction number successfully transferred to the RMS server.
            // Enabled: 0 will not send to that RMS
            "CREATE TABLE IF NOT EXISTS RMSMaster (Callsign TEXT PRIMARY KEY NOT NULL, Enabled TEXT DEFAULT '1', LastUpdate TEXT NOT NULL, LastTransactionID INTEGER);\n" +

            // Transaction history of updates we have received from other RMS servers
            "CREATE TABLE IF NOT EXISTS TransactionHistory (Callsign TEXT NOT NULL, TransactionTimestamp TEXT NOT NULL, Timestamp TEXT NOT NULL);\n" +
            "CREATE INDEX IF NOT EXISTS TransactionsHistory_Callsign_idx ON TransactionHistory (Callsign);\n" +
            "CREATE TABLE IF NOT EXISTS CallHistory (Callsign TEXT PRIMARY KEY, Timestamp TEXT NOT NULL, Json TEXT NOT NULL);\n" +
            "CREATE INDEX IF NOT EXISTS CallHistory_Timestamp_idx ON CallHistory (Timestamp);\n" +

            "CREATE TABLE IF NOT EXISTS RelayRegister (MessageId TEXT NOT NULL PRIMARY KEY, Sender TEXT, Time TEXT, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayDestinations (MessageId TEXT NOT NULL, Destination TEXT, ForwardedTo TEXT, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE INDEX IF NOT EXISTS RelayDestinations_MessageId_idx ON RelayDestinations (MessageId);\n" +
            "CREATE INDEX IF NOT EXISTS RelayDestinations_Destination_idx ON RelayDestinations (Destination);\n" +
            "CREATE INDEX IF NOT EXISTS RelayDestinations_ForwardedTo_idx ON RelayDestinations (ForwardedTo);\n" +

            "CREATE TABLE IF NOT EXISTS RelayPending (MessageId TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayMidsSeen (MessageId TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayLocalUsers (LocalUser TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayGroupAddresses (GroupCallsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayPasswords (Callsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayEmailAuthorized (Callsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayMeshNodes (DisplayName TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);\n" +
            "CREATE TABLE IF NOT EXISTS RelayMessageLog (MessageId TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);\n" +

            // Post office sync variables
            "CREATE TABLE IF NOT EXISTS PoSync (NextTransactionNumber INTEGER DEFAULT 1, Attributes TEXT);\n" +

            // Table of remote post offices we register with
            "CREATE TABLE IF NOT EXISTS PoSyncServers (Callsign TEXT NOT NULL PRIMARY KEY, Enabled TEXT DEFAULT '1', CMSgateway TEXT DEFAULT '0', HFgateway TEXT DEFAULT '0', NumTries INTEGER DEFAULT '0', LastSuccess TEXT DEFAULT '00000000000000', LastTry TEXT DEFAULT '00000000000000', LastIncoming TEXT DEFAULT '00000000000000', Attributes TEXT);\n" +

            // PoSyncInputQueue, table of messages received
            "CREATE TABLE IF NOT EXISTS PoSyncInputQueue (TransactionNumber INTEGER PRIMARY KEY, TransactionID TEXT NOT NULL, ReceivedFrom TEXT, IPaddress TEXT, Timestamp TEXT NOT NULL, Xml TEXT, MimeLength INTEGER DEFAULT 0, Mime BLOB);\n" +
            "CREATE INDEX IF NOT EXISTS PoSyncInputQueue_Timestamp_idx ON PoSyncInputQueue (Timestamp);\n" +

            // PoSyncProcessed - table of message IDs we have processed
            "CREATE TABLE IF NOT EXISTS PoSyncProcessed (TransactionID TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);\n" +
            "CREATE INDEX IF NOT EXISTS PoSyncProcessed_Timestamp_idx ON PoSyncProcessed (Timestamp);\n" +

            // PosReachedRMS table for checking when messages reach RMS servers
            "CREATE TABLE IF NOT EXISTS PoSyncReachedRMS (MessageId_RMS TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL, MessageId TEXT NOT NULL, RMS TEXT NOT NULL, MPS TEXT);\n" +
            "CREATE INDEX IF NOT EXISTS PoSyncReachedRMS_Timestamp_idx ON PoSyncReachedRMS (Timestamp);\n" +
            "CREATE INDEX IF NOT EXISTS PoSyncReachedRMS_MessageId_idx ON PoSyncReachedRMS (MessageId);\n" +

            // Imap server password and attributes file
            "CREATE TABLE IF NOT EXISTS ImapProperties (User TEXT COLLATE NOCASE, Property TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE, Value TEXT COLLATE NOCASE, Timestamp TEXT NOT NULL);\n" +
            "CREATE INDEX IF NOT EXISTS ImapProperties_User_idx ON ImapProperties (User);\n" +
            "CREATE INDEX IF NOT EXISTS ImapProperties_Property_idx ON ImapProperties (Property);\n" +
            "CREATE INDEX IF NOT EXISTS ImapProperties_Item_idx ON ImapProperties (Item);\n" +

            // Table of Relay events. Reporttype: GW GridServices Status
            // Applications polling the relay for important user visible events.
            "CREATE TABLE IF NOT EXISTS RelayEvent (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, ReportType, Json TEXT);\n";
        #endregion
    }
}
