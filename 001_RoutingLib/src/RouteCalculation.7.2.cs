using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using RMSDatabaseLib;

/*=========================================================================================
*  RouteCalculation.cs - Routing Calculation Library
*========================================================================================*/
namespace RoutingLib
{
	public partial class RouteCalculation
	{
		// Reset the RMS vector
		private void ResetRMSVector(string strSource, RMSnode[] RMSvector)
		{
			int i, intLength;

			intLength = RMSvector.Count();
			for (i = 0; i < intLength; i++)
			{
				RMSvector[i].m_intPreviousNode = -1;
				RMSvector[i].m_intBestHop = -1;
				RMSvector[i].m_Visited = false;
				RMSvector[i].m_dblStartDelay = 0.0;
				if (RMSvector[i].m_strCallsign == strSource)
					RMSvector[i].m_dblDelay = 0.0;
				else
					RMSvector[i].m_dblDelay = dblInfCost;
			}
		}


		// Find the best hops with source intSource and destination RMS vector[intDestIndex]
		private RouteHop BestHop(string strSource, string strDest,  double dblMinutesOffset,
			int intMessageSize, int intBaseHourOfDay, int intPathQualityReduction,
			int intMinPactorMode, bool blnFirstHop,
			List<BlockClass> lstPreviousPath = null,
			List<BlockClass> lstExcludeFirstHops = null,
			List<BlockClass> lstBusyFreq = null)
		{
			RouteHop objReturnHop = new RouteHop("");
			RouteHop objCurrentHop = new RouteHop("");

			objCurrentHop.m_strSource = strSource;
			objCurrentHop.m_strDest = strDest;

			// Special handling for co-located RMS
			if (IsCoLocatedRMS(strSource, strDest))
			{
				objCurrentHop.m_dblDelay = dblHopDelayCoLocated;
				objCurrentHop.m_dblTransmissionDelay = 0.1;
				objCurrentHop.m_dblStartDelay = 0.0;
				objCurrentHop.m_dblFreq = 1.0;
				objCurrentHop.m_intPathQuality = 100;
				objCurrentHop.m_intPathReliability = 100;
				objCurrentHop.m_intPactorMode = 0;
				return objCurrentHop;
			}

			// Get the hour of day if not specified
			if (intBaseHourOfDay < 0)
			{
				DateTime dtmCurrentTime = DateTime.UtcNow;
				dtmCurrentTime = dtmCurrentTime.AddMinutes(5.0);		// Compensate for any processing time (Should prevent inaccuracies at the end of an hour)
				intBaseHourOfDay = dtmCurrentTime.Hour;
			}

			string strPath, strPropagation;
			double dblDelay, dblTransmissionDelay;
			string[] values, FreqParam, HourParam;
			int intPathQuality, intPathReliability, intLinkQuality, intLinkReliability;
			int intPathQualityBound, intPathReliabilityBound;
			double dblFreq;
			int intPactorMode;
			int intLength;
			double dblAccessDelay;
			int intHour;
			double dblHopStart;
			int intMinute;
			double dblExcludeDelay;
			DateTime dt;

		// Initialize return value with negative values
		objReturnHop.m_strSource = strSource;
		objReturnHop.m_strDest = strDest;
		objReturnHop.m_dblFreq = 0.0;
		objReturnHop.m_dblStartDelay = 0.0;
		objReturnHop.m_dblDelay = dblInfCost;
		objReturnHop.m_dblTransmissionDelay = dblInfCost;
		objReturnHop.m_intPactorMode = 0;

		// Convert the hour to a number from 0-23
		intHour = intBaseHourOfDay + (int)(dblMinutesOffset/60.0);

		dt = DateTime.UtcNow;
		intMinute = dt.Minute;

		dblExcludeDelay = CheckExcludeItem(strDest, lstExcludeFirstHops);

		strPath = strSource + "/" + strDest;

		// Skip this path if the propagation table does not contain information for this path
		if (!m_dicPropagation.ContainsKey(strPath))
			return objReturnHop;

		// Parse the propagation string
		strPropagation = m_dicPropagation[strPath];

		// Check for minimum path quality required
		if (m_dicMinReqPath.ContainsKey(strPath))
		{
			PathQualityClass objPath = m_dicMinReqPath[strPath];
			intPathQualityBound = objPath.m_intMinPathQuality;
			intPathReliabilityBound = objPath.m_intMinPathReliability;
			objPath = null;
		}
		else
		{
			intPathQualityBound = intDefMinPathQuality;
			intPathReliabilityBound = intDefMinPathReliability;
		}

		// Lower the required path quality/reliability bound
		// for later routes to try to avoid No Route errors
		// Bound will never be lowered below the minimum bound for Auto Forwarding
		intPathQualityBound -= intPathQualityReduction;
		intPathReliabilityBound -= intPathQualityReduction;

		// Skip this path if there is no propagation anyway
		if (intPathQualityBound < intMinAutoPathQuality && intPathReliabilityBound < intMinAutoPathReliability)
			return objReturnHop;

		// Only bound the path quality by the minimum value for auto forwarding
		if (intPathQualityBound < intMinAutoPathQuality)
			intPathQualityBound = intMinAutoPathQuality;
		if (intPathReliabilityBound < intMinAutoPathReliability)
			intPathReliabilityBound = intMinAutoPathReliability;

		values = strPropagation.Split('@');
		intLength = values.Length;

		intPactorMode = 0;

		// Loop for each parameter in the form of "FREQ|MODE = =XX;XX|...|XX;XX"
		// where XX;XX corresponds to the hours of the day, 00..23
		// eg "=72;86|72;87|71;80|69;71|69;66|72;74|68;65|71;86|70;91|70;86|77;94|73;46|70;12|77;94|77;91|60;26|72;82|70;81|70;88|81;99|79;98|71;89|70;88|87;98"

		for (int i = 0; i < intLength; i++)
		{
			dblAccessDelay = dblExcludeDelay;

			strPropagation = values[i];
			FreqParam = strPropagation.Split('=');

			// FreqParam[0] = Frequency and mode    eg "14103000#4"
			// FreqParam[1] = Propagation table for the day
			string[] fSplit = FreqParam[0].Split('#');

			// This path will be skipped if the propagation table does not contain complete information
			if (fSplit.Length < 2)
				continue;

			// Get the frequency and the PACTOR level
			int intHz = System.Convert.ToInt32(fSplit[0]);
			dblFreq = ConvertStringToDouble(fSplit[0]) / 1000.0;

			intPactorMode = System.Convert.ToInt32(fSplit[1]);
			if (intPactorMode == 9)     // VARA
			{
				if (!FreqAllowMode(strSource, dblFreq, 9))
					continue;
			}
			else             // PACTOR
			{
				if (intPactorMode < intMinPactorMode)
					continue;
				if (intPactorMode > m_intMaxPactorMode)
					intPactorMode = m_intMaxPactorMode;
				int intMaxPossiblePactorMode = FreqPactorMode(strSource, dblFreq);
				if (intPactorMode > intMaxPossiblePactorMode)
					intPactorMode = intMaxPossiblePactorMode;
			}
			// Check for a busy frequency
			if (lstBusyFreq != null && lstBusyFreq.Count > 0)
			{
				foreach (BlockClass objBlock in lstBusyFreq)
				{
					double dblBusyFreq = ConvertStringToDouble(objBlock.m_strItem);
					if (dblFreq < dblBusyFreq - 2.0 || dblFreq > dblBusyFreq + 2.0)
						continue;
					if (objBlock.m_dblDelay > dblAccessDelay)
						dblAccessDelay = objBlock.m_dblDelay;

					break;
				}
			}

			if (dblAccessDelay >= dblInfCost)
				continue;

			// Parse the hour option string
			string[] HourlyParameters = FreqParam[1].Split('|');

			// Find the best delay over the delay hours
			dblHopStart = 0.0;

			for (int j = 0; j < m_intMaxDelayHours; j++)
			{
				int k = AddHour(intHour, j);
				if (!ForwardingAllowed(strSource, k))
					continue;

				// Get the path quality and reliability
				HourParam = HourlyParameters[k].Split(new char[] { ';' });
				intLinkQuality = System.Convert.ToInt32(HourParam[0]);
				intLinkReliability = System.Convert.ToInt32(HourParam[1]);

				// Only add HistoryAdjustment on first hop to avoid adding it
				// multiple times
				// Don't add a HistoryAdjustment for co-located RMS
				if (blnFirstHop)
					intLinkQuality += HistoryAdjustment(strDest);

				// Discard significantly poor paths
				// Check some worst-case values
				if (intLinkQuality >= intPathQualityBound && intLinkReliability >= intPathReliabilityBound)
				{
					// Calculate start time delay
					dblHopStart = (double) (j * 60);
					if (j > 0)
						dblHopStart -= intMinute;
					if (dblAccessDelay > dblHopStart)
						dblHopStart = dblAccessDelay;       // Don't transmit to this RMS on this path, until it is ready to listen

					// Increase the delay for starting later
					dblDelay = dblHopStart + dblCallOverhead;

					if (CanAutoForward(strSource))
						dblDelay += m_dblHopDelayAuto;
					else
						dblDelay += m_dblHopDelayManual;

					if (!blnFirstHop)
						dblDelay += RMSHopDelayExtra(strSource);

					dblDelay += PreviousRMSDelay(strDest, lstPreviousPath);

					// Increase the delay for the transmission time
					dblTransmissionDelay = TransmissionDelay(intMessageSize, intPactorMode, intLinkQuality);
					dblDelay += dblTransmissionDelay;

					// Make the system value all paths equally good
					// if they all have a quality or reliability above
					// a certain level, to prevent long paths being
					// preferred over short paths that have quality
					// or reliability only slightly below the level
					// that would cause a preference for the short path
					if (intLinkQuality < intPathQualityBound + 10)
						dblDelay += intPathQualityBound + 10 - intLinkQuality;
					if (intLinkReliability < intPathReliabilityBound + 10)
						dblDelay += intPathReliabilityBound + 10 - intLinkReliability;

					objCurrentHop.m_dblDelay = dblDelay;
					objCurrentHop.m_dblTransmissionDelay = dblTransmissionDelay;
					objCurrentHop.m_dblStartDelay = dblMinutesOffset + dblHopStart;
					objCurrentHop.m_dblFreq = dblFreq;
					objCurrentHop.m_intPathQuality = intLinkQuality;
					objCurrentHop.m_intPathReliability = intLinkReliability;
					objCurrentHop.m_intPactorMode = intPactorMode;

					if (CompareHops(objCurrentHop, objReturnHop, intPathQualityBound, intPathReliabilityBound))
					{
						// Copy current hop to the return value
						objReturnHop.m_strSource = objCurrentHop.m_strSource;
						objReturnHop.m_strDest = objCurrentHop.m_strDest;
						objReturnHop.m_dblDelay = objCurrentHop.m_dblDelay;
						objReturnHop.m_dblTransmissionDelay = objCurrentHop.m_dblTransmissionDelay;
						objReturnHop.m_dblStartDelay = objCurrentHop.m_dblStartDelay;
						objReturnHop.m_dblFreq = objCurrentHop.m_dblFreq;
						objReturnHop.m_intPathQuality = objCurrentHop.m_intPathQuality;
						objReturnHop.m_intPathReliability = objCurrentHop.m_intPathReliability;
						objReturnHop.m_intPactorMode = objCurrentHop.m_intPactorMode;
					}
				}
			}
		}

		if (objReturnHop.m_dblDelay > dblInfCost)
			objReturnHop.m_dblDelay = dblInfCost;

		return objReturnHop;
	}

