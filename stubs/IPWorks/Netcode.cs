// Replacement for the Netcode component of nsoftware.IPWorks, written for this project.
// Only base64 is used (SMTPSession); strings map to bytes one char per byte (ISO-8859-1).
using System;

namespace nsoftware.IPWorks
{
    public enum NetcodeFormats
    {
        fmtBase64
    }

    public class Netcode : IDisposable
    {
        public NetcodeFormats Format { get; set; } = NetcodeFormats.fmtBase64;
        public string EncodedData { get; set; } = "";
        public byte[] DecodedDataB { get; set; } = new byte[0];

        public string DecodedData
        {
            get { return Ipport.Latin1.GetString(DecodedDataB); }
            set { DecodedDataB = Ipport.Latin1.GetBytes(value ?? ""); }
        }

        /// <summary>DecodedData to EncodedData.</summary>
        public void Encode()
        {
            EncodedData = Convert.ToBase64String(DecodedDataB ?? new byte[0]);
        }

        /// <summary>EncodedData to DecodedData; throws FormatException on bad base64.</summary>
        public void Decode()
        {
            DecodedDataB = Convert.FromBase64String(EncodedData ?? "");
        }

        public void Dispose()
        {
            EncodedData = "";
            DecodedDataB = new byte[0];
        }
    }
}
