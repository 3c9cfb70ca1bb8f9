using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RoutingLib;
using Xunit;

namespace Libraries.Tests
{
    // RouteCalculation on small data files the tests write: W1AAA and N3CCC reach each other only
    // through K2BBB.
    public class RouteCalculationTests
    {
        private static RouteCalculation NewRouting(string strData)
        {
            RouteCalculation objRouting = new RouteCalculation();
            objRouting.SetProgramFolder(strData);
            objRouting.SetDataFolder(strData);
            objRouting.SetLogsFolder(TestFolder.Create("routing-logs"));
            return objRouting;
        }

        private static string Link(string strPath, string strFrequency, string strHour, string strCount = "4")
        {
            return strPath + "!HARANNNN!10;10:" + strCount + "@" + strFrequency + "#4=" + string.Join("|", Enumerable.Repeat(strHour, 24));
        }

        // Writes the network parameters given, the channels and the propagation matrix, and loads them.
        private static RouteCalculation LoadNetwork(string strNetworkParameters, out string strResult, string strCount = "4")
        {
            string strData = TestFolder.Create("routing-data");
            File.WriteAllText(strData + "NetworkParameters.dat", strNetworkParameters);
            File.WriteAllLines(strData + "AllChannels.dat", new[] {
                "W1AAA|FN42|7102000|18|00-23|PUBLIC", "K2BBB|FN20|7102000|18|00-23|PUBLIC", "N3CCC|FM18|14105000|18|00-23|PUBLIC" });
            File.WriteAllLines(strData + "PropagationMatrix.dat", new[] {
                Link("W1AAA/K2BBB", "7102000", "50;90", strCount), Link("K2BBB/W1AAA", "7102000", "50;90", strCount),
                Link("K2BBB/N3CCC", "14105000", "60;95", strCount), Link("N3CCC/K2BBB", "14105000", "60;95", strCount) });
            RouteCalculation objRouting = NewRouting(strData);
            strResult = objRouting.LoadPropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN");
            return objRouting;
        }

        private static RMSDatabaseLib.RMSDatabaseLib OpenDatabase()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = new RMSDatabaseLib.RMSDatabaseLib();
            Assert.True(objDb.SetParameters("W1AAA", "PUBLIC", TestFolder.Create("routing-db")));
            Assert.True(objDb.InitializeDatabase(), objDb.LastException());
            return objDb;
        }

        [Fact]
        public void BestFirstHopGoesThroughTheStationThatReachesTheDestination()
        {
            RouteCalculation objRouting = LoadNetwork("! no parameters", out string strResult);
            Assert.Equal("", strResult);

            double dblRouteTime = 0;
            RMSnode objHop = objRouting.BestFirstHop("W1AAA", "N3CCC", true, ref dblRouteTime, 200, 12);
            Assert.Equal("K2BBB", objHop.m_strCallsign);
            Assert.Equal("W1AAA|K2BBB|N3CCC", objHop.m_strSelectedRoutePath);
            Assert.Equal("7102.00", objHop.m_strFrequency);
            Assert.Equal("FN20", objHop.m_strGridSquare);
            // Each radio hop: call overhead, automatic forwarding delay and 200 bytes at Pactor 4 (minutes).
            Assert.Equal(2 * (0.8 + 8 + 0.1 + 200 / 5200.0), dblRouteTime, 3);
        }

        [Fact]
        public void NetworkParametersDecideWhoMayRelay()
        {
            // K2BBB is a radio-only endpoint: a message may end there, but it is not passed on.
            RouteCalculation objRouting = LoadNetwork("K2BBB$HopDelay$0;True;False", out string strResult);
            Assert.Equal("", strResult);

            double dblRouteTime = 0;
            Assert.Equal("", objRouting.BestFirstHop("W1AAA", "N3CCC", false, ref dblRouteTime, 200, 12).m_strCallsign);
            Assert.Equal(-1, dblRouteTime);
            Assert.Equal("K2BBB", objRouting.BestFirstHop("W1AAA", "K2BBB", false, ref dblRouteTime, 200, 12).m_strCallsign);
        }

