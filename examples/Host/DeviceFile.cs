/*
 * Reads and rewrites the host's device list file. Read turns each block of Name=Value lines into a
 * new Bean, and names that start with OpenAPI. go into the device's nested OpenAPI bean. Remove
 * copies the file block by block and leaves out each block that holds a Key= line whose value is
 * one of the given keys.
 */
using System;
using System.Collections.Generic;
using System.IO;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;

namespace Examples.Host
{
    /// <summary>
    /// The host's device list in a small text file: one device per block of Name=Value lines,
    /// blocks separated by empty lines, # starts a comment. "OpenAPI.Name" sets a value of the
    /// device's nested OpenAPI bean.
    /// </summary>
    internal static class DeviceFile
    {
        public static List<Bean> Read(string sFile)
        {
            List<Bean> devices = new List<Bean>();
            // The bean being filled. Null means the next Name=Value line opens a new device, and
            // both a blank line and the start of the file cause that.
            Bean device = null;
            foreach (string sRaw in File.ReadAllLines(sFile))
            {
                string sLine = sRaw.Trim();
                if (sLine.StartsWith("#"))
                {
                    continue;
                }
                if (sLine.Length == 0)
                {
                    device = null;
                    continue;
                }
                int nEqual = sLine.IndexOf('=');
                // A line without '=', or with '=' as its first character, has no name, so it is
                // skipped and opens no device.
                if (nEqual <= 0)
                {
                    continue;
                }
                if (device == null)
                {
                    device = new Bean();
                    devices.Add(device);
                }
                string sName = sLine.Substring(0, nEqual).Trim();
                string sValue = sLine.Substring(nEqual + 1).Trim();
                if (sName.StartsWith("OpenAPI."))
                {
                    // For example, OpenAPI.OpenApiLoginName=x sets OpenApiLoginName to x in the
                    // nested bean, not in the device bean.
                    device.GetValueAsBean("OpenAPI").SetValue(sName.Substring("OpenAPI.".Length), sValue);
                }
                else
                {
                    device.SetValue(sName, sValue);
                }
            }
            return devices;
        }

        /// <summary>
        /// Writes the list back without the devices whose keys are given.
        /// </summary>
        public static void Remove(string sFile, ICollection<string> keys)
        {
            List<string> output = new List<string>();
            List<string> block = new List<string>();
            bool bDrop = false;
            // Keeps the collected block unless a matching Key line was seen in it, then resets for
            // the next block. The blank line that ends a block belongs to that block, so a dropped
            // device takes its trailing blank line with it.
            Action flush = () =>
            {
                if (!bDrop)
                {
                    output.AddRange(block);
                }
                block.Clear();
                bDrop = false;
            };
            foreach (string sRaw in File.ReadAllLines(sFile))
            {
                string sLine = sRaw.Trim();
                block.Add(sRaw);
                if (sLine.Length == 0)
                {
                    flush();
                    continue;
                }
                if (sLine.StartsWith("Key=") && keys.Contains(sLine.Substring(4).Trim()))
                {
                    bDrop = true;
                }
            }
            // The last block may not end with a blank line, so it is flushed here.
            flush();
            File.WriteAllLines(sFile, output.ToArray());
        }
    }
}
