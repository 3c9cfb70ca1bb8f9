using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Data;
using System.Linq;
using System.Net;
using System.Threading;
using System.Text;
using WinlinkInterop;
using System.IO;

namespace RMSDatabaseLib
{
    public partial class RMSDatabaseLib
    {
        /// <summary>
        /// Builds the one-line error text kept in strLastException and hands it to EventsLog. A
        /// non-empty note comes first, then ": ", then the exception message; a null or empty note
        /// leaves just the message. Callers pass the SQL text or the method name as the note, so a
        /// log line reads like "ImapPropertyRead: &lt;message&gt;".
        /// </summary>
        public void DbException(Exception ex, string strNote = "")
        {
            
            //-- This is the low level exception catcher.
            if (strNote != null && strNote != "")
            {
                strLastException = strNote + ": " + ex.Message;
            }
            else
            {
                strLastException = ex.Message;
            }
            // CR and LF become spaces so a multi-line exception message stays on one log line;
            // "a\r\nb" becomes "a  b" with two spaces.
            strLastException = strLastException.Replace("\n", " ").Replace("\r", " ");
            EventsLog(strLastException,true);
        }

        /// <summary>
        /// Appends one timestamped line to a per-day file named "RMSDatabaseLib yyyyMMdd.log" in
        /// strLogsFolder, using the UTC date so the file rolls over at UTC midnight. The folder
        /// string is joined directly to the file name, so it must already end with a path
        /// separator. With no folder set, nothing is written.
        /// </summary>
        public void EventsLog(string strEvent, bool blnAddCrLf = true)
        {
            if (strLogsFolder == null || strLogsFolder == "")
            {
                return;
            };
            // objLogLock serializes appends from concurrent threads so two entries cannot
            // interleave within one write.
            lock (objLogLock)
            {
                try
                {
                    if (blnAddCrLf)
                    {
                        // Encoding.ASCII writes any non-ASCII character as '?'. The event text is
                        // trimmed, and only LF is appended, not CR.
                        File.AppendAllText(strLogsFolder + @"RMSDatabaseLib " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log", TimestampEx() + " " + strEvent.Trim() + "\n" , System.Text.Encoding.ASCII);
                    }
                    else
                    {
                        // Without the line break, the next entry continues on the same line after
                        // its own timestamp.
                        File.AppendAllText(strLogsFolder + @"RMSDatabaseLib " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log", TimestampEx() + " " + strEvent.Trim() , System.Text.Encoding.ASCII);
                    };
                    return;
                }
                catch
                {
                    // Any I/O failure, such as a missing folder or a locked file, is swallowed, so
                    // logging never throws back into the catch blocks that call DbException.
                    return;
                }
            }
        }

        /// <summary>
        /// Produces the UTC log timestamp in the form yyyy/MM/dd HH:mm:ss.
        /// </summary>
        private string TimestampEx()
        {
            var dttNow = DateTime.UtcNow;
            string returnValue = dttNow.ToString("yyyy/MM/dd HH:mm:ss");
            // In a .NET format string "/" is the culture's date separator, so on a culture that
            // uses "." the date would come out with dots; this puts the slashes back.
            returnValue = returnValue.Replace(".","/");
            return returnValue;
        }

        /// <summary>
        /// Returns the text last stored by DbException. Only the newest failure is kept, and the
        /// next one overwrites it.
        /// </summary>
        public string LastException()
        {
            return strLastException ;
        }

        /// <summary>
        /// Runs a raw SQL string and reports whether it returned at least one row. The text goes to
        /// the database unchanged, so callers build it themselves. An error is logged with the SQL
        /// as the note and reported as false, which a caller cannot tell apart from "no row".
        /// </summary>
        private bool ExistsQuery(string strSQL)
        {
            bool blnReturn = false;

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        blnReturn = reader.HasRows;
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, strSQL);
                    blnReturn = false;
                }
            }

            return blnReturn;
        }