		private bool CompareHops(RouteHop objHop1, RouteHop objHop2, int intMinPathQuality = -1, int intMinPathReliability = -1)
		{
			int intConnectionQuality = 40;

			int intMinimumPathReliability = 40;		// Limit for determining RF availability

			if (objHop1 == null)
				return false;

			if (objHop2 == null)		// Hop 2 isn't previously determined, just use hop 1
				return true;

			if (intMinPathQuality < 0)
				intMinPathQuality = intConnectionQuality;		// Limit for connectivity - default = 40
			if (intMinPathReliability < 0)
				intMinPathReliability = intMinimumPathReliability;			// Limit for RF availability - default = 40

			if (objHop1.m_dblDelay <= objHop2.m_dblDelay && objHop1.m_intPathQuality >= objHop2.m_intPathQuality)     // For the same source
				return true;

			if (objHop2.m_dblDelay <= objHop1.m_dblDelay && objHop2.m_intPathQuality >= objHop1.m_intPathQuality)     // For the same source
				return false;

			// Both hops meet minimum quality
			if (objHop1.m_intPathQuality >= intMinPathQuality && objHop2.m_intPathQuality >= intMinPathQuality)
			{
				if (objHop1.m_dblDelay < objHop2.m_dblDelay)
					return true;
				else
					return false;
			}

			if (objHop1.m_intPathQuality >= objHop2.m_intPathQuality)
				return true;

			return false;
		}

