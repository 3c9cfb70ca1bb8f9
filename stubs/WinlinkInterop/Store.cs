// Replacement for the central web service behind the WinlinkInterop library, written for this project:
// a local store of JSON files in one folder, named by the environment variable WINLINK_STORE (default:
// a "Store" folder beside the program). What one call stores, another reads back; nothing is invented.
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;

namespace WinlinkInterop
{
    internal static class Store
    {
        private static readonly object objLock = new object();

        public static string Folder()
        {
            string strFolder = Environment.GetEnvironmentVariable("WINLINK_STORE");
            if (string.IsNullOrEmpty(strFolder))
                strFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Store");
            Directory.CreateDirectory(strFolder);
            return strFolder;
        }

        // Reads the list kept under strName; an absent file is an empty list.
        public static List<T> Load<T>(string strName)
        {
            lock (objLock)
            {
                string strPath = Path.Combine(Folder(), strName + ".json");
                if (!File.Exists(strPath))
                    return new List<T>();
                return JsonConvert.DeserializeObject<List<T>>(File.ReadAllText(strPath)) ?? new List<T>();
            }
        }

        public static void Save<T>(string strName, List<T> lstItems)
        {
            lock (objLock)
            {
                File.WriteAllText(Path.Combine(Folder(), strName + ".json"), JsonConvert.SerializeObject(lstItems, Formatting.Indented));
            }
        }

        // Replaces the items that match with objItem (or adds it) and saves the list.
        public static void Upsert<T>(string strName, T objItem, Predicate<T> blnMatch)
        {
            lock (objLock)
            {
                List<T> lstItems = Load<T>(strName);
                lstItems.RemoveAll(blnMatch);
                lstItems.Add(objItem);
                Save(strName, lstItems);
            }
        }
    }
}
