// Replacement for the M2Mqtt client library, written for this project: the arguments of
// MqttClient.MqttMsgPublished, raised when a QoS 0 message has been sent or a QoS 1 message
// has been acknowledged by PUBACK.
using System;

namespace uPLibrary.Networking.M2Mqtt.Messages
{
    public class MqttMsgPublishedEventArgs : EventArgs
    {
        public ushort MessageId { get; }
        public bool IsPublished { get; }

        public MqttMsgPublishedEventArgs(ushort messageId, bool isPublished)
        {
            MessageId = messageId;
            IsPublished = isPublished;
        }
    }
}