        [Fact]
        public void AChannelCountOfTwoDigitsIsRead()
        {
            RouteCalculation objRouting = LoadNetwork("! no parameters", out string strResult, "12");
            Assert.Equal("", strResult);
            double dblRouteTime = 0;
            Assert.Equal("K2BBB", objRouting.BestFirstHop("W1AAA", "N3CCC", true, ref dblRouteTime, 200, 12).m_strCallsign);
        }

        [Fact]
        public void CallTimesReadBackTheSameInAnyCulture()
        {
            System.Globalization.CultureInfo objCulture = System.Globalization.CultureInfo.CurrentCulture;
            try
            {
                System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("th-TH");
                DateTime dttCall = new DateTime(2026, 3, 4, 5, 6, 7);
                ChannelStats objStats = new ChannelStats();
                objStats.SetLastCall(dttCall);
                Assert.Equal(dttCall, objStats.GetLastCall());
            }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = objCulture;
            }
        }

        [Fact]
        public void GoodConnectionsAreStoredAndReadBackAsARoutingBias()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase();
            RouteCalculation objRouting = NewRouting(TestFolder.Create("routing-data"));
            objRouting.SetLocalSQLdatabase(objDb);
            for (int intCall = 0; intCall < 3; intCall++)
                objRouting.NoteGoodConnection("W1AAA", "K2BBB");

            // A second instance knows only what the database holds.
            RouteCalculation objReader = NewRouting(TestFolder.Create("routing-data"));
            objReader.SetLocalSQLdatabase(objDb);
            Assert.Equal(1, objReader.LoadCallHistory());
            ChannelStats objStats = Assert.Single(objReader.GetCallHistory("W1AAA"));
            Assert.Equal("K2BBB", objStats.strOtherCallsign);
            Assert.Equal(3, objStats.intNumSuccess);
            Assert.Equal(3, objReader.ConnectionBias("W1AAA", "K2BBB"));
            Assert.Equal(0, objReader.ConnectionBias("K2BBB", "W1AAA"));
            objDb.CloseDatabase();
        }

        [Fact]
        public void MissingDataFilesAreReported()
        {
            string strData = TestFolder.Create("routing-data");
            RouteCalculation objRouting = NewRouting(strData);
            Assert.Equal("Unable to open " + strData + "NetworkParameters.dat", objRouting.LoadPropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));

            File.WriteAllText(strData + "NetworkParameters.dat", "");
            File.WriteAllText(strData + "AllChannels.dat", "");
            Assert.Equal("Unable to open " + strData + "PropagationMatrix.dat", objRouting.LoadPropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));
            Assert.False(objRouting.HavePropagationMatrix());
            double dblRouteTime = 0;
            Assert.Equal("", objRouting.BestFirstHop("W1AAA", "N3CCC", false, ref dblRouteTime).m_strCallsign);
        }

        [Fact]
        public void ABadNetworkParameterIsReportedWhileTheOtherLinesLoad()
        {
            string strData = TestFolder.Create("routing-data");
            File.WriteAllLines(strData + "NetworkParameters.dat", new[] { "K2BBB$VaraRegistered$perhaps", "K2BBB$HopDelay$0;True;False" });
            RouteCalculation objRouting = NewRouting(strData);
            Assert.StartsWith("LoadNetworkParameters. Loading K2BBB$VaraRegistered$perhaps:", objRouting.LoadNetworkParameters("W1AAA", "*HARANNNN"));
            Assert.True(objRouting.RadioOnlyEndpoint("K2BBB"));
        }

        [Fact]
        public void AnUnreadableCallHistoryRecordIsSkipped()
        {
            RMSDatabaseLib.RMSDatabaseLib objDb = OpenDatabase();
            Assert.True(objDb.CallHistoryStore("W1AAA|K2BBB", "not a record", "20250101000000"));
            RouteCalculation objRouting = NewRouting(TestFolder.Create("routing-data"));
            objRouting.SetLocalSQLdatabase(objDb);
            Assert.Equal(0, objRouting.LoadCallHistory());

            objRouting.NoteGoodConnection("W1AAA", "K2BBB");
            Assert.Equal(1, objRouting.LoadCallHistory());
            objDb.CloseDatabase();
        }

        [Fact]
        public void EachLinkFromAStationIsPricedAtTheHourItStarts()
        {
            // Both links from K2BBB open only at 12-13 UTC; asked at 02 UTC, each route waits for that.
            string strData = TestFolder.Create("routing-data");
            File.WriteAllText(strData + "NetworkParameters.dat", "! no parameters");
            File.WriteAllLines(strData + "AllChannels.dat", new[] {
                "W1AAA|FN42|7102000|18|00-23|PUBLIC", "K2BBB|FN20|7102000|18|00-23|PUBLIC", "N3CCC|FM18|14105000|18|00-23|PUBLIC" });
            string strHours = string.Join("|", Enumerable.Range(0, 24).Select(h => h == 12 || h == 13 ? "60;95" : "0;0"));
            File.WriteAllLines(strData + "PropagationMatrix.dat", new[] {
                "K2BBB/W1AAA!HARANNNN!10;10:4@7102000#4=" + strHours, "K2BBB/N3CCC!HARANNNN!10;10:4@14105000#4=" + strHours });
            RouteCalculation objRouting = NewRouting(strData);
            Assert.Equal("", objRouting.LoadPropagationMatrix("K2BBB", "PUBLIC", "*HARANNNN"));

            foreach (string strDestination in new[] { "W1AAA", "N3CCC" })
            {
                RMSnode objLast = objRouting.ComputeRoute("K2BBB", strDestination, false, 200, 2).Last();
                Assert.Equal(strDestination, objLast.m_strCallsign);
                Assert.True(objLast.m_dblPropagationWait > 9 * 60, strDestination + " waits " + objLast.m_dblPropagationWait + " minutes");
                Assert.True(objLast.m_dblDelay > objLast.m_dblPropagationWait);
            }
        }

        [Fact]
        public void AccessibilityNeedsNoProgramVersionsAndIsEmptyBeforeAnyLoad()
        {
            Assert.Empty(NewRouting(TestFolder.Create("routing-data")).RMSAccessibility("W1AAA", "PUBLIC"));

            // Channel records as GetAllChannels writes them (with their time), and no ProgramVersions.dat.
            string strData = TestFolder.Create("routing-data");
            File.WriteAllText(strData + "NetworkParameters.dat", "! no parameters");
            string strNow = "|" + DateTime.UtcNow.ToString("yyyyMMddHHmmss");
            File.WriteAllLines(strData + "AllChannels.dat", new[] {
                "W1AAA|FN42|7102000|18|00-23|PUBLIC" + strNow, "K2BBB|FN20|7102000|18|00-23|PUBLIC" + strNow, "N3CCC|FM18|14105000|18|00-23|PUBLIC" + strNow });
            File.WriteAllLines(strData + "PropagationMatrix.dat", new[] { Link("W1AAA/K2BBB", "7102000", "50;90"), Link("K2BBB/N3CCC", "14105000", "60;95") });
            RouteCalculation objRouting = NewRouting(strData);
            Assert.Equal("", objRouting.LoadPropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));
            SortedDictionary<string, RMSAccess> dicAccess = objRouting.RMSAccessibility("W1AAA", "PUBLIC");
            Assert.Equal(new[] { "K2BBB", "N3CCC" }, dicAccess.Keys);
            Assert.Equal(2, dicAccess["N3CCC"].intNumHops);
        }
    }
}
