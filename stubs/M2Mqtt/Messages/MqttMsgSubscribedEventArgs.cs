// Replacement for the M2Mqtt client library, written for this project: the arguments of
// MqttClient.MqttMsgSubscribed, raised when the broker answers a SUBSCRIBE with SUBACK.
using System;

namespace uPLibrary.Networking.M2Mqtt.Messages
{
    public class MqttMsgSubscribedEventArgs : EventArgs
    {
        public ushort MessageId { get; }

        /// <summary>
        /// One return code per topic, in the order subscribed: the granted QoS, or 0x80 for a refused topic.
        /// </summary>
        public byte[] GrantedQoSLevels { get; }

        public MqttMsgSubscribedEventArgs(ushort messageId, byte[] grantedQosLevels)
        {
            MessageId = messageId;
            GrantedQoSLevels = grantedQosLevels;
        }
    }
}
