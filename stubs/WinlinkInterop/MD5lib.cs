// Replacement for the MD5lib library, written for this project: MD5 hashing, the challenged password
// hash and the legacy string encryption (AES, key and IV from PBKDF2 of the key, as the project's own
// older RouteCalculation copy does it inline).
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace MD5lib
{
    public class MD5
    {
        public byte[] MD5ByteHash(byte[] bytData)
        {
            using (var objMD5 = System.Security.Cryptography.MD5.Create())
                return objMD5.ComputeHash(bytData);
        }

        // Upper-case hex MD5 of the challenge followed by the password.
        public string ChallengedPasswordString(string strChallenge, string strPassword)
        {
            return BitConverter.ToString(MD5ByteHash(Encoding.UTF8.GetBytes(strChallenge + strPassword))).Replace("-", "");
        }
    }

    public class Encryption
    {
        private static RijndaelManaged GetAlgorithm(string strKey)
        {
            var objDeriver = new Rfc2898DeriveBytes(strKey, Encoding.Unicode.GetBytes("Copyright (c) Example Relay Network, Inc."));
            var objAes = new RijndaelManaged();
            objAes.KeySize = 256;
            objAes.IV = objDeriver.GetBytes(objAes.BlockSize / 8);
            objAes.Key = objDeriver.GetBytes(objAes.KeySize / 8);
            objAes.Padding = PaddingMode.PKCS7;
            return objAes;
        }

        public byte[] EncryptLegacyString(string strPlain, string strKey)
        {
            using (var objAes = GetAlgorithm(strKey))
            using (var objEncryptor = objAes.CreateEncryptor())
            {
                byte[] bytPlain = Encoding.Unicode.GetBytes(strPlain);
                return objEncryptor.TransformFinalBlock(bytPlain, 0, bytPlain.Length);
            }
        }

        public string DecryptLegacyString(byte[] bytCipher, string strKey)
        {
            using (var objAes = GetAlgorithm(strKey))
            using (var objDecryptor = objAes.CreateDecryptor())
                return Encoding.Unicode.GetString(objDecryptor.TransformFinalBlock(bytCipher, 0, bytCipher.Length));
        }
    }
}
