// Replacement for the WinlinkMQTT library, written for this project: publishes a JSON report to an
// MQTT broker through the M2Mqtt replacement (stubs/M2Mqtt), and the report records the relay reads.
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using uPLibrary.Networking.M2Mqtt;

namespace WinlinkMQTT
{
    public class MQTT
    {
        private readonly string strHost;
        private readonly int intPort;
        private readonly string strUser;
        private readonly string strPassword;

        public MQTT(string strHost, int intPort, string strUser, string strPassword)
        {
            this.strHost = strHost;
            this.intPort = intPort;
            this.strUser = strUser;
            this.strPassword = strPassword;
        }

        // Connects, publishes strJson at QoS 1, waits for the broker's PUBACK and disconnects.
        // Returns "" when the broker acknowledged the message, otherwise the error.
        public string Publish(string strTopic, string strJson)
        {
            MqttClient objClient = new MqttClient(strHost, intPort);
            HashSet<ushort> lstAcknowledged = new HashSet<ushort>();
            objClient.MqttMsgPublished += (s, e) => { lock (lstAcknowledged) { if (e.IsPublished) lstAcknowledged.Add(e.MessageId); Monitor.PulseAll(lstAcknowledged); } };
            try
            {
                byte bytCode = objClient.Connect("WinlinkMQTT-" + Guid.NewGuid().ToString("N").Substring(0, 12),
                    string.IsNullOrEmpty(strUser) ? null : strUser, string.IsNullOrEmpty(strUser) ? null : strPassword);
                if (bytCode != 0)
                    return "MQTT broker refused the connection (code " + bytCode + ")";
                ushort intId = objClient.Publish(strTopic, Encoding.UTF8.GetBytes(strJson ?? ""), 1, false);
                DateTime dttLimit = DateTime.UtcNow.AddSeconds(10);
                lock (lstAcknowledged)
                {
                    while (!lstAcknowledged.Contains(intId))
                    {
                        TimeSpan tsLeft = dttLimit - DateTime.UtcNow;
                        if (tsLeft <= TimeSpan.Zero || !objClient.IsConnected)
                            return "MQTT broker did not acknowledge the message on " + strTopic;
                        Monitor.Wait(lstAcknowledged, tsLeft);
                    }
                }
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
            finally
            {
                try { objClient.Disconnect(); } catch { }
            }
        }
    }

    // A relay report ("RMSHistory" reports on winlink/programs/relay, the call history as JSON in Json).
    public class RelayReport
    {
        public string Action = "";
        public string Json = "";
    }

    // A program event as ConnectionTracking reads it (Type "Trimode", Event "Connected"/"Disconnected").
    public class EventReport
    {
        public string Type = "";
        public string Event = "";
        public string Callsign = "";
        public string Frequency = "";
    }
}
