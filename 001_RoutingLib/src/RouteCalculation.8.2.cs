using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using RMSDatabaseLib;
using XMLlib;


namespace RoutingLib
{
    public partial class RouteCalculation
    {
		// Unpack the bootstrap Station net parameters
		//$NoDoc$
		private void UnpackStationBootstrapNetParameters(StringBuilder sbdParam, XMLelement objStationParamList, string strStationCallsign)
		{
			
			// Hop delay
			string strHopDelay;
			strHopDelay = objStationParamList.ValueOf("hopdelay", "");
			if (strHopDelay != "")
				sbdParam.AppendLine(strStationCallsign + "$HopDelay$" + strHopDelay);
			
			// Allowed frequency bands
			string strAllowFreq;
			strAllowFreq = objStationParamList.ValueOf("allowed_frequencies", "");
			if (strAllowFreq != "")
				sbdParam.AppendLine(strStationCallsign + "$AllowFreq$" + strAllowFreq);
			
			// Excluded frequency bands
			string strExFreq;
			strExFreq = objStationParamList.ValueOf("excluded_frequencies", "");
			if (strExFreq != "")
				sbdParam.AppendLine(strStationCallsign + "$ExFreq$" + strExFreq);
			
			// Packet Level 3 frequency bands
			string strP3Freq;
			strP3Freq = objStationParamList.ValueOf("p3_frequencies", "");
			if (strP3Freq != "")
				sbdParam.AppendLine(strStationCallsign + "$P3Freq$" + strP3Freq);
			
			// Excluded RMS parameters
			string strExRMS;
			strExRMS = objStationParamList.ValueOf("excluded_rms", "");
			if (strExRMS != "")
				sbdParam.AppendLine(strStationCallsign + "$ExRMS$" + strExRMS);
			
			// Min required path
			string strMinReqPath;
			strMinReqPath = objStationParamList.ValueOf("min_required_path", "");
			if (strMinReqPath != "")
				sbdParam.AppendLine(strStationCallsign + "$MinReqPath$" + strMinReqPath);
			
			// Propagation override
			string strPropOverride;
			strPropOverride = objStationParamList.ValueOf("propagation_override", "");
			if (strPropOverride != "")
				sbdParam.AppendLine(strStationCallsign + "$PropOverride$" + strPropOverride);
			
			// Hours this RMS is allowed to forward forward mail
			string strForwardingHours;
			strForwardingHours = objStationParamList.ValueOf("forwarding_hours", "");
			if (strForwardingHours != "")
				sbdParam.AppendLine(strStationCallsign + "$ForwardingHours$" + strForwardingHours);
			
			// Co-located stations
			string strColocatedRms;
			strColocatedRms = objStationParamList.ValueOf("colocated_rms", "");
			if (strColocatedRms != "")
				sbdParam.AppendLine(strStationCallsign + "$CoLocatedRMS$" + strColocatedRms);
		
		}
		
		// Save the RMS Relay Version in ProgramVersions.dat file
		// Note: This is ONLY used for bootstrapping to write the program version to
		// the Winlink server. The netsetup.rmspref file is never read or written by an
		// instance of RMS Trimode, just kept to insure that an RMS Relay gets its own
		// version numbers up in the system.
		public string UnpackBootstrapProgramVersions(XMLelement objNetHead, XMLelement objStationHead, string strStationCallsign)
		{
			// Find <ProgramVersions>
			XMLelement objProgramVersions;
			objProgramVersions = objNetHead.Find("program_versions");
			if (objProgramVersions == null)
				return "";
				
			// Find version in Misc
			XMLelement objMisc;
			objMisc = objStationHead.Find("misc");
			if (objMisc == null)
				return "";
				
			string strRMSRelayVersion;
			string strProgramOptions;
			string strServiceCodes;
			string strGridSquare;
			
			strRMSRelayVersion = objMisc.ValueOf("rms_relay_version", "");
			strProgramOptions = objMisc.ValueOf("rms_relay_options", "");
			strServiceCodes = objMisc.ValueOf("service_codes", "");
			strGridSquare = objMisc.ValueOf("grid_square", "");
			
			if ((strRMSRelayVersion == "") || (strProgramOptions == ""))    // Note: backwards compatibility when options added.
				return "";
					
			// For network matrix calculation, we need all the program version numbers
			// so construct a new list in a StringBuilder 
			StringBuilder sbdProgVer = new StringBuilder();
				
			// This node's version
			string strRelayVersion;
			strRelayVersion = FormatStandardDate(DateTime.UtcNow) + ";" + strRMSRelayVersion + ";" + strProgramOptions  + ";" + strServiceCodes  + ";" + strGridSquare;
			sbdProgVer.AppendLine(strStationCallsign + "$RMSRelayVersion$" + strRelayVersion);
				
				// Other nodes
				foreach (XMLelement xmlProgramVersion in objProgramVersions.Elements())
				{
					string strParam;
					strParam = xmlProgramVersion.ValueOf("","");
					string[] strParams;
					strParams = strParam.Split('$');
				
					// Must have valid verion string and not our node
					if ((strParams.Count() >= 3) && (strParams[0] != strStationCallsign))
						sbdProgVer.AppendLine(strParam);
				}
				
				// Save it
				string sPath;
				sPath = m_strDataDirectory + "ProgramVersions.dat";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdProgVer.ToString());
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
			