		// Limit the hop when RMS contains configured number of successive failures
		public static double CheckExcludeItem(string strRMS, List<BlockClass> lstExcludeItems)
		{
			if (lstExcludeItems == null)
				return 0.0;

			foreach (BlockClass objBlock in lstExcludeItems)
				if (objBlock.m_strItem == strRMS)
					return objBlock.m_dblDelay;

			return 0.0;
		}

		// Get an access delay when the RMS is on a temporarily unavailable path
		double PreviousRMSDelay(string strRMS, List<BlockClass> lstPreviousPath)
		{
			if (lstPreviousPath == null)
				return 0.0;

			foreach (BlockClass objBlock in lstPreviousPath)
			{
				if (objBlock.m_strItem != strRMS)
					continue;
				if (objBlock.m_enmReason != BlockReason.PreviousHop)
					continue;
				if (blnAllowBacktrack && objBlock.m_intFailureCount < 2)
					return m_dblHopDelayPreviousPath;
				else
					return dblInfCost;
			}

			return 0.0;
		}

		// Find out whether an item of equipment has been blocked
		BlockClass BlockedRMS(string strCallsign, List<BlockClass> lstBlockRMS, BlockReason enmReason = BlockReason.Any)
		{
			BlockClass objReturnBlock = null;

			if (lstBlockRMS == null)
				return null;

			foreach (BlockClass objBlock in lstBlockRMS)
				if (objBlock.m_strItem == strCallsign)
					if (objBlock.m_enmReason == enmReason || enmReason == BlockReason.Any)
					{
						objReturnBlock = objBlock;
						break;
					}

			return objReturnBlock;
		}

		// Calculate transmission time of 1 message
		private double TransmissionDelay(int intMessageSize, int intPactorLevel, int intPathQuality)
		{
			double dblTransmissionTime;
			double dblTransmissionSpeed;

			if (intPactorLevel == 9)        // VARA
				dblTransmissionSpeed = m_dblVaraSpeedFactor * dblPactorSpeed[4];
			else    // PACTOR
				dblTransmissionSpeed = dblPactorSpeed[intPactorLevel];

			// Decrease transmission speed on low quality paths
			if (intPathQuality < 50)
			{
				double dblSpeedDerating = 1.0 - 0.027 * (50 - intPathQuality);
				if (dblSpeedDerating < 0.2)
					dblSpeedDerating = 0.2;
				dblTransmissionSpeed *= dblSpeedDerating;
			}

			dblTransmissionTime = 0.1 + intMessageSize / dblTransmissionSpeed;

			return dblTransmissionTime;
		}

