// Replacement for the M2Mqtt client library, written for this project: the arguments of
// MqttClient.MqttMsgUnsubscribed, raised when the broker answers an UNSUBSCRIBE with UNSUBACK.
using System;

namespace uPLibrary.Networking.M2Mqtt.Messages
{
    public class MqttMsgUnsubscribedEventArgs : EventArgs
    {
        public ushort MessageId { get; }

        public MqttMsgUnsubscribedEventArgs(ushort messageId)
        {
            MessageId = messageId;
        }
    }
}