			return "";
		}
		
		
		
		
		
		// Unpack the netsetup file
		public string UnpackNetParameters(string strXML, ref string strHasGatewayAccess, ref bool blnBuildPropagationMatrix, 
			ref bool blnUpdatedChannels, ref bool blnUpdatedNetParameters, ref bool blnUpdatedProgramVersions, ref bool blnUpdatedMPS)
		{
			MatrixLog("Starting UnpackNetParameters");
			
			strHasGatewayAccess = "False";
			blnBuildPropagationMatrix = false;
			string strRet;
			
			// Create a new empty XML document
			XMLclass objXML = new XMLclass();
			XMLelement objHead;
			
			// Parse the XML file
			objHead = objXML.Parse(strXML, true);		// Compress XML file
			if (objHead == null)
			{
				MatrixLog("Error parsing XML file");
				return "Error parsing XML file";
			}
			
				
			// Prevent net propagation matrix mismatches until updates are done
			m_blnMakingPropagationFiles = true;
			
			MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
			
			strRet = UnpackNetMisc(objHead, ref strHasGatewayAccess);
			if (strRet != "")
			{
				MatrixLog("Error unpacking Misc param: " + strRet);
				m_blnMakingPropagationFiles = false;
				MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
				return strRet;
			}
			
			strRet = UnpackNetChannels(objHead, ref blnBuildPropagationMatrix, ref blnUpdatedChannels);
			if (strRet != "")
			{
				MatrixLog("Error unpacking NetChannels: " + strRet);
				m_blnMakingPropagationFiles = false;
				MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);			    
				return strRet;
			}
			
			
			strRet = UnpackNetNetworkParameters(objHead, ref blnBuildPropagationMatrix, ref blnUpdatedNetParameters);
			if (strRet != "")
			{
				MatrixLog("Error unpackacking NetworkParameters: " + strRet);
				m_blnMakingPropagationFiles = false;
				MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
				return strRet;
			}
			
			
			strRet = UnpackProgramVersions(objHead, ref blnBuildPropagationMatrix, ref blnUpdatedProgramVersions);
			if (strRet != "")
			{
				MatrixLog("Error unpacking ProgramVersions: " + strRet);
				m_blnMakingPropagationFiles = false;
				MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
				return strRet;
			}
			
			
			strRet = UnpackNetMPS(objHead, ref blnUpdatedMPS);
			if (strRet != "")
			{
				MatrixLog("Error unpacking NetMPS: " + strRet);
				m_blnMakingPropagationFiles = false;
				MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
				return strRet;
			}
			
			
			MatrixLog("Finished UnpackNetParameters");	
				