		// Get the minimum path required in a specified path
		private PathQualityClass MinHopPath(string strSource, string strDest)
		{
			PathQualityClass objRet;
			string strPath = strSource + "/" + strDest;
			if (m_dicMinReqPath.ContainsKey(strPath))
				objRet = m_dicMinReqPath[strPath];
			else
			{
				objRet = new PathQualityClass();
				objRet.m_intMinPathQuality = intDefMinPathQuality;
				objRet.m_intMinPathReliability = intDefMinPathReliability;
			}
			return objRet;
		}

		// Get configured propagation quality
		public PathQualityClass GetPropagationQuality(string strSource, string strDestinaton, int intFreqHz, int intHour = -1)
		{
			try
			{
				if (intHour < 0)
				{
					DateTime dt = DateTime.UtcNow;
					intHour = dt.Hour;
				}

				// Look up the path
				string strPath = strSource + "/" + strDestinaton;
				if (!m_dicPropagation.ContainsKey(strPath))
					return null;

				// Look up the frequency
				string strPropagation = m_dicPropagation[strPath];
				string[] FreqHzParam = strPropagation.Split('@');
				int intLength = FreqHzParam.Length;
				for (int i = 0; i < intLength; i++)
				{
					string[] FreqParam = FreqHzParam[i].Split('=');
					string[] fSplit = FreqParam[0].Split('#');

					// This path will be skipped if the propagation table does not contain complete information
					if (fSplit.Length < 2)
						continue;

					int intHz = System.Convert.ToInt32(fSplit[0]);

					// Check the frequency
					if (intHz == intFreqHz)
					{
						string[] HourlyParameters = FreqParam[1].Split('|');

						// This path will be skipped if the propagation table does not contain 24 values (one for each hour)
						if (HourlyParameters.Length != 24)
							return null;

						string[] HourParam = HourlyParameters[intHour].Split(new char[] { ';' });
						if (HourParam.Length != 2)
							return null;

						PathQualityClass objPath = new PathQualityClass();
						objPath.m_intMinPathQuality = System.Convert.ToInt32(HourParam[0]);
						objPath.m_intMinPathReliability = System.Convert.ToInt32(HourParam[1]);
						return objPath;
					}
				}
			}
			catch { }
			return null;
		}

		// Load propagation information, network information, etc
		// This function assumes:
		//	1. Reporting channels have already been loaded
		//	2. Any necessary blocking has already been loaded
		public string LoadPropagationMatrix(string strSiteCallsign, string strServiceCodes, string strSiteOptions)
		{
			if (m_blnMakingPropagationMatrix)
				return "The propagation matrix cannot be loaded, because it is currently being created";

			if (m_blnMakingPropagationFiles)
				return "The propagation matrix cannot be loaded, because the network files are currently being created";

			string strRet;
			string strText, strLine;
			string strStep = "Starting";

			try
			{
				// Load RMS forwarding information
				strStep = "LoadNetworkParameters";
				strRet = LoadRMSForwarding();

				// Load network information from database
				strStep = "LoadNetworkParameters";
				strRet = LoadNetworkParameters(strSiteCallsign, strSiteOptions, strServiceCodes);
				if (strRet != "")
					return strRet;

				strStep = "LoadProgramVersions";
				strRet = LoadProgramVersions(strSiteCallsign, strSiteOptions, strServiceCodes);
				if (strRet != "")
					return strRet;

				strStep = "LoadAllChannels";
				strRet = LoadAllChannels(strServiceCodes);
				if (strRet != "")
					return strRet;

				strStep = "LoadRMStoCMS";
				strRet = LoadRMStoCMS();

				// Open text file
				strStep = "Read PropagationMatrix.dat";
				string strFile = "PropagationMatrix.dat";
				try
				{
					if (!System.IO.File.Exists(m_strDataDirectory + strFile))
						return "Unable to open " + m_strDataDirectory + strFile;
					strText = System.IO.File.ReadAllText(m_strDataDirectory + strFile);
				}
				catch
				{
					return "Unable to open " + m_strDataDirectory + strFile;
				}

				strStep = "Parse PropagationMatrix.dat 1";

				// Parse text file
				System.IO.StringReader strData = new System.IO.StringReader(strText);
				string[] values, seperator;
				int intLength = 0;
				string strPropagation;
				string strRelay;

				m_dicPropagation.Clear();
				m_dicRMS.Clear();
				m_dicMinReqPath = new Dictionary<string, PathQualityClass>();

				while (true)
				{
					strStep = "Parse PropagationMatrix.dat 2";
					strLine = strData.ReadLine();

					if (strLine == null)
						break;

					if (strLine == "")
						continue;

					if (strLine[0] == '!')
						continue;

					if (strLine[0] == '\'')
						continue;

					PathQualityClass objMinReqPath = new PathQualityClass();

					// Extract text after delimiter..

					values = strLine.Split(new char[] { ':' });
					if (values.Length < 2)
						continue;

					seperator = values[0].Split('!');
					if (seperator.Length < 1)
						continue;
					string strPath = seperator[0];
					if (seperator.Count() >= 2)
					{
						strStep = "Parse PropagationMatrix.dat 3";

						strRelay = seperator[1];

						if (seperator.Count() >= 3)
						{
							// We have a minimum path quality !
							string[] FromTo = strPath.Split('/');
							string strSource = FromTo[0];
							string strDest = FromTo[1];

							string[] strMPQ = seperator[2].Split(';');
							objMinReqPath.m_intMinPathQuality = System.Convert.ToInt32(strMPQ[0]);
							objMinReqPath.m_intMinPathReliability = System.Convert.ToInt32(strMPQ[1]);
						}
						else
						{
							objMinReqPath.m_intMinPathQuality = intDefMinPathQuality;
							objMinReqPath.m_intMinPathReliability = intDefMinPathReliability;
						}
					}
					else
						strRelay = strDefaultRelayFlags.Substring(1);

					strStep = "Parse PropagationMatrix.dat 4";

					// Store propagation data
					seperator = values[1].Split('@');
					intLength = System.Convert.ToInt32(seperator[0]);
					strPropagation = values[1].Substring(seperator[0].Length + 1);
					if (!m_dicPropagation.ContainsKey(strPath))
						m_dicPropagation.Add(strPath, strPropagation);
					if (!m_dicMinReqPath.ContainsKey(strPath))
						m_dicMinReqPath.Add(strPath, objMinReqPath);

					strStep = "Parse PropagationMatrix.dat 5";

					// Store the relay information
					values = strPath.Split('/');
					if (values.Length >= 2)
					{
						string strSource = values[0];
						string strDest = values[1];
						if (!m_dicRMS.ContainsKey(strSource))
							m_dicRMS.Add(strSource, "");
						if (m_dicRMS.ContainsKey(strDest))
							m_dicRMS[strDest] = strRelay;
						else
							m_dicRMS.Add(strDest, strRelay);

						// Save channel frequencies for this RMS
						if (strSource == strSiteCallsign)
							AddRMSChannel(strDest, strPropagation);
					}
				}

				strStep = "LoadMPS";
				strRet = LoadMPS(strServiceCodes);

				strStep = "Finished";

				return "";
			}
			catch (Exception objException)
			{
				return "LoadPropagationMatrix exception: (" + strStep + ") " + objException.Message;
			}

		}

