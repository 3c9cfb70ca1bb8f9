using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RoutingLib;
using WinlinkServiceClasses;
using Xunit;

namespace Libraries.Tests
{
    // The propagation matrix made from the central service's data (the store of the WinlinkInterop
    // stand-in) with the stand-in engine dvoa.dll, which the build puts beside this assembly.
    public class RoutingMatrixTests
    {
        private static RouteCalculation NewRouting(string strData, string strProgram)
        {
            RouteCalculation objRouting = new RouteCalculation();
            objRouting.SetProgramFolder(strProgram);
            objRouting.SetDataFolder(strData);
            objRouting.SetLogsFolder(TestFolder.Create("routing-logs"));
            return objRouting;
        }

        // Four relays publish themselves and one channel each; W1AAA refuses N3CCC, and the whole
        // network refuses K4DDD. W1AAA downloads that and makes its matrix.
        private static RouteCalculation MakeMatrix(out string strData)
        {
            string strStore = TestFolder.Create("routing-store");
            Environment.SetEnvironmentVariable("WINLINK_STORE", strStore);
            string strProgram = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            strData = TestFolder.Create("routing-data");
            RouteCalculation objRouting = NewRouting(strData, strProgram);

            List<GatewayChannelReportRecord> lstChannels = new List<GatewayChannelReportRecord>();
            foreach (string strStation in new[] { "W1AAA FN42", "K2BBB FN20", "N3CCC FM18", "K4DDD EM73" })
            {
                string[] strParts = strStation.Split(' ');
                Assert.Equal("", objRouting.RegisterRMSRelay(strParts[0], "", "1.0", "*HARANNNN", "PUBLIC", strParts[1]));
                lstChannels.Add(new GatewayChannelReportRecord { Callsign = strParts[0], Gridsquare = strParts[1], Frequency = 7102000, Mode = 18, Hours = "00-23", ServiceCode = "PUBLIC" });
            }
            File.WriteAllText(strStore + "Channels.json", WinlinkInterop.JsonSerializer<List<GatewayChannelReportRecord>>.Serialize(lstChannels));
            Assert.Equal("", objRouting.RegisterExcludedRMS("W1AAA", "", "N3CCC"));
            Assert.Equal("", objRouting.SetNetworkParameter("GLOBAL", "", "ExRMS", "K4DDD"));

            Assert.Equal("", objRouting.DownloadPropagationInformation("W1AAA", "*HARANNNN", "PUBLIC"));
            Assert.Equal("", objRouting.MakePropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));
            return objRouting;
        }

        [Fact]
        public void TheMatrixIsPredictedByTheEngineWrittenAndLoaded()
        {
            RouteCalculation objRouting = MakeMatrix(out string strData);
            string[] strMatrix = File.ReadAllLines(strData + "PropagationMatrix.dat");
            Assert.Contains(strMatrix, s => s.StartsWith("W1AAA/K2BBB!HARANNNN!10;10:4@7102000#4="));
            Assert.DoesNotContain(strMatrix, s => s.StartsWith("W1AAA/N3CCC") || s.StartsWith("N3CCC/W1AAA") || s.Contains("K4DDD"));
            Assert.Contains("K2BBB|False|P||False", File.ReadAllLines(strData + "RMSForwarding.txt"));

            // The hourly quality is the engine's SNR, which follows the sun over the path.
            List<int> lstQuality = Enumerable.Range(0, 24).Select(h => objRouting.GetPropagationQuality("W1AAA", "K2BBB", 7102000, h).m_intMinPathQuality).ToList();
            Assert.True(lstQuality.Distinct().Count() > 2 && lstQuality.Max() >= 40, string.Join(",", lstQuality));
        }

        [Fact]
        public void ARefusedLinkIsRoutedAroundAndARefusedStationIsUnreachable()
        {
            RouteCalculation objRouting = MakeMatrix(out _);
            List<RMSnode> lstRoute = objRouting.ComputeRoute("W1AAA", "N3CCC", false, 200, DateTime.UtcNow.Hour);
            Assert.Equal(new[] { "W1AAA", "K2BBB", "N3CCC" }, lstRoute.Select(n => n.m_strCallsign));

            SortedDictionary<string, RMSAccess> dicAccess = objRouting.RMSAccessibility("W1AAA", "PUBLIC");
            Assert.Equal(2, dicAccess["N3CCC"].intNumHops);
            Assert.False(dicAccess["K4DDD"].blnAccessible);
            double dblRouteTime = 0;
            Assert.Equal("", objRouting.BestFirstHop("W1AAA", "K4DDD", false, ref dblRouteTime).m_strCallsign);
        }

        [Fact]
        public void MpsListsKeepOnlyStationsOfTheMatrix()
        {
            RouteCalculation objRouting = MakeMatrix(out string strData);
            File.WriteAllLines(strData + "MPS.txt", new[] { "N0USR:K2BBB;K4DDD;W9XYZ", "N0USR.1:N3CCC" });
            Assert.Equal("", objRouting.LoadMPS("PUBLIC"));
            Assert.Equal(new[] { "K2BBB", "N3CCC" }, objRouting.GetMPS("N0USR"));
            Assert.Equal(new[] { "K2BBB" }, objRouting.GetMPS("K2BBB"));
            Assert.Empty(objRouting.GetMPS("N0ONE"));
        }

        [Fact]
        public void AMissingOrUnloadableEngineIsReported()
        {
            string strData = TestFolder.Create("routing-data");
            string strProgram = TestFolder.Create("routing-program");
            RouteCalculation objRouting = NewRouting(strData, strProgram);
            Assert.Equal("The dvoa.dll propagation prediction engine is not installed in " + strProgram + "dvoa.dll",
                objRouting.MakePropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));

            foreach (string strFile in new[] { "NetworkParameters.dat", "Channels.txt", "AllChannels.dat" })
                File.WriteAllText(strData + strFile, "");
            File.WriteAllText(strProgram + "dvoa.dll", "not a library");
            Assert.Equal("Unable to load dvoa.dll from " + strProgram, objRouting.MakePropagationMatrix("W1AAA", "PUBLIC", "*HARANNNN"));
            Assert.False(objRouting.HavePropagationMatrix());
        }
    }
}