			m_blnMakingPropagationFiles = false;
			MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles);
			
			return "";
		}
		
		
		// Unpack the Misc head of the netsetup file
		private string UnpackNetMisc(XMLelement objHead, ref string strHasGatewayAccess)
		{
			try
			{
				strHasGatewayAccess = "False";
				
				// Find <misc>
				XMLelement objMisc;
				objMisc = objHead.Find("misc");
				if (objMisc == null)
					return "XML document is missing the Misc section";
			
				// Get solar flux index
				string strDate;
				strDate = objMisc.ValueOf("datetime","");
				
				m_dblSFI = objMisc.dblValueOf("sfi", 100);
				
				// Have gateway access:
				string strHasGateway;
				strHasGateway = objMisc.ValueOf("ga_flag", "");
				
				// Decrypt it
				strHasGatewayAccess = DecryptString(strHasGateway, strDate);
				
				return "";
			}
			catch (Exception ex)
			{
				return "Exception in UnpackNetMisc: " + ex.Message;
			}
		}
		
		// Unpack the Channel list in the netsetup file
		private string UnpackNetChannels(XMLelement objHead, ref bool blnBuildPropagationMatrix, ref bool blnUpdatedChannels)
		{
			try
			{
				blnUpdatedChannels = false;
				
				// Find <rms_channels>
				XMLelement objChannels;
				objChannels = objHead.Find("rms_channels");
				if (objChannels == null)
					return "";
				
				// Create channel data list (parameters delimited by ';')
				StringBuilder sbdList = new StringBuilder();
				foreach (XMLelement xmlChannel in objChannels.Elements())
				{
					sbdList.AppendLine(xmlChannel.ValueOf("", ""));
				}

				// Save it
				
				// Winlink Express copy
				string sPath;
				sPath = m_strDataDirectory + "AllChannels.dat";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdList.ToString());
					
					blnBuildPropagationMatrix = true;
					blnUpdatedChannels = true;
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
				
				// RMS Trimode copy
				sPath = m_strDataDirectory + "Channels.txt";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdList.ToString());
					
					blnBuildPropagationMatrix = true;
					blnUpdatedChannels = true;
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
				return "";
			}
			catch (Exception ex)
			{
				return "Exception in UnpackNetChannels: " + ex.Message;
			}
		}
		
		// Unpack the registered net parameters in the netsetup file
		private string UnpackNetNetworkParameters(XMLelement objHead, ref bool blnBuildPropagationMatrix, ref bool blnUpdatedNetParameters)
		{
			try
			{
				blnUpdatedNetParameters = false;
				
				// Find <registered_parameters>
				XMLelement objRegParam;
				objRegParam = objHead.Find("registered_parameters");
				if (objRegParam == null)
					return "";
				
				// Create registered parameters data list (parameters delimited by '$')
                StringBuilder sbdList = new StringBuilder();
				foreach (XMLelement xmlParam in objRegParam.Elements())
				{
					// If netsetup.rmspref had RMSRelayeVersion, ignore it.
					string strParams = xmlParam.ValueOf("", "");
					if (strParams.Contains("RMSRelayVersion")) { }
					else
					{
						sbdList.AppendLine(strParams);
					}
				}

                // Save it
				string sPath;
				sPath = m_strDataDirectory + "NetworkParameters.dat";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdList.ToString());
					
					blnBuildPropagationMatrix = true;
					blnUpdatedNetParameters = true;
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
				return "";
			}
			catch (Exception ex)
			{
				return "Exception in UnpackNetNetworkParameters: " + ex.Message;
			}
		}
		
		// Unpack the program versions in the netsetup file
		private string UnpackProgramVersions(XMLelement objHead, ref bool blnBuildPropagationMatrix, ref bool blnUpdatedProgramVersions)
		{
			try
			{
				blnUpdatedProgramVersions = false;
				
				// Find <ProgramVersions>
				XMLelement objProgramV;
				objProgramV = objHead.Find("program_versions");
				if (objProgramV == null)
					return "";
				
				// Create program version data list (parameters delimited by '$')
				StringBuilder sbdList = new StringBuilder();
				foreach (XMLelement xmlParam in objProgramV.Elements())
				{
					// Only put RMSRelayVersion from netsetup.rmspref
					string strParams = xmlParam.ValueOf("", "");
					if (strParams.Contains("RMSRelayVersion"))
					{
						sbdList.AppendLine(strParams);
					}
				}

				// Save it
				string sPath;
				sPath = m_strDataDirectory + "ProgramVersions.dat";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdList.ToString());
					
					blnBuildPropagationMatrix = true;
					blnUpdatedProgramVersions = true;
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
				return "";
			}
			catch (Exception ex)
			{
				return "Exception in UnpackProgramVersions: " + ex.Message;
			}
		}
		
		// Unpack the registered MPS
		private string UnpackNetMPS(XMLelement objHead, ref bool blnUpdatedMPS)
		{
			try
			{
				blnUpdatedMPS = false;
				
				// Find <registered_mps>
				XMLelement objMPS;
				objMPS = objHead.Find("registered_mps");
				if (objMPS == null)
					return "";
				
				
				// Create registered MPS data list (parameters delimited by ';')
				StringBuilder sbdList = new StringBuilder();
				foreach (XMLelement xmlParam in objMPS.Elements())
				{
					sbdList.AppendLine(xmlParam.ValueOf("",""));
				}

				// Save it
				string sPath;
				sPath = m_strDataDirectory + "MPS.txt";
				try
				{
					if (System.IO.File.Exists(sPath))
						System.IO.File.Delete(sPath);
					System.IO.File.WriteAllText(sPath, sbdList.ToString());
					
					blnUpdatedMPS = true;
				}
				catch
				{
					return "Unable to create " + sPath;
				}
				
				return "";
			}
			catch (Exception ex)
			{
				return "Exception in UnpackNetMPS: " + ex.Message;
			}
		}
		
		// Get hash for .dat file
		public string GetDataHash(string strFileName, string strOutputFile = "")
		{
			try
			{
				// Read file
				string[] lines;
				string sPath;
				sPath = m_strDataDirectory + strFileName;
				try
				{
					if (!System.IO.File.Exists(sPath))
						return "";
					lines = System.IO.File.ReadAllLines(sPath);
				}
				catch
				{
					return "";
				}				
				
				// copy lines into a string array including the new line
				var sb = new StringBuilder();
				foreach (String str in lines)
				{
					sb.AppendLine(str);
				}	
				
				// We need to optionally output to file to match Java
				if (strOutputFile != "")
				{
					try
					{
						if (System.IO.File.Exists(strOutputFile))
							System.IO.File.Delete(strOutputFile);
						System.IO.File.WriteAllText(strOutputFile, sb.ToString());
					}
					catch
					{
						return "";
					}					
				}
				
				// Generate hash
				return GenerateHash(sb.ToString());
				
			}
			catch (Exception ex)
			{
				return "Exception in GetDataHash: " + ex.Message;
			}
		}
		
		// Get list of Sysops from registered_sysops.dat file
		// Note: This is generally not used now that the Winlink API has been ported to C#
		// as WinlinkInterop in both Trimode and Express.
		// Left here in case it's a performance or other issue that causes it to be needed
		// again later.
		public SortedDictionary<string, WinlinkInterop.Enumerations.clsSysop> GetSysops()
		{
			return null;
		}
		
		// Get list of Sysops from registered_sysops.dat file in the local programdata directory.
		// Note: This is generally not used now that the Winlink API has been ported to C#
		// as WinlinkInterop in both Trimode and Express.
		// Left here in case it's a performance or other issue that causes it to be needed
		// again later.
		public SortedDictionary<string, WinlinkInterop.Enumerations.clsSysop> GetSysopsLocal()
		{
			return null;
		}
		
		//--------------------------------------------------------------
		#region Utilities
		
		// Convert a numeric Winlink client protocol mode to a display string
		public string ModeToString(int intMode)
		{
			string strModeText;
			
			// These are now duplicated as constants in WinlinkInterop for the VB.NET program. They can both be migrated to
			// Enumerations when the Java code is no longer maintained.
			switch (intMode)
			{
				case 11:
					strModeText = "P1";
					break;
				case 12:
					strModeText = "P2,P1";
					break;
				case 13:
					strModeText = "P3,P2,P1";
					break;
				case 31:
					strModeText = "P4,P3,P2,P1";
					break;
				case 14:
					strModeText = "P2";
					break;
				case 15:
					strModeText = "P3,P2";
					break;
				case 16:
					strModeText = "P3";
					break;
				case 17:
					strModeText = "P4,P3,P2,P1";
					break;
				case 18:
					strModeText = "P4,P3,P2";
					break;
				case 19:
					strModeText = "P4,P3";
					break;
				case 20:
					strModeText = "P4";
					break;
				case 21:
					strModeText = "W500";
					break;
				case 22:
					strModeText = "W1600";
					break;
				case 50:
					strModeText = "V2300";
					break;
				case 53:
					strModeText = "V500";
					break;
				case 54:
					strModeText = "V2750";
					break;
				default:
					strModeText = "-----";
					break;
			}
			
			return strModeText;                   
		}
		
		// Convert from string to double
		private double ConvertStringToDouble(string s)
		{
			double x = 0;
			s = s.Replace(".", m_strDecimalSeparator);
			s = s.Replace(",", m_strDecimalSeparator);
			try
			{
				x = System.Convert.ToDouble(s);
			}
			catch
			{
				x = 0;
			}
			return x;
		}
		
		// Convert double to string with period as the decimal separator
		private string ConvertDoubleToString(double d, string f)
		{
		    string s = d.ToString(f);
		    s = s.Replace(',', '.');
		    return s;
		}
		
		// Format a double as a string with the specified total width and number of decimal places.
		// e.g., 12.34 becomes "  12.34" for intTotalWidth = 7, intDecPlaces = 2
		// The resulting string is always invariant culture format.
		// If intDecPlaces is set (2) and the value has no fractional part then the string will have trailing zeros added
		// e.g. 12 becomes "  12.00" for the above paramaters of intTotalWidth = 7, intDecPlaces = 2
		// If intDecPlaces is 0 and blnForceDecimal is true then the value will always be formatted with a decimal point appended.
		// e.g. 12 becomes "    12." for intTotalWidth = 7, intDecPlaces = 0
		// If intDecPlaces is 0 and blnForceDecimal is false then the resulting string will be truncated at the decimal point
		// e.g. 12 becomes "     12" for intTotalWidth = 7, intDecPlaces = 0
		private string FormatDouble(double dblValue, System.Int32 intTotalWidth, System.Int32 intDecPlaces, Boolean blnForceDecimal = false)
		{
			string strValue = dblValue.ToString("F" + intDecPlaces.ToString()).Replace(',', '.');
			if (intDecPlaces == 0 & blnForceDecimal == true)
			{
				strValue = strValue + ".";
			}
			return strValue.PadLeft(intTotalWidth);
		}
		
		// Grid square to decimal degrees
		// Output fixed-length strings with N/S or E/W suffixes, with or without fixed lengths like Trimode UI
		private bool GridSquareToDecimalDegrees(string strGridSquare, out string strLatitude, out string strLongitude,  bool blnFixedLen = false, bool blnNegativeValues = false)
		{
			// Validate the grid square
			string ret;
			ret = ValidateGridSquare(strGridSquare);
			if (ret != "")
			{
				// Error
				if (blnNegativeValues)
				{
					strLatitude  = "00.00";
					strLongitude = "000.00";
				}
				else
				{
					strLatitude  = "00.00N"; 
					strLongitude = "000.00W";
				}
				
				return false;
			}
			
			strLatitude = "a";
			 
			try
			{
				strLatitude = "00.00N";
				strLongitude = "000.00W";
				string gs = strGridSquare.Trim().ToUpper();
				double lat = -100 + 10*(1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(1, 1)) ) + Convert.ToInt32(gs.Substring(3, 1));
				double lon;
				if ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(0, 1)) < 9)
				{
					lon = -200 + 20*(1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(0, 1))) + 2*Convert.ToInt32(gs.Substring(2, 1));
				}
				else
				{
					lon = 20*(1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(0, 1))) - 200 + 2*Convert.ToInt32(gs.Substring(2, 1));
				}
				if (gs.Length != 6)
				{
					lat = lat + 0.5;
					lon = lon + 1;
				}
				else
				{
					lat = lat + (2.5*( 1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(5, 1)) ) - 1.25)/60;
					lon = lon + (-2.5 + 5*(1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(gs.Substring(4, 1))) )/60;
				}
				
				// Output value without suffixes
				if (blnNegativeValues)
				{
					strLatitude  = FormatDouble(lat, 5, 2);
					strLongitude = FormatDouble(lon, 6, 2);
				}
				else
				{
					if (lat < 0)
						strLatitude = FormatDouble(-lat, 5, 2) + "S";
					else
						strLatitude = FormatDouble(lat, 5, 2) + "N";
					
					if (lon < 0)
						strLongitude = FormatDouble(-lon, 6, 2) + "W";
					else
						strLongitude = FormatDouble(lon, 6, 2) + "E";
				}
				
				if (blnFixedLen)
				{
					strLatitude  = strLatitude.PadLeft(6);
					strLongitude = strLongitude.PadLeft(7);
				}
				return true;
			}
			catch
			{
				// Error
				strLatitude  = "00.00N"; 
				strLongitude = "000.00W";
				
				return false;
			}
		}
		
		// Validate a grid square
		private string ValidateGridSquare(string strGridSquare)
		{
			string strReturn = strGridSquare;
			strGridSquare = strGridSquare.ToUpperInvariant();

			if (strGridSquare.Length != 6)
				return "Error: The grid square must be 6 characters long.";
			
			if ( (! char.IsLetter(strGridSquare[0])) || (! char.IsLetter(strGridSquare[1])))
				return "Error: The first two characters of the grid square must be letters";
			if (strGridSquare[0] > 'R' || strGridSquare[1] > 'R')
				return "Error: The first two letters of the grid square must be in the range A to R";
			if ( (! char.IsDigit(strGridSquare[2])) || (! char.IsDigit(strGridSquare[3])))
				return "Error: The third and fourth characters of a grid square must be digits";
			if ( (! char.IsLetter(strGridSquare[4])) || (! char.IsLetter(strGridSquare[5])))
				return "Error: The last two characters of the grid square must be letters";
			if (strGridSquare[4] > 'X' || strGridSquare[5] > 'X')
				return "Error: The last two letters of the grid square must be in the range A to X";

			return "";
		}
		
		//Return maximum packet level which is acceptable
		//  for outgoing messages over this connection
		private int GetMaxPactorLevel(int intWinlinkMode)
		{
			int intMaxLevel;
			
			switch (intWinlinkMode)
			{
				case 11:
					intMaxLevel = 1;
					break;
				case 12:
					intMaxLevel = 2;
					break;
				case 13:
					intMaxLevel = 3;
					break;
				case 14:
					intMaxLevel = 2;
					break;
				case 15:
					intMaxLevel = 3;
					break;
				case 16:
					intMaxLevel = 3;
					break;
				case 17:
					intMaxLevel = 4;
					break;
				case 18:
					intMaxLevel = 4;
					break;
				case 19:
					intMaxLevel = 4;
					break;
				case 20:
					intMaxLevel = 4;
					break;
				case 50:
					intMaxLevel = 9;
					break;
				case 54:
					intMaxLevel = 9;
					break;
				default:
					intMaxLevel = 0;
					break;
			}
			
			return intMaxLevel;
					
		}
		
		//Return minimum packet level which is acceptable
		//  for incoming messages over this connection
		private int GetMinPactorLevel(int intWinlinkMode)
		{
			int intMinLevel;
			
			switch (intWinlinkMode)
			{
				case 11:
					intMinLevel = 1;
					break;
				case 12:
					intMinLevel = 1;
					break;
				case 13:
					intMinLevel = 1;
					break;
				case 14:
					intMinLevel = 2;
					break;
				case 15:
					intMinLevel = 2;
					break;
				case 16:
					intMinLevel = 3;
					break;
				case 17:
					intMinLevel = 1;
					break;
				case 18:
					intMinLevel = 2;
					break;
				case 19:
					intMinLevel = 3;
					break;
				case 20:
					intMinLevel = 4;
					break;
				case 50:
					intMinLevel = 9;
					break;
				case 54:
					intMinLevel = 9;
					break;
				default:
					intMinLevel = 0;
					break;
			}
			
			return intMinLevel;
		}
		
		// Approximate signal width in kHz for mode
		private double GetModeSignalWidth(int intMode)
		{
		    int intProtocolMask = GetProtocolMask(intMode);
		    if ((intProtocolMask & 28) != 0)    // Any P3, P4 or VARA
		        return 2.4;
		    return 0.5;
		}
	
		//Return protocol mask of allowed modes (V,P,W) 
		//  for a specified single Winlink mode
		private int GetProtocolMask(int intWinlinkMode)
		{
			int intMask;
			
			switch (intWinlinkMode)
			{
				case 11:
					intMask = 1;
					break;
				case 12:
					intMask = 3;
					break;
				case 13:
					intMask = 7;
					break;
				case 14:
					intMask = 2;
					break;
				case 15:
					intMask = 6;
					break;
				case 16:
					intMask = 4;
					break;
				case 17:
					intMask = 15;
					break;
				case 18:
					intMask = 14;
					break;
				case 19:
					intMask = 12;
					break;
				case 20:
					intMask = 8;
					break;
				case 50:
					intMask = 16;
					break;
				case 54:
					intMask = 16;
					break;
				default:
					intMask = 0;
					break;
			}
			
			return intMask;
					
		}

		// Return whether a mode is a PACTOR mode
		private bool IsPactorMode(int intMode)
		{
			return (intMode >= 11 && intMode <= 20);
		}

		// Return whether a mode is a VARA mode
		private bool IsVaraMode(int intMode)
		{
			return (intMode == 50 || intMode == 54);
		}
		
		//-------------------------------------------------
		// Convert from Winlink Channel gateway mode to client protocol
		//-------------------------------------------------
		private int ChannelModeToProtocol(int intMode)
		{
		    // Pactor
		    if (intMode >= 11 && intMode <= 20)
		        return 1;
		    // VARA
		    if (intMode == 50 || intMode == 54)
		        return 16;
		    // Everything else
		    return 0;
		}


		//-------------------------------------------------
		// Convert Pactor level to protocol
		//-------------------------------------------------
		private int PactorLevelToProtocol(int intLevel)
		{
		    if (intLevel == 9)
		        return 16;
		    if (intLevel >= 2 && intLevel <= 4)
		        return 1;
		    return 0;
		}
		
		// Create select statement for Service Codes from space delimited string
		//  for select the current service codes
		private string SelectServiceCodes(string strServiceCodes)
		{
			string strSelect;
			
			// If no service code, select the public service code
			strSelect = "";
			if (strServiceCodes.Trim() == "")
				strSelect = "ServiceCode = 'PUBLIC' OR ServiceCode = 'public'";
			else
			{
				// Split service codes
				string[] strCodes = strServiceCodes.Split(' ');
				foreach (string strCode in strCodes)
				{
					if (strSelect == "")
						strSelect = "(";
					else
						strSelect = strSelect + " OR ";
					strSelect = strSelect + "ServiceCode = '" + strCode.Replace("'", "''") + "'";
				}
				strSelect = strSelect + ")";
			}
			
			return strSelect;
		}
		
		// Match service codes
		// This is case sensitive.
		public bool MatchServiceCodes(string strOurServiceCodes, string strServiceCodes)
		{
			// Split service codes
			string[] strMyCodes = strOurServiceCodes.Split(' ');
			string[] strCodes = strServiceCodes.Split(' ');
			
			foreach (string strCode in strCodes)
			{
				foreach (string strMyCode in strMyCodes)
				{
					if (strMyCode == strCode)
						return true;
				}
			}
			
			return false;
		}
		
		// Check if a callsign is a valid US Ham callsign
		private bool IsUSham(string strCallsign)
		{
			string[] strInvalid = new string[] {"AM", "AN", "AO", "AP", "AQ", "AR", "AS", "AT", "AU", "AV", "AW", "AX", "AY", "AZ"};
			int intLength;
			char chFirst;
			
			if (string.IsNullOrEmpty(strCallsign))
				return false;
			
			chFirst = strCallsign[0];
			switch (chFirst)
			{
				case 'W':
				case 'A':
				case 'K':
				case 'N':
					break;
				default:
					return false;
			}
			
			intLength = strCallsign.Length;
			if ((intLength < 4) || (intLength > 6))
				return false;
			
			// See if this only has one digit
			int intNumDigits = 0;
			for (int i = 0; i <= intLength - 1; i++)
			{
				if (char.IsDigit(strCallsign[i]))
					intNumDigits++;
			}
			if (intNumDigits != 1)
				return false;
			
			// The second or third char must be a digit
			if (! char.IsDigit(strCallsign[1]) && ! char.IsDigit(strCallsign[2]))
				return false;
			
			// Reject the AM to AZ prefixes
			for (int i = 0; i <= strInvalid.Length - 1; i++)
			{
				if (strCallsign.Substring(0, 2) == strInvalid[i])
					return false;
			}
			
			// Two character prefix and six characters long
			if (char.IsDigit(strCallsign[2]) && intLength == 6)
			{
				if (chFirst == 'N' || chFirst == 'A')
					return false;
			}
			
			// Two character prefix and five characters long
			if (char.IsDigit(strCallsign[2]) && intLength == 5)
			{
				if (chFirst == 'A' || (strCallsign[1] > 'L'))
					return false;
			}
			
			return true;
		}

		// Check if a callsign passes the prefix rule on an MARS callsign
		private bool PermissibleMARScallsign(string strCallsign)
		{
			if (strCallsign.Length < 4)
				return false;
			
			strCallsign = strCallsign.Trim().ToUpper();
			
			// Six character callsigns with the "NN" prefix
			if (strCallsign.Length == 6)
			{
				if (strCallsign.StartsWith("NN"))
				{
					if ((! char.IsDigit(strCallsign[2])) && char.IsDigit(strCallsign[3]) && (! char.IsDigit(strCallsign[4])) && (! char.IsDigit(strCallsign[5])))
					{
						// Always ok
						return true;
					}
				}
			}
			
			if (strCallsign[0] != 'N' && strCallsign[0] != 'M' && strCallsign[0] != 'A')
				return false;
			
			// Extra callsign checks
			System.Text.RegularExpressions.Regex objRegex = new System.Text.RegularExpressions.Regex(@"^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]");
			if (strCallsign.Length >= 6 && objRegex.IsMatch(strCallsign))
				return true;
			
			objRegex = new System.Text.RegularExpressions.Regex(@"^[A-Z][A-Z][A-Z][0-9]");
			return objRegex.IsMatch(strCallsign);
		}

		// Check if a callsign passes special rules on a SHARES callsign
		private bool PermissibleSHAREScallsign(string strCallsign)
		{
			strCallsign = strCallsign.Trim().ToUpper();
			if (strCallsign.Length == 6)
			{
				if ( (strCallsign.StartsWith("NCS") && char.IsDigit(strCallsign[3]) && char.IsDigit(strCallsign[4]) && char.IsDigit(strCallsign[5])) || 
				     (strCallsign.StartsWith("WGY") && char.IsDigit(strCallsign[3]) && char.IsDigit(strCallsign[4]) && char.IsDigit(strCallsign[5])) || 
				     (strCallsign.StartsWith("YSC") && char.IsDigit(strCallsign[3]) && char.IsDigit(strCallsign[4]) && char.IsDigit(strCallsign[5])))
				{
					return true;
				}
			}
			else
			{
				if (strCallsign.Length >= 5)
				{
					if ((strCallsign.StartsWith("KNY") || strCallsign.StartsWith("KGD")))
					{
						if (char.IsDigit(strCallsign[3]) && char.IsDigit(strCallsign[4]))
							return true;
					}
				}
			}
			
			return PermissibleMARScallsign(strCallsign);
		}
		
		// Remove SHARES (MARS) callsigns from list
		public List<string> RemoveSHAREScallsigns(List<string> lstCallsigns)
		{
			List<string> lstHam = new List<string>();
			foreach (string strCallsign in lstCallsigns)
			{
				if (!(m_objWL2KInterop.IsValidSHARESCallsign(strCallsign)))
					lstHam.Add(strCallsign);
			}
			
			return lstHam;
		}
		
		// Remove Ham callsigns from list
		public List<string> RemoveHamCallsigns(List<string> lstCallsigns)
		{
			List<string> lstHam = new List<string>();
			foreach (string strCallsign in lstCallsigns)
			{
				if (!(m_objWL2KInterop.IsValidHamCallsign(strCallsign)))
					lstHam.Add(strCallsign);
			}
			
			return lstHam;
		}
			
		// Is this a MARS Service code
		// NOTE: THIS is different from MatchServiceCodes. This looks up the specific service codes
		// that identify which entities are in the MARS provider net.
		private bool IsMARSServiceCode(string strServiceCodes)
		{
			if (strServiceCodes.Contains(strMARSServiceCode) || strServiceCodes.Contains(strSHARESServiceCode) || strServiceCodes.Contains(strSHARESBackboneServiceCode) || strServiceCodes.Contains(strCFARSServiceCode))
				return true;
			
			return false;
		}

		// Current UTC datetime in Network format
		// This is not the Network Delta time, but the the time as reported on the local computer in the clock.
		public string CurrentNetTime()
		{
			return FormatNetTime(DateTime.UtcNow);
		}
		
		// Current UTC datetime in Network format
		public string FormatNetTime(DateTime dttDateTime)
		{
			return dttDateTime.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture);
		}
		
		// Parse the date time returned from another node
		public DateTime ParseNetworkTime(string strDate)
		{
			// default date/time if unable to parse
			DateTime dttDefaultDTM = new DateTime (1999, 1, 1);
			
			if (strDate == null || strDate.Length != 14)
				return dttDefaultDTM;
			
			DateTime dttValue;
			
			// Non-localized parse:
			System.Globalization.CultureInfo dttCulture = System.Globalization.CultureInfo.InvariantCulture;
			
			try
			{
				dttValue = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", dttCulture);
			}
			catch
			{
				return dttDefaultDTM;
			}
			
			return dttValue;
		}
		
		// Estimate path reliability from path quality
		private int EstimatePathReliabilityFromQuality(int intPathQuality)
		{
			int intPathReliability = Convert.ToInt32(91.517 - (91.1125789 / (1 + Math.Exp(0.175417473*(intPathQuality-34.5939375)))));
			
			return intPathReliability;	
		}
		
		// Generate hash value for a binary string
		public string GenerateHash(string strSource)
		{
			// Convert binary string to bytes
		    byte[] data  = System.Text.Encoding.ASCII.GetBytes(strSource);
		    
		    var md5 = new System.Security.Cryptography.MD5CryptoServiceProvider();
		    
		    // Calculate hash
		    var hash = md5.ComputeHash(data);
		    
		    // Return hash
		    return BitConverter.ToString(hash).Replace("-", ""); // To string and sanitize (some algorithms use dashes)
		}
		
		// Create encryption
		// NOTE: This is not compatible with the Java version. This is compatible with the VB.NET version,
		// and requires calling into WinlinkInterop to decrypt strings. If the Java version is ever removed, this
		// could be updated to be compatible with the C# and VB.NET routines in WinlinkInterop unchanged.
		public string EncryptString(string plainText, string secretKey)
		{
			byte[] encBytes = Encrypt(plainText, secretKey);
			string strEnc = ByteArrayToHexString(encBytes);
			
			return strEnc;
		}
		
		// Encrypt
		private byte[] Encrypt(string plainText, string secretKey)
		{
			byte[] encryptedBytes;
			try
			{
			    using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
			    {
			        System.Security.Cryptography.RijndaelManaged aes = getAlgorithm(secretKey);
				    using (System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, aes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write))
				    {
				        byte[] bytesToEncrypt = System.Text.Encoding.Unicode.GetBytes(plainText);
				        cs.Write(bytesToEncrypt, 0, bytesToEncrypt.Length);
				        cs.FlushFinalBlock();
				        encryptedBytes = ms.ToArray();
				    }            
			    }
			}
			catch
			{
				return null;
			}
			return encryptedBytes;
		}

		// Decrypt string into binary
		// NOTE: This is not compatible with the Java version. This is compatible with the VB.NET version,
		// and requires calling into WinlinkInterop to decrypt strings. If the Java version is ever removed, this
		// could be updated to be compatible with the C# and VB.NET routines in WinlinkInterop unchanged.
		public string DecryptString(string strEncText, string strKey)
		{
			if (strEncText == null || strEncText == "")
				return "";
			
			byte[] encryptedBytes = HexStringToByteArray(strEncText);
			
			if (encryptedBytes == null || encryptedBytes.Length == 0)
				return "";
			
			string strPlain = Decrypt(encryptedBytes, strKey);
			
			return strPlain;
		}

		// Decrypt binary string
		private string Decrypt(byte[] encryptedBytes, string secretKey)
		{
			string plainText = null;
			try
			{
			    using (System.IO.MemoryStream ms = new System.IO.MemoryStream(encryptedBytes))
			    {
			        System.Security.Cryptography.RijndaelManaged aes = getAlgorithm(secretKey);
				    using (System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, aes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read))
				    {
				        int bytesLength = Convert.ToInt32(ms.Length);
				        byte[] bytes = new byte[bytesLength];
				        int read = cs.Read(bytes, 0, bytesLength);
				        plainText = System.Text.Encoding.Unicode.GetString(bytes, 0, read);
				    }            
			    }
			}
			catch
			{
			    return "";	// Failed. Ignore value if we can't decrypt it
			}
			return plainText;
		}
		
		// Get an encryption algorithm
		System.Security.Cryptography.RijndaelManaged getAlgorithm(string secretKey)
		{
		    var salt = System.Text.Encoding.Unicode.GetBytes("Copyright (c) Example Relay Network, Inc.");
		    
		    // A 256-bit key, and a 128-bit iv, based on secret key
		    System.Security.Cryptography.Rfc2898DeriveBytes PBKDF2Deriver = new System.Security.Cryptography.Rfc2898DeriveBytes(secretKey, salt);
		    System.Security.Cryptography.RijndaelManaged aesAlg = new System.Security.Cryptography.RijndaelManaged();
		    int blockBytes = aesAlg.BlockSize / 8;
		    aesAlg.KeySize = 256;
		    aesAlg.IV = PBKDF2Deriver.GetBytes(aesAlg.BlockSize / 8);
			aesAlg.Key = PBKDF2Deriver.GetBytes(aesAlg.KeySize / 8);
			aesAlg.Padding = System.Security.Cryptography.PaddingMode.PKCS7;

		    return aesAlg;
		}
		
		// Convert byte array to hex string
		public string ByteArrayToHexString(byte[] bytInput)
		{
			try
			{
				System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary sh = new System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary(bytInput);
				string strOut = sh.ToString();
				return strOut;   
			}
			catch
			{
				return null;
			}
		}
		
		// Convert hex string to byte array
		public byte[] HexStringToByteArray(string strInput)
		{
			try
			{
				System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary sh = System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary.Parse(strInput);
				byte[] bytOut = sh.Value;
				return bytOut;   
			}
			catch
			{
				return null;
			}
		}
		
		// Start a new matrix log file
		public void NewMatrixLog()
		{
			// Note: This gets errors if the process can't access the file, so we just ignore
			if (m_strLogsDirectory == "")
				return;

			try {
				string filePath = m_strLogsDirectory + "Matrix "+ System.DateTime.UtcNow.ToString("yyyyMMdd") + ".log";
				System.IO.File.Delete(filePath);
			} catch {}
		}
		
		// Write a matrix log entry
		public void MatrixLog(string strMessage)
		{
			// Note: This gets errors if the process can't access the file, so we just ignore
			if (m_strLogsDirectory == "")
				return;

			try
			{
				string filePath = m_strLogsDirectory + "Matrix "+ DateTime.UtcNow.ToString("yyyyMMdd") + ".log";
				string message = DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss") + " " + strMessage + "\n";
				System.IO.File.AppendAllText(filePath, message);
			}
			catch
			{
			}
			
		}
		#endregion
    }
}