		// Add the channels for one callsign from a section of the propagation matrix file
		private void AddRMSChannel(string strCallsign, string strChannelInfo)
		{
			ChannelDescriptor objChan;
			string[] propSplit = strChannelInfo.Split(new char[] { '@' });
			string[] FreqParam, fSplit, HourParam;

			int intLength = propSplit.Length;
			double dblFreq;

			SortedDictionary<double, ChannelDescriptor> dicFreq = new SortedDictionary<double, ChannelDescriptor>();

			// Loop for each parameter in the form of "FREQ|MODE = =XX;XX|...|XX;XX"
			// where XX;XX corresponds to the hours of the day, 00..23
			for (int i = 0; i < intLength; i++)
			{
				objChan = new ChannelDescriptor();
				objChan.m_strCallsign = strCallsign;

				FreqParam = propSplit[i].Split('=');

				// FreqParam[0] = Frequency and mode    eg "14103000#4"
				fSplit = FreqParam[0].Split('#');

				// Get the frequency
				dblFreq = ConvertStringToDouble(fSplit[0]) / 1000.0;

				objChan.m_strFrequency = dblFreq.ToString("0.000");

				objChan.m_intPactorMode = System.Convert.ToInt32(fSplit[1]);

				string[] HourlyParameters = FreqParam[1].Split('|');

				// Get the path quality and reliability for each hour
				for (int j = 0; j < 24; j++)
				{
					HourParam = HourlyParameters[j].Split(new char[] { ';' });
					objChan.m_intPathQuality[j] = System.Convert.ToInt32(HourParam[0]);
					objChan.m_intPathReliability[j] = System.Convert.ToInt32(HourParam[1]);
				}

				if (!dicFreq.ContainsKey(dblFreq))
					dicFreq.Add(dblFreq, objChan);
			}

			if (!m_dicRMSChannels.ContainsKey(strCallsign))
				m_dicRMSChannels.Add(strCallsign, dicFreq);
		}

		// Get the reporting channels
		public SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>> GetRMSChannels()
		{
			return m_dicRMSChannels;
		}

		// Load RMStoCMS configuration
		private string LoadRMStoCMS()
		{
			string strText; 
			string strFile = m_strDataDirectory + "RMStoCMSpropagation.dat";
			try
			{
				if (!System.IO.File.Exists(strFile))
					return "Unable to open " + strFile;
				strText = System.IO.File.ReadAllText(strFile);
			}
			catch
			{
				return "Unable to open " + strFile;
			}

			// Parse text file
			System.IO.StringReader strData = new System.IO.StringReader(strText);

			m_dicRMStoCMS.Clear();

			while (true)
			{
				string strLine = strData.ReadLine();

				if (strLine == null)
					break;

				if (strLine == "")
					continue;

				if (strLine[0] == '!')
					continue;

				if (strLine[0] == '\'')
					continue;

				// Extract text after delimiter..

				string[] values = strLine.Split(new char[] { ':' });
				string[] seperator = values[0].Split('!');
				string strPath = seperator[0];

				string[] strFromTo = strPath.Split('/');

				string strRelayFlags = seperator[1];
				if (strRelayFlags.Length >= 4)
					if (strRelayFlags[3] != 'N')		// Not configured for CMS forwarding
						if (!NoCMSForwarding(strFromTo[0]))		// CMS forwarding permission flag
						{
							// Only use configured gateways
							if (!m_dicRMStoCMS.ContainsKey(strPath))
								m_dicRMStoCMS.Add(strPath, values[1].Substring(2));
							seperator = strPath.Split('/');
							if (seperator.Count() == 2)
								AddRMSChannel(seperator[1], values[1].Substring(2));
						}
			}
			return "";
		}

