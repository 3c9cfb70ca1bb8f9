using System;
using System.IO;

namespace Libraries.Tests
{
    // A fresh folder (ending in a separator, as the libraries expect) under the system temp folder.
    internal static class TestFolder
    {
        public static string Create(string strName)
        {
            string strPath = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", strName + "-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(strPath);
            return strPath;
        }
    }
}
