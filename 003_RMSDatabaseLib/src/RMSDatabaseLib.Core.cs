/*
 * Keeps a local SQLite database of network registration data (gateway channels, callsigns with
 * password hashes, group addresses, pickup stations, network parameters and sysop records) and
 * offers typed read and write methods over it. Callers first set paths with SetParameters.
 * InitializeDatabase then opens or creates the file and runs the schema script one line at a time,
 * and later methods use the connection it leaves open until CloseDatabase. PopulateTables
 * refreshes the tables from lists fetched through a WinlinkInterop object, wrapping each table's
 * writes in its own BEGIN/END pair and mostly replacing rows by deleting the keyed row and
 * inserting a new one. Writes can also be logged to the Transactions table between
 * StartTransactions and EndTransactions, and MakeTransactionXML packs the rows past a master
 * station's last sent ID into grouped XML. The non-query helpers, RecordExists and the
 * call-history methods serialize on objPoSyncDbLock, while most readers use the connection
 * directly.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.Threading;
using WinlinkInterop;
using XMLlib;
using static WinlinkInterop.Enumerations;
using MD5lib;
using System.ComponentModel;
using System.IO;
using WinlinkServiceClasses;

namespace RMSDatabaseLib
{
    public partial class RMSDatabaseLib
    {
        //--------------------------------------------------------------------
        //-- PRIVATE variables

        private string strSiteCallsign;
        /// <summary>
        /// The site's service codes split on single spaces, so two spaces in a row yield an empty
        /// entry. MatchRMSServiceCodes declares a local of the same name, which hides this field
        /// inside that method.
        /// </summary>
        private string[] aryServiceCodes;
        /// <summary>
        /// Set by SetParameters and always ends in a backslash after a successful call. The
        /// database file path is this folder followed by strDatabaseName.
        /// </summary>
        private string strDataFolder;
        /// <summary>
        /// The one shared connection. OpenDatabase creates it and CloseDatabase disposes it and
        /// sets it to null, so calls made after closing need InitializeDatabase to run again first.
        /// </summary>
        private SQLiteConnection objSQLconnection;
        /// <summary>
        /// Created from the connection in InitializeDatabase and reused by CreateTables for each
        /// schema line. Other queries build their own commands.
        /// </summary>
        private SQLiteCommand objSQLcommand;
        /// <summary>
        /// Set only for the length of a PopulateTables run. The private Populate methods read it,
        /// and PopulateMPS also reads it when no interop is passed in.
        /// </summary>
        private WinlinkInterop.WinlinkInterop objWL2KInterop;
        /// <summary>
        /// Next sequence number for RecordTransaction. StartTransactions resets it to 1 and
        /// EndTransactions resets it to 0.
        /// </summary>
        private int intTransactionSequence;
        private const string strRelayCurrentNetVersionName = "Current Net Version";

        /// <summary>
        /// Version number written to the DatabaseVersion table as the 'CurrentVersion' row each
        /// time CreateTables runs.
        /// </summary>
        private int intDatabaseVersin = 1;

        /// <summary>
        /// Space-separated service codes as passed to SetParameters. aryServiceCodes is split from
        /// this string.
        /// </summary>
        public string strSiteServiceCodes = "";
        private string strLogsFolder = "";
        private string strDatabaseName = "Network.db";
        /// <summary>
        /// Challenge used when none is supplied: SetPassword, PopulatePasswords and PopulateTables
        /// fall back to it, and GetHashcodeChallenge returns it for AddCallsign's hashing.
        /// </summary>
        private string strDefaultPasswordChallenge = "68633828";
        /// <summary>
        /// An empty value turns transaction logging off: RecordTransaction returns false and writes
        /// nothing until StartTransactions sets a callsign.
        /// </summary>
        private string strTransactionCallsign = "";
        private string strTransactionTimestamp = "";
        /// <summary>
        /// Serializes the ExecuteNonQuery overloads, RecordExists, DropTable and the call-history
        /// readers on the shared connection. Many typed readers below do not take it.
        /// </summary>
        private object objPoSyncDbLock = new object();
        private object objLogLock = new object();
        private string strRelayCurrentNetVersion = "";
        /// <summary>
        /// Copied into each WinlinkInterop that PopulateTables creates, so it must be set before
        /// that call.
        /// </summary>
        private string strWebServiceKey = "";
        private string strLastException = "";

        /// <summary>
        /// Schema script that CreateTables runs one text line at a time. Each line is sent as a
        /// single command text, so a statement split across two lines would be sent in two broken
        /// pieces. Every CREATE uses IF NOT EXISTS, so running the script against an existing file
        /// leaves existing tables and their rows alone.
        /// </summary>
        private static string strTableCommands = @"CREATE TABLE IF NOT EXISTS DatabaseVersion (VersionType TEXT NOT NULL,Version INTEGER NOT NULL);
CREATE TABLE IF NOT EXISTS BlockedCallsigns (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL PRIMARY KEY);CREATE TABLE IF NOT EXISTS GroupAddresses (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Address TEXT NOT NULL, SubjectFilter TEXT NOT NULL, EnteredBy TEXT NOT NULL, PRIMARY KEY (Callsign, Address));
CREATE TABLE IF NOT EXISTS Callsigns (Timestamp TEXT NOT NULL, Callsign TEXT PRIMARY KEY, Prefix TEXT NOT NULL DEFAULT '', Suffix TEXT NOT NULL DEFAULT '', PasswordHash TEXT DEFAULT '', PasswordChallenge TEXT DEFAULT '', Tactical INTEGER NOT NULL DEFAULT 0, NoPurge INTEGER NOT NULL DEFAULT 0, UseWhitelist INTEGER NOT NULL DEFAULT 0, Attachments INTEGER NOT NULL DEFAULT 0, GatewayAccess INTEGER NOT NULL DEFAULT 0, SecureLogin INTEGER NOT NULL DEFAULT 0, Options INTEGER NOT NULL DEFAULT 0, HF INTEGER NOT NULL DEFAULT 0);
CREATE INDEX IF NOT EXISTS GroupAddresses_Callsign_idx ON GroupAddresses (Callsign);
CREATE TABLE IF NOT EXISTS Mps (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, MPSCallsign TEXT NOT NULL, PRIMARY KEY (Callsign, MPSCallsign));
CREATE INDEX IF NOT EXISTS Mps_Callsign_idx ON Mps (Callsign);CREATE TABLE IF NOT EXISTS RadioNetworkParams (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Param TEXT NOT NULL, Value TEXT, PRIMARY KEY (Callsign, Param));
CREATE TABLE IF NOT EXISTS Versions (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Program TEXT NOT NULL, Version TEXT, Options TEXT, PRIMARY KEY (Callsign, Program));
CREATE TABLE IF NOT EXISTS RMSChannels (Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, BaseCallsign TEXT NOT NULL, GridSquare TEXT NOT NULL, Frequency INTEGER NOT NULL DEFAULT 0, Mode INTEGER NOT NULL DEFAULT 0, Baud TEXT NOT NULL DEFAULT '0', Power INTEGER NOT NULL DEFAULT 0, Height INTEGER NOT NULL DEFAULT 0, Gain INTEGER NOT NULL DEFAULT 0, Direction INTEGER NOT NULL DEFAULT 0, Hours TINYTEXT NOT NULL, ServiceCode TEXT NOT NULL, PRIMARY KEY (Callsign, Frequency, Mode));
CREATE INDEX IF NOT EXISTS RMSChannels_Callsign_idx ON RMSChannels (Callsign);
CREATE INDEX IF NOT EXISTS RMSChannels_Frequency_idx ON RMSChannels (Frequency);
CREATE INDEX IF NOT EXISTS RMSChannels_Timestamp_idx ON RMSChannels (Timestamp);
CREATE TABLE IF NOT EXISTS SysopRecords (Timestamp TEXT NOT NULL, Callsign TEXT PRIMARY KEY, GridSquare TEXT NOT NULL, SysopName TEXT NOT NULL, StreetAddress1 TEXT NOT NULL, StreetAddress2 TEXT NOT NULL, City TEXT NOT NULL, State TEXT NOT NULL, Country TEXT NOT NULL, PostalCode TEXT NOT NULL, EMail TEXT NOT NULL, Phones TEXT NOT NULL, WebSite TEXT NOT NULL, AdditionalData TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS Transactions (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, Timestamp TEXT NOT NULL, Callsign TEXT NOT NULL, Sequence INTEGER, SQLCommand TEXT);
CREATE INDEX IF NOT EXISTS Transactions_Callsign_idx ON Transactions (Callsign);
CREATE TABLE IF NOT EXISTS RMSMaster (Callsign TEXT PRIMARY KEY NOT NULL, Enabled TEXT DEFAULT '1', LastUpdate TEXT NOT NULL, LastTransactionID INTEGER);
CREATE TABLE IF NOT EXISTS TransactionHistory (Callsign TEXT NOT NULL, TransactionTimestamp TEXT NOT NULL, Timestamp TEXT NOT NULL);
CREATE INDEX IF NOT EXISTS TransactionsHistory_Callsign_idx ON TransactionHistory (Callsign);
CREATE TABLE IF NOT EXISTS SystemCallHistory (Path TEXT PRIMARY KEY, Timestamp TEXT NOT NULL, Json TEXT NOT NULL);
CREATE INDEX IF NOT EXISTS SystemCallHistory_Timestamp_idx ON SystemCallHistory (Timestamp);
CREATE TABLE IF NOT EXISTS RelayRegister (MessageId TEXT NOT NULL PRIMARY KEY, Sender TEXT, Time TEXT, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayDestinations (MessageId TEXT NOT NULL, Destination TEXT, ForwardedTo TEXT, Json TEXT, Timestamp TEXT NOT NULL);
CREATE INDEX IF NOT EXISTS RelayDestinations_MessageId_idx ON RelayDestinations (MessageId);
CREATE INDEX IF NOT EXISTS RelayDestinations_Destination_idx ON RelayDestinations (Destination);
CREATE INDEX IF NOT EXISTS RelayDestinations_ForwardedTo_idx ON RelayDestinations (ForwardedTo);
CREATE TABLE IF NOT EXISTS RelayPending (MessageId TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayMidsSeen (MessageId TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayLocalUsers (LocalUser TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayGroupAddresses (GroupCallsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayPasswords (Callsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayEmailAuthorized (Callsign TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayMeshNodes (DisplayName TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayMessageLog (MessageId TEXT NOT NULL PRIMARY KEY, Json TEXT, Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS RelayNetVersions (Name TEXT NOT NULL PRIMARY KEY, Value TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS PoSync (NextTransactionNumber INTEGER DEFAULT 1, Attributes TEXT);
CREATE TABLE IF NOT EXISTS PoSyncServers (Callsign TEXT NOT NULL PRIMARY KEY, Enabled TEXT DEFAULT '1', CMSgateway TEXT DEFAULT '0', HFgateway TEXT DEFAULT '0', NumTries INTEGER DEFAULT '0', LastSuccess TEXT DEFAULT '00000000000000', LastTry TEXT DEFAULT '00000000000000', LastIncoming TEXT DEFAULT '00000000000000', Attributes TEXT);
CREATE TABLE IF NOT EXISTS PoSyncInputQueue (TransactionNumber INTEGER PRIMARY KEY, TransactionID TEXT NOT NULL, ReceivedFrom TEXT, IPaddress TEXT, Timestamp TEXT NOT NULL, Xml TEXT, MimeLength INTEGER DEFAULT 0, Mime BLOB);
CREATE INDEX IF NOT EXISTS PoSyncInputQueue_Timestamp_idx ON PoSyncInputQueue (Timestamp);
CREATE TABLE IF NOT EXISTS PoSyncProcessed (TransactionID TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL);
CREATE INDEX IF NOT EXISTS PoSyncProcessed_Timestamp_idx ON PoSyncProcessed (Timestamp);
CREATE TABLE IF NOT EXISTS PoSyncReachedRMS (MessageId_RMS TEXT NOT NULL PRIMARY KEY, Timestamp TEXT NOT NULL, MessageId TEXT NOT NULL, RMS TEXT NOT NULL, MPS TEXT);
CREATE INDEX IF NOT EXISTS PoSyncReachedRMS_Timestamp_idx ON PoSyncReachedRMS (Timestamp);
CREATE INDEX IF NOT EXISTS PoSyncReachedRMS_MessageId_idx ON PoSyncReachedRMS (MessageId);
CREATE TABLE IF NOT EXISTS ImapProperties (User TEXT COLLATE NOCASE, Property TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE, Value TEXT COLLATE NOCASE, Timestamp TEXT NOT NULL);
CREATE INDEX IF NOT EXISTS ImapProperties_User_idx ON ImapProperties (User);
CREATE INDEX IF NOT EXISTS ImapProperties_Property_idx ON ImapProperties (Property);
CREATE INDEX IF NOT EXISTS ImapProperties_Item_idx ON ImapProperties (Item);
CREATE TABLE IF NOT EXISTS RelayEvent (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, ReportType, Json TEXT);
";

        /// <summary>
        /// Plain record for one master station, filled from RMSMaster rows by GetMasterRMSList and
        /// from RMSRelayVersion parameters by GetKnownMasterRMS.
        /// </summary>
        public class MasterRMS
        {
            public string strCallsign;
            public bool blnEnabled;
            /// <summary>
            /// Parsed with ParseNetTime. A row that AddMasterRMS has just inserted holds the
            /// all-zero stamp '00000000000000' here.
            /// </summary>
            public DateTime dttLastUpdate;
        };

        //--------------------------------------------------------------------
        //-- PUBLIC entry points

        public RMSDatabaseLib()
        {
        }

        //-- The public entry points.

        public bool SetParameters(string strCallsignArg, string strServiceCodesArg, string strDataFolderArg, string strDatabaseNameArg = "Network.db")
        {
            // Trim is called on every argument, so none of them may be null. Each field is
            // assigned before validation, so a false return still leaves the new values in place.
            strSiteCallsign = strCallsignArg.Trim();
            strSiteServiceCodes = strServiceCodesArg;
            aryServiceCodes = strSiteServiceCodes.Split(' ');
            strDataFolder = strDataFolderArg.Trim();
            strDatabaseName = strDatabaseNameArg.Trim();

            // Empty service codes are accepted. Only callsign, folder and file name are required.
            if (strSiteCallsign == "" || strDataFolder == "" || strDatabaseName == "")
            {
                return false;
            };

            // Makes sure strDataFolder + strDatabaseName forms a path. For example, "C:\Data"
            // becomes "C:\Data\" and the file becomes "C:\Data\Network.db".
            if (strDataFolder.EndsWith(@"\") == false)
            {
                strDataFolder = strDataFolder + @"\";
            };

            return true;
        }

        public void SetLogsFolder(string strFolder)
        {
            // A null folder is ignored and leaves the previous value, which starts as "". An empty
            // string is stored as given.
            if (strFolder != null)
            {
                strLogsFolder = strFolder;
            };
        }

        public void SetApiServer(string strServer)
        {
            //-- Obsolete, placeholder.
        }

        public void SetWebServiceKey(string strKey)
        {
            //-- Secret key given to us by Winlink to gain access to their Web services.
            strWebServiceKey = strKey;
        }

        /// <summary>
        /// Returns true when the file is absent or was deleted, and false only when the delete
        /// throws.
        /// </summary>
        public bool DeleteDatabase()
        {
            //-- This deletes the database file; otherwise this method does not change anything already in the database.
            bool blnReturnValue = true;
            string strFilePath = strDataFolder + strDatabaseName;
            if (System.IO.File.Exists(strFilePath) == true)
            {
                try
                {
                    // Runs while the file still exists so the relay's current net version can be
                    // put back by the RestoreRelayCurrentNetVersion step in InitializeDatabase.
                    CacheRelayCurrentNetVersionIfPresent();
                    System.IO.File.Delete(strFilePath);
                    blnReturnValue = true;
                }
                catch (Exception ex)
                {
                    DbException(ex, "DeleteDatabase");
                    blnReturnValue = false;
                };
            };

            return blnReturnValue;
        }

        /// <summary>
        /// The order matters: OpenDatabase must succeed before the command object exists,
        /// CreateTables needs that command, and the cache step has to read the old row before the
        /// schema script runs so that the restore step can put it back afterwards.
        /// </summary>
        public bool InitializeDatabase()
        {
            //-- This method must be called before any other database operation.
            if (OpenDatabase() == false)
            {
                return false;
            };

            // CreateTables uses this command object, so it must be created before the schema runs.
            objSQLcommand = objSQLconnection.CreateCommand();

            //-- Cache the RMS Relay local Current Net Version row first, create the
            //-- schema, then restore it. Do not create a new Current Net Version here;
            //-- missing values must be left for an explicit Relay/Web/Tactical operation to decide.
            CacheRelayCurrentNetVersionIfPresent();

            // Stops at the first schema line that fails. Tables created by earlier lines stay in
            // the file.
            if (CreateTables() == false)
            {
                return false;
            };

            if (RestoreRelayCurrentNetVersion() == false)
            {
                return false;
            };

            return true;
        }

        /// <summary>
        /// Creates the folder and an empty file if needed, then opens a new connection and stores
        /// it in objSQLconnection. Any exception is passed to DbException and turned into false.
        /// </summary>
        private bool OpenDatabase()
        {
            //-- Open and/or create the SQLite database.

            if (System.IO.Directory.Exists(strDataFolder) == false)
            {
                System.IO.Directory.CreateDirectory(strDataFolder);
            }

            string strFilePath = strDataFolder + strDatabaseName;
            if (System.IO.File.Exists(strFilePath) == false)
            {
                try
                {
                    SQLiteConnection.CreateFile(strFilePath);
                }
                catch (Exception ex)
                {
                    DbException(ex, "OpenDatabase1");
                    return false;
                }
            };

            try
            {
                objSQLconnection = new SQLiteConnection();
                // Backslashes in the stored path are converted to the platform separator here
                // only. For example, "data\Network.db" becomes "data/Network.db" on a system whose
                // separator is '/'.
                objSQLconnection.ConnectionString = "Data Source=" + strFilePath.Replace('\\', System.IO.Path.DirectorySeparatorChar) + ";";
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
        /// Closes, pauses 100 ms, disposes the shared command and connection, clears both
        /// references, forces a garbage collection and pauses again. If the database was never
        /// opened, the null reference throws inside the try and goes to DbException instead of out
        /// to the caller.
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
                System.GC.Collect();
                Thread.Sleep(100);
            }
            catch (Exception ex)
            {
                DbException(ex, "CloseDatabase");
            }
        }

        /// <summary>
        /// Runs strTableCommands line by line through the shared command. The first line that
        /// throws is reported with its text and ends the method with false. The later lines do not
        /// run.
        /// </summary>
        private bool CreateTables()
        {
            //-- Returns true if no error.

            string strLine;

            // StringReader.ReadLine splits on CR, LF or CRLF and returns null after the last line,
            // so the trailing newline of the script adds no empty command.
            StringReader srCommandLines = new StringReader(strTableCommands);
            while ((strLine = srCommandLines.ReadLine()) != null)
            {
                try
                {
                    objSQLcommand.CommandText = strLine;
                    objSQLcommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex,"Exception on " + strLine);
                    return false;
                }
            };

            //-- Set the current database version number (in case the code requires a different number schema later).
            ExecuteNonQuery("DELETE FROM DatabaseVersion WHERE VersionType='CurrentVersion';");
            // Deleting and then inserting keeps exactly one 'CurrentVersion' row however many
            // times the schema runs. The results of these two calls are not part of the method's
            // return value.
            ExecuteNonQuery("INSERT INTO DatabaseVersion (VersionType,Version) VALUES ('CurrentVersion','" + intDatabaseVersin.ToString() + "');");

            return true;
        }

        /// <summary>
        /// Refreshes the local tables from the network lists. Returns "" when every step succeeded,
        /// or an error message. A failure to reach the Internet, to reinitialize or to load
        /// channels ends the run at once. Later failures let the remaining steps run, and each one
        /// overwrites strReturnValue, so only the last failing step's message comes back.
        /// </summary>
        public string PopulateTables(bool blnRecreateDatabase, string strServiceCodes, string strPasswordChallenge = "")
        {
            bool blnSuccess;
            string strReturnValue = "";

            objWL2KInterop = new WinlinkInterop.WinlinkInterop(strSiteCallsign);
            objWL2KInterop.SetWebServiceKey(strWebServiceKey);

            // Checked before any deletion so that a recreate request never leaves an empty
            // database when the lists cannot be downloaded.
            if (objWL2KInterop.HaveInternetConnection("Relay:PopulateTables", false) == false)
            {
                //-- Don't recreate the database if we don't have an Internet connection.
                return "Your computer is not currently connected to the Internet.";
            }

            // DeleteDatabase's result is not checked. InitializeDatabase then opens whatever file
            // is present, or creates a new one, and builds the schema.
            if (blnRecreateDatabase == true)
            {
                DeleteDatabase();
                blnSuccess = InitializeDatabase();
                if (blnSuccess == false)
                {
                    return "Error initializing database";
                }
            }

            // Channels load first because PopulateChannels also creates Callsigns rows with
            // GatewayAccess set. The password step that follows then updates those rows instead of
            // adding them.
            blnSuccess = PopulateChannels(strServiceCodes);
            if (blnSuccess == false)
            {
                return "Error populating the RMSChannels table";
            }

            // Empty means the caller has no challenge of their own. The default is also applied
            // inside PopulatePasswords, so both paths use the same value.
            if (strPasswordChallenge == "")
            {
                strPasswordChallenge = strDefaultPasswordChallenge;
            }

            blnSuccess = PopulatePasswords(strPasswordChallenge);
            if (blnSuccess == false)
            {
                strReturnValue = "Error populating Passwords table";
            }

            blnSuccess = PopulateGroupAddresses();
            if (blnSuccess == false)
            {
                strReturnValue = "Error populating GroupAddresses table";
            }

            blnSuccess = PopulateMPS();
            if (blnSuccess == false)
            {
                strReturnValue = "Error populating MPS table";
            }

            blnSuccess = PopulateRadioNetworkParameters(strServiceCodes);
            if (blnSuccess == false)
            {
                strReturnValue = "Error populating RadioNetworkParameters table";
            }

            blnSuccess = PopulateSysopRecords();
            if (blnSuccess == false)
            {
                strReturnValue = "Error populating SysopRecords table";
            }

            // Clearing the field ends the window in which the private Populate methods and a
            // no-argument PopulateMPS can use it.
            objWL2KInterop = null;

            return strReturnValue;
        }

        /// <summary>
        /// Writes every reported HF channel and makes sure each channel's base callsign has a
        /// Callsigns row with GatewayAccess 1. The whole loop runs inside one BEGIN/END pair on the
        /// shared connection.
        /// </summary>
        private bool PopulateChannels(string strServiceCodes)
        {
            // strServiceCodes is passed to the remote report, and PostGatewayChannelRecord later
            // checks the codes again locally through MatchServiceCodes.
            List<GatewayChannelReportRecord> lstChannels = objWL2KInterop.GatewayChannelReportHF(strServiceCodes);

            //-- Only populate the Callsigns that are not already there.
            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }
            foreach (GatewayChannelReportRecord objRecord in lstChannels)
            {
                string strBaseCallsign = BaseCallsign(objRecord.Callsign);
                // Power, height, gain and direction are fixed at 100, 25, 1 and 0. The baud comes
                // from the interop's own ModeToBaud. The returned message is ignored, so a channel
                // that fails validation is skipped silently.
                PostGatewayChannelRecord(strBaseCallsign, objRecord.Callsign, objRecord.Gridsquare, objRecord.Frequency, objRecord.Mode, objWL2KInterop.ModeToBaud(objRecord.Mode).ToString(), 100, 25, 1, 0, objRecord.Hours, objRecord.ServiceCode);
                // A known base callsign gets only its GatewayAccess flag set. The INTEGER column
                // stores the text '1' as the number 1. Its other fields are left as they were.
                if (CallsignKnown(strBaseCallsign) == true)
                {
                    //-- Already exists; check to see if this one is registered for gateway access.
                    string strSQL = "UPDATE Callsigns SET GatewayAccess='1' WHERE Callsign=@Callsign;";
                    Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                    dicParameters.Add("@Callsign", strBaseCallsign);
                    ExecuteNonQuery(strSQL, dicParameters);
                }
                else
                {
                    //-- Not in our list; add it.
                    CallsignEntry objEntry = new CallsignEntry();
                    // A new CallsignEntry carries only the callsign and the gateway flag.
                    // AddCallsign fills the other columns from the entry's default values.
                    objEntry.strCallsign = strBaseCallsign;
                    objEntry.intGatewayAccess = 1L;
                    AddCallsign(objEntry);
                }
            }
            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Downloads the site's password list and a second list requested with the final flag true.
        /// Callsigns missing from the second list are stored with an empty hash, and SetPassword
        /// turns an empty hash into SecureLogin 0.
        /// </summary>
        private bool PopulatePasswords(string strPasswordChallenge = "")
        {
            //-- Optional parameter strPasswordChallenge lets the user provide their own password challenge that they used to get cert.api key.

            if (strPasswordChallenge == "")
            {
                strPasswordChallenge = strDefaultPasswordChallenge;
            }

            // A null list counts as a failed download and stops the method before any write.
            List<PasswordEntry> lstPasswords = objWL2KInterop.DownloadPasswords(strSiteCallsign, strPasswordChallenge,  false, false);
            if (lstPasswords == null)
            {
                return false;
            }

            //-- For the P2P list, we only check for a callsign being in it; proves they are registered for P2P server usage.
            List<PasswordEntry> lstPasswords2 = objWL2KInterop.DownloadPasswords(strSiteCallsign, strPasswordChallenge, false, true);
            // Only membership in this second list is used. Its hashes are never read.
            if (lstPasswords2 == null)
            {
                return false;
            }
            // Add throws if the second list repeats a callsign. That exception is not caught here
            // and propagates out of PopulateTables.
            Dictionary<string, bool> dicP2PRegistered = new Dictionary<string, bool>();
            foreach (PasswordEntry objEntry in lstPasswords2)
            {
                dicP2PRegistered.Add(objEntry.strCallsign, true);
            }

            string strHashcode;

            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            // Example: if callsign A has hash H and appears in both lists, it is stored with H and
            // SecureLogin 1. If B appears only in the first list, it is stored with "" and
            // SecureLogin 0.
            foreach (PasswordEntry objEntry in lstPasswords)
            {
                strHashcode = objEntry.strPasswordHash;
                if (dicP2PRegistered.ContainsKey(objEntry.strCallsign) == false)
                {
                    strHashcode = "";
                }
                // The first SetPassword failure returns false at once and leaves the remaining
                // entries unprocessed.
                if (SetPassword(objEntry.strCallsign, strPasswordChallenge, strHashcode) == false)
                {
                    return false;
                }
            }

            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Unlike the other Populate methods, an empty download counts as failure as well as a null
        /// one, so "Error populating GroupAddresses table" is also reported when the remote list is
        /// simply empty.
        /// </summary>
        private bool PopulateGroupAddresses()
        {

            List<GroupAddressRecord> lstAll = objWL2KInterop.DownloadGroupAddresses();
            if(lstAll == null  || lstAll.Count==0)
            {
                return false;
            }

            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            foreach(GroupAddressRecord objEntry in lstAll)
            {
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", objEntry.GroupCallsign ?? "");
                dicParameters.Add("@Address", objEntry.Address ?? "");

                // Deleting the (Callsign, Address) primary-key row first makes the insert below
                // act as an upsert. Null fields are bound as "" so that the NOT NULL columns
                // accept them.
                ExecuteNonQuery("DELETE FROM GroupAddresses WHERE Callsign=@Callsign AND Address=@Address;", dicParameters);

                // The insert result is not checked, so one failing row does not stop the loop or
                // change the return value.
                string strSQL = "INSERT INTO GroupAddresses (Timestamp,Callsign,Address,SubjectFilter,EnteredBy) VALUES (@Timestamp,@Callsign,@Address,@SubjectFilter,@EnteredBy);";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Timestamp", CurrentNetTime());
                dicParameters2.Add("@Callsign", objEntry.GroupCallsign ?? "");
                dicParameters2.Add("@Address", objEntry.Address ?? "");
                dicParameters2.Add("@SubjectFilter", objEntry.SubjectContains ?? "");
                dicParameters2.Add("@EnteredBy", objEntry.EnteredBy ?? "");
                ExecuteNonQuery(strSQL, dicParameters2);
            };

            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Public so it can be called with a separate interop. Called with no argument, it needs
        /// objWL2KInterop, which is set only while PopulateTables runs.
        /// </summary>
        public bool PopulateMPS(WinlinkInterop.WinlinkInterop objInterop = null)
        {
            if (objInterop == null)
            {
                objInterop = objWL2KInterop;
                //-- No WinLinkInterop was specified, use the one we create earlier.
            };

            // A null list is failure. An empty list commits an empty transaction and returns true.
            List<MessagePickupStationRecord> lstMPS = objInterop.GetAllMPS(strSiteCallsign);
            if (lstMPS == null)
            {
                return false;
            }

            //-- If we have references to MPS callsigns that we do not have listed in our our database as registered RMS Relays,
            //-- that is, not registered with RMS P2P Servers, then we don't load those till we already know about them.
            //-- Otherwise, they'll get an error on the relay attempt to that callsign that haven't registered as a P2P Server.

            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            foreach (MessagePickupStationRecord objRecord in lstMPS)
            {
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", objRecord.Callsign ?? "");
                dicParameters.Add("@MPSCallsign", objRecord.MpsCallsign ?? "");
                ExecuteNonQuery("DELETE FROM Mps WHERE Callsign=@Callsign AND MPSCallsign=@MPSCallsign;", dicParameters);
                string strSQL = "INSERT INTO Mps (Timestamp,Callsign,MPSCallsign) VALUES (@Timestamp,@Callsign,@MPSCallsign);";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Timestamp", CurrentNetTime());
                dicParameters2.Add("@Callsign", objRecord.Callsign ?? "");
                dicParameters2.Add("@MPSCallsign", objRecord.MpsCallsign ?? "");
                // Unlike PopulateGroupAddresses, a failed insert returns false at once. Rows
                // written earlier in this pass were replaced before that point.
                if (ExecuteNonQuery(strSQL, dicParameters2) == false)
                {
                    return false;
                }
            }

            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the row count of Mps, -1 if the count query yields no row, or -2 after an
        /// exception passed to DbException.
        /// </summary>
        public int MPSCount()
        {
            int intReturn = 0;
            try
            {
                SQLiteCommand command = new SQLiteCommand("SELECT Count(*) FROM Mps", objSQLconnection);
                using SQLiteDataReader reader = command.ExecuteReader();
                if (reader.Read())
                {
                    // SQLite returns COUNT(*) as a 64-bit integer, so it is unboxed as Int64
                    // before narrowing to int.
                    intReturn = (int)(Int64)reader[0];
                }
                else
                {
                    intReturn = -1;
                }
                reader.Close();
                command = null;
            }
            catch (Exception ex)
            {
                DbException(ex, "MPSCount");
                intReturn = -2;
            }

            return intReturn;
        }

        /// <summary>
        /// Replaces network parameter rows, keeping only those whose callsign is "GLOBAL" or a
        /// relay whose advertised service codes overlap strServiceCodes.
        /// </summary>
        private bool PopulateRadioNetworkParameters(string strServiceCodes)
        {
            List<ParamRecord> lstParameters = objWL2KInterop.GetAllNetworkParameters();
            if (lstParameters == null)
            {
                return false;
            }

            //-- This function returns a dictionary with callsign keys for the relays that match our service codes.
            Dictionary<string, string> dicAllowed = MatchRMSServiceCodes(lstParameters, strServiceCodes);

            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            // The delete below runs for every downloaded (Callsign, Param), including ones that
            // will be skipped. A relay that no longer matches our service codes therefore loses
            // its stored rows.
            foreach (ParamRecord objRecord in lstParameters)
            {
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", objRecord.Callsign ?? "");
                dicParameters.Add("@Param", objRecord.Param ?? "");
                ExecuteNonQuery("DELETE FROM RadioNetworkParams WHERE Callsign=@Callsign AND Param=@Param;", dicParameters);

                // dicAllowed always holds "GLOBAL", so global parameters pass this check whatever
                // the service codes.
                if (dicAllowed.ContainsKey(objRecord.Callsign) == false)
                {
                    continue;
                };

                string strSQL = "INSERT INTO RadioNetworkParams (Timestamp,Callsign,Param,Value) VALUES (@Timestamp,@Callsign,@Param,@Value);";
                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Timestamp", CurrentNetTime());
                dicParameters2.Add("@Callsign", objRecord.Callsign ?? "");
                dicParameters2.Add("@Param", objRecord.Param ?? "");
                dicParameters2.Add("@Value", objRecord.Value ?? "");
                if (ExecuteNonQuery(strSQL, dicParameters2) == false)
                {
                    return false;
                }
            }
            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            return true;
        }

        private Dictionary<string,string> MatchRMSServiceCodes(List<ParamRecord> lstParameters, string strServiceCodes)
        {
            //-- Return a list of only those RadioNetwork parameters that match our service codes.

            string[] aryServiceCodes = strServiceCodes.Split(' ');

            //-- This dictionary has callsign as key and service codes as items.
            Dictionary<string, string> dicReturn = new Dictionary<string, string>();
            //--
            dicReturn.Add("GLOBAL","*C");

            foreach (ParamRecord objRecord in lstParameters)
            {
                if(objRecord.Param == "RMSRelayVersion")
                {
                    //-- Value string format: 20220821190955|2.0.13.0|*C 6 P|PUBLIC

                    string[] aryParts = objRecord.Value.Split('|');
                    // Values with fewer than four '|' fields are skipped without error.
                    if (aryParts.Length >= 4)
                    {
                        // Codes in the fourth field are split on spaces only, and each one must
                        // match one of ours exactly, including case.
                        string[] aryCodes2 = aryParts[3].Split(' ');
                        bool blnMatch = false;
                        foreach (string aryCode2 in aryCodes2)
                        {
                            if (aryServiceCodes.Contains(aryCode2))
                            {
                                blnMatch = true;
                                break;
                            }
                        }
                        // The first matching record for a callsign wins. Later ones are ignored
                        // instead of making Add throw on a duplicate key.
                        if (blnMatch && dicReturn.ContainsKey(objRecord.Callsign) == false)
                        {
                            dicReturn.Add(objRecord.Callsign, aryParts[2]);
                        }
                    }
                }
            }

            return dicReturn;
        }

        /// <summary>
        /// Replaces each sysop row keyed by callsign with the downloaded record. Text fields pass
        /// through CleanQuote, which strips quote characters and trims.
        /// </summary>
        private bool PopulateSysopRecords()
        {
            SortedDictionary<string, SysopRecord> dicRecords = objWL2KInterop.GetSysops();
            if (dicRecords == null)
            {
                return false;
            }

            SQLiteCommand command = new SQLiteCommand("BEGIN TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            // The source is a SortedDictionary, so rows are written in key order.
            foreach (KeyValuePair<string, SysopRecord> pair in dicRecords)
            {
                SysopRecord objEntry = pair.Value;

                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", objEntry.Callsign ?? "");
                // Delete-then-insert on the Callsign primary key makes the insert an upsert.
                ExecuteNonQuery("DELETE FROM SysopRecords WHERE Callsign=@Callsign;", dicParameters);

                string strSQL = "INSERT INTO SysopRecords (Timestamp,Callsign,GridSquare,SysopName,StreetAddress1,StreetAddress2,City,State,Country,PostalCode,EMail,Phones,WebSite,AdditionalData) VALUES (@Timestamp,@Callsign,@GridSquare,@SysopName,@StreetAddress1,@StreetAddress2,@City,@State,@Country,@PostalCode,@EMail,@Phones,@WebSite,@AdditionalData);";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Timestamp", CurrentNetTime());
                dicParameters2.Add("@Callsign", objEntry.Callsign ?? "");
                dicParameters2.Add("@GridSquare", objEntry.GridSquare ?? "");
                dicParameters2.Add("@SysopName", CleanQuote(objEntry.SysopName));
                dicParameters2.Add("@StreetAddress1", "");
                dicParameters2.Add("@StreetAddress2", CleanQuote(objEntry.StreetAddress1));
                dicParameters2.Add("@City", CleanQuote(objEntry.StreetAddress2));
                dicParameters2.Add("@State", CleanQuote(objEntry.City));
                dicParameters2.Add("@Country", CleanQuote(objEntry.State));
                dicParameters2.Add("@PostalCode", CleanQuote(objEntry.Country));
                dicParameters2.Add("@EMail", CleanQuote(objEntry.PostalCode) + CleanQuote(objEntry.Email));
                dicParameters2.Add("@Phones", CleanQuote(objEntry.Phones));
                dicParameters2.Add("@WebSite", CleanQuote(objEntry.Website));
                dicParameters2.Add("@AdditionalData", CleanQuote(objEntry.Comments));
                if (ExecuteNonQuery(strSQL, dicParameters2) == false)
                {
                    return false;
                }
            }

            command = new SQLiteCommand("END TRANSACTION;", objSQLconnection);
            if (command.ExecuteNonQuery() < 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Takes objPoSyncDbLock so the read does not interleave with the locked non-query helpers.
        /// Rows with empty Json are skipped.
        /// </summary>
        public List<string> GetCallHistory()
        {
            //-- Returns the Json for all entries in the call history table.
            //-- Superseded by single call history record methods.

            List<string> lstResponse = new List<string>();
            string strSQL = @"SELECT Json FROM SystemCallHistory;";

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                {
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string strEntry = (string)reader["Json"];
                            if (strEntry != null && strEntry != "")
                            {
                                lstResponse.Add(strEntry);
                            }
                        }
                    }
                }
            }

            return lstResponse;
        }

        public bool TableExists(string TableName)
        {
            //-- Returns true if the specified table exists.

            return RecordExists("SELECT name FROM sqlite_master WHERE type='table' AND name=@id;", TableName);
        }

        /// <summary>
        /// The name goes through QuoteDatabaseIdentifier instead of being bound as a parameter. A
        /// failing DROP throws out of this method, since there is no catch here.
        /// </summary>
        public bool DropTable(string TableName)
        {
            //-- Drops the specified table.

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand objCommand = new SQLiteCommand(
                    @"DROP TABLE " + QuoteDatabaseIdentifier(TableName) + ";",
                    objSQLconnection))
                {
                    if (objCommand.ExecuteNonQuery() < 0)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
        }

        /// <summary>
        /// Reads the table CallHistory, which the schema script does not create. Every exception,
        /// such as a missing table, is swallowed, and whatever was read by then is returned.
        /// </summary>
        public List<string> GetOldCallHistory()
        {
            //-- Returns the Json for all entries in the OLD call history table. 
            List<string> lstResponse = new List<string>();

            try
            {
                string strSQL = @"SELECT Json FROM CallHistory;";

                lock (objPoSyncDbLock)
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                string strEntry = (string)reader["Json"];
                                if (strEntry != null && strEntry != "")
                                {
                                    lstResponse.Add(strEntry);
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            return lstResponse;
        }

        /// <summary>
        /// Returns "" when the path has no row or the query throws. The exception is passed to
        /// DbException first.
        /// </summary>
        public string CallHistoryFind(string strPath)
        {
            //-- Returns the Json stored for the specified path.

            string strSQL = @"SELECT Json FROM SystemCallHistory WHERE Path=@Path;";
            string strResponse = "";

            try
            {
                lock (objPoSyncDbLock)
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Path", strPath );
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbException(ex, "CallHistoryFind");
            }

            return strResponse;
        }

        /// <summary>
        /// Any null or empty argument returns false with no write. Otherwise the row for Path is
        /// updated if present and inserted if not.
        /// </summary>
        public bool CallHistoryStore(string Path, string Json, string Timestamp)
        {
            //-- Add or update a record in the call history table.

            //-- The path records are internal to the Relay service and use values like:
            //--
            //--        /RMS_Node:RMS_Relay:PostOffice_Call:N0CALL-10
            //--        /RMS_Node:RMS_Relay:HF:CW:EN13:N0CALL-12
            //--        /RMS_Node:RMS_Relay:User_Call:N0CALL
            //--        /RMS_Node:RMS_Relay:NBFM:N1CALL-12
            //--
            //-- With Json value of a CallHistoryRecord, and the timestamp to evaluate uniqueness.

            if (Path == null || Path == "" || Json == null || Json == "" || Timestamp == null || Timestamp =="")
            {
                return false;
            };

            bool blnReturnValue;
            // The existence check and the following write each take the lock on their own, so the
            // two steps are not one atomic unit.
            if (RecordExists("SELECT Json FROM SystemCallHistory WHERE Path=@id",Path) == true)
            {
                //-- Previously in the database, so just update.
                string strSQL = "UPDATE SystemCallHistory SET Json=@Json, Timestamp=@Timestamp WHERE Path=@Path;";
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Json", Json);
                dicParameters.Add("@Timestamp", Timestamp);
                dicParameters.Add("@Path", Path);
                blnReturnValue = ExecuteNonQuery(strSQL, dicParameters);
            }
            else
            {
                //-- Add the new call history record.
                string strSQL = "INSERT INTO SystemCallHistory (Path, Json, Timestamp) VALUES (@Path, @Json, @Timestamp);";
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Path", Path);
                dicParameters.Add("@Json", Json);
                dicParameters.Add("@Timestamp", Timestamp);
                blnReturnValue = ExecuteNonQuery(strSQL, dicParameters);
            }

            return blnReturnValue;
        }

        /// <summary>
        /// Deletes call-history rows whose Timestamp text sorts before the cutoff. Example:
        /// MaxDaysOld 30 sets the cutoff to 30 days before the current UTC time. 0 uses now, and a
        /// negative value pushes the cutoff into the future, which removes every row stamped before
        /// it.
        /// </summary>
        public bool CallHistoryExpire(int MaxDaysOld = 180)
        {
            //-- Expire the call history records older than the specified number of days.
            DateTime dttExpiration = DateTime.UtcNow.AddDays(-MaxDaysOld);
            string strSQL = @"DELETE FROM SystemCallHistory WHERE Timestamp < @Expiration;";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            // Timestamp is TEXT, so the comparison is a string comparison. It orders correctly
            // only when stored stamps use the same FormatNetTime layout.
            dicParameters.Add("@Expiration", FormatNetTime(dttExpiration));
            return ExecuteNonQuery(strSQL,dicParameters);
        }

        //----------------------------------------------------------------------------
        //-- Master RMS list methods

        public bool AddMasterRMS(string strCallsign, string strServiceCodes, bool blnEnabled = true)
        {
            //-- Returns false if error.
            if (strCallsign == null || strCallsign=="")
            {
                return false;
            };

            // The code list goes through MatchServiceCodes. A station that shares none of our
            // codes is rejected with false, just as an empty callsign is.
            if (MatchServiceCodes(strServiceCodes) == false)
            {
                //-- Do not add it if it does not support our service codes.
                return false;
            };

            string strEnabled = "1";
            if (blnEnabled == false)
            {
                strEnabled = "0";
            };

            string strSQL = @"SELECT Callsign FROM RMSMaster WHERE Callsign=@Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign);
            using SQLiteDataReader reader = command.ExecuteReader();
            // An existing row returns true without changing its Enabled flag. Use EnableMasterRMS
            // for that.
            if (reader.HasRows)
            {
                //-- Already present.
                return true;
            };

            // Starting LastTransactionID at '0' (stored as the integer 0 by the INTEGER column)
            // means the first MakeTransactionXML for this station sends every row with
            // TransactionID above 0.
            strSQL = @"INSERT INTO RMSMaster (Callsign,Enabled,LastUpdate,LastTransactionID) VALUES (@Callsign,@Enabled,'00000000000000','0');
";
            command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign);
            command.Parameters.AddWithValue("@Enabled", strEnabled);
            int intResult = command.ExecuteNonQuery();
            command = null;
            return (intResult > 0);
        }

        /// <summary>
        /// Returns true only when a row was updated, so an unknown callsign gives false.
        /// </summary>
        public bool EnableMasterRMS(string strCallsign, bool blnEnabled = true)
        {
            //-- Enables or disables a Master RMS record.

            string strEnabled = "1";
            if (blnEnabled == false)
            {
                strEnabled = "0";
            };

            string strSQL = @"UPDATE RMSMaster SET Enabled=@Enabled WHERE Callsign=@Callsign;
";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Enabled", strEnabled);
            command.Parameters.AddWithValue("@Callsign", strCallsign);
            // ExecuteNonQuery returns the number of changed rows here, and 0 means no such
            // callsign.
            int intResult = command.ExecuteNonQuery();
            command = null;
            return (intResult > 0);
        }

        /// <summary>
        /// Returns every RMSMaster row, disabled ones included. Callers filter on blnEnabled.
        /// </summary>
        public List<MasterRMS> GetMasterRMSList()
        {
            List<MasterRMS> objReturn = new List<MasterRMS>();

            string strSQL = @"SELECT Callsign,Enabled,LastUpdate FROM RMSMaster;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                MasterRMS objEntry = new MasterRMS();
                objEntry.strCallsign = (string)reader["Callsign"];

                string strEnabled = (string)reader["Enabled"];
                // Only the exact text "1" counts as enabled. Any other value reads as disabled.
                if (strEnabled == "1")
                {
                    objEntry.blnEnabled = true;
                }
                else
                {
                    objEntry.blnEnabled = false;
                }

                string strLastUpdate = (string)reader["LastUpdate"];
                objEntry.dttLastUpdate = ParseNetTime(strLastUpdate);

                objReturn.Add(objEntry);
            };

            return objReturn;
        }

        /// <summary>
        /// Presence only: a disabled row still returns true.
        /// </summary>
        public bool IsMasterRMS(string strCallsign)
        {
            string strSQL = @"SELECT Callsign FROM RMSMaster WHERE Callsign=@Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign);
            using SQLiteDataReader reader = command.ExecuteReader();
            if (reader.HasRows)
            {
                return true;
            };

            return false;
        }

        /// <summary>
        /// Builds master entries from stored RMSRelayVersion parameters instead of the RMSMaster
        /// table. Each entry is marked enabled and carries the parameter row's timestamp.
        /// </summary>
        public List<MasterRMS> GetKnownMasterRMS()
        {
            List<MasterRMS> objReturn = new List<MasterRMS>();

            string strSQL = @"SELECT Timestamp,Callsign,Param,Value FROM RadioNetworkParams WHERE Param='RMSRelayVersion';";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                string strCallsign = (string)reader["Callsign"];
                string strFull = (string)reader["Value"];
                string strServiceCodes;
                //-- 20191105222826|2.0.15.0|*6 P|FORMS,HAVENET,HFWINLINK,PUBLIC,RMSE,ROUTINGTEST,SENSOR,WL2KWx
                //-- 20190914191559|2.0.13.0|*C 3 P|PUBLIC
                string[] aryParts = strFull.Split('|');
                // Requires at least five '|' fields. A value with four fields is skipped.
                if (aryParts.Count() >= 5)
                {
                    //-- This is the service codes part.
                    strServiceCodes = aryParts[2];
                    // The third field must be at least 8 characters long, start with '*' and have
                    // 'P' at index 6. The fourth field must pass MatchServiceCodes. All four tests
                    // must hold.
                    if (strServiceCodes.Length >= 8 && strServiceCodes[0] == '*' && strServiceCodes[6] == 'P' && MatchServiceCodes(aryParts[3]) == true)
                    {
                        MasterRMS objEntry = new MasterRMS();
                        objEntry.strCallsign = strCallsign;
                        objEntry.dttLastUpdate = ParseNetTime((string)reader["Timestamp"]);
                        objEntry.blnEnabled = true;
                        objReturn.Add(objEntry);
                    };
                };
            };

            return objReturn;
        }

        //----------------------------------------------------------------------------
        //-- Perform a list of SQL statements on our database, from strSQL

        public bool ExecuteSQLCommands(string strSQL, bool blnRecordTransaction = false)
        {
            //-- Execute a list of SQL commands held in the string parameter strSQL, formatted as SQL statements separated with CRLF.

            string strLine;

            // Each text line is one statement. There is no surrounding transaction, so lines
            // applied before a failure stay applied.
            StringReader srCommandLines = new StringReader(strSQL);
            while ((strLine = srCommandLines.ReadLine()) != null)
            {
                try
                {
                    // When blnRecordTransaction is true, each line is logged separately, so one
                    // call can add several Transactions rows with consecutive sequence numbers.
                    if (ExecuteNonQuery(strLine, blnRecordTransaction) == false)
                    {
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ExecuteSQLCommands " + strSQL);
                    return false;
                }
            };

            return true;
        }

        /// <summary>
        /// Runs one unparameterized statement under objPoSyncDbLock. Any non-negative result is
        /// success. Exceptions go to DbException and become false.
        /// </summary>
        public bool ExecuteNonQuery(string sql, bool blnRecordTransaction = false)
        {
            // The statement is logged before it runs, and outside the lock, so a statement that
            // then fails still leaves its Transactions row.
            if (blnRecordTransaction == true)
            {
                //-- Only SQL we want into the AJAX transaction queue to other RMS stations are those that change our database.
                RecordTransaction(sql);
            };

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(sql, objSQLconnection))
                    {
                        int intResult = command.ExecuteNonQuery();
                        if (intResult >=0)
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ExecuteNonQuery " + sql);
                    string strEx = ex.Message;
                    return false;
                }
            }
        }

        public bool ExecuteNonQuery(string sql, string id, bool blnRecordTransaction = false)
        {
            if (blnRecordTransaction == true)
            {
                //-- Only SQL we want into the AJAX transaction queue to other RMS stations are those that change our database.
                RecordTransaction(sql);
            };

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(sql, objSQLconnection))
                    {
                        // AddWithValue with a null id binds SQL NULL, which matches no row in an
                        // '=' comparison.
                        command.Parameters.AddWithValue("@id", id);
                        int intResult = command.ExecuteNonQuery();
                        return (intResult >= 0);
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ExecuteNonQuery(id) " + sql);
                    return false;
                }
            }
        }

        /// <summary>
        /// Binds every dictionary entry by key, so each key must match a placeholder in sql,
        /// including the '@'.
        /// </summary>
        public bool ExecuteNonQuery(string sql, Dictionary<string,Object> parameters, bool blnRecordTransaction = false)
        {
            if (blnRecordTransaction == true)
            {
                //-- Only SQL we want into the AJAX transaction queue to other RMS stations are those that change our database.
                RecordTransaction(sql);
            };

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(sql, objSQLconnection))
                    {
                        foreach (var pair in parameters)
                        {
                            // A null value becomes DBNull.Value, so it binds as SQL NULL. NOT NULL
                            // columns will then reject the row.
                            command.Parameters.AddWithValue(pair.Key, pair.Value ?? DBNull.Value);
                        };

                        int intResult = command.ExecuteNonQuery();
                        return (intResult >= 0);
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ExecuteNonQuery(params) " + sql);
                    return false;
                }
            }
        }

        /// <summary>
        /// Takes no lock and ties the open reader to the shared connection. The caller must read
        /// and dispose it, as the comment below says.
        /// </summary>
        public SQLiteDataReader ExecuteQuery(string strSQL)
        {
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            SQLiteDataReader reader = command.ExecuteReader();

            //-- Caller must read all data and dispose of this object to deallocate database connection.
            return reader;
        }

        /// <summary>
        /// Only tests whether the query yields a row. A query error is reported and reads as false,
        /// the same as "no rows".
        /// </summary>
        public bool RecordExists(string strSQL)
        {
            //--Is passed with a pre-prepared SQL statement with no parameters

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        return (reader.HasRows);
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RecordExists " + strSQL);
                    return false;
                }
            }
        }

        public bool RecordExists(string strSQL, string id)
        {
            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@id", id);
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            return (reader.HasRows);
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RecordExists(id) " + strSQL);
                    return false;
                }
            }
        }

        //----------------------------------------------------------------------------
        //-- Transaction recording, and transaction history list methods
        //-- Used to record database transactions, and get XML transactions for other stations.

        public void StartTransactions(string strCallsign, string strTimestamp = "")
        {
            // Statements recorded until EndTransactions share this callsign and timestamp, which
            // makes them one trans_set in MakeTransactionXML.
            strTransactionCallsign = strCallsign;
            if (strTimestamp != "")
            {
                strTransactionTimestamp = strTimestamp;
            }
            else
            {
                strTransactionTimestamp = CurrentNetTime();
            };
            // RecordTransaction stores the value before incrementing it, so the first recorded
            // statement gets sequence 1.
            intTransactionSequence = 1;
        }

        public bool RecordTransaction(string strSQL)
        {
            if (strTransactionCallsign == "")
            {
                return false;
            };

            string strLocalSQL = "INSERT INTO Transactions (Callsign,Timestamp,Sequence,SQLcommand) VALUES (@Callsign,@Timestamp,@Sequence,@SQLcommand);";

            // Post-increment: with the sequence at 1, this call stores 1 and leaves 2 for the next
            // statement.
            intTransactionSequence++;

            SQLiteCommand command = new SQLiteCommand(strLocalSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strTransactionCallsign ?? "");
            command.Parameters.AddWithValue("@Timestamp", strTransactionTimestamp ?? "");
            // Subtracting one recovers the value held before the increment above.
            command.Parameters.AddWithValue("@Sequence", intTransactionSequence - 1);
            command.Parameters.AddWithValue("@SQLcommand", strSQL);
            int intResult = command.ExecuteNonQuery();
            return (intResult >= 0);
        }

        /// <summary>
        /// Clearing the callsign turns logging off, so later writes with blnRecordTransaction true
        /// are executed but not recorded.
        /// </summary>
        public void EndTransactions()
        {
            strTransactionCallsign = "";
            strTransactionTimestamp = "";
            intTransactionSequence = 0;
        }

        /// <summary>
        /// Builds the sync XML for one master station and advances its LastTransactionID. Returns
        /// "" for an unknown station or when nothing new exists. The RMSMaster update runs only on
        /// the path that returns XML.
        /// </summary>
        public string MakeTransactionXML(string strRMSCallsign)
        {
            //-- Return a transaction XML record to send to the identified RMS station.
            long intLastTransaction = GetLastTransactionForRMS(strRMSCallsign);
            // -1 from GetLastTransactionForRMS means the callsign has no RMSMaster row.
            if (intLastTransaction < 0)
            {
                //-- Should never see this; master list should have already been popuilated.
                return "";
            };

            //-- Query the transactions table to find all with TransactionID > intLastTransaction
            string strSQL = @"SELECT TransactionID,Timestamp,Callsign,Sequence,SQLCommand FROM Transactions WHERE TransactionID > @LastTransactionID ORDER BY TransactionID;";
            // Ascending TransactionID order keeps each station's statements in the order they were
            // recorded and makes the last ID read the highest one.
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@LastTransactionID", intLastTransaction);
            using SQLiteDataReader reader = command.ExecuteReader();
            // Returning here avoids writing a document with no trans_set and leaves
            // LastTransactionID unchanged.
            if (!reader.HasRows)
            {
                return "";
            };

            //-- Database Transaction XML format:
            //--
            //--        <?xml version="1.0" encoding="utf-8"?>
            //--        <Message>
            //--          <transaction_sync>
            //--            <transaction_info>
            //--              <sender>N0CALL</sender>
            //--              <recipient>N1CALL</recipient>
            //--              <timestamp>20180515235554</timestamp>
            //--            </transaction_info>
            //--            <database_transactions>
            //--              <trans_set>
            //--                <trans_station>
            //--                  <callsign>N0CALL-2</callsign>
            //--                  <timestamp>20180427201937</timestamp>
            //--                </trans_station>
            //--                <transactions>
            //--                  <sql>DELETE FROM RMSChannels WHERE (Callsign=\"N2CALL-10\" AND Frequency=\"2\" AND Mode=\"5\");</sql>
            //--                  <sql>INSERT INTO RMSChannels (Timestamp, Callsign,...</sql>
            //--                  ...
            //--                  <sql>...</sql>
            //--                </transactions>
            //--              </trans_set>
            //--              <trans_set>
            //--                . . .
            //--              </trans_set>
            //--            </database_transactions>
            //--          </transaction_sync>
            //--        </Message>

            XMLclass objXml = new XMLclass();
            objXml.BeginRecord(2);
            objXml.BeginBlock("transaction_sync", "", "");

            //-- Transaction information block.
            objXml.BeginBlock("transaction_info", "", "");
            objXml.AddElement("sender", strSiteCallsign);
            objXml.AddElement("recipient", strRMSCallsign);
            objXml.AddElement("timestamp", CurrentNetTime());
            objXml.EndBlock();

            //-- Block for holding all SQL transactions.
            objXml.BeginBlock("database_transactions", "", "");

            //-- Transaction set will be all entries with the same callsign and timestamp.
            long intTransactionID;
            // Starts at 0 and ends as the largest TransactionID read, which becomes the station's
            // new LastTransactionID.
            long intHighestTransaction = 0;
            string strCallsign;
            string strTimestamp;
            long intSequence;
            string strSqlCommand;
            string strLastCallsign = "";
            string strLastTimestamp = "";
            while (reader.Read())
            {
                intTransactionID = (Int64)reader["TransactionID"];
                if (intTransactionID > intHighestTransaction)
                {
                    intHighestTransaction = intTransactionID;
                };
                strTimestamp = (string)reader["Timestamp"];
                strCallsign = (string)reader["Callsign"];
                intSequence = (Int64)reader["Sequence"];
                strSqlCommand = (string)reader["SQLCommand"];
                // A new set starts whenever the callsign or timestamp changes from the previous
                // row. Example: IDs 5 and 6 for (A, t1), then 7 for (B, t2), make two sets, and 7
                // is stored. A pair that comes back after another pair starts a further set.
                if (strCallsign != strLastCallsign || strTimestamp != strLastTimestamp)
                {
                    // Closes the previous set's transactions block and trans_set block. The first
                    // row has no previous set to close.
                    if (strLastCallsign != "")
                    {
                        objXml.EndBlock();
                        objXml.EndBlock();
                    }
                    strLastCallsign = strCallsign;
                    strLastTimestamp = strTimestamp;
                    objXml.BeginBlock("trans_set", "", "");
                    objXml.BeginBlock("trans_station", "", "");
                    objXml.AddElement("callsign", strCallsign);
                    objXml.AddElement("timestamp", strTimestamp);
                    objXml.EndBlock();
                    objXml.BeginBlock("transactions", "", "");
                };
                objXml.AddElement("sql", strSqlCommand);
            }

            // At least one set was opened, since the reader had rows. These four calls close
            // transactions, trans_set, database_transactions and transaction_sync, in that order.
            objXml.EndBlock();
            objXml.EndBlock();
            objXml.EndBlock();
            objXml.EndBlock();

            //-- Update the record in the RMSMaster list with the last transaction ID we sent to them and the updata date.
            strSQL = @"UPDATE RMSMaster SET LastTransactionID=@LastTransactionID, LastUpdate=@LastUpdate WHERE Callsign=@Callsign;";
            // Recorded before the XML is returned, so if the message is never delivered these
            // transactions will not be offered to that station again.
            command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@LastTransactionID", intHighestTransaction);
            command.Parameters.AddWithValue("@LastUpdate", CurrentNetTime());
            command.Parameters.AddWithValue("@Callsign", strRMSCallsign);
            int intResult = command.ExecuteNonQuery();

            return objXml.EndRecord();
        }

        public string ProcessTransactionUpdates(string strXml)
        {
            //-- Master RMS propagation was removed for the hardened Relay. Keep this inert.
            return "Master RMS transaction updates are no longer supported.";
        }

        /// <summary>
        /// Returns the highest TransactionTimestamp text stored for the callsign, or "" when none.
        /// The descending sort compares strings, so stamps must share one fixed-width layout.
        /// </summary>
        private string LastTransactionsFromCallsign(string strCallsign)
        {
            string strReturn = ""; //-- "TimeStamp" or null

            string strSQL = @"SELECT TransactionTimestamp FROM TransactionHistory WHERE Callsign=@Callsign ORDER BY TransactionTimestamp DESC;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign);

            using SQLiteDataReader reader = command.ExecuteReader();
            if (reader.HasRows && reader.Read())
            {
                strReturn = (string)reader["TransactionTimestamp"];
            }

            return strReturn;
        }

        public void DeleteOldTransactions()
        {
            //-- After we have updated all known RMS stations with the latest transactions, we can delete the old transactions
            //-- they've already seen.

            //-- First see if we have any master stations.

            string strSQL = @"SELECT Callsign,TransactionID FROM RMSMaster;";
            // Reads every RMSMaster row to find the smallest ID that any master has been sent.
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();

            //-- Find the lowest transaction ID sent to any master.
            long intLowestTransactionID = 9223372036854775806; //-- 2^63-2; one less than max value of a 64-bit signed int, so that we can test:  if
            //                                                  intTransactionID < intLowestTransactionID
            while (reader.Read())
            {
                long intTransactionID = (Int64)reader["TransactionID"];
                if (intTransactionID < intLowestTransactionID)
                {
                    intLowestTransactionID = intTransactionID;
                }
            };
            // The lowest ID found, or the sentinel value above when no row was read, sets the
            // bound for the delete below.
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@LowestTransactionID", intLowestTransactionID);
            ExecuteNonQuery("DELETE FROM RMSMaster WHERE TransactionID <= @LowestTransactionID;",dicParameters);
        }

        private long GetLastTransactionForRMS(string strRMSCallsign)
        {
            //-- return the LastTransactionID for the identified RMS callsign.

            string strSQL = @"SELECT Callsign,LastTransactionID FROM RMSMaster WHERE Callsign=@Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strRMSCallsign);
            using SQLiteDataReader reader = command.ExecuteReader();
            // -1 tells MakeTransactionXML that the station is unknown. Known stations return 0 or
            // higher.
            if (!reader.HasRows)
            {
                return -1;
            };
            reader.Read();
            long intReturn = (Int64)reader["LastTransactionID"];

            return intReturn;
        }

        /// <summary>
        /// Replaces the sysop row for strCallsign and returns "" on success or a short message if
        /// the insert fails. The delete result is not checked.
        /// </summary>
        public string RegisterSysopCallsign(string strCallsign, string strPassword, string strCity,  string strComments,  string strCountry, string strEmail,
                        string strGridSquare, string strPhoneNumber, string strPostalCode, string strState, string strAddress1, string strAddress2, string strSysopName, string strWebSiteUrl)
        {
            //-- Register callsign and other info as an operator on the system.

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign);
            ExecuteNonQuery("DELETE FROM SysopRecords WHERE Callsign=@Callsign;", dicParameters);

            // Text values are passed through CleanQuote, so quote characters are removed and
            // surrounding spaces trimmed before storage.
            string strSQL = "INSERT INTO SysopRecords (Timestamp,Callsign,GridSquare,SysopName,StreetAddress1,StreetAddress2,City,State,Country,PostalCode,EMail,Phones,WebSite,AdditionalData) VALUES (@Timestamp,@Callsign,@GridSquare,@SysopName,@StreetAddress1,@StreetAddress2,@City,@State,@Country,@PostalCode,@EMail,@Phones,@WebSite,@AdditionalData);";

            Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
            dicParameters2.Add("@Timestamp", CurrentNetTime());
            dicParameters2.Add("@Callsign", strCallsign ?? "");
            dicParameters2.Add("@GridSquare", strGridSquare ?? "");
            dicParameters2.Add("@SysopName", CleanQuote(strSysopName));
            dicParameters2.Add("@StreetAddress1", "");
            dicParameters2.Add("@StreetAddress2", CleanQuote(strAddress1));
            dicParameters2.Add("@City", CleanQuote(strAddress2));
            dicParameters2.Add("@State", CleanQuote(strCity));
            dicParameters2.Add("@Country", CleanQuote(strState));
            dicParameters2.Add("@PostalCode", CleanQuote(strCountry));
            dicParameters2.Add("@EMail", CleanQuote(strPostalCode) + CleanQuote(strEmail));
            dicParameters2.Add("@Phones", CleanQuote(strPhoneNumber));
            dicParameters2.Add("@WebSite", CleanQuote(strWebSiteUrl));
            dicParameters2.Add("@AdditionalData", CleanQuote(strComments));
            if (ExecuteNonQuery(strSQL, dicParameters2) == false)
            {
                return "RegisterSysopCallsign: Number of rows < 0";
            }

            return "";
        }

        public bool Vacuum()
        {
            //-- https://www.sqlitetutorial.net/sqlite-vacuum/
            //--
            //-- The SQLite VACUUM operation cleans up the space previously occupied by deleted data
            //-- outside of a transaction and rewrites it back to create fresh contiguous pages on the disk,
            //-- so that expansion and contraction of stored data results in a more compact database file.
            return ExecuteNonQuery(@"VACUUM;");
        }

        //----------------------------------------------------------------------------
        //-- Private string manipulation functions

        private string DoubleQuote(string strSql)
        {
            // Doubles each single quote, the SQL string-literal escape: O'Neil becomes O''Neil.
            // Other characters are copied unchanged.
            string strReturn = "";
            for (int intCnt = 0; intCnt < strSql.Length; intCnt++)
            {
                strReturn += strSql[intCnt];
                if (strSql[intCnt] == '\'')
                {
                    strReturn += @"'";
                };
            };

            return strReturn;
        }

        /// <summary>
        /// Removes every ' and " and then trims. Example: ' "Bob's" ' becomes Bobs. A null argument
        /// throws, since Replace is called on it directly.
        /// </summary>
        private string CleanQuote(string strString)
        {
            //-- Completely strip both single and double quotes out of the string in strString, if any.

            strString = strString.Replace("'", "");
            strString = strString.Replace("\"", "");

            return strString.Trim();
        }

        //================================================================================
        //-- PUBLIC database access methods.

        public List<WinlinkServiceClasses.GatewayChannelReportRecord> GatewayChannelReportHF(string strServiceCodes, string strModes = "")
        {
            //-- Gets a report of gateway channels from MOST RECENTLY REPORTED RMS Gateway stations.
            //-- This is for all HF modes, no ARDOP 2000, not the other ARDOP modes.

            if (strModes == "")
            {
                // An empty mode list falls back to the HF mode set, and the HF frequency bounds
                // are passed on. Those bounds are not applied by GatewayChannelReport.
                strModes = strModesHF;
            }

            return GatewayChannelReport(intFrequencyMinHF, intFrequencyMaxHF, strServiceCodes, strModes);
        }

        public List<WinlinkServiceClasses.GatewayChannelReportRecord> GatewayChannelReport(int intFrequencyMinimum, int intFrequencyMaximum, string strServiceCodes, string strModes)
        {
            //-- Gets a report of gateway channels from MOST RECENTLY REPORTED RMS Gateway stations.

            WinlinkServiceClasses.GatewayChannelReportRecord objRecord;
            List<WinlinkServiceClasses.GatewayChannelReportRecord> lstReturnValue = new List<WinlinkServiceClasses.GatewayChannelReportRecord>();
            // Service codes are space-separated and modes are comma-separated, and each mode must
            // parse as an integer. An empty item, such as one left by a trailing comma, makes
            // Convert.ToInt32 throw.
            string[] aryCodes = strServiceCodes.Split(' ');
            string[] aryModes = strModes.Split(',');
            int[] aryIntModes = new int[aryModes.Length];
            for (int intCnt = 0; intCnt < aryModes.Length; intCnt++)
            {
                aryIntModes[intCnt] = Convert.ToInt32(aryModes[intCnt]);
            }

            SortedDictionary<string, GatewayStatusRecord> dicStatus = new SortedDictionary<string, GatewayStatusRecord>();

            string strSQL = @"SELECT Timestamp, Callsign, BaseCallsign, GridSquare, Frequency, Mode, Baud, Hours, ServiceCode FROM RMSChannels";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            //-- Read all RMSChannels entries and pick all that match the required mode and Service code.

            while (reader.Read())
            {
                // A row is kept when its ServiceCode exactly equals one of the codes and its Mode
                // is in the list. Example: codes "PUBLIC EMCOMM" with modes "1,3" keep a PUBLIC
                // row on mode 3 and drop one on mode 5.
                string strServiceCode = (string)reader["ServiceCode"];
                if (aryCodes.Contains(strServiceCode))
                {
                    int intMode = (int)(Int64)reader["Mode"];
                    if (aryIntModes.Contains(intMode))
                    {
                        DateTime dttTimestamp = ParseNetTime((string)reader["Timestamp"]);
                        long intFrequency = (Int64)reader["Frequency"];
                        string strFilter = (string)reader["Baud"];
                        string strCallsign = (string)reader["Callsign"];

                        //-- The frequency range is not checked.

                        objRecord = new GatewayChannelReportRecord();
                        objRecord.Callsign = strCallsign;
                        objRecord.Frequency = (int)intFrequency;
                        objRecord.Gridsquare = (string)reader["GridSquare"];
                        objRecord.ServiceCode = strServiceCode;
                        objRecord.Mode = intMode;
                        objRecord.Hours = (string)reader["Hours"];
                        objRecord.Mode = intMode;

                        lstReturnValue.Add(objRecord);
                    }
                }
            }

            return lstReturnValue;
        }

        /// <summary>
        /// Returns a baud for the listed mode numbers: 0 through 5 give 1200, 2400, 4800, 9600,
        /// 19200 and 38400, with each step doubling. 51 gives 1200 and 52 gives 9600. Any other
        /// mode returns 0.
        /// </summary>
        public int ModeToBaud(int intMode)
        {
            int intReturnValue = 0;

            switch (intMode)
            {
                case 0:
                    {
                        intReturnValue = 1200;
                        break;
                    }

                case 1:
                    {
                        intReturnValue = 2400;
                        break;
                    }

                case 2:
                    {
                        intReturnValue = 4800;
                        break;
                    }

                case 3:
                    {
                        intReturnValue = 9600;
                        break;
                    }

                case 4:
                    {
                        intReturnValue = 19200;
                        break;
                    }

                case 5:
                    {
                        intReturnValue = 38400;
                        break;
                    }

                case 51:
                    {
                        intReturnValue = 1200;
                        break;
                    }

                case 52:
                    {
                        intReturnValue = 9600;
                        break;
                    }
            }

            return intReturnValue;
        }

        /// <summary>
        /// Groups sysop rows by BaseCallsign. Only Callsign, Email and SysopName are filled. Rows
        /// whose base callsign is "" are skipped.
        /// </summary>
        public SortedDictionary<string, SysopRecord> GetSysops()
        {
            SortedDictionary<string, SysopRecord> dicList = new SortedDictionary<string, SysopRecord>();
            SysopRecord objRecord;

            string strSQL = @"SELECT Callsign, EMail, SysopName FROM SysopRecords";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                string strBaseCallsign = BaseCallsign((string)reader["Callsign"]);
                if (strBaseCallsign != "")
                {
                    // The first row read for a base callsign wins, so later rows with the same
                    // base add nothing.
                    if (dicList.ContainsKey(strBaseCallsign) == false)
                    {
                        objRecord = new SysopRecord();
                        objRecord.Callsign = strBaseCallsign;
                        objRecord.Email = (string)reader["EMail"];
                        objRecord.SysopName = (string)reader["SysopName"];
                        dicList.Add(strBaseCallsign, objRecord);
                    }
                }
            }

            return dicList;
        }

        /// <summary>
        /// Checks run in order: unknown account, then blocked account, then secure logon. The
        /// result is AccountUnknown, AccountBlocked, AccountInsecure, or AccountOk when a usable
        /// password hash is on record.
        /// </summary>
        public AccountValidationCodes ValidateWinlinkLogon(string strUserCallsign, string strUserPassword)
        {
            //-- This method can be called from the TelnetServer logon thread;

            //-- The loginval code:
            //--     1=login_ok,
            //--     2=login_no_such_user,
            //--     3=login_is_blocked,
            //--     4=login_internal_error,
            //--     5=login_invald_secure,
            //--     6=login_invalid.

            AccountValidationCodes intReturnValue = AccountExists(strUserCallsign);
            if (intReturnValue != AccountValidationCodes.AccountOk)
            {
                return intReturnValue;
            }

            intReturnValue = AccountLockedOut(strUserCallsign);
            if (intReturnValue != AccountValidationCodes.AccountOk)
            {
                return intReturnValue;
            }

            // AccountSecureLogon returns only AccountSecure or AccountInsecure, so this check
            // turns AccountSecure into AccountOk and passes AccountInsecure through.
            intReturnValue = AccountSecureLogon(strUserCallsign);
            if (intReturnValue != AccountValidationCodes.AccountInsecure)
            {
                //-- Not a problem for us here in the RMS Relay application.
                return AccountValidationCodes.AccountOk;
            }

            return intReturnValue;
        }

        /// <summary>
        /// Stores the trimmed, upper-cased base callsign. Deleting first and then inserting
        /// replaces the whole row, so any field left unset in objCall overwrites the stored value
        /// with the entry's default.
        /// </summary>
        public bool AddCallsign(CallsignEntry objCall)
        {
            //-- Add the callsign to the database,  OR, if it's already there, it will just update its data.

            string strSQL;
            string strBaseCallsign = BaseCallsign(objCall.strCallsign.Trim().ToUpper());

            // A non-empty strPassword replaces the entry's hash and challenge with a hash made
            // from the default challenge by GetHashcodeChallenge. This writes into the caller's
            // objCall object as well.
            if (objCall.strPassword != "")
            {
                //-- Callers are sending their desired password; convert it to the hashcode and challenge,
                //-- then eliminate the callers password.
                MD5 objMD5 = new MD5();
                objCall.strPasswordChallenge = GetHashcodeChallenge();
                objCall.strPasswordHash = objMD5.ChallengedPasswordString(objCall.strPasswordChallenge, objCall.strPassword);
            };

            Dictionary<string, Object> dicParameters1 = new Dictionary<string, object>();
            dicParameters1.Add("@Callsign", strBaseCallsign ?? "");
            ExecuteNonQuery("DELETE FROM Callsigns WHERE Callsign=@Callsign;", dicParameters1);
            //--
            strSQL = "INSERT INTO Callsigns (Timestamp,Callsign,Prefix,Suffix,PasswordHash,PasswordChallenge,SecureLogin,Tactical,NoPurge,UseWhitelist,Attachments,GatewayAccess,Options,HF) VALUES (@Timestamp,@Callsign,@Prefix,@Suffix,@PasswordHash,@PasswordChallenge,@SecureLogin,@Tactical,@NoPurge,@UseWhitelist,@Attachments,@GatewayAccess,@Options,@HF);";
            //--
            Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
            dicParameters2.Add("@Timestamp", CurrentNetTime());
            dicParameters2.Add("@Callsign", strBaseCallsign ?? "");
            dicParameters2.Add("@Prefix", objCall.strPrefix ?? "");
            dicParameters2.Add("@Suffix", objCall.strSuffix ?? "");
            dicParameters2.Add("@PasswordHash", objCall.strPasswordHash ?? "");
            dicParameters2.Add("@PasswordChallenge", objCall.strPasswordChallenge ?? "");
            dicParameters2.Add("@SecureLogin", objCall.intSecureLogin);
            dicParameters2.Add("@Tactical", objCall.intTactical);
            dicParameters2.Add("@NoPurge", objCall.intNoPurge);
            dicParameters2.Add("@UseWhitelist", objCall.intUseWhiteList);
            dicParameters2.Add("@Attachments", objCall.intAttachments);
            dicParameters2.Add("@GatewayAccess", objCall.intGatewayAccess);
            dicParameters2.Add("@Options", objCall.intOptions);
            dicParameters2.Add("@HF", objCall.intHF);

            // The delete result is ignored. Only the insert decides the return value.
            if (ExecuteNonQuery(strSQL, dicParameters2) == false)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Deletes by BaseCallsign, so any form of a callsign that reduces to the same base removes
        /// that one row.
        /// </summary>
        public bool RemoveCallsign(string strCallsign)
        {
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", BaseCallsign(strCallsign) ?? "");
            return ExecuteNonQuery("DELETE FROM Callsigns WHERE Callsign=@Callsign;",dicParameters);
        }

        public AccountValidationCodes AccountExists(string strUserCallsign)
        {
            AccountValidationCodes intReturnValue;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", BaseCallsign(strUserCallsign) ?? "");
            // ExistsQuery is given a LIMIT 1 probe and only needs to know whether a row comes
            // back.
            if (ExistsQuery(@"SELECT 1 FROM Callsigns WHERE Callsign=@Callsign LIMIT 1;", dicParameters) == true)
            {
                intReturnValue = AccountValidationCodes.AccountOk;
            }
            else
            {
                intReturnValue = AccountValidationCodes.AccountUnknown;
            };

            return intReturnValue;
        }

        public AccountValidationCodes AccountLockedOut(string strUserCallsign)
        {
            AccountValidationCodes intReturnValue;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", BaseCallsign(strUserCallsign) ?? "");
            // A row in BlockedCallsigns for the base callsign blocks the account. Nothing here
            // checks the Timestamp column.
            if (ExistsQuery(@"SELECT 1 FROM BlockedCallsigns WHERE Callsign=@Callsign LIMIT 1;", dicParameters) == true)
            {
                intReturnValue = AccountValidationCodes.AccountBlocked;
            }
            else
            {
                intReturnValue = AccountValidationCodes.AccountOk;
            };
            return intReturnValue;
        }

        public AccountValidationCodes AccountSecureLogon(string strUserCallsign)
        {
            //-- See if the specified callsign has a password we can challenge and login without an exchange of the password.

            AccountValidationCodes intReturnValue;
            // GetPasswordCode returns null unless SecureLogin is 1. So AccountSecure needs both
            // SecureLogin 1 and a non-empty stored hash.
            PasswordEntry objEntry = GetPasswordCode(BaseCallsign(strUserCallsign));
            if (objEntry != null && objEntry.strPasswordHash != "")
            {
                intReturnValue = AccountValidationCodes.AccountSecure;
            }
            else
            {
                intReturnValue = AccountValidationCodes.AccountInsecure;
            };

            return intReturnValue;
        }

        public AccountValidationCodes AccountPasswordValidate(string strUserCallsign, string strUserPassword)
        {
            //-- Returns AccountSecure if a password hash is on record for the user callsign, else AccountInsecure.

            AccountValidationCodes intReturnValue;
            // Same test as AccountSecureLogon: AccountSecure needs SecureLogin 1 and a non-empty
            // stored hash.
            PasswordEntry objEntry = GetPasswordCode(BaseCallsign(strUserCallsign));
            if (objEntry != null && objEntry.strPasswordHash != "")
            {
                intReturnValue = AccountValidationCodes.AccountSecure;
            }
            else
            {
                intReturnValue = AccountValidationCodes.AccountInsecure;
            };

            return intReturnValue;
        }

        /// <summary>
        /// Keeps one Versions row per (Callsign, Program) by deleting and then inserting. Returns
        /// "" on success.
        /// </summary>
        public string PostVersionRecord(string strCallsign, string strProgramName, string strProgramVersion, string strProgramOptions = "")
        {
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign ?? "");
            dicParameters.Add("@Program", strProgramName ?? "");
            ExecuteNonQuery("DELETE FROM Versions WHERE (Callsign=@Callsign AND Program=@Program);", dicParameters);
            string strSQL = "INSERT INTO Versions (Timestamp,Callsign,Program,Version,Options) VALUES (@Timestamp,@Callsign,@Program,@Version,@Options);";
            // The dictionary used for the delete gets three more keys here, so the insert binds
            // all five placeholders from one map.
            dicParameters.Add("@Timestamp", CurrentNetTime());
            dicParameters.Add("@Version", strProgramVersion ?? "");
            dicParameters.Add("@Options", strProgramOptions ?? "");
            if (ExecuteNonQuery(strSQL, dicParameters) == false)
            {
                return "Received -1 from ExecuteNonQuery";
            }

            return "";
        }

        /// <summary>
        /// Removes every channel whose Callsign column equals the argument exactly. Returns "" on
        /// success or a message if the delete fails.
        /// </summary>
        public string PurgeChannels(string strRMSBaseCallsign)
        {
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strRMSBaseCallsign ?? "");
            if (ExecuteNonQuery("DELETE FROM RMSChannels WHERE (Callsign=@Callsign);",dicParameters) == false)
            {
                return "Received -1 from ExecuteNonQuery";
            };

            return "";
        }

        /// <summary>
        /// Validates and then replaces the channel row keyed by (channel callsign, frequency,
        /// mode). Returns "" on success and also when the service code does not apply to this site,
        /// or a message naming the first check that failed.
        /// </summary>
        public string PostGatewayChannelRecord(string strUserCallsign, string strChannelCallsign, string strGridSquare, int intFrequency, int intMode, string strBaud, int intPower, int intAntennaHeight, int intAntennaGain, int intAntennaDirection, string strHours, string strServiceCode)
        {

            // The checks run in order, and the first failure is returned. Example: intFrequency 0
            // returns "Invalid channel frequency: 0", and a 256-character Hours returns the
            // 255-limit message.
            if (IsValidCallsign(strChannelCallsign) == false)
            {
                return "Invalid callsign/ssid specified: " + strChannelCallsign;
            };
            if (IsValidGridSquare(strGridSquare) == false)
            {
                return "Invalid format of GridSquare: " + strGridSquare;
            };
            if (strServiceCode.Length > 16)
            {
                return "Max length of 16 exceeded on ServiceCode: " + strServiceCode;
            };
            if (strHours.Length > 255)
            {
                return "Max length of 255 exceeded on Hours: " + strHours;
            };

            if (intFrequency < 1)
            {
                return "Invalid channel frequency: " + intFrequency.ToString();
            };

            // The user callsign is reduced to its base and stored in BaseCallsign. The channel
            // callsign is stored in Callsign as given.
            string strBaseCallsign = BaseCallsign(strUserCallsign);

            if (strServiceCode==""|| strServiceCode==null)
            {
                strServiceCode ="PUBLIC";
            };

            Dictionary<string, Object> dicParameters1 = new Dictionary<string, object>();
            dicParameters1.Add("@Callsign", strChannelCallsign ?? "");
            dicParameters1.Add("@Frequency", intFrequency);
            dicParameters1.Add("@Mode", intMode);
            // The old row is removed before the service-code test on purpose, as the comment below
            // explains.
            ExecuteNonQuery("DELETE FROM RMSChannels WHERE (Callsign=@Callsign AND Frequency=@Frequency AND Mode=@Mode);", dicParameters1);

            if (MatchServiceCodes(strServiceCode) == false)
            {
                //-- The ServiceCode doesn't apply to the current server configuration, don't store it

                //-- Previous database behavior was not to delete the old channel if the service code changed, so
                //-- that the channel wouldn't disappear if the caller was representing multiple service code channels.
                //-- However, that does create the non-registration scenario that can never be expired (old, obsolete frequency
                //-- that is no longer registered, so can never be updated and thus can never expire).

                //-- Therefore, when registration for this channel callsign, frequency, and mode changes service codes,
                //-- it must delete the previously registered entry, even if for other service codes.

                return "";
            };

            //-- The JSON columns are part of the Winlink webservice API; NOT to be confused with database column names.
            //--    callSign, baseCallsign
            //--    gridSquare, frequency, mode, baud, power, height, gain, direction,
            //--    hours, serviceCode
            string strSQL = "INSERT INTO RMSChannels (Timestamp,Callsign,BaseCallsign,GridSquare,Frequency,Mode,Baud,Power,Height,Gain,Direction,Hours,ServiceCode) VALUES (@Timestamp,@Callsign,@BaseCallsign,@GridSquare,@Frequency,@Mode,@Baud,@Power,@Height,@Gain,@Direction,@Hours,@ServiceCode);";
            // dicParameters1 already holds @Callsign, @Frequency and @Mode from the delete. These
            // lines add the remaining placeholders for the insert.
            dicParameters1.Add("@Timestamp", CurrentNetTime());
            dicParameters1.Add("@BaseCallsign", strBaseCallsign ?? "");
            dicParameters1.Add("@GridSquare", strGridSquare ?? "");
            dicParameters1.Add("@Baud", strBaud ?? "");
            dicParameters1.Add("@Power", intPower);
            dicParameters1.Add("@Height", intAntennaHeight);
            dicParameters1.Add("@Gain", intAntennaGain);
            dicParameters1.Add("@Direction", intAntennaDirection);
            dicParameters1.Add("@Hours", strHours ?? "");
            dicParameters1.Add("@ServiceCode", strServiceCode ?? "");

            if (ExecuteNonQuery(strSQL, dicParameters1) == false)
            {
                return "Received -1 from ExecuteNonQuery";
            }

            return "";
        }

        /// <summary>
        /// Deletes the row with exact (Callsign, Frequency, Mode), with strUserCallsign bound to
        /// Callsign. Returns "" on success.
        /// </summary>
        public string RemoveGatewayChannelRecord(string strUserCallsign, string strChannelCallsign, int intFrequency, int intMode)
        {
            string strSQL = "DELETE FROM RMSChannels WHERE (Callsign=@Callsign AND Frequency=@Frequency AND Mode=@Mode);";

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strUserCallsign ?? "");
            dicParameters.Add("@Frequency", intFrequency);
            dicParameters.Add("@Mode", intMode);

            if (ExecuteNonQuery(strSQL, dicParameters) == false)
            {
                return "Received -1 from ExecuteNonQuery";
            }

            return "";
        }

        /// <summary>
        /// True only when ValidateWinlinkLogon returns AccountOk, that is when the callsign is
        /// known, not blocked, and has a non-empty hash with SecureLogin 1.
        /// </summary>
        public bool ValidatePassword(string strCallsign, string strPassword)
        {
            //-- Will return true if the password is valid in the database in a password hash record we acquired earlier.
            //-- These records are maintained by the calls to SetPassword().

            AccountValidationCodes intReturnValue = ValidateWinlinkLogon(strCallsign, strPassword);
            if (intReturnValue == AccountValidationCodes.AccountOk)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Stores a hash and challenge for a callsign, updating an existing row or adding a new
        /// one. Example: hash "" with challenge "" gives SecureLogin 0 and the default challenge.
        /// </summary>
        public bool SetPassword(string strCallsign, string strPasswordChallenge, string strPasswordHash)
        {

            //-- Note that blank base64hash and blank hashcode are legal, as an optimization for storage.

            //-- If challenge is blank, we use the default, because they didn't give us their own.

            bool blnReturn = true;
            int intSecureLogin = 0;

            // A non-empty hash sets SecureLogin to 1, and GetPasswordCode and AccountSecureLogon
            // depend on that flag.
            if (strPasswordHash != "")
            {
                //-- If the password is not set, we don't have a secure login.
                intSecureLogin = 1;
            };

            if (strPasswordChallenge=="")
            {
                //-- Indicates the base64 or plaintext password was passed in.
                strPasswordChallenge = strDefaultPasswordChallenge;
            };

            // CallsignKnown matches the text exactly as given, while AddCallsign stores the
            // upper-cased base form.
            if (CallsignKnown(strCallsign) == true)
            {
                string strSQL = @"UPDATE Callsigns SET PasswordHash=@PasswordHash,PasswordChallenge=@PasswordChallenge,SecureLogin=@SecureLogin WHERE Callsign=@Callsign;";
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@PasswordHash", strPasswordHash ?? "");
                dicParameters.Add("@PasswordChallenge", strPasswordChallenge ?? "");
                dicParameters.Add("@SecureLogin", intSecureLogin);
                dicParameters.Add("@Callsign", strCallsign ?? "");
                blnReturn = ExecuteNonQuery(strSQL, dicParameters);
            }
            else
            {
                // New entries are created with HF 1 and no gateway access. Other fields come from
                // CallsignEntry defaults, and AddCallsign writes all of them.
                CallsignEntry objEntry = new CallsignEntry();
                objEntry.dttTimestamp = DateTime.UtcNow;
                objEntry.intGatewayAccess = 0L;
                objEntry.intHF = 1L;
                objEntry.intNoPurge = 0L;
                objEntry.intOptions = 0L;
                objEntry.intSecureLogin = intSecureLogin;
                objEntry.intTactical = 0L;
                objEntry.intUseWhiteList = 0L;
                objEntry.strCallsign = strCallsign;
                objEntry.strPasswordChallenge = strPasswordChallenge;
                objEntry.strPasswordHash = strPasswordHash;

                return AddCallsign(objEntry);

            };

            return blnReturn;

        }

        /// <summary>
        /// Returns null when the callsign has no row or its SecureLogin is anything other than 1.
        /// The result carries the callsign as passed in, not as stored.
        /// </summary>
        public PasswordEntry GetPasswordCode(string strCallsign)
        {
            //-- Get the password hash code for the specified callsign.

            string strSQL = @"SELECT Callsign,PasswordHash,PasswordChallenge,SecureLogin FROM Callsigns WHERE (Callsign=@Callsign);";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

            using SQLiteDataReader reader = command.ExecuteReader();
            PasswordEntry objReturn = null;

            if (reader.Read())
            {
                if ((Int64)reader["SecureLogin"] == 1)
                {
                    objReturn = new PasswordEntry();
                    objReturn.strCallsign = strCallsign;
                    objReturn.strChallenge = (string)reader["PasswordChallenge"];
                    objReturn.strPasswordHash = (string)reader["PasswordHash"];
                }
            }

            return objReturn;
        }

        public Dictionary<string, CallsignEntry> GetAllCallsigns()
        {
            //-- Get a dictionary of Callsign entries.
            Dictionary<string, CallsignEntry> dicReturn = new Dictionary<string, CallsignEntry>();

            // The Callsign primary key keeps keys unique, so Add below does not see a duplicate.
            // Every column is read with a direct cast, so each one must hold a value of the cast
            // type.
            string strSQL = @"SELECT * FROM Callsigns ORDER BY Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                CallsignEntry objEntry = new CallsignEntry();

                objEntry.strCallsign = (string)reader["Callsign"];
                objEntry.strPasswordHash = (string)reader["PasswordHash"];
                objEntry.strPasswordChallenge = (string)reader["PasswordChallenge"];
                objEntry.dttTimestamp = ParseNetTime((string)reader["Timestamp"]);
                objEntry.strPrefix = (string)reader["Prefix"];
                objEntry.strSuffix = (string)reader["Suffix"];
                objEntry.intAttachments = (Int64)reader["Attachments"];
                objEntry.intGatewayAccess = (Int64)reader["GatewayAccess"];
                objEntry.intHF = (Int64)reader["HF"];
                objEntry.intNoPurge = (Int64)reader["NoPurge"];
                objEntry.intOptions = (Int64)reader["Options"];
                objEntry.intSecureLogin = (Int64)reader["SecureLogin"];
                objEntry.intTactical = (Int64)reader["Tactical"];
                objEntry.intUseWhiteList = (Int64)reader["UseWhiteList"];

                dicReturn.Add(objEntry.strCallsign, objEntry);
            };

            return dicReturn;
        }

        /// <summary>
        /// Matches the Callsigns row by the exact text given. No BaseCallsign or upper-casing is
        /// applied.
        /// </summary>
        public bool CallsignKnown(string strCallsign)
        {
            //-- Returns true if the specified callsign is known in the database.

            if (GetCallsignInfo(strCallsign) != null)
            {
                return true;
            };

            return false;
        }

        public CallsignEntry GetCallsignInfo(string strCallsign)
        {
            //-- Get information on a specified callsign in our database.

            string strSQL = @"SELECT * FROM Callsigns WHERE Callsign=@Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            // A null callsign is bound as "", which matches no stored callsign unless an empty one
            // exists.
            command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

            using SQLiteDataReader reader = command.ExecuteReader();
            CallsignEntry objReturn = null;
            if (reader.Read())
            {
                objReturn = new CallsignEntry();

                objReturn.strCallsign = (string)reader["Callsign"];
                objReturn.strPasswordHash = (string)reader["PasswordHash"];
                objReturn.strPasswordChallenge = (string)reader["PasswordChallenge"];
                objReturn.dttTimestamp = ParseNetTime((string)reader["Timestamp"]);
                objReturn.strPrefix = (string)reader["Prefix"];
                objReturn.strSuffix = (string)reader["Suffix"];
                objReturn.intAttachments = (Int64)reader["Attachments"];
                objReturn.intGatewayAccess = (Int64)reader["GatewayAccess"];
                objReturn.intHF = (Int64)reader["HF"];
                objReturn.intNoPurge = (Int64)reader["NoPurge"];
                objReturn.intOptions = (Int64)reader["Options"];
                objReturn.intSecureLogin = (Int64)reader["SecureLogin"];
                objReturn.intTactical = (Int64)reader["Tactical"];
                objReturn.intUseWhiteList = (Int64)reader["UseWhiteList"];
            }

            return objReturn;
        }

        public Dictionary<string, bool> GetGatewayAccess()
        {
            //-- Return a dictionary of callsigns that have Gateway connection privilege.
            Dictionary<string, bool> dicReturn = new Dictionary<string, bool>();

            // GatewayAccess has INTEGER affinity, so SQLite compares the text '1' as the number 1.
            // Each callsign is the primary key, so the dictionary Add cannot collide.
            string strSQL = @"SELECT Callsign, GatewayAccess FROM Callsigns WHERE GatewayAccess='1';";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                string strCallsign = (string)reader["Callsign"];
                dicReturn.Add(strCallsign, true);
            };

            return dicReturn;
        }

        /// <summary>
        /// Returns true only when the base callsign has a row with GatewayAccess other than 0. A
        /// missing row gives false.
        /// </summary>
        public bool AccountGatewayAccessGet(string strCallsign)
        {
            strCallsign = BaseCallsign(strCallsign);

            string strSQL = @"SELECT GatewayAccess FROM Callsigns WHERE (Callsign=@Callsign);";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

            using SQLiteDataReader reader = command.ExecuteReader();
            bool blnReturn = false;

            // The loop reads at most one row, and both branches break after it.
            while (reader.Read())
            {
                if ((Int64)reader["GatewayAccess"] == 0)
                {
                    break;
                }; 
                blnReturn = true;
                break;
            }

            return blnReturn;
        }

        public bool AddGroupAddress(string strCallsign, string strAddress, string strEnteredBy, string strSubjectContains)
        {
            // An empty callsign returns true without touching the table. A null callsign goes on
            // to the branches below.
            if (strCallsign=="")
            {
                return true;
            };

            //-- Add an entry into the group addresses table.
            if (strAddress != "")
            {
                //-- Replace or update entry if already present.
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                // Delete-then-insert on the (Callsign, Address) primary key makes this an upsert.
                // The new row takes a fresh timestamp from CurrentNetTime.
                dicParameters.Add("@Callsign", strCallsign ?? "");
                dicParameters.Add("@Address", strAddress ?? "");
                ExecuteNonQuery("DELETE FROM GroupAddresses WHERE (Callsign=@Callsign AND Address=@Address);", dicParameters);

                string strSQL = "INSERT INTO GroupAddresses (Timestamp,Callsign,Address,SubjectFilter,EnteredBy) VALUES (@Timestamp,@Callsign,@Address,@SubjectFilter,@EnteredBy);";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Callsign", strCallsign ?? "");
                dicParameters2.Add("@Address", strAddress ?? "");
                dicParameters2.Add("@Timestamp", CurrentNetTime());
                dicParameters2.Add("@SubjectFilter", strSubjectContains ?? "");
                dicParameters2.Add("@EnteredBy", strEnteredBy ?? "");
                return ExecuteNonQuery(strSQL, dicParameters2);
            }
            else
            {
                //-- Delete the entry for the specified callsign.
                string strSQL = @"DELETE FROM GroupAddresses WHERE (Callsign=@Callsign);";
                // An empty address removes all of the callsign's group addresses instead of one.
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", strCallsign ?? "");
                return ExecuteNonQuery(strSQL, dicParameters);
            };
        }

        //--------------------------------------------------------------------

        public string GetHashcodeChallenge()
        {
            //-- Returns the challenge used for passwords in the database.
            return strDefaultPasswordChallenge;
        }

        /// <summary>
        /// Reads password entries from the local Callsigns table, unlike the interop download of
        /// the same name used in PopulatePasswords.
        /// </summary>
        public List<PasswordEntry> DownloadPasswords()
        {
            //-- Returns a list of password entries from our database.

            List<PasswordEntry> lstReturn = new List<PasswordEntry>();
            PasswordEntry objEntry;

            //-- Select the password entries; only non-blank ones are returned.
            string strSQL = @"SELECT Callsign,PasswordHash,PasswordChallenge,SecureLogin FROM Callsigns;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);

            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                // Rows with an empty hash are skipped, so callsigns stored without a P2P hash by
                // PopulatePasswords are not returned.
                string strHashcode = (string)reader["PasswordHash"];
                //-- The hashcode must not be empty. 
                if (strHashcode != "")
                {
                    objEntry = new PasswordEntry();
                    objEntry.strCallsign = (string)reader["Callsign"];
                    objEntry.strPasswordHash = strHashcode;
                    objEntry.strChallenge = (string)reader["PasswordChallenge"];
                    lstReturn.Add(objEntry);
                }
            };

            return lstReturn;
        }

        public List<GroupAddressRecord> GetGroupAddresses()
        {
            //-- Returns a list of GroupAddresses from our database.
            List<GroupAddressRecord> lstReturn = new List<GroupAddressRecord>();
            GroupAddressRecord objEntry;

            string strSQL = @"SELECT * FROM GroupAddresses;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);

            using SQLiteDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                // The table's Callsign becomes GroupCallsign and SubjectFilter becomes
                // SubjectContains, the reverse of PopulateGroupAddresses. The Timestamp column is
                // not carried over.
                objEntry = new GroupAddressRecord();
                objEntry.Address = (string)reader["Address"];
                objEntry.EnteredBy = (string)reader["EnteredBy"];
                objEntry.GroupCallsign = (string)reader["Callsign"];
                objEntry.SubjectContains = (string)reader["SubjectFilter"];
                lstReturn.Add(objEntry);
            };
            return lstReturn;
        }
    }
}