		// Calculate the time offset from now for an upcoming hour
		int AddHour(int intHourOfDay, int intAddHours)
		{
			return (intHourOfDay + intAddHours) % 24;
		}

		public bool VerifyRMSCallsign(string strCallsign)
		{
			if (strCallsign == strMasterRMS || strCallsign == strHybridRMS || strCallsign == strCmsRMS)
				return true;

			return m_dicRMS.ContainsKey(strCallsign);
		}

		public bool CanAutoForward(string strCallsign)
		{
			bool blnAutoForward = true;
			if (m_dicRMS.ContainsKey(strCallsign))
			{
				// Get relay forwarding flags
				string strRelay = m_dicRMS[strCallsign];

				if (strRelay.Length >= 2)
					if (strRelay[1] == 'A')
						blnAutoForward = true;
					else
						blnAutoForward = false;
			}
			return blnAutoForward;
		}

		// Calculate the extra delay in minutes for each hop - adds 4 days for a radio only endpoint
		public double RMSHopDelayExtra(string strCallsign)
		{
			double dblDelay = 0.0;
			if (m_dicRoutingParam.ContainsKey(strCallsign))
			{
				// Calculate the delay in minutes, adjusted for an inactive system
				dblDelay = m_dicRoutingParam[strCallsign].m_dblHopDelay;
				dblDelay += m_dicRoutingParam[strCallsign].m_dblSysHopDelay;
				if (m_dicRoutingParam[strCallsign].m_blnRadioOnlyEndpoint)
				{
					dblDelay += 5760.0;		// Extra 4 days (60*24*4)
				}
			}
			return dblDelay;
		}

		public bool RadioOnlyEndpoint(string strCallsign)
		{
			if (!m_dicRoutingParam.ContainsKey(strCallsign))
				return false;
			return m_dicRoutingParam[strCallsign].m_blnRadioOnlyEndpoint;
		}

		public bool NoCMSForwarding(string strCallsign)
		{
			if (!m_dicRoutingParam.ContainsKey(strCallsign))
				return false;
			return m_dicRoutingParam[strCallsign].m_blnNoCMSForwarding;
		}

		public bool CanAutoForwardToCMS(string strCallsign)
		{
			bool blnAutoForward = true;
			if (m_dicRMS.ContainsKey(strCallsign))
			{
				// Get relay forwarding flags
				string strRelay = m_dicRMS[strCallsign];

				if (strRelay.Length >= 4)
				{
					blnAutoForward = false;
					if (strRelay[1] == 'A' && !NoCMSForwarding(strCallsign))
						blnAutoForward = true;
				}
			}
			return blnAutoForward;
		}

		private bool HybridWithInternet(string strCallsign)
		{
			bool blnReturn = false;
			if (m_dicRMS.ContainsKey(strCallsign))
			{
				// Get relay forwarding flags
				string strRelay = m_dicRMS[strCallsign];
				if (strRelay.Length >= 2)
				{
					// Automatic relays are those that may forward automatically,
					// everything happens automatically except when a station's
					// operator rejects a proposal to receive an email.
					if ((strRelay[0] == 'H' || strRelay[0] == 'R') && (strRelay[1] == 'A' || strRelay[1] == 'M'))
					{
						blnReturn = true;
					}
				}
				else
					blnReturn = false;
			}

			return blnReturn;
		}

		// Summarize a path for presentation on a map.
		// This function takes a path in the form of a single linked list and returns
		// a single hop with summarized information.
		private RouteHop SummarizePath(List<RMSnode> lstPath)
		{
			if (lstPath == null)
				return null;

			int intPathCount = lstPath.Count();
			if (intPathCount < 2)
				return null;

			RouteHop objReturn = new RouteHop("");
			RMSnode nodePrevious = lstPath[1];
			objReturn.m_strSource = lstPath[0].m_strCallsign;
			objReturn.m_dblStartDelay = nodePrevious.m_dblStartDelay;
			objReturn.m_dblTransmissionDelay = nodePrevious.m_dblTransmissionDelay;
			objReturn.m_dblDelay = nodePrevious.m_dblDelay;
			objReturn.m_intPactorMode = nodePrevious.m_intPactorMode;
			objReturn.m_intPathQuality = nodePrevious.m_intPathQuality;
			objReturn.m_intPathReliability = nodePrevious.m_intPathReliability;

			for (int i = 2; i < intPathCount; i++)
			{
				nodePrevious = lstPath[i];
				objReturn.m_dblStartDelay = nodePrevious.m_dblStartDelay;
				objReturn.m_dblDelay = nodePrevious.m_dblDelay;
				objReturn.m_dblTransmissionDelay += nodePrevious.m_dblTransmissionDelay;
				if (nodePrevious.m_intPactorMode < objReturn.m_intPactorMode)
					objReturn.m_intPactorMode = nodePrevious.m_intPactorMode;
				if (nodePrevious.m_intPathQuality < objReturn.m_intPathQuality)
					objReturn.m_intPathQuality = nodePrevious.m_intPathQuality;
				if (nodePrevious.m_intPathReliability < objReturn.m_intPathReliability)
					objReturn.m_intPathReliability = nodePrevious.m_intPathReliability;
			}

			nodePrevious = lstPath[intPathCount - 1];
			objReturn.m_strDest = nodePrevious.m_strCallsign;

			return objReturn;
		}

