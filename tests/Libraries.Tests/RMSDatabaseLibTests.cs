using System.Collections.Generic;
using System.IO;
using System.Linq;
using WinlinkInterop;
using Xunit;

namespace Libraries.Tests
{
    public class RMSDatabaseLibTests
    {
        private static RMSDatabaseLib.RMSDatabaseLib OpenDatabase(out string strFolder)
        {
            strFolder = TestFolder.Create("db");
            RMSDatabaseLib.RMSDatabaseLib objDb = new RMSDatabaseLib.RMSDatabaseLib();
            Assert.True(objDb.SetParameters("W1AW", "PUBLIC", strFolder));
            Assert.True(objDb.InitializeDatabase(), objDb.LastException());
            return objDb;
        }

        [Fact]
        public void CreatesDatabaseAndRoundTripsAccountAndNetworkParameter()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase(out string strFolder);
            Assert.True(File.Exists(Path.Combine(strFolder, "Network.db")));

            Enumerations.CallsignEntry objCall = new Enumerations.CallsignEntry { strCallsign = "K1ABC", strPassword = "secret", intSecureLogin = 1L };
            Assert.True(objDb.AddCallsign(objCall));
            Assert.Equal("K1ABC", objDb.GetCallsignInfo("K1ABC").strCallsign);
            Assert.Equal(Enumerations.AccountValidationCodes.AccountOk, objDb.ValidateWinlinkLogon("K1ABC", "secret"));
            Assert.Equal(Enumerations.AccountValidationCodes.AccountUnknown, objDb.AccountExists("N0NE"));

            // A value with a quote is stored as a parameter, not as SQL text.
            Assert.Equal("", objDb.SetNetworkParameter("K1ABC", "Comment", "it's here"));
            Assert.Equal("it's here", objDb.GetNetworkParameter("K1ABC", "Comment").Single().Value);
            // The readers of the lookups above are closed, so the database can be compacted.
            Assert.True(objDb.Vacuum(), objDb.LastException());
            objDb.CloseDatabase();
        }

        [Fact]
        public void PostOfficeSyncTransactionIsQueuedReadAndRemovedWithItsStation()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase(out _);
            Assert.Equal("", objDb.PoSyncAddStation("N2XYZ", true, "Address=127.0.0.1"));
            Assert.StartsWith("Specified post office node is already", objDb.PoSyncAddStation("N2XYZ", true, ""));

            byte[] bytMime = { 1, 2, 3, 250 };
            Assert.True(objDb.QueueOutgoingTransaction("N2XYZ", "T-1", "<xml/>", bytMime));
            Assert.True(objDb.PoSyncKnownTransaction("N2XYZ", "T-1"));
            Assert.Equal(new List<string> { "T-1" }, objDb.GetPendingOutgoingTransactions("N2XYZ"));
            Assert.Equal("<xml/>", objDb.GetTransactionXml("N2XYZ", "T-1"));
            Assert.Equal(bytMime, objDb.GetTransactionMIME("N2XYZ", "T-1"));
            Assert.Null(objDb.GetTransactionMIME("N2XYZ", "T-404"));
            Assert.Equal(1, objDb.PoSyncCountPendingRecords("N2XYZ"));

            // Every reader above must be closed, or the station's tables can't be dropped and the
            // database can't be compacted.
            Assert.True(objDb.PoSyncRemoveStation("N2XYZ"), objDb.LastException());
            Assert.False(objDb.TableExists("Pending_N2XYZ"));
            Assert.True(objDb.Vacuum(), objDb.LastException());
            objDb.CloseDatabase();
        }

        [Fact]
        public void CallHistoryIsStoredFoundAndExpired()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase(out _);
            Assert.True(objDb.CallHistoryStore("W1AW>K1ABC", "{\"n\":1}", "20200101000000"));
            Assert.True(objDb.CallHistoryStore("W1AW>K1ABC", "{\"n\":2}", System.DateTime.UtcNow.ToString("yyyyMMddHHmmss")));
            Assert.Equal("{\"n\":2}", objDb.CallHistoryFind("W1AW>K1ABC"));
            Assert.Single(objDb.GetCallHistory());
            Assert.Equal("", objDb.CallHistoryFind("NOBODY"));
            objDb.CloseDatabase();
        }

        [Fact]
        public void CallsignSsidMustBeFrom0To15()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase(out string strFolder);
            Assert.True(objDb.IsValidCallsign("K1ABC-15"));
            Assert.False(objDb.IsValidCallsign("K1ABC-16"));
            Assert.False(objDb.IsValidCallsign("K1ABC-123"));
            objDb.CloseDatabase();
        }

        [Fact]
        public void EmptySettingsAreRefused()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = new RMSDatabaseLib.RMSDatabaseLib();
            Assert.False(objDb.SetParameters("", "PUBLIC", "/tmp/"));
            Assert.False(objDb.SetParameters("W1AW", "PUBLIC", " "));
        }
    }
}