        /// <summary>
        /// Parameterized form: each dictionary key is bound as a parameter name with its value. As
        /// in the other overload, an error returns false.
        /// </summary>
        private bool ExistsQuery(string strSQL, Dictionary<string, object> dicParameters)
        {
            bool blnReturn = false;

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        foreach (var pair in dicParameters)
                        {
                            // A null value is bound as DBNull, so it acts as SQL NULL, and a
                            // "col=@p" test against it matches no row.
                            command.Parameters.AddWithValue(pair.Key, pair.Value ?? DBNull.Value);
                        };

                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            blnReturn = reader.HasRows;
                        };
                    };
                }
                catch (Exception ex)
                {
                    DbException(ex, strSQL);
                    blnReturn = false;
                };
            };

            return blnReturn;
        }

        /// <summary>
        /// Wraps a name in double quotes for use as an SQL identifier and doubles any double quote
        /// inside it, so a"b becomes "a""b". A null name becomes the quoted empty identifier.
        /// GetJsonList and JsonFindCallsign use it to splice table names, which cannot be bound as
        /// parameters.
        /// </summary>
        private string QuoteDatabaseIdentifier(string strIdentifier)
        {
            if (strIdentifier == null)
            {
                strIdentifier = "";
            }

            return "\"" + strIdentifier.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// Wraps a value as an SQL string literal and doubles any single quote inside it, so it's
        /// becomes 'it''s' and null becomes ''. It builds the text copies of statements handed to
        /// RecordTransaction, while the statements actually run keep their bound parameters.
        /// </summary>
        private string SQLiteTextLiteral(string strValue)
        {
            if (strValue == null)
            {
                strValue = "";
            }

            return "'" + strValue.Replace("'", "''") + "'";
        }

        //=====================================================================
        //-- PUBLIC FUNCTIONS

        public string FormatStandardDate(DateTime dttDate)
        {
            // The hyphens are literal, but ":" is the culture time separator in .NET format
            // strings, so a culture that separates time with dots would give HH.mm.ss; the Replace
            // turns that back into HH:mm:ss. This format is used inside the RMSRelayVersion value,
            // not for the 14-digit timestamp columns.
            string returnValue = dttDate.ToString("yyyy-MM-dd-HH:mm:ss");
            returnValue = returnValue.Replace('.', ':');
            return returnValue;
        }

        /// <summary>
        /// An empty string returns empty. A string that passes IsValidTacticalAddress (a
        /// letters-only base) comes back whole, suffix included. Anything else is cut at the first
        /// hyphen. "ABC1-5" has a digit in its base, so it is not tactical and yields "ABC1";
        /// "ARES-07" is tactical and comes back unchanged. A null input passes the empty test,
        /// fails the tactical test and then throws on Split.
        /// </summary>
        private string BaseCallsign(string strCallsign)
        {
            //-- Given a callsign-ssid or a tactical callsign, return the bare callsign.

            if (strCallsign == "")
            {
                //-- Empty string in, empty string out.
                return "";
            }
            else if (IsValidTacticalAddress(strCallsign, true) == true)
            {
                //-- Must allow + in tactical callsigns, but the plus is not valid in callsign validation methods.
                //-- Actually, now we allow "-" in tactical callsigns, i.e. "ARES-07". This doesn't cause a problem
                //-- because up until the "-" the string is not a known call sign, so it is used as-is as a tactical.
                return strCallsign;
            };

            // Only the first part is returned; a string with several hyphens still yields the text
            // before the first one.
            string[] aryParts = strCallsign.Split('-');

            return aryParts[0];
        }

        /// <summary>
        /// Requires a length of 3 to 12 over the whole string, SSID included, at most one hyphen, a
        /// base of uppercase letters and digits only, and an SSID of one or two digits no greater
        /// than 15. "ABC-7" passes, "ABC-16" fails on the range, "ABC-7-1" fails on the hyphen
        /// count, and "abc" fails the pattern, which admits no lowercase letters. A null argument
        /// throws on the first Length read.
        /// </summary>
        public bool IsValidCallsign(string strCallsign)
        {
            //-- A valid callsign must consist of upper or lower case letters a-z and numbers 0-9 plus an optional -SSID.
            //-- Also, each callsign must be between 3 and 12 characters, and the SSID if present must be 0-15.

            if (strCallsign.Length < 3 | strCallsign.Length > 12)
            {
                return false;
            };

            //-- Make sure there are not multiple dashes.
            string[] aryParts = strCallsign.Split('-');
            // Splitting on '-' gives one part without an SSID and two parts with one; three or
            // more parts mean extra hyphens.
            if (aryParts.Length > 2)
            {
                return false;
            };

            //-- The callsign must consist of upper case letters or numbers plus a hyphen.
            if ((System.Text.RegularExpressions.Regex.IsMatch(aryParts[0], @"^[A-Z0-9]*$") == false))
            {
                return false;
            };

            //-- The optional SSID must be a number in the range 0 - 15.
            if (aryParts.Length == 2 && (System.Text.RegularExpressions.Regex.IsMatch(aryParts[1], @"^[0-9]{1,2}$") == false || Convert.ToInt32(aryParts[1]) > 15))
            {
                // Because || short-circuits, Convert.ToInt32 runs only after the pattern has
                // confirmed one or two digits, so it cannot throw here. "07" parses to 7 and is
                // accepted.
                return false;
            };

            //-- Not checking for duplicate SSID at this level, the caller should do that.
            return true;
        }

        /// <summary>
        /// Uppercases first, so case does not matter here, unlike IsValidCallsign. Requires at most
        /// one hyphen, a base of at least 3 letters and no digits, a whole string of at most 24
        /// characters, and a suffix of uppercase letters or digits. "ares-07" becomes "ARES-07" and
        /// passes; "AB-1" fails with a 2-letter base; "ABC1" fails because the base holds a digit.
        /// </summary>
        public bool IsValidTacticalAddress(string strCallsign, bool blnAllowSystem = true)
        {
            //-- A valid tactical address must consist of upper or lower case letters plus an optional -SSID.
            //-- Also, each tactical address must be between 3 and 24 characters, and the SSID if present must be 001 - 999.

            if (strCallsign == null || strCallsign == "")
            {
                return false;
            }

            strCallsign = strCallsign.ToUpper();

            //-- Make sure there are not multiple dashes.
            string[] aryParts = strCallsign.Split('-');
            if (aryParts.Length > 2)
            {
                return false;
            };

            //-- There must be at least 3, but not more than 24 characters.
            if (aryParts[0].Length < 3 | strCallsign.Length > 24)
            {
                // The minimum applies to the base alone and the maximum to the whole string. With
                // a 3-letter base, "ABC-" takes four characters, which leaves at most 20 for the
                // suffix.
                return false;
            };

            //-- The tactical callsign must consist of upper case letters or numbers plus a hyphen.
            if ((System.Text.RegularExpressions.Regex.IsMatch(aryParts[0], @"^[A-Z]*$") == false))
            {
                return false;
            };

            //-- The optional SSID must be characters or numbers.
            if (aryParts.Length == 2 && System.Text.RegularExpressions.Regex.IsMatch(aryParts[1], @"^[A-Z0-9]*$") == false)
            {
                return false;
            };

            //-- Not checking for duplicate SSID at this level, the caller should do that.
            return true;
        }

        /// <summary>
        /// Requires exactly six uppercase characters in the order letter, letter, digit, digit,
        /// letter, letter. The pattern has no end anchor, but the length check already limits the
        /// match to six characters. A lowercase subsquare such as "AB12cd" fails, a four-character
        /// locator fails the length test, and null throws on Length.
        /// </summary>
        public bool IsValidGridSquare(string strGridSquare)
        {
            //-- Check for valid Maidenhead format.

            if (strGridSquare.Length != 6)
            {
                return false;
            };

            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex(@"^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]");

            return regex.IsMatch(strGridSquare);
        }

        /// <summary>
        /// Splits the candidate on single spaces and returns true as soon as any item equals any
        /// entry in the aryServiceCodes field, compared case-sensitively. For "A B" checked against
        /// a list holding "B", the first item misses and the second matches.
        /// </summary>
        public bool MatchServiceCodes(string strServiceCodes)
        {
            //-- Service codes can be a space separated list.
            string[] aryItems = strServiceCodes.Split(' ');
            foreach (string strItem in aryItems)
            {
                foreach (string aryCode in aryServiceCodes)
                {
                    if (aryCode == strItem)
                    {
                        return true;
                    };
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the current UTC time in the 14-digit form stored in the timestamp columns.
        /// </summary>
        public string CurrentNetTime()
        {
            return FormatNetTime(DateTime.UtcNow);
        }

        /// <summary>
        /// Writes yyyyMMddHHmmss with the invariant culture, so the digits and their order do not
        /// depend on the machine culture. DateTime.MinValue maps to fourteen zeros, which
        /// ParseNetTime reads back as MinValue, so the "never" value survives a round trip. The
        /// fixed width is what makes a text &lt; between two such strings agree with time order.
        /// </summary>
        public string FormatNetTime(DateTime dttDateTime)
        {
            if (dttDateTime == DateTime.MinValue)
            {
                return "00000000000000";
            }

            return dttDateTime.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reverses FormatNetTime. A string that is not 14 characters long yields the current UTC
        /// time, or MinValue when blnDefaultCurrent is false. The six fields are cut at offsets 0,
        /// 4, 6, 8, 10 and 12. strNetTime must not be null, since its Length is read first.
        /// </summary>
        public DateTime ParseNetTime(string strNetTime, bool blnDefaultCurrent = true)
        {
            // Checking the length first means the Substring calls below cannot run past the end of
            // the string.
            if (strNetTime.Length != 14)
            {
                if (blnDefaultCurrent)
                {
                    return DateTime.UtcNow;
                }
                else
                {
                    return DateTime.MinValue;
                };
            }
            else if (strNetTime.Substring(0,4) == "0000")
            {
                // A year of "0000", as in "00000000000000", returns MinValue even when
                // blnDefaultCurrent is true, so a stored "never" stays distinct from "now".
                return DateTime.MinValue;
            };
            
            // Non-digit text makes Convert.ToInt32 throw FormatException, and an impossible value
            // such as month 13 makes the DateTime constructor throw; both end up in the catch
            // below. The result has an unspecified Kind even though the stored text is UTC.
            try
            {
                int intYear = Convert.ToInt32(strNetTime.Substring(0, 4));
                int intMonth = Convert.ToInt32(strNetTime.Substring(4, 2));
                int intDay = Convert.ToInt32(strNetTime.Substring(6, 2));
                int intHour = Convert.ToInt32(strNetTime.Substring(8, 2));
                int intMinute = Convert.ToInt32(strNetTime.Substring(10, 2));
                int intSeconds = Convert.ToInt32(strNetTime.Substring(12, 2));
                return new DateTime(intYear, intMonth, intDay, intHour, intMinute, intSeconds);
            }
            catch (Exception ex)
            {
                // The failure is logged and the same default as in the wrong-length case is
                // returned, so a bad timestamp never raises an exception to the caller.
                DbException(ex, "ParseNetTime");
                string strEx = ex.Message;
                if (blnDefaultCurrent)
                {
                    return DateTime.UtcNow;
                }
                else
                {
                    return DateTime.MinValue;
                }
            }
        }

        /// <summary>
        /// Any resolution failure, such as an unknown name or no network, returns null instead of
        /// throwing.
        /// </summary>
        public IPHostEntry DnsLookup(string strAddress)
        {
            IPHostEntry returnValue = null;

            //-- This method returns the result of a DNS query on the specified address, or null on failure.
            try
            {
                returnValue = Dns.GetHostEntry(strAddress);
                return returnValue;
            }
            catch
            {
                return null;
            };
        }

        //----------------------------------------------------------------------------
        //--Database Mail stuff

        public string ImapPropertyRead(string strUser, string strProperty, string strItem, string strDefault = "")
        {
            // Looks up one value by user, property and item, all compared case-insensitively
            // through COLLATE NOCASE, after ImapFixUsername reduces the user to its uppercase
            // local part. The first matching row wins. No row, or any error, returns strDefault.
            string strSQL;
            string strReturn = strDefault;

            strSQL = "SELECT User, Property, Item, Value FROM ImapProperties WHERE (User=@user COLLATE NOCASE AND Property=@property COLLATE NOCASE AND Item=@item COLLATE NOCASE);";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@user", ImapFixUsername(strUser));
                        command.Parameters.AddWithValue("@property", strProperty);
                        command.Parameters.AddWithValue("@item", strItem);
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            // Only the first row is read. ImapPropertyWrite deletes before it
                            // inserts, so writes made through it leave one row per user, property
                            // and item.
                            if (reader.Read())
                            {
                                //-- Those variables aren't actually used on this side
                                string strUser1 = (string)reader["User"];
                                string strProperty1 = (string)reader["Property"];
                                string strItem1 = (string)reader["Item"];
                                // The (string) casts throw InvalidCastException when a column
                                // holds NULL; the catch then leaves strReturn at the default.
                                strReturn = (string)reader["Value"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ImapPropertyRead");
                }
            };

            return strReturn;
        }

        /// <summary>
        /// Collects every Item-to-Value pair stored for the user and property. Dictionary.Add
        /// throws on a repeated key; the catch logs it and returns the pairs gathered so far. The
        /// dictionary compares keys ordinally, so items that differ only in case are kept as
        /// separate keys.
        /// </summary>
        public Dictionary<string,string> ImapPropertyGetUserItems(string strUser, string strProperty)
        {
            Dictionary<string, string> dicReturn = new Dictionary<string, string>();
            string strSQL;

            strSQL = "SELECT Item, Value FROM ImapProperties WHERE (User=@user COLLATE NOCASE AND Property=@property COLLATE NOCASE);";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@user", ImapFixUsername(strUser));
                        command.Parameters.AddWithValue("@property", strProperty);
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                dicReturn.Add((string)reader["Item"], (string)reader["Value"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ImapPropertyGetUserItems");
                };
            };

            return dicReturn;
        }

        /// <summary>
        /// Replaces the value for a user, property and item: the old row is deleted, then a new one
        /// is inserted with the current time. Holding objPoSyncDbLock across both steps keeps
        /// readers that take the same lock from seeing the gap between them. The nested lock in
        /// ImapPropertyDelete is re-entered by the same thread rather than blocking. Errors are
        /// logged and not rethrown.
        /// </summary>
        public void ImapPropertyWrite(string strUser, string strProperty, string strItem, string strValue)
        {
            string strSQL;

            lock (objPoSyncDbLock)
            {
                try
                {
                    //-- Delete any old entries
                    ImapPropertyDelete(ImapFixUsername(strUser), strProperty, strItem);
                    //--
                    strSQL = "INSERT INTO ImapProperties (Timestamp,User,Property,Item,Value) VALUES (@ts,@user,@property,@item,@value);";
                    //--
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@ts", CurrentNetTime());
                        // ImapFixUsername gives the same result when applied twice, because its
                        // output has no '@' and is already uppercase, so the stored user matches
                        // the key deleted above.
                        command.Parameters.AddWithValue("@user", ImapFixUsername(strUser));
                        command.Parameters.AddWithValue("@property", strProperty);
                        command.Parameters.AddWithValue("@item", strItem);
                        command.Parameters.AddWithValue("@value", strValue);
                        int intRows = command.ExecuteNonQuery();
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ImapPropertyWrite");
                }
            };
        }

        /// <summary>
        /// Removes the row matching the user, property and item, all compared case-insensitively
        /// after the user is normalized. When nothing matches, zero rows are deleted and nothing is
        /// logged.
        /// </summary>
        public void ImapPropertyDelete(string strUser, string strProperty, string strItem)
        {
            string strSQL;

            lock (objPoSyncDbLock)
            {
                try
                {
                    strSQL = "DELETE FROM ImapProperties WHERE (User=@user COLLATE NOCASE AND Property=@property COLLATE NOCASE AND Item=@item COLLATE NOCASE);";
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@user", ImapFixUsername(strUser));
                        command.Parameters.AddWithValue("@property", strProperty);
                        command.Parameters.AddWithValue("@item", strItem);
                        command.ExecuteNonQuery();
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "ImapPropertyDelete");
                }
            };
        }

        /// <summary>
        /// Keeps the part before the first '@' and uppercases it, so "abc@host" and "ABC" both
        /// become "ABC". A name without '@' is only uppercased, and null comes back as null. Each
        /// of the four IMAP property methods passes its user through here, so user matching ignores
        /// any domain part.
        /// </summary>
        public string ImapFixUsername(string strUsername)
        {
            if (strUsername == null)
            {
                return null;
            };

            int intPos = strUsername.IndexOf("@");
            if (intPos >= 0)
            {
                strUsername = strUsername.Substring(0, intPos);
            };

            return strUsername.ToUpper();
        }

        //----------------------------------------------------------------------------
        //-- Message pickup stations 

        public List<WinlinkServiceClasses.MessagePickupStationRecord> GetAllMPS()
        {
            // Reads every row of the Mps table into records. Nothing is caught, so a database
            // error reaches the caller, with the lock released by the lock statement on the way
            // out.
            List<WinlinkServiceClasses.MessagePickupStationRecord> lstReturn = new List<WinlinkServiceClasses.MessagePickupStationRecord>();
            WinlinkServiceClasses.MessagePickupStationRecord objEntry;
            string strSQL = "SELECT * FROM Mps";

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                {
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            objEntry = new WinlinkServiceClasses.MessagePickupStationRecord();
                            objEntry.Callsign = (string)reader["Callsign"];
                            objEntry.MpsCallsign = (string)reader["MPSCallsign"];
                            // ParseNetTime with its default turns a malformed stored timestamp
                            // into the current time instead of failing the row.
                            objEntry.Timestamp = ParseNetTime((string)reader["Timestamp"]);
                            lstReturn.Add(objEntry);
                        };
                    };
                };
            };

            return lstReturn;
        }

        /// <summary>
        /// A non-empty MPS entry is refreshed by deleting the exact user/MPS pair and inserting it
        /// again with the current time, so repeating the call updates the timestamp instead of
        /// adding a duplicate. The return value reflects only the insert. An empty MPS callsign
        /// stores nothing and reports true; a null one is not equal to "", so it enters the branch
        /// and is stored as an empty string.
        /// </summary>
        public bool AddMPSEntry(string strUserCallsign, string strMPSCallsign)
        {
            //-- Will add or update an entry in the database. 
            string strSQL1;
            bool blnReturn;

            if (strMPSCallsign != "")
            {
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", strUserCallsign ?? "");
                dicParameters.Add("@MPSCallsign", strMPSCallsign ?? "");

                strSQL1 = "DELETE FROM Mps WHERE (Callsign=@Callsign AND MPSCallsign=@MPSCallsign);";
                ExecuteNonQuery(strSQL1,dicParameters);

                // The timestamp parameter is added only after the delete has run, so the delete
                // executes with just the two parameters its statement names.
                dicParameters.Add("@Timestamp", CurrentNetTime());

                strSQL1 = "INSERT INTO Mps (Timestamp,Callsign,MPSCallsign) VALUES (@Timestamp,@Callsign,@MPSCallsign);";
                blnReturn = ExecuteNonQuery(strSQL1, dicParameters);
            }
            else
            {
                //-- Not storing empty MPS values.
                blnReturn = true;
            }

            return blnReturn;
        }

        /// <summary>
        /// Returns every Mps row whose Callsign equals the given user callsign, with null matched
        /// as an empty string. Nothing is caught, so errors reach the caller.
        /// </summary>
        public List<WinlinkServiceClasses.MessagePickupStationRecord> GetAllMPSForCallsign(string strUserCallsign)
        {
            List<WinlinkServiceClasses.MessagePickupStationRecord> lstReturn = new List<WinlinkServiceClasses.MessagePickupStationRecord>();
            WinlinkServiceClasses.MessagePickupStationRecord objEntry;
            string strSQL = "SELECT * FROM Mps WHERE (Callsign=@Callsign);";

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                {
                    command.Parameters.AddWithValue("@Callsign", strUserCallsign ?? "");
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            objEntry = new WinlinkServiceClasses.MessagePickupStationRecord();
                            objEntry.Callsign = (string)reader["Callsign"];
                            objEntry.MpsCallsign = (string)reader["MPSCallsign"];
                            objEntry.Timestamp =ParseNetTime((string)reader["Timestamp"]);
                            lstReturn.Add(objEntry);
                        };
                    };
                };
            };

            return lstReturn;
        }

        /// <summary>
        /// Compares each returned MPS callsign with strRMSCallsign using ordinary case-sensitive
        /// string equality and returns true on the first match. A user with no rows gives false.
        /// </summary>
        public bool CheckMPSForCallsign(string strUserCallsign, string strRMSCallsign)
        {
            //-- Check if the specified RMS Callsign is listed as an MPS for the specified Callsign.
            List<WinlinkServiceClasses.MessagePickupStationRecord> lstStations = GetAllMPSForCallsign(strUserCallsign);

            if (lstStations != null && lstStations.Count > 0)
            {
                foreach (WinlinkServiceClasses.MessagePickupStationRecord objEntry in lstStations)
                {
                    if (objEntry.MpsCallsign == strRMSCallsign)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Removes every MPS entry for the user and returns ExecuteNonQuery's result.
        /// </summary>
        public bool DeleteAllMPSForCallsign(string strUserCallsign)
        {
            string strSQL = "DELETE FROM Mps WHERE (Callsign=@Callsign);";

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strUserCallsign ?? "");

            return ExecuteNonQuery(strSQL,dicParameters);
        }

        //----------------------------------------------------------------------------
        //-- RMS Relay configuration

        public string RegisterRMSRelay(string strCallsign, string strVersion, string strOptions, string strServiceCodes, string strGridSquare)
        {
            // Returns an error string when the callsign, version, options or service codes are
            // empty; the grid square may be empty. Otherwise it removes every "ROUTINGTEST" from
            // the service codes, joins the parts with "|" and stores the result under the
            // RMSRelayVersion parameter, returning "" on success. For codes "PUBLIC ROUTINGTEST"
            // the stored codes become "PUBLIC" after the trim. A code in the middle leaves a
            // double space: "A ROUTINGTEST B" becomes "A  B".
            string strReturn;
            string strParamValue;

            if (strCallsign == "" || strVersion == "" || strOptions == "" || strServiceCodes == "")
            {
                strReturn = "Error: Some parameter values are missing";
                return strReturn;
            }
            else
            {
                //-- Don't allow the routing test service code in our exceptions list, because "routing test" filtering is done on this side,
                //-- and we still want to send traffic to this RMS.
                strServiceCodes = strServiceCodes.Replace("ROUTINGTEST", "").Trim();
                //--
                strParamValue = FormatStandardDate(DateTime.UtcNow) + "|";
                // The value has five fields separated by '|': the FormatStandardDate date, the
                // version, the options, the service codes and the grid square.
                strParamValue = strParamValue + strVersion + "|";
                strParamValue = strParamValue + strOptions + "|";
                strParamValue = strParamValue + strServiceCodes + "|";
                strParamValue = strParamValue + strGridSquare;
            };

            strReturn = SetNetworkParameter(strCallsign, "RMSRelayVersion", strParamValue);

            return strReturn;
        }

        /// <summary>
        /// Replaces one parameter of one callsign. The existing row is deleted, a text copy of the
        /// insert is passed to RecordTransaction, and then the parameterized insert runs. It
        /// returns "" on success, or a message when ExecuteNonQuery reports a negative count. This
        /// method takes no lock and catches nothing, so a database error reaches the caller.
        /// </summary>
        public string SetNetworkParameter(string strCallsign, string strParameter, string strValue)
        {
            string strSQL;
            string strReturn;
            string strTimestamp;
            string strCommand;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign ?? "");
            dicParameters.Add("@Parameter", strParameter ?? "");

            // Deleting first keeps one row per callsign and parameter for writes made here, which
            // is why GetPendingMessageNotification can read only the first match.
            strSQL = "DELETE FROM RadioNetworkParams WHERE (Callsign=@Callsign AND Param=@Parameter);";
            ExecuteNonQuery(strSQL,dicParameters);

            // One timestamp is captured and used in both the recorded text and the executed
            // insert, so the two copies carry the same value.
            strTimestamp = CurrentNetTime();
            strSQL = "INSERT INTO RadioNetworkParams (Timestamp,Callsign,Param,Value) VALUES (@Timestamp,@Callsign,@Parameter,@Value);";

            // Only the insert is recorded; the delete above is not passed to RecordTransaction.
            // Null values become '' through SQLiteTextLiteral, which matches the ?? "" fallbacks
            // on the bound parameters.
            strCommand = "INSERT INTO RadioNetworkParams (Timestamp,Callsign,Param,Value) VALUES (" +
                SQLiteTextLiteral(strTimestamp) + "," +
                SQLiteTextLiteral(strCallsign) + "," +
                SQLiteTextLiteral(strParameter) + "," +
                SQLiteTextLiteral(strValue) + ");";
            // The text is recorded before the insert runs.
            RecordTransaction(strCommand);

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Timestamp", strTimestamp ?? "");
                command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                command.Parameters.AddWithValue("@Parameter", strParameter ?? "");
                command.Parameters.AddWithValue("@Value", strValue ?? "");

                int intRows = command.ExecuteNonQuery();

                // ExecuteNonQuery returns the count of affected rows. A successful one-row insert
                // returns "", and only a negative count produces the message.
                if (intRows < 0)
                {
                    strReturn = "Received -1 from ExecuteNonQuery";
                }
                else
                {
                    strReturn = "";
                };
            }
            return strReturn;
        }

        /// <summary>
        /// A callsign of "*" deletes the parameter for every callsign; any other callsign, an empty
        /// one included, deletes only that callsign's row. The matching statement text is recorded
        /// before the parameterized delete runs. Like SetNetworkParameter, it returns "" for
        /// success.
        /// </summary>
        public string DeleteNetworkParameter(string strCallsign, string strParameter)
        {
            string strSQLDelete;
            string strReturn;

            if (strCallsign == "*")
            {
                strSQLDelete = "DELETE FROM RadioNetworkParams WHERE (Param=@Parameter);";
            }
            else
            {
                strSQLDelete = "DELETE FROM RadioNetworkParams WHERE (Callsign=@Callsign AND Param=@Parameter);";
            }

            string strCommand;
            if (strCallsign == "*")
            {
                strCommand = "DELETE FROM RadioNetworkParams WHERE (Param=" +
                       SQLiteTextLiteral(strParameter) +
                 ");";
            }
            else
            {
                strCommand = "DELETE FROM RadioNetworkParams WHERE (Callsign=" +
                       SQLiteTextLiteral(strCallsign) + " AND Param=" +
                       SQLiteTextLiteral(strParameter) +
                 ");";
            };
            RecordTransaction(strCommand);

            using (SQLiteCommand command = new SQLiteCommand(strSQLDelete, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Parameter", strParameter ?? "");
                // @Callsign is bound only for the per-callsign statement, because the wildcard
                // statement has no such placeholder.
                if (strCallsign != "*")
                {
                    command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                };

                int intRows = command.ExecuteNonQuery();

                if (intRows < 0)
                {
                    strReturn = "Received -1 from ExecuteNonQuery";
                }
                else
                {
                    strReturn = "";
                };
            }

            return strReturn;
        }

        /// <summary>
        /// A non-empty address is stored as the PendingMessageNotification parameter, and an empty
        /// string deletes that parameter instead. The delete path always returns "", because its
        /// result is discarded. A null address is not equal to "", so it goes to
        /// SetNetworkParameter and is stored as an empty string.
        /// </summary>
        public string RegisterPendingMessageNotification(string strCallsign, string strEmail)
        {
            //-- This is the notification address for the strCallsign. An empty address deletes the record.
            string strReturn = "";
            if (strEmail != "")
            {
                strReturn = SetNetworkParameter(strCallsign, "PendingMessageNotification", strEmail);
            }
            else
            {
                DeleteNetworkParameter(strCallsign, "PendingMessageNotification");
            };

            return strReturn;
        }

        /// <summary>
        /// Returns the Value of the first matching row, or null when the callsign has none. Query
        /// exceptions are not caught.
        /// </summary>
        public string GetPendingMessageNotification(string strCallsign)
        {
            List<WinlinkServiceClasses.ParamRecord> lstResponse = GetNetworkParameter(strCallsign, "PendingMessageNotification");

            if (lstResponse == null || lstResponse.Count == 0)
            {
                return null;
            }

            return lstResponse[0].Value;
        }

        /// <summary>
        /// Follows the same set-or-delete pattern as RegisterPendingMessageNotification, under the
        /// AllowFreq parameter. The list is stored as given, without parsing.
        /// </summary>
        public string RegisterAllowedFrequencies(string strCallsign, string strFrequencies)
        {
            string strReturn = "";
            if (strFrequencies != "")
            {
                strReturn = SetNetworkParameter(strCallsign, "AllowFreq", strFrequencies);
            }
            else
            {
                DeleteNetworkParameter(strCallsign, "AllowFreq");
            }

            return strReturn;
        }

        /// <summary>
        /// Follows the same set-or-delete pattern, under the ExFreq parameter.
        /// </summary>
        public string RegisterExcludedFrequencies(string strCallsign, string strFrequencies)
        {
            string strReturn = "";
            if (strFrequencies != "")
            {
                strReturn = SetNetworkParameter(strCallsign, "ExFreq", strFrequencies);
            }
            else
            {
                DeleteNetworkParameter(strCallsign, "ExFreq");
            }

            return strReturn;
        }

        /// <summary>
        /// Follows the same set-or-delete pattern, under the P3Freq parameter.
        /// </summary>
        public string RegisterP3Frequencies(string strCallsign, string strFrequencies)
        {
            string strReturn = "";
            if (strFrequencies != "")
            {
                strReturn = SetNetworkParameter(strCallsign, "P3Freq", strFrequencies);
            }
            else
            {
                DeleteNetworkParameter(strCallsign, "P3Freq");
            }

            return strReturn;
        }

        /// <summary>
        /// Follows the same set-or-delete pattern, under the ExRMS parameter; strRMS is stored as
        /// one string.
        /// </summary>
        public string RegisterExcludedRMS(string strCallsign, string strRMS)
        {
            string strReturn = "";
            if (strRMS != "")
            {
                strReturn = SetNetworkParameter(strCallsign, "ExRMS", strRMS);
            }
            else
            {
                DeleteNetworkParameter(strCallsign, "ExRMS");
            }

            return strReturn;
        }

        /// <summary>
        /// Returns every row for the exact callsign and parameter as ParamRecord objects, with null
        /// arguments matched as empty strings. There is no lock or catch here, and a NULL column
        /// makes a string cast throw to the caller.
        /// </summary>
        public List<WinlinkServiceClasses.ParamRecord> GetNetworkParameter(string strCallsign, string strParam)
        {
            List<WinlinkServiceClasses.ParamRecord> lstReturn = new List<WinlinkServiceClasses.ParamRecord>();

            string strSQL = @"SELECT * FROM RadioNetworkParams WHERE (Callsign=@Callsign AND Param=@Parameter);";

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                command.Parameters.AddWithValue("@Parameter", strParam ?? "");
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        WinlinkServiceClasses.ParamRecord objParam = new WinlinkServiceClasses.ParamRecord();

                        // A malformed timestamp becomes the current time through ParseNetTime's
                        // default instead of failing.
                        objParam.Timestamp = ParseNetTime((string)reader["Timestamp"]);
                        objParam.Callsign = (string)reader["Callsign"];
                        objParam.Param = (string)reader["Param"];
                        objParam.Value = (string)reader["Value"];

                        lstReturn.Add(objParam);
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Works like GetNetworkParameter but returns one parameter across all callsigns, the same
        /// rows that DeleteNetworkParameter's "*" form removes.
        /// </summary>
        public List<WinlinkServiceClasses.ParamRecord> GetNetworkParameterAllCallsigns(string strParam)
        {
            List<WinlinkServiceClasses.ParamRecord> lstReturn = new List<WinlinkServiceClasses.ParamRecord>();

            string strSQL = @"SELECT * FROM RadioNetworkParams WHERE (Param=@Parameter);";

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Parameter", strParam ?? "");
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        WinlinkServiceClasses.ParamRecord objParam = new WinlinkServiceClasses.ParamRecord();

                        objParam.Timestamp = ParseNetTime((string)reader["Timestamp"]);
                        objParam.Callsign = (string)reader["Callsign"];
                        objParam.Param = (string)reader["Param"];
                        objParam.Value = (string)reader["Value"];

                        lstReturn.Add(objParam);
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Returns every parameter row of one callsign, with the same uncaught, unlocked behaviour
        /// as GetNetworkParameter.
        /// </summary>
        public List<WinlinkServiceClasses.ParamRecord> GetNetworkParametersForCallsign(string strCallsign)
        {
            //-- Returns all Network Params for the specified callsign.
            List<WinlinkServiceClasses.ParamRecord> lstReturn = new List<WinlinkServiceClasses.ParamRecord>();

            string strSQL = @"SELECT * FROM RadioNetworkParams WHERE (Callsign=@Callsign);";

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        WinlinkServiceClasses.ParamRecord objParam = new WinlinkServiceClasses.ParamRecord();

                        objParam.Timestamp = ParseNetTime((string)reader["Timestamp"]);
                        objParam.Callsign = (string)reader["Callsign"];
                        objParam.Param = (string)reader["Param"];
                        objParam.Value = (string)reader["Value"];

                        lstReturn.Add(objParam);
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Reads the whole RadioNetworkParams table. ExecuteReader sits outside both try blocks, so
        /// a failure to start the query reaches the caller.
        /// </summary>
        public List<WinlinkServiceClasses.ParamRecord> GetAllNetworkParameters()
        {
            List<WinlinkServiceClasses.ParamRecord> lstReturn = new List<WinlinkServiceClasses.ParamRecord>();

            string strSQL = @"SELECT * FROM RadioNetworkParams;";

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        while (reader.Read())
                        {
                            // This inner catch skips and logs one bad row, such as one with a NULL
                            // column, so the remaining rows still load.
                            try
                            {
                                WinlinkServiceClasses.ParamRecord objParam = new WinlinkServiceClasses.ParamRecord();

                                string strTimestamp = (string)reader["Timestamp"];

                                objParam.Timestamp = ParseNetTime((string)reader["Timestamp"]);
                                objParam.Callsign = (string)reader["Callsign"];
                                objParam.Param = (string)reader["Param"];
                                objParam.Value = (string)reader["Value"];

                                lstReturn.Add(objParam);
                            }
                            catch (Exception ex)
                            {
                                DbException(ex,"GetAllNetworkParameters1");
                                string strEx = ex.Message;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure of the read loop itself is logged here, and the rows collected
                        // so far are returned.
                        DbException(ex, "GetAllNetworkParameters2");
                        string strEx = ex.Message;
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Deletes all parameters of one callsign after recording the matching literal statement.
        /// Returns "" unless ExecuteNonQuery reports a negative count.
        /// </summary>
        public string DelateAllNetworkParameters(string strCallsign)
        {
            string strReturn;
            string strSQL = @"DELETE FROM RadioNetworkParams WHERE (Callsign=@Callsign);";

            string strCommand;
            strCommand = "DELETE FROM RadioNetworkParams WHERE (Callsign=" +
                    SQLiteTextLiteral(strCallsign) +
                ");";
            RecordTransaction(strCommand);

            using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
            {
                command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

                int result = command.ExecuteNonQuery();

                if (result < 0)
                {
                    strReturn = "Received -1 from ExecuteNonQuery";
                }
                else
                {
                    strReturn = "";
                };
            }

            return strReturn;
        }

        /// <summary>
        /// Quotes the same way as QuoteDatabaseIdentifier. The post office methods use it to splice
        /// per-station table names such as Pending_&lt;callsign&gt;, so a callsign containing a
        /// double quote still yields one identifier.
        /// </summary>
        private string QuotePoSyncIdentifier(string strIdentifier)
        {
            if (strIdentifier == null)
            {
                strIdentifier = "";
            }

            return "\"" + strIdentifier.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// Performs the same parameterized existence check as the ExistsQuery overload. Because an
        /// error returns false, a query against a per-station table that does not exist reads as
        /// "no match"; this is how PoSyncKnownTransaction handles a station without tables.
        /// </summary>
        private bool PoSyncExistsQuery(string strSQL, Dictionary<string, object> dicParameters)
        {
            bool blnReturn = false;

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        foreach (var pair in dicParameters)
                        {
                            command.Parameters.AddWithValue(pair.Key, pair.Value ?? DBNull.Value);
                        };

                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            blnReturn = reader.HasRows;
                        };
                    };
                }
                catch (Exception ex)
                {
                    DbException(ex, strSQL);
                    blnReturn = false;
                };
            };

            return blnReturn;
        }

        //---------------------------------------------------------------------------------
        //-- POST OFFICE SYNC Methods

        private static int intPoSyncDefPort = 8780;

        /// <summary>
        /// Holds the in-memory state of one post office sync peer: address, credentials, scheduling
        /// times, a thread reference, a per-station lock object and a link to a matching incoming
        /// station. The class only stores these; it starts no thread and takes no lock itself.
        /// </summary>
        public class PoSyncStation
        {
            public bool blnEnable = true;
            public string strCallsign = "";
            public string strAddress = "";
            public string strIP = "";
            public int intPort;
            public string strPassword = "";
            public string strNote = "";
            public DateTime dttNextSend;
            public Thread thrOutgoingThread;
            public bool blnIncomingActive;
            public RMSDatabaseLib.PoSyncStation objIncomingStation;
            public object objDbLock = new object();
            public bool blnOutgoingSuccessful;
            public DateTime dttOutgoingSessionStart;
            public string strLatitude = "";
            public string strLongitude = "";

            public PoSyncStation()
            {
                // Each new station starts on the shared default port intPoSyncDefPort until the
                // caller sets intPort.
                intPort = intPoSyncDefPort;
                dttNextSend = DateTime.MinValue;
                // dttNextSend holds the earliest representable time and dttOutgoingSessionStart
                // the latest, so compared with any real time the next send is already in the past
                // and the session start still in the future.
                dttOutgoingSessionStart = DateTime.MaxValue;
            }
        }

        /// <summary>
        /// Holds the sync counters of one station as filled in by PoSyncGetStats. The dates default
        /// to MinValue, the same value ParseNetTime returns, with blnDefaultCurrent false, for the
        /// zero timestamps written at station creation.
        /// </summary>
        public class PoSyncStats
        {
            public long intNumTries;
            public long intNumPending;
            public DateTime dttLastTry = DateTime.MinValue;
            public DateTime dttLastSuccess = DateTime.MinValue;
            public DateTime dttLastIncoming = DateTime.MinValue;
        }

        /// <summary>
        /// Returns the Attributes text of the station row, or "" when no row matches. Nothing is
        /// caught here, so a database error reaches the caller.
        /// </summary>
        public string PoSyncGetStation(string strCallsign)
        {
            string strReturn = "";
            string strSQL;

            lock (objPoSyncDbLock)
            {
                strSQL = "SELECT * FROM PoSyncServers WHERE Callsign=@Callsign;";
                SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
                command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                using SQLiteDataReader reader = command.ExecuteReader();
                if (reader.Read())
                {
                    strReturn = (string)reader["Attributes"];
                }
                reader.Close();
                command = null;
            };

            return strReturn;
        }

        /// <summary>
        /// Returns the Attributes text of every station, or an empty list when there is no
        /// connection object. Query errors are logged, and the rows read so far are returned.
        /// </summary>
        public List<string> PoSyncGetAllStations()
        {
            List<string> lstReturn = new List<string>();

            if (objSQLconnection == null)
            {
                return lstReturn;
            };

            string strSQL;
            strSQL = "SELECT Attributes FROM PoSyncServers;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                        string strAttributes;
                        strAttributes = (string)reader["Attributes"];
                        lstReturn.Add(strAttributes);
                    };
                    reader.Close();
                }
                catch (Exception ex)
                {
                    DbException(ex, "PoSyncGetAllStations");
                };
                command = null;
            };

            return lstReturn;
        }

        /// <summary>
        /// Stores the time of the station's last incoming session as a 14-digit value, with
        /// MinValue written as fourteen zeros. An unknown callsign updates no row.
        /// </summary>
        public void UpdateLastIncoming(string strCallsign, DateTime dttLastIncoming)
        {
            string strSQL = "UPDATE PoSyncServers SET LastIncoming=@LastIncoming WHERE Callsign=@Callsign;";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();

            dicParameters.Add("@LastIncoming", FormatNetTime(dttLastIncoming));
            dicParameters.Add("@Callsign", strCallsign ?? "");
            ExecuteNonQuery(strSQL,dicParameters);
        }

        /// <summary>
        /// Returns null when the station is unknown. Otherwise it fills in the retry count and the
        /// three times, parsing them with blnDefaultCurrent false so that zero or wrong-length
        /// values come back as MinValue rather than now, and then adds the pending count from the
        /// station's Pending_ table.
        /// </summary>
        public PoSyncStats PoSyncGetStats(string strCallsign)
        {
            PoSyncStats objReturn = null;
            string strSQL;

            strSQL = "SELECT * FROM PoSyncServers WHERE Callsign=@Callsign;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

            lock (objPoSyncDbLock)
            {
                using SQLiteDataReader reader = command.ExecuteReader();
                if (reader.Read())
                {
                    objReturn = new PoSyncStats();
                    // NumTries is read as Int64, the type SQLite returns for INTEGER values. A
                    // NULL here throws to the caller, because this method catches nothing.
                    objReturn.intNumTries = (long)reader["NumTries"];
                    objReturn.dttLastSuccess = ParseNetTime((string)reader["LastSuccess"], false);
                    objReturn.dttLastTry = ParseNetTime((string)reader["LastTry"], false);
                    objReturn.dttLastIncoming = ParseNetTime((string)reader["LastIncoming"], false);
                }
                reader.Close();
                command = null;
                if (objReturn != null)
                {
                    // The count is taken after the reader has closed but still inside the lock, so
                    // the stats and the pending count come from one locked section.
                    objReturn.intNumPending = PoSyncCountPendingRecords(strCallsign);
                };
            };

            return objReturn;
        }

        /// <summary>
        /// An empty callsign counts the shared PoSyncInputQueue; any other callsign counts
        /// Pending_&lt;callsign&gt;. Errors, such as a missing per-station table, are logged and
        /// reported as 0. This method takes no lock itself; PoSyncGetStats calls it while holding
        /// one.
        /// </summary>
        public long PoSyncCountPendingRecords(string strCallsign)
        {
            string strTableName;
            if (strCallsign == "")
            {
                strTableName = "PoSyncInputQueue";
            }
            else
            {
                strTableName = "Pending_" + strCallsign;
            }
            long intReturn = 0;
            // Table names cannot be bound as parameters, so the per-station name is spliced into
            // the SQL in quoted form.
            string strSQL = "SELECT Count(*) FROM " + QuotePoSyncIdentifier(strTableName) + ";";
            try
            {
                SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
                using SQLiteDataReader reader = command.ExecuteReader();
                if (reader.Read())
                {
                    // COUNT(*) comes back as Int64.
                    intReturn = (Int64)reader[0];
                }
                reader.Close();
                command = null;
            }
            catch (Exception ex)
            {
                DbException(ex, "PoSyncCountPendingRecords");
            };
            return intReturn;
        }

        /// <summary>
        /// Records that a message reached an RMS, keyed by the message id and the RMS joined with
        /// "_", so "M1" and "RMS1" give "M1_RMS1". An existing key leaves the table untouched and
        /// returns true. A new key is inserted with the current time and the MPS, and the insert
        /// result is returned. The existence check and the insert share one locked section, so two
        /// callers that both take the lock cannot insert the same key twice.
        /// </summary>
        public bool PoSyncReachedRMS(string strMessageId, string strRMS, string strMPS)
        {
            //-- Careful; some MessageId's have forward-slash characters in them.
            //-- Did PoSync hand it to one of *our* RMS stations in its hunt for a mailbox that had a link to the message?
            //-- OR; is this the last RMS it tried, on its way back out to an outbound P2P link?

            bool blnReturn = true;
            string strMessageIdRMS = strMessageId + "_" + strRMS;

            lock (objPoSyncDbLock)
            {
                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@MessageIdRMS", strMessageIdRMS);
                // PoSyncExistsQuery takes objPoSyncDbLock again; the monitor is reentrant, so this
                // thread proceeds without blocking.
                if (PoSyncExistsQuery(@"SELECT MessageId_RMS FROM PoSyncReachedRMS WHERE MessageId_RMS=@MessageIdRMS;", dicParameters) == false)
                {
                    //-- Not present, add it.
                    string strSQL = "INSERT INTO PoSyncReachedRMS (MessageId_RMS,Timestamp,MessageId,RMS,MPS) VALUES (@MessageIdRMS,@Timestamp,@MessageId,@RMS,@MPS);";

                    Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                    dicParameters2.Add("@MessageIdRMS", strMessageIdRMS);
                    dicParameters2.Add("@Timestamp", CurrentNetTime());
                    dicParameters2.Add("@MessageId", strMessageId ?? "");
                    dicParameters2.Add("@RMS", strRMS ?? "");
                    dicParameters2.Add("@MPS", strMPS ?? "");
                    blnReturn = ExecuteNonQuery(strSQL, dicParameters2); 
                };
            };

            return blnReturn;
        }

        /// <summary>
        /// This read-only counterpart of PoSyncReachedRMS uses the same "_" key, and a query error
        /// reads as false.
        /// </summary>
        public bool PoSyncCheckReachedRMS(string strMessageId, string strRMS)
        {
            //-- Did PoSync hand it to one of *our* RMS stations in its hunt for a mailbox that had a link to the message?

            string strMessageIdRMS = strMessageId + "_" + strRMS;
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@MessageIdRMS", strMessageIdRMS);
            if (PoSyncExistsQuery(@"SELECT MessageId_RMS FROM PoSyncReachedRMS WHERE MessageId_RMS=@MessageIdRMS;", dicParameters) == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Inserts a new station row with zero counters and fourteen-zero LastTry and LastSuccess,
        /// then creates the station's Pending_ and Sent_ tables with their indexes. It returns ""
        /// on success, a message when the station already exists, or a message for the first step
        /// that fails; steps before the failure are not undone. Because of IF NOT EXISTS, tables
        /// still present for the same callsign are reused with their rows.
        /// </summary>
        public string PoSyncAddStation(string strCallsign, bool blnEnabled, string strAttributes)
        {
            string strSQL;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign ?? "");

            if (PoSyncExistsQuery(@"SELECT Callsign FROM PoSyncServers WHERE Callsign=@Callsign;", dicParameters) == true)
            {
                //-- Record already exists.
                return "Specified post office node is already in the database: " + strCallsign;
            };

            lock (objPoSyncDbLock)
            {
                strSQL = "INSERT INTO PoSyncServers (Callsign,Enabled,CMSgateway,HFgateway,NumTries,LastTry,LastSuccess,Attributes) VALUES (@Callsign,@Enabled,0,0,0,'00000000000000','00000000000000',@Attributes);";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Callsign", strCallsign ?? "");
                dicParameters2.Add("@Enabled", (blnEnabled ? 1 : 0));
                dicParameters2.Add("@Attributes", (strAttributes ?? ""));

                if (ExecuteNonQuery(strSQL, dicParameters2) == false)
                {
                    return "Error return on database insert of new server";
                };

                string strTableName = "Pending_" + strCallsign;
                // Pending_ holds queued outgoing transactions. TransactionNumber is the primary
                // key and sets the send order, and MimeLength records whether MIME holds an
                // attachment.
                strSQL = "CREATE TABLE IF NOT EXISTS " + QuotePoSyncIdentifier(strTableName) + " (TransactionNumber INTEGER PRIMARY KEY, TransactionID TEXT NOT NULL, Timestamp TEXT, Xml TEXT, MimeLength INTEGER DEFAULT 0, MIME BLOB);";

                if (ExecuteNonQuery(strSQL) == false)
                {
                    return "Error while creating database table to store pending messages for post office server";
                };

                // The TransactionID index serves the lookups by id in PoSyncKnownTransaction,
                // GetTransactionXml, GetTransactionMIME and DeleteTransaction.
                strSQL = "CREATE INDEX IF NOT EXISTS " + QuotePoSyncIdentifier(strTableName + "_idx") + " ON " + QuotePoSyncIdentifier(strTableName) + " (TransactionID);";
                if (ExecuteNonQuery(strSQL) == false)
                {
                    return "Error while creating database table to store pending messages for post office server";
                };

                strTableName = "Sent_" + strCallsign;
                // Sent_ keeps one row per transaction id; with TransactionID as the primary key, a
                // second insert of the same id fails.
                strSQL = "CREATE TABLE IF NOT EXISTS " + QuotePoSyncIdentifier(strTableName) + " (TransactionID TEXT PRIMARY KEY, Timestamp TEXT);";
                if (ExecuteNonQuery(strSQL) == false)
                {
                    return "Error while creating database table to store record of transactions for post office server.";
                };

                // The Timestamp index serves ExpireServerEntries, which deletes rows by age.
                strSQL = "CREATE INDEX IF NOT EXISTS " + QuotePoSyncIdentifier(strTableName + "_idx") + " ON " + QuotePoSyncIdentifier(strTableName) + " (Timestamp);";
                if (ExecuteNonQuery(strSQL) == false)
                {
                    return "Error while creating database table to store record of transactions for post office server.";
                };
            };

            return "";
        }

        /// <summary>
        /// Changes the Enabled flag and the Attributes of an existing station and leaves its
        /// counters and times alone. Returns "" on success, or a message when the station is
        /// unknown or the update fails.
        /// </summary>
        public string PoSyncUpdateStation(string strCallsign, bool blnEnabled, string strAttributes)
        {
            string strSQL;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign ?? "");

            if (PoSyncExistsQuery(@"SELECT Callsign FROM PoSyncServers WHERE Callsign=@Callsign;", dicParameters) == false)
            {
                //-- Not found in database.
                return "Post office server not in database: " + strCallsign;
            };

            lock (objPoSyncDbLock)
            {
                strSQL = "UPDATE PoSyncServers SET Enabled=@Enabled,Attributes=@Attributes WHERE Callsign=@Callsign;";

                Dictionary<string, Object> dicParameters2 = new Dictionary<string, object>();
                dicParameters2.Add("@Enabled", (blnEnabled ? 1 : 0));
                dicParameters2.Add("@Attributes", (strAttributes ?? ""));
                dicParameters2.Add("@Callsign", strCallsign ?? ""); 
                bool blnReturn = ExecuteNonQuery(strSQL, dicParameters2);
                if (blnReturn == false)
                {
                    return "Error on database UPDATE of PoSyncServers table";
                }
            };

            return "";
        }

        /// <summary>
        /// Drops the station's Pending_ and Sent_ indexes and tables in that order, then deletes
        /// its PoSyncServers row. A failed drop returns false and leaves the later steps undone. IF
        /// EXISTS lets it go through for a station whose tables were never created. The final
        /// delete's result is not checked, so reaching it returns true.
        /// </summary>
        public bool PoSyncRemoveStation(string strCallsign)
        {
            string strSQL;

            lock (objPoSyncDbLock)
            {
                string strTableName = "Pending_" + strCallsign;

                strSQL = "DROP INDEX IF EXISTS " + QuotePoSyncIdentifier(strTableName + "_idx") + ";";
                if(ExecuteNonQuery(strSQL) == false)
                {
                    return false;
                }

                strSQL = "DROP TABLE IF EXISTS " + QuotePoSyncIdentifier(strTableName) + ";";
                if(ExecuteNonQuery(strSQL) == false)
                {
                    return false;
                }

                strTableName = "Sent_" + strCallsign;
                strSQL = "DROP INDEX IF EXISTS " + QuotePoSyncIdentifier(strTableName + "_idx") + ";";
                if (ExecuteNonQuery(strSQL) == false)
                {
                    return false;
                }

                strSQL = "DROP TABLE IF EXISTS " + QuotePoSyncIdentifier(strTableName) + ";";
                if(ExecuteNonQuery(strSQL) == false)
                {
                    return false;
                }

                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@Callsign", strCallsign ?? "");
                strSQL = "DELETE FROM PoSyncServers WHERE Callsign=@Callsign;";
                ExecuteNonQuery(strSQL, dicParameters); 
            };

            return true;
        }

        /// <summary>
        /// Queues an outgoing transaction for one station. A transaction already found in that
        /// station's Sent_ or Pending_ table returns true without a second insert. Otherwise the
        /// row gets the next global transaction number, the current time and the MIME length (0 for
        /// null), and the id is then written to Sent_ so later calls see it as known. Either insert
        /// failing returns false.
        /// </summary>
        public bool QueueOutgoingTransaction(string strCallsign, string strTransactionID, string strXml, byte[] bytMIME)
        {
            //-- bytMIME may contain a gzipped MIME attachment.

            //-- First check to see if the transaction is already known.
            if (PoSyncKnownTransaction(strCallsign, strTransactionID) == true)
            {
                return true;
            };

            lock (objPoSyncDbLock)
            {
                long intMimeLength = 0;

                if (bytMIME != null)
                {
                    intMimeLength = bytMIME.Length;
                };

                // GetNextTransactionNumber takes no lock of its own. Calling it inside this lock
                // means no other lock holder can read the same counter value between its read and
                // its update.
                long intTransactionNumber = GetNextTransactionNumber();

                string strTableName = "Pending_" + strCallsign;
                string strSQL = "INSERT INTO " + QuotePoSyncIdentifier(strTableName) + " (TransactionNumber,TransactionID,Timestamp,Xml,MimeLength,MIME) VALUES (@TransactionNumber,@TransactionID,@Timestamp,@Xml,@MimeLength,@MIME);";

                SQLiteCommand command = objSQLconnection.CreateCommand();
                command.CommandText = strSQL;
                command.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
                command.Parameters.AddWithValue("@TransactionID", strTransactionID);
                command.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
                command.Parameters.AddWithValue("@Xml", strXml);
                command.Parameters.AddWithValue("@MimeLength", intMimeLength);
                // A null byte array is bound as a null parameter, and MimeLength 0 marks that
                // there is nothing to read back.
                command.Parameters.AddWithValue("@MIME", bytMIME);

                long intRows = -1;
                try
                {
                    intRows = command.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex, "QueueOutgoingTransaction");
                    string strEx = ex.Message;
                    intRows = 0;
                };

                // A thrown insert sets the count to 0, so both an exception and an insert that
                // changed no rows return false.
                if (intRows < 1)
                {
                    return false;
                };

                // If this fails, false is returned while the row stays in Pending_, where
                // PoSyncKnownTransaction still finds it.
                if (PoSyncSentTransaction(strCallsign, strTransactionID) == false)
                {
                    return false;
                }

            };

            return true;
        }

        /// <summary>
        /// Checks Sent_&lt;callsign&gt; and then Pending_&lt;callsign&gt; for the id, and a match
        /// in either returns true. A missing table makes its query fail, which counts as no match.
        /// </summary>
        public bool PoSyncKnownTransaction(string strCallsign, string strTransactionID)
        {
            //-- Check for existence in Sent_
            string strTableName;
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@TransactionID", strTransactionID ?? "");
            strTableName = "Sent_" + strCallsign;

            if (PoSyncExistsQuery("SELECT TransactionID FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE TransactionID=@TransactionID;", dicParameters) == true)
            {
                return true;
            };

            //-- Check for existence in Pending_
            strTableName = "Pending_" + strCallsign;
            if (PoSyncExistsQuery("SELECT TransactionID FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE TransactionID=@TransactionID;", dicParameters) == true)
            {
                return true;
            };

            return false;
        }

        /// <summary>
        /// Adds the id with the current time to the station's Sent_ table. Because the id is the
        /// primary key, a repeat insert fails and returns false.
        /// </summary>
        public bool PoSyncSentTransaction(string strCallsign, string strTransactionID)
        {
            string strTableName = "Sent_" + strCallsign;
            string strSQL = "INSERT INTO " + QuotePoSyncIdentifier(strTableName) + " (TransactionID,Timestamp) VALUES (@TransactionID,@Timestamp);";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@TransactionID", strTransactionID ?? "");
            dicParameters.Add("@Timestamp", CurrentNetTime());

            if (ExecuteNonQuery(strSQL, dicParameters) == false)
            {
                return false;
            };

            return true;
        }

        /// <summary>
        /// Marks a successful session: NumTries goes back to 0, LastSuccess becomes now, and
        /// LastTry returns to fourteen zeros, which PoSyncGetStats reads as MinValue.
        /// </summary>
        public void PoSyncSuccess(string strCallsign)
        {
            //-- Indicate a successful PO Sync transmit session with the specified server.
            string strTimestamp = FormatNetTime(DateTime.UtcNow);

            string strSQL = @"UPDATE PoSyncServers SET NumTries=0,LastSuccess=@LastSuccess,LastTry='00000000000000' WHERE Callsign=@Callsign;";

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@LastSuccess", strTimestamp);
            dicParameters.Add("@Callsign", strCallsign ?? "");
            ExecuteNonQuery(strSQL, dicParameters);
        }

        /// <summary>
        /// Marks a failed attempt by adding one to NumTries and setting LastTry to now, leaving
        /// LastSuccess alone. Starting from 0, three failures leave NumTries at 3 until
        /// PoSyncSuccess or DeletePendingMessages resets it.
        /// </summary>
        public void PoSyncFailed(string strCallsign)
        {
            //-- Indicate that we failed to establish a Post Office transmit session with the specified server.
            string strTimestamp = FormatNetTime(DateTime.UtcNow);

            string strSQL = @"UPDATE PoSyncServers SET NumTries=NumTries+1,LastTry=@LastTry WHERE Callsign=@Callsign;";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@LastTry", strTimestamp);
            dicParameters.Add("@Callsign", strCallsign ?? "");
            ExecuteNonQuery(strSQL, dicParameters);
        }

        /// <summary>
        /// Inserts one row into PoSyncInputQueue whose Xml holds single quotes, a double quote and
        /// a doubled quote, all passed as a bound parameter. Returns true when a row was inserted.
        /// It uses up a transaction number and leaves the row in the queue.
        /// </summary>
        public bool Test()
        {
            long intTransactionNumber = GetNextTransactionNumber();
            string strTransactionID = "Test_" + intTransactionNumber.ToString();
            string strReceivedFrom = "TestRouting";
            string strXml = "one ' two \" three ''";

            SQLiteCommand command = objSQLconnection.CreateCommand();
            command.CommandText = "INSERT INTO PoSyncInputQueue (TransactionNumber, TransactionID, ReceivedFrom, Timestamp, Xml) VALUES (@TransactionNumber,@TransactionID,@ReceivedFrom,@Timestamp,@Xml);";
            command.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
            command.Parameters.AddWithValue("@TransactionID", strTransactionID);
            command.Parameters.AddWithValue("@ReceivedFrom", strReceivedFrom);
            command.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
            command.Parameters.AddWithValue("@Xml", strXml); 

            long intRows = -1;
            try
            {
                //-- Execute the query (CommandText) against the connection and returns the number of rows.
                intRows = command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                DbException(ex);
                string strEx = ex.Message;
            }

            if (intRows > 0)
            {
                return true;
            }
            else
            {
                return false;
            };
        }

        /// <summary>
        /// Queues a transaction received from another station into PoSyncInputQueue, then records
        /// its id in PoSyncProcessed so that a second delivery of the same id returns true without
        /// a second row. The result of the PoSyncProcessed insert is not checked.
        /// </summary>
        public bool PoSyncQueueIncomingTransaction(string strReceivedFrom, string strTransactionID, string strIpAddress, string strXml, byte[] bytMIME)
        {
            //-- bytMIME contains an attachment of some kind that is relayed on behalf of the Post Office client.

            //-- First check to see if the transaction has been previously processed.
            if (PoSyncCheckProcessedTransaction(strTransactionID) == true)
            {
                // This first check returns early for a repeat delivery without taking the lock.
                return true;
            };

            lock (objPoSyncDbLock)
            {
                // The id is checked again under the lock, because another thread may have queued
                // it between the first check and getting the lock.
                if (PoSyncCheckProcessedTransaction(strTransactionID) == true)
                {
                    return true;
                };

                // The global number orders incoming rows, which GetPendingIncomingTransactions
                // returns sorted by TransactionNumber.
                long intTransactionNumber = GetNextTransactionNumber();
                long intMimeLength = 0;

                if (bytMIME != null)
                {
                    intMimeLength = bytMIME.Length;
                };

                SQLiteCommand command = objSQLconnection.CreateCommand();
                command.CommandText = "INSERT INTO PoSyncInputQueue (TransactionNumber, TransactionID, ReceivedFrom, IPaddress, Timestamp, Xml, MimeLength, MIME) VALUES (@TransactionNumber,@TransactionID,@ReceivedFrom,@IPaddress,@Timestamp,@Xml,@MimeLength,@MIME);";
                command.Parameters.AddWithValue("@TransactionNumber", intTransactionNumber);
                command.Parameters.AddWithValue("@TransactionID", strTransactionID);
                command.Parameters.AddWithValue("@ReceivedFrom", strReceivedFrom);
                command.Parameters.AddWithValue("@IPaddress", strIpAddress);
                command.Parameters.AddWithValue("@Timestamp", CurrentNetTime());
                command.Parameters.AddWithValue("@Xml", strXml);
                command.Parameters.AddWithValue("@MimeLength", intMimeLength);
                command.Parameters.AddWithValue("@MIME", bytMIME);

                long intRows = -1;
                try
                {
                    intRows = command.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    DbException(ex, "PoSyncQueueIncomingTransaction");
                    string strEx = ex.Message;
                    intRows = 0;
                };

                if (intRows < 1)
                {
                    return false;
                }

                //-- So we don't try to re-process this transaction, put it in the processed table.
                string strSQL = "INSERT INTO PoSyncProcessed (TransactionID, Timestamp) VALUES (@TransactionID,@Timestamp);";

                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@TransactionID", strTransactionID ?? "");
                dicParameters.Add("@Timestamp", CurrentNetTime());
                ExecuteNonQuery(strSQL, dicParameters); 
            };

            return true;
        }

        /// <summary>
        /// Returns true when the id is in PoSyncProcessed; a query error reads as false.
        /// ExpireOurEntries removes entries after five days, after which the same id would be
        /// accepted again.
        /// </summary>
        public bool PoSyncCheckProcessedTransaction(string strTransactionID)
        {
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@TransactionID", strTransactionID ?? "");

            if (PoSyncExistsQuery(@"SELECT TransactionID FROM PoSyncProcessed WHERE TransactionID=@TransactionID;", dicParameters) == true)
            {
                return true;
            };

            return false;
        }

        /// <summary>
        /// Returns input queue ids in TransactionNumber order, which is the order they were queued.
        /// Errors are logged, and the ids read so far are returned.
        /// </summary>
        public List<string> GetPendingIncomingTransactions()
        {
            List<string> arrReturn = new List<string>();
            string strSQL = "SELECT TransactionID FROM PoSyncInputQueue ORDER BY TransactionNumber;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                        string strTransactionID;
                        strTransactionID = (string)reader["TransactionID"];
                        arrReturn.Add(strTransactionID);
                    };
                    reader.Close();
                    command = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetPendingIncomingTransactions");
                };
            };

            return arrReturn;
        }

        /// <summary>
        /// Returns a station's queued outgoing ids in TransactionNumber order. A station without a
        /// Pending_ table yields an empty list, with the error logged.
        /// </summary>
        public List<string> GetPendingOutgoingTransactions(string strCallsign)
        {
            List<string> arrReturn = new List<string>();
            string strTableName = "Pending_" + strCallsign;

            string strSQL = "SELECT TransactionID FROM " + QuotePoSyncIdentifier(strTableName) + " ORDER BY TransactionNumber;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                        string strTransactionID;
                        strTransactionID = (string)reader["TransactionID"];
                        arrReturn.Add(strTransactionID);
                    };
                    reader.Close();
                    command = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetPendingOutgoingTransactions");
                }
            }
            return arrReturn;
        }

        /// <summary>
        /// An empty callsign reads from the shared input queue; any other callsign reads from
        /// Pending_&lt;callsign&gt;. Returns null when the id is not found or the query fails.
        /// </summary>
        public string GetTransactionXml(string strCallsign, string strTransactionID)
        {
            string strReturn = null;
            string strTableName;

            if (strCallsign == "")
            {
                strTableName = "PoSyncInputQueue";
            }
            else
            {
                strTableName = "Pending_" + strCallsign;
            }

            string strSQL = "SELECT Xml FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE TransactionID=@TransactionID;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@TransactionID", strTransactionID ?? "");

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    if (reader.Read())
                    {
                        strReturn = (string)reader["Xml"];
                    };
                    reader.Close();
                    command = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetTransactionXml");
                    strReturn = null;
                };
            };

            return strReturn;
        }

        /// <summary>
        /// Chooses the table the same way as GetTransactionXml. MIME is read only when MimeLength
        /// is non-zero, so a transaction stored without an attachment returns null instead of
        /// casting an empty column. Errors also return null.
        /// </summary>
        public byte[] GetTransactionMIME(string strCallsign, string strTransactionID)
        {
            byte[] bytReturn = null;
            string strTableName;

            if (strCallsign == "")
            {
                strTableName = "PoSyncInputQueue";
            }
            else
            {
                strTableName = "Pending_" + strCallsign;
            }

            string strSQL = "SELECT MimeLength,MIME FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE TransactionID=@TransactionID;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@TransactionID", strTransactionID ?? "");

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    if (reader.Read())
                    {
                        long intMimeLength;
                        intMimeLength = (Int64)reader["MimeLength"];

                        if (intMimeLength != 0)
                        {
                            bytReturn = (byte[])reader["MIME"];
                        };
                    };
                    reader.Close();
                    command = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetTransactionMIME");
                    bytReturn = null;
                }
            };

            return bytReturn;
        }

        /// <summary>
        /// Returns the sender recorded for an incoming transaction, or "" for an unknown id or an
        /// error.
        /// </summary>
        public string GetReceivedFrom(string strTransactionID)
        {
            string strReturn = "";
            string strSQL = "SELECT ReceivedFrom FROM PoSyncInputQueue WHERE TransactionID=@TransactionID;";
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            command.Parameters.AddWithValue("@TransactionID", strTransactionID ?? "");

            lock (objPoSyncDbLock)
            {
                try
                {
                    using SQLiteDataReader reader = command.ExecuteReader();
                    if (reader.Read())
                    {
                        strReturn = (string)reader["ReceivedFrom"];
                    }
                    reader.Close();
                    command = null;
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetReceivedFrom");
                    strReturn = "";
                };
            };

            return strReturn;
        }

        /// <summary>
        /// Deletes one transaction by id from the input queue (empty callsign) or from
        /// Pending_&lt;callsign&gt;. An absent id is not an error. Returns ExecuteNonQuery's
        /// result, or false if it throws.
        /// </summary>
        public bool DeleteTransaction(string strCallsign, string strTransactionID)
        {
            bool blnReturn = true;
            string strTableName;
            if (strCallsign == "")
            {
                strTableName = "PoSyncInputQueue";
            }
            else
            {
                strTableName = "Pending_" + strCallsign;
            }

            string strSQL = "DELETE FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE TransactionID=@TransactionID;";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@TransactionID", strTransactionID ?? "");

            lock (objPoSyncDbLock)
            {
                try
                {
                    blnReturn = ExecuteNonQuery(strSQL, dicParameters);
                }
                catch (Exception ex)
                {
                    DbException(ex, "DeleteTransaction");
                    blnReturn = false;
                }
            };

            return blnReturn;
        }

        public void DeletePendingMessages(string strCallsign)
        {
            //-- Delete all messages waiting to be transmitted to the specified Post Office server.
            string strTableName = "Pending_" + strCallsign;
            // The station's whole Pending_ table is emptied. Sent_ is untouched, so the discarded
            // ids still count as known and QueueOutgoingTransaction will not queue them again.
            string strSQL = "DELETE FROM " + QuotePoSyncIdentifier(strTableName) + ";";
            ExecuteNonQuery(strSQL);

            //-- Pretend the failed attempts never happened, so we don't try again so soon.
            strSQL = "UPDATE PoSyncServers SET NumTries=0,LastTry='00000000000000' WHERE Callsign=@Callsign;";
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@Callsign", strCallsign ?? "");
            ExecuteNonQuery(strSQL, dicParameters);
        }

        /// <summary>
        /// Reads the counter from the single PoSync row, stores that value plus one and returns the
        /// value read: with 41 stored it returns 41 and leaves 42. With no row yet it returns 1 and
        /// creates the row holding 2. No lock is taken here, so distinct numbers across threads
        /// depend on the caller holding objPoSyncDbLock.
        /// </summary>
        public long GetNextTransactionNumber()
        {
            string strSQL = "SELECT NextTransactionNumber FROM PoSync;";
            long intReturn;
            SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection);
            using SQLiteDataReader reader = command.ExecuteReader();
            if (reader.HasRows)
            {
                reader.Read();
                // The reader is closed before the update, so the counter row is written with no
                // reader open on the connection.
                intReturn = (Int64)reader["NextTransactionNumber"];
                reader.Close();
                command = null;

                Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
                dicParameters.Add("@NextTransactionNumber", intReturn + 1);

                strSQL = "UPDATE PoSync SET NextTransactionNumber=@NextTransactionNumber;";
                ExecuteNonQuery(strSQL, dicParameters);
            }
            else
            {
                intReturn = 1;
                reader.Close();
                command = null;
                strSQL = "INSERT INTO PoSync (NextTransactionNumber,Attributes) VALUES (2, '');";
                ExecuteNonQuery(strSQL);
            }

            return intReturn;
        }

        /// <summary>
        /// Deletes PoSyncProcessed, PoSyncInputQueue and PoSyncReachedRMS rows whose timestamp is
        /// more than five days before now. The cutoff is a 14-digit string, and the stored
        /// timestamps have the same fixed width, so the text &lt; compares year first, then month,
        /// down to seconds, which matches time order.
        /// </summary>
        public void ExpireOurEntries()
        {
            //-- Purge Post Office records older than 5 days.

            string strExpirationDate = FormatNetTime(DateTime.UtcNow.AddDays(-5));

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@ExpirationDate", strExpirationDate ?? "");

            lock (objPoSyncDbLock)
            {
                ExecuteNonQuery("DELETE FROM PoSyncProcessed WHERE Timestamp < @ExpirationDate;", dicParameters);

                ExecuteNonQuery("DELETE FROM PoSyncInputQueue WHERE Timestamp < @ExpirationDate;", dicParameters);

                ExecuteNonQuery("DELETE FROM PoSyncReachedRMS WHERE Timestamp < @ExpirationDate;", dicParameters);   
            };
        }

        /// <summary>
        /// Applies the same five-day cutoff to one station's Sent_ and Pending_ tables. Once an id
        /// has aged out of both, PoSyncKnownTransaction no longer reports it, so a resend of that
        /// id would be queued again.
        /// </summary>
        public void ExpireServerEntries(string strCallsign)
        {
            //-- Purge Post Office records transmitted or pending transmit to the specified server older than 5 days.

            string strExpirationDate = FormatNetTime(DateTime.UtcNow.AddDays(-5));
            string strTableName;

            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();
            dicParameters.Add("@ExpirationDate", strExpirationDate ?? "");

            lock (objPoSyncDbLock)
            { 
                strTableName = "Sent_" + strCallsign;
                ExecuteNonQuery("DELETE FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE Timestamp < @ExpirationDate;", dicParameters);

                strTableName = "Pending_" + strCallsign;
                ExecuteNonQuery("DELETE FROM " + QuotePoSyncIdentifier(strTableName) + " WHERE Timestamp < @ExpirationDate;", dicParameters); 
            };
        }

        public string RelayGetCachedCurrentNetVersionValue()
        {
            //-- Deprecated compatibility helper.
            //--
            //-- Returns only an already-cached Current Net Version value; it never
            //-- creates one. Use RelayGetOrCreateNetVersionValue() for that.
            lock (objPoSyncDbLock)
            {
                // The cached field is returned without touching the database; reading it under the
                // lock gives the value as of the last locked update.
                return strRelayCurrentNetVersion;
            }
        }

        /// <summary>
        /// Reads one Value by name from RelayNetVersions. An empty name, a missing row, a NULL
        /// value or an error all return "". When the name is the current net version name and the
        /// value is non-empty, the cache field is refreshed as a side effect.
        /// </summary>
        public string RelayGetNetVersionValue(string strName)
        {
            if (String.IsNullOrEmpty(strName))
            {
                return "";
            }

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(
                        "SELECT Value FROM RelayNetVersions WHERE Name=@Name;",
                        objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Name", strName);

                        // ExecuteScalar returns null when no row matches and DBNull when the row's
                        // Value is NULL; both count as "not set".
                        object objResult = command.ExecuteScalar();
                        if (objResult == null || objResult == DBNull.Value)
                        {
                            return "";
                        }

                        string strValue = Convert.ToString(objResult);

                        //-- Keep the compatibility field current only for the
                        //-- legacy Current Net Version record. Do not create a
                        //-- missing record here.
                        if (strName == strRelayCurrentNetVersionName &&
                            String.IsNullOrEmpty(strValue) == false)
                        {
                            strRelayCurrentNetVersion = strValue;
                        }

                        return strValue;
                    };
                }
                catch (Exception ex)
                {
                    DbException(ex, "RelayGetNetVersionValue");
                    return "";
                }
            }
        }

        /// <summary>
        /// Stores strProposedValue under strName only when the name has no row yet, then returns
        /// whatever value is stored. If "X" is already stored and "Y" is proposed, the insert is
        /// ignored and "X" comes back; on an empty table "Y" is stored and returned. Empty
        /// arguments or any error return "".
        /// </summary>
        public string RelayGetOrCreateNetVersionValue(string strName, string strProposedValue)
        {
            if (String.IsNullOrEmpty(strName) || String.IsNullOrEmpty(strProposedValue))
            {
                return "";
            }

            lock (objPoSyncDbLock)
            {
                try
                {
                    // The insert and the read-back share one transaction, so the returned value is
                    // the one that gets committed.
                    using (SQLiteTransaction objTransaction = objSQLconnection.BeginTransaction())
                    {
                        using (SQLiteCommand command = new SQLiteCommand(
                            "INSERT OR IGNORE INTO RelayNetVersions (Name, Value) VALUES (@Name, @Value);",
                            objSQLconnection,
                            objTransaction))
                        {
                            command.Parameters.AddWithValue("@Name", strName);
                            command.Parameters.AddWithValue("@Value", strProposedValue);

                            command.ExecuteNonQuery();
                        };

                        string strValue = ReadRelayNetVersionValue(strName, objTransaction);
                        if (String.IsNullOrEmpty(strValue))
                        {
                            // Throwing here skips Commit. Disposing an uncommitted
                            // SQLiteTransaction rolls it back, so any insert made by this call is
                            // undone and the caller gets "".
                            throw new InvalidOperationException(
                                "The RMS Relay local-version record is empty.");
                        };

                        objTransaction.Commit();

                        // The cache is updated only after a successful commit.
                        if (strName == strRelayCurrentNetVersionName)
                        {
                            strRelayCurrentNetVersion = strValue;
                        }

                        return strValue;
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RelayGetOrCreateNetVersionValue");
                    return "";
                }
            }
        }

        /// <summary>
        /// Performs the same lookup as RelayGetNetVersionValue but on the caller's transaction, so
        /// it sees that transaction's uncommitted insert. A missing row or a NULL value returns "".
        /// </summary>
        private string ReadRelayNetVersionValue(string strName, SQLiteTransaction objTransaction)
        {
            using (SQLiteCommand command = new SQLiteCommand(
                "SELECT Value FROM RelayNetVersions WHERE Name=@Name;",
                objSQLconnection,
                objTransaction))
            {
                command.Parameters.AddWithValue("@Name", strName);

                object objResult = command.ExecuteScalar();
                if (objResult == null || objResult == DBNull.Value)
                {
                    return "";
                }

                return Convert.ToString(objResult);
            }
        }

        /// <summary>
        /// Does nothing when the connection is absent or not open. Checking sqlite_master first
        /// means a database without RelayNetVersions adds no error to the log. Only a non-empty
        /// stored value replaces the cache.
        /// </summary>
        private void CacheRelayCurrentNetVersionIfPresent()
        {
            //-- Cache the existing Current Net Version, when the table already
            //-- exists, before the database is deleted or the schema is created.
            //-- RestoreRelayCurrentNetVersion() restores the value afterward.
            if (objSQLconnection == null ||
                objSQLconnection.State != ConnectionState.Open)
            {
                return;
            }

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(
                        "SELECT name FROM sqlite_master WHERE type='table' AND name=@Name;",
                        objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Name", "RelayNetVersions");

                        object objTable = command.ExecuteScalar();
                        // Without the table, the cache keeps its current value.
                        if (objTable == null || objTable == DBNull.Value)
                        {
                            return;
                        }
                    };

                    using (SQLiteCommand command = new SQLiteCommand(
                        "SELECT Value FROM RelayNetVersions WHERE Name=@Name;",
                        objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Name", strRelayCurrentNetVersionName);

                        object objResult = command.ExecuteScalar();
                        if (objResult != null &&
                            objResult != DBNull.Value &&
                            String.IsNullOrEmpty(Convert.ToString(objResult)) == false)
                        {
                            strRelayCurrentNetVersion = Convert.ToString(objResult);
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "CacheRelayCurrentNetVersionIfPresent");
                }
            }
        }

        /// <summary>
        /// Writes the cached value back only when the name has no row, then adopts whatever is
        /// stored, so an existing row wins over the cache. With "X" cached and an empty table, "X"
        /// is inserted and kept; with "Z" already stored, the insert is ignored and the cache
        /// becomes "Z". Returns false only when an exception occurs.
        /// </summary>
        private bool RestoreRelayCurrentNetVersion()
        {
            //-- Restore the compatibility field after the schema has been created.
            //-- This does not create the value; an empty answer here means callers
            //-- must use RelayGetOrCreateNetVersionValue().
            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteTransaction objTransaction = objSQLconnection.BeginTransaction())
                    {
                        if (String.IsNullOrEmpty(strRelayCurrentNetVersion) == false)
                        {
                            using (SQLiteCommand command = new SQLiteCommand(
                                "INSERT OR IGNORE INTO RelayNetVersions (Name, Value) VALUES (@Name, @Value);",
                                objSQLconnection,
                                objTransaction))
                            {
                                command.Parameters.AddWithValue("@Name", strRelayCurrentNetVersionName);
                                command.Parameters.AddWithValue("@Value", strRelayCurrentNetVersion);

                                command.ExecuteNonQuery();
                            }
                        }

                        string strValue = ReadRelayNetVersionValue(strRelayCurrentNetVersionName, objTransaction);

                        objTransaction.Commit();

                        // An empty read leaves the cache as it was instead of clearing it.
                        if (String.IsNullOrEmpty(strValue) == false)
                        {
                            strRelayCurrentNetVersion = strValue;
                        }
                    };

                    return true;
                }
                catch (Exception ex)
                {
                    DbException(ex, "RestoreRelayCurrentNetVersion");
                    return false;
                }
            }
        }

        /// <summary>
        /// Runs whatever SQL text the caller passes and collects its "Json" column, so the
        /// statement must return a column by that name. Nothing is caught, so errors reach the
        /// caller.
        /// </summary>
        public List<string> GetAllJson(string strSql)
        {
            List<string> lstReturn = new List<string>();

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSql, objSQLconnection))
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string json = (string)reader["Json"];
                        lstReturn.Add(json);
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Returns every LocalUser value; errors reach the caller.
        /// </summary>
        public List<string> RelayGetAllLocalUsers()
        {
            List<string> lstReturn = new List<string>();
            string strSQL = @"SELECT LocalUser FROM RelayLocalUsers;";

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string strLocalUser = (string)reader["LocalUser"];
                        lstReturn.Add(strLocalUser);
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Picks one of four queries by which filters are non-empty: neither gives the whole table,
        /// a destination alone filters by Destination, a message id alone filters by MessageId, and
        /// both filter by both. Null is treated like empty. Errors reach the caller.
        /// </summary>
        public List<string> RelayGetDestinations(string strMessageId = "", string strDestination = "")
        {
            List<string> lstReturn = new List<string>();
            string strSQL;
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();

            if (strMessageId == null || strMessageId == "")
            {
                if (strDestination == null || strDestination == "")
                {
                    strSQL = @"SELECT Json FROM RelayDestinations;";
                }
                else
                {
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE Destination=@Destination;";
                    dicParameters.Add("@Destination", strDestination);
                }
            }
            else
            {
                if (strDestination != null && strDestination != "")
                {
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE MessageId=@MessageId AND Destination=@Destination;";
                    dicParameters.Add("@MessageId", strMessageId);
                    dicParameters.Add("@Destination", strDestination );
                }
                else
                {
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE MessageId=@MessageId;";
                    dicParameters.Add("@MessageId", strMessageId);
                };
            };

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                {
                    foreach (KeyValuePair<string, Object> pair in dicParameters)
                    {
                        // The dictionary holds only the names the chosen statement uses, so no
                        // extra parameter is bound.
                        command.Parameters.AddWithValue(pair.Key, pair.Value);
                    }
                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string strJson = (string)reader["Json"];
                            lstReturn.Add(strJson);
                        }
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Returns rows with no forwarding target, where ForwardedTo is NULL or empty. When a
        /// destination is given, the message-id condition is always included as well, so an empty
        /// message id is bound as '' and matches only rows with an empty MessageId;
        /// RelayGetDestinations drops an empty filter instead. Errors reach the caller.
        /// </summary>
        public List<string> RelayGetDestinationsNotForwarded(string strMessageId = "", string strDestination = "")
        {
            //-- Used by mesh expire loop.
            List<string> lstReturn = new List<string>();
            string strSQL;
            Dictionary<string, Object> dicParameters = new Dictionary<string, object>();

            if (strDestination != null && strDestination != "")
            {
                strSQL = @"SELECT Json FROM RelayDestinations WHERE (ForwardedTo IS NULL OR ForwardedTo='') AND MessageId=@MessageId AND Destination=@Destination;";
                dicParameters.Add("@MessageId", strMessageId ?? "");
                dicParameters.Add("@Destination", strDestination );
            }
            else
            {
                if(strMessageId == "" || strMessageId == null)
                {
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE ForwardedTo IS NULL OR ForwardedTo='';";
                }
                else
                {
                    strSQL = @"SELECT Json FROM RelayDestinations WHERE (ForwardedTo IS NULL OR ForwardedTo='') AND MessageId=@MessageId;";
                    dicParameters.Add("@MessageId", strMessageId ?? "");
                }
            };

            lock (objPoSyncDbLock)
            {
                using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                {
                    foreach (KeyValuePair<string,Object> pair in dicParameters)
                    {
                        command.Parameters.AddWithValue(pair.Key, pair.Value);
                    };

                    using (SQLiteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string strJson = (string)reader["Json"];
                            lstReturn.Add(strJson);
                        }
                    }
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Returns the Json of the first row for the group callsign, or "" when none matches or the
        /// query fails.
        /// </summary>
        public string GroupAddressFind(string strGroupCallsign)
        {
            //-- Returns the Json for the specified group callsign.

            string strSQL = @"SELECT Json FROM RelayGroupAddresses WHERE GroupCallsign=@GroupCallsign;";
            string strResponse = "";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@GroupCallsign", strGroupCallsign ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "GroupAddressFind");
                }
            }

            return strResponse;
        }

        /// <summary>
        /// Returns the Json of every group address; on an error, the rows read so far are returned
        /// and the error is logged.
        /// </summary>
        public List<string> GroupAddressGetAll()
        {
            //-- Returns a list of Json for all group addresses.

            List<string> lstResponse = new List<string>();

            string strSQL = @"SELECT Json FROM RelayGroupAddresses;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "GroupAddressGetAll");
                }
            }

            return lstResponse;
        }

        public List<string> GetJsonList(string strTable)
        {
            //-- Returns the JSON data for all records in the specified table.

            List<string> lstReturn = new List<string>();
            // The table name is quoted as an identifier, so any name, even one containing a double
            // quote, stays a single table reference. A table without a Json column makes the query
            // fail, which is logged with the table name.
            string strSQL = "SELECT Json FROM " + QuoteDatabaseIdentifier(strTable) + ";";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstReturn.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "GetJsonList " + strTable);
                }
            }

            return lstReturn;
        }

        /// <summary>
        /// Normalizes the callsign by trimming it, uppercasing it and passing it through
        /// BaseCallsign, so " abc1-7" looks up "ABC1" while a tactical "ARES-07" keeps its suffix.
        /// A result that is empty after trimming returns "" without a query, and a null argument
        /// throws on Trim. Returns the Json of the first matching row, or "".
        /// </summary>
        public string PasswordFind(string strCallsign)
        {
            //-- Get the hashcode tacitcal password for the specified callsign

            strCallsign = strCallsign.Trim().ToUpper();
            if (strCallsign == "")
            {
                return "";
            }
            else
            {
                strCallsign = BaseCallsign(strCallsign);
            }

            string strSQL = @"SELECT Json FROM RelayPasswords WHERE Callsign=@Callsign;";
            string strResponse = "";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Callsign", strCallsign );
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "PasswordFind " + strCallsign);
                }
            }

            return strResponse;
        }

        public List<string> PasswordGetAll()
        {
            //-- Returns a list of Json for all passwords.

            List<string> lstResponse = new List<string>();

            string strSQL = @"SELECT Json FROM RelayPasswords;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "PasswordGetAll");
                }
            }

            return lstResponse;
        }

        /// <summary>
        /// Deletes each listed callsign's password row in one transaction and commits once at the
        /// end. A failing delete is logged and counted, the loop moves on, and the deletes that
        /// worked are still committed.
        /// </summary>
        public void PasswordDeleteList(List<string> lstCallsigns)
        {
            //-- Delete selected passwords.

            int intErrors = 0;

            // The lock statement covers the two using blocks that follow, so the whole transaction
            // runs under objPoSyncDbLock.
            lock (objPoSyncDbLock)
            using (SQLiteCommand command = new SQLiteCommand(objSQLconnection))
            using (SQLiteTransaction transaction = objSQLconnection.BeginTransaction())
            {
                // A null list throws here; the transaction is then disposed without Commit, which
                // rolls it back.
                foreach (string strCallsign in lstCallsigns)
                {
                    try
                    {
                        command.CommandText = "DELETE FROM RelayPasswords WHERE Callsign=@Callsign;";
                        command.Parameters.Clear();
                        command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                        command.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        DbException(ex, "PasswordDeleteList");
                        string strEx = ex.Message;
                        intErrors++;
                    }
                }
                transaction.Commit();
            }
        }

        public void PasswordAddList(string strAction, List<string> lstPasswords)
        {
            //-- Add a list of password records.
            //-- Each item in the list contains callsign|json|timestamp
            //-- Action is REPLACE to replace an existing record, or INSERT to fail on a duplicate key.

            //-- NOTE: Only used in the Gateway Web Console, not used by the Relay service.

            if (strAction == null)
            {
                EventsLog("PasswordAddList Action null");
                return;
            };
            if (lstPasswords == null)
            {
                EventsLog("PasswordAddList list of passwords null");
                return;
            };

            if (strAction != "INSERT" && strAction != "REPLACE")
            {
                EventsLog("PasswordAddList invalid Action: " + strAction);
                return;
            }

            int intErrors = 0;
            int intInserts = 0;
            string strCallsign = "";

            // One lock, one command reused with its parameters cleared for each item, and one
            // transaction committed after the loop, the same arrangement as PasswordDeleteList.
            lock (objPoSyncDbLock)
            using (SQLiteCommand command = new SQLiteCommand(objSQLconnection))
            using (SQLiteTransaction transaction = objSQLconnection.BeginTransaction())
            {
                foreach (string strItem in lstPasswords)
                {
                    try
                    {
                        string[] aryItems = strItem.Split('|');
                        // Items with fewer than three '|' fields are skipped without a log entry.
                        // For "C|J|T", C is the callsign, J the Json and T the timestamp, and any
                        // fields after the third are ignored.
                        if (aryItems.Length >= 3)
                        {
                            strCallsign = aryItems[0];
                            if (strAction == "REPLACE")
                            {
                                // REPLACE is done as an UPDATE, so it changes only callsigns that
                                // already have a row; a callsign without one changes no row and
                                // raises no error.
                                command.CommandText = "UPDATE RelayPasswords SET Json=@Json,Timestamp=@Timestamp WHERE Callsign=@Callsign;";
                            }
                            else
                            {
                                command.CommandText = "INSERT INTO RelayPasswords (Callsign, Json, Timestamp) VALUES (@Callsign,@Json,@Timestamp);";
                            };
                            command.Parameters.Clear();
                            command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                            command.Parameters.AddWithValue("@Json", aryItems[1] ?? "");
                            command.Parameters.AddWithValue("@Timestamp", aryItems[2] ?? "");
                            command.ExecuteNonQuery();

                            intInserts++;
                        }
                    }
                    catch (Exception ex)
                    {
                        string strException = ex.Message;
                        // A message containing "UNIQUE constraint failed", which an INSERT of an
                        // existing callsign produces, is not logged. Other failures are logged,
                        // and every failure is counted.
                        if (strException.Contains("UNIQUE constraint failed") == false)
                        {
                            DbException(ex, "PasswordAddList " + strCallsign);
                        }
                        intErrors++;
                    }
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Returns the row count, -1 when the count query yields no row and -2 after an error, so a
        /// negative result is never a real count.
        /// </summary>
        public long PasswordCount()
        {
            //-- Return the count of password records.

            long intReturn = 0;

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand("SELECT Count(*) FROM RelayPasswords", objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                intReturn = (Int64)reader[0];
                            }
                            else
                            {
                                intReturn = -1;
                            }
                        };
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "PasswordCount");
                    intReturn = -2;
                }
            }

            return intReturn;
        }

        /// <summary>
        /// Returns the Json of the register row with this message id, or "" when none matches or on
        /// an error.
        /// </summary>
        public string RegisterGet(string strMessageId)
        {
            //-- Returns the Json for the MessageId.

            string strSQL = @"SELECT Json FROM RelayRegister WHERE MessageId=@MessageId;";
            string strResponse = "";
            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@MessageId", strMessageId ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RegisterGet");
                }
            }

            return strResponse;
        }

        /// <summary>
        /// Returns the Json of every register row whose Sender equals strSender exactly.
        /// </summary>
        public List<string> RegisterGetSender(string strSender)
        {
            //-- Returns a list of Json records for the register where the Sender is the specified sender.

            List<string> lstResponse = new List<string>();
            string strSQL = @"SELECT Json FROM RelayRegister WHERE Sender=@Sender;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Sender", strSender ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RegisterGetSender");
                }
            }

            return lstResponse;
        }

        /// <summary>
        /// Returns the Json of every register row; errors are logged and the rows read so far
        /// returned.
        /// </summary>
        public List<string> RegisterGetAll()
        {
            //-- Returns a list of json for all messages in the register.

            List<string> lstResponse = new List<string>();
            string strSQL = @"SELECT Json FROM RelayRegister;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RegisterGetAll");
                }
            }

            return lstResponse;
        }

        public List<string> RegisterGetOld(string strOldDate)
        {
            //-- Get all records in the message register older than the specified date.

            List<string> lstResponse = new List<string>();
            // The comparison is done on text, so strOldDate has to use the same fixed-width format
            // as the stored Timestamp values for "older than" to hold; a string in another format
            // is compared character by character.
            string strSQL = @"SELECT Json FROM RelayRegister WHERE Timestamp < @OldDate;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@OldDate", strOldDate ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RegisterGetOld");
                }
            }

            return lstResponse;
        }

        /// <summary>
        /// Returns the Json of every traffic log row; errors are logged and the rows read so far
        /// returned.
        /// </summary>
        public List<string> TrafficLogGetAll()
        {
            //-- Returns a list of json for all messages in the log.

            List<string> lstResponse = new List<string>();
            string strSQL = @"SELECT Json FROM RelayMessageLog;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["Json"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "TrafficLogGetAll");
                }
            }

            return lstResponse;
        }

        /// <summary>
        /// Reads all events, then empties the table with the same command object, both under
        /// objPoSyncDbLock, so a writer that also takes that lock cannot slip a row in between to
        /// be deleted unread. If the read fails, the catch skips the delete and the events stay for
        /// the next call.
        /// </summary>
        public List<RelayEvent> RelayEventGetAll()
        {
            //-- Returns a list RelayEvents and also destructively deletes the database table.

            List<RelayEvent> lstResponse = new List<RelayEvent>();
            string strSQL = @"SELECT ReportType,Json FROM RelayEvent;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                RelayEvent objEntry = new RelayEvent();
                                objEntry.ReportType = (string)reader["ReportType"];
                                objEntry.Json = (string)reader["Json"];
                                lstResponse.Add(objEntry);
                            };
                        }
                        // The reader is disposed by its using block before this delete runs on the
                        // same command.
                        command.CommandText = @"DELETE FROM RelayEvent;";
                        command.ExecuteNonQuery();
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "RelayEventGetAll");
                }
            }

            return lstResponse;
        }

        public List<string> MidsSeenGetOld(string strOldDate)
        {
            //-- Get all MessageId's older than the specified date/time in the MIDs register.

            List<string> lstResponse = new List<string>();
            // Returns MessageIds whose Timestamp is less than strOldDate when compared as text, so
            // the same format rule as in RegisterGetOld applies.
            string strSQL = @"SELECT MessageId FROM RelayMidsSeen WHERE Timestamp < @OldDate;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@OldDate", strOldDate ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["MessageId"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "MidsSeenGetOld");
                }
            }

            return lstResponse;
        }

        public List<string> PendingGetAll()
        {
            //-- Return a list of all pending messages (messages with the P key in their msgid).

            List<string> lstResponse = new List<string>();
            // There is no ORDER BY, so the ids come back in whatever order SQLite yields; errors
            // are logged and the ids read so far returned.
            string strSQL = @"SELECT MessageId FROM RelayPending;";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                lstResponse.Add((string)reader["MessageId"]);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "PendingGetAll");
                }
            }

            return lstResponse;
        }

        /// <summary>
        /// Returns the Json row for the callsign from RelayEmailAuthorzed on an exact match, or ""
        /// when none matches or on an error.
        /// </summary>
        public string EmailAuthorzedFind(string strCallsign)
        {
            //-- Get the authorization for the specified callsign.

            string strSQL = @"SELECT Json FROM RelayEmailAuthorzed WHERE Callsign=@Callsign;";
            string strResponse = "";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "EmailAuthorzedFind");
                }
            }

            return strResponse;
        }

        /// <summary>
        /// Looks up one row by callsign in any table that has Callsign and Json columns: the table
        /// name is quoted as an identifier and the callsign is bound as a parameter. Returns ""
        /// when nothing matches, the table is missing, or another error occurs.
        /// </summary>
        public string JsonFindCallsign(string strTable, string strCallsign)
        {
            //-- Get the Json for the specified callsign in the specified table.

            string strSQL = @"SELECT Json FROM " + QuoteDatabaseIdentifier(strTable) + " WHERE Callsign=@Callsign;";
            string strResponse = "";

            lock (objPoSyncDbLock)
            {
                try
                {
                    using (SQLiteCommand command = new SQLiteCommand(strSQL, objSQLconnection))
                    {
                        command.Parameters.AddWithValue("@Callsign", strCallsign ?? "");

                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                strResponse = (string)reader["Json"];
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DbException(ex, "JsonFindCallsign");
                }
            }

            return strResponse;
        }
    }
}