		// Tell whether an RMS is a master
		private bool IsMasterRMS(string strCallsign)
		{
			return m_dicMasterRMS.ContainsKey(strCallsign);
		}

		// Tell whether an RMS is a hybrid
		private bool IsHybridRMS(string strCallsign)
		{
			bool blnReturn = false;
			if (m_dicRMS.ContainsKey(strCallsign))
			{
				// Get relay forwarding flags
				string strRelay = m_dicRMS[strCallsign];
				if (strRelay.Length >= 2)
				{
					// Automatic relays are those that may forward automatically,
					// everything happens automatically except when a station's
					// operator rejects a proposal to receive an email
					if (strRelay[1] == 'A' || strRelay[1] == 'M')
					{
						blnReturn = true;
					}
				}
			}
			return blnReturn;
		}

		// Tell whether an RMS may forward at the moment
		// If user didn't provide a forwarding schedule, 
		// the data in the propagation report can be omitted
		// and return true (forwarding MAY always be allowed)
		public bool ForwardingAllowed(string strCallsign, int intHour = -1)
		{
			if (!m_dicForwardingHours.ContainsKey(strCallsign))
				return true;

			if (intHour < 0)
				intHour = DateTime.UtcNow.Hour;

			if (intHour > 23)
				return true;

			string strHourlyForwarding = m_dicForwardingHours[strCallsign];
			if (strHourlyForwarding[intHour] == '1')
				return true;
			else
				return false;
		}

		// Tell whether two RMS are co-located
		// and are considered to be affected by the same RF conditions
		public bool IsCoLocatedRMS(string strSource, string strDestination)
		{
			if (m_dicCoLocatedRMS.ContainsKey(strSource))
			{
				List<string> lstCo = m_dicCoLocatedRMS[strSource];
				if (lstCo.Contains(strDestination))
					return true;
			}
			return false;
		}

		public string UnpackBootstrapFiles(string strXmlNetParam, string strXmlStationParam)
		{
			try
			{
				XMLlib.XMLclass objXML = new XMLlib.XMLclass();
				string strRet;
				string strStationCallsign, strGridSquare, strXml;

				XMLlib.XMLelement objNetHead = null;
				try
				{
					objNetHead = objXML.Parse(strXmlNetParam, true);
				}
				catch (Exception objException)
				{
					strXml = objXML.GetDebugInfo();
					return "Exception parsing XML string: " + objException.Message + "; xml = " + strXml;
				}

				if (objNetHead == null)
					return "Error parsing network parameters XML file";

				XMLlib.XMLelement objStationHead = null;
				try
				{
					objStationHead = objXML.Parse(strXmlStationParam, true);
				}
				catch (Exception objException)
				{
					strXml = objXML.GetDebugInfo();
					return "Exception parsing station parameters XML: " + objException.Message + "; xml = " + strXml;
				}

				if (objStationHead == null)
					return "Error parsing station parameters XML file";

				// Throw away the output of this function
				string strDump = "";
				bool blnFromMasterServer;

				m_blnMakingPropagationFiles = true;

				XMLlib.XMLelement objMisc = null;
				try
				{
					objMisc = objStationHead.Find("misc");
				} 
				catch (Exception objException)
				{
					m_blnMakingPropagationFiles = false;
					return "Exception parsing misc parameters in XML file: " + objException.Message;
				}

				if (objMisc == null)
				{
					m_blnMakingPropagationFiles = false;
					return "Cannot find misc info in station XML file";
				}
				try
				{
					strStationCallsign = objMisc.ValueOf("callsign", "");
					strGridSquare = objMisc.ValueOf("grid_square", "");
				} catch (Exception objException)
				{
					m_blnMakingPropagationFiles = false;
					return "Exception finding callsign or grid square in XML file: " + objException.Message;
				}

				strRet = UnpackNetMisc(objNetHead, ref strDump);
				if (strRet != "")
				{
					m_blnMakingPropagationFiles = false;
					return strRet;
				}

				strRet = UnpackBootstrapChannels(objNetHead, objStationHead, strStationCallsign);
				if (strRet != "")
				{
					m_blnMakingPropagationFiles = false;
					return strRet;
				}

				strRet = UnpackBootstrapNetParameters(objNetHead, objStationHead, strStationCallsign);
				if (strRet != "")
				{
					m_blnMakingPropagationFiles = false;
					return strRet;
				}

				strRet = UnpackBootstrapProgramVersions(objNetHead, objStationHead, strStationCallsign);
				if (strRet != "")
				{
					m_blnMakingPropagationFiles = false;
					return strRet;
				}

				blnFromMasterServer = false;
				strRet = UnpackNetMPS(objNetHead, ref blnFromMasterServer);
				if (strRet != "")
				{
					m_blnMakingPropagationFiles = false;
					return strRet;
				}
				m_blnMakingPropagationFiles = false;

				return "";
			}
			catch (Exception objException)
			{
				m_blnMakingPropagationFiles = false;
				return "Exception in UnpackBootstrapFiles: " + objException.Message;
			}
		}

		private string UnpackBootstrapChannels(XMLlib.XMLelement objNetHead, XMLlib.XMLelement objStationHead, string strStationCallsign)
		{
			XMLlib.XMLelement objChans, objTrimode;

			// Choke if the net parameters don't have the expect data elements
			objChans = objNetHead.Find("rms_channels");
			if (objChans == null)
				return "";

			// Get the local station's configured transport channels
			objTrimode = objStationHead.Find("trimode");
			if (objTrimode == null)
				return "The XML file does not have a section for Trimode";

			// Read all the lines
			System.Text.StringBuilder sbdChan = new System.Text.StringBuilder();

			UnpackBootstrapTrimodeChannels(sbdChan, objTrimode, "pactor_channels", strStationCallsign);
			UnpackBootstrapTrimodeChannels(sbdChan, objTrimode, "winmor_channels", strStationCallsign);
			UnpackBootstrapTrimodeChannels(sbdChan, objTrimode, "rp_channels", strStationCallsign);
			string[] values;
			foreach (XMLlib.XMLelement objItem in objChans.Elements(""))
			{
				string strVal = objItem.ValueOf("", "");
				values = strVal.Split(new char[] { '|' });
				if (values.Count() >= 6)
					if (values[0] != strStationCallsign)
					sbdChan.AppendLine(strVal);
			}
			string strSavePath = m_strDataDirectory + "Channels.txt";
			try
			{
				if (System.IO.File.Exists(strSavePath))
					System.IO.File.Delete(strSavePath);
				System.IO.File.WriteAllText(strSavePath, sbdChan.ToString());
			}
			catch
			{
				return "Unable to create " + strSavePath;
			}

			// Create AllChannels
			string strCopyPath = m_strDataDirectory + "AllChannels.dat";
			try
			{ 
				System.IO.File.Copy(strSavePath, strCopyPath, true);
			}
			catch
			{ 
				return "Unable to copy " + strSavePath + " to " + strCopyPath;
			}

			return "";
		}

		// Unpack channels of a particular type
		// strChannelType is "pactor_channels", "winmor_channels" or "rp_channels"
		private void UnpackBootstrapTrimodeChannels(System.Text.StringBuilder sbdChan, XMLlib.XMLelement objTrimode, string strChannelType, string strStationCallsign)
		{
			string strLine, strCallsign, strGridSquare, strFreq, strMode, strHours, strServiceCode;
			XMLlib.XMLelement objTrimodeChans;

			// Choke if the net parameters don't have the expect data elements
			objTrimodeChans = objTrimode.Find(strChannelType);
			if (objTrimodeChans == null)
				return;

			// Loop for channel elements
			foreach (XMLlib.XMLelement objItem in objTrimodeChans.Elements(""))
			{
				strCallsign = objItem.ValueOf("callsign", "");
				strGridSquare = objItem.ValueOf("grid_square", "");
				strFreq = objItem.ValueOf("frequency", "");
				strMode = objItem.ValueOf("mode", "");
				strHours = objItem.ValueOf("hours", "");
				strServiceCode = objItem.ValueOf("service_code", "");

				strLine = strCallsign + "|" + strGridSquare + "|" + strFreq + "|" + strMode + "|" + strHours + "|" + strServiceCode;
				sbdChan.AppendLine(strLine);
			}
		}

		public string UnpackBootstrapNetParameters(XMLlib.XMLelement objNetHead, XMLlib.XMLelement objStationHead, string strStationCallsign)
		{
			XMLlib.XMLelement objNetParams, objStationParams;
			// Choke if the net parameters don't have the expect data elements
			objNetParams = objNetHead.Find("registered_parameters");
			if (objNetParams == null)
				return "";

			// Choke if the net parameters don't have the expect data elements
			objStationParams = objStationHead.Find("network_parameters");
			if (objStationParams == null)
				return "";

			// Read all the lines
			System.Text.StringBuilder sbdChan = new System.Text.StringBuilder();

			UnpackStationBootstrapNetParameters(sbdChan, objStationParams, strStationCallsign);

			string[] values;
			foreach (XMLlib.XMLelement objItem in objNetParams.Elements(""))
			{
				string strVal = objItem.ValueOf("", "");
				values = strVal.Split(new char[] { '$' });
				if (values.Count() >= 3)
					if (values[0] != strStationCallsign && values[1] != "RMSRelayVersion")
						sbdChan.AppendLine(strVal);
			}
			string strSavePath = m_strDataDirectory + "NetworkParameters.dat";
			try
			{
				if (System.IO.File.Exists(strSavePath))
					System.IO.File.Delete(strSavePath);
				System.IO.File.WriteAllText(strSavePath, sbdChan.ToString());
			}
			catch
			{
				return "Unable to create " + strSavePath;
			}

			return "";
		}
	}
}
