using System;
using System.Linq;
using System.Text;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public static class UIDUtils
    {
        /// <summary>
        /// Hyphens are removed before parsing, and for a pipe-separated list only the first ID is
        /// parsed; unparsable input yields null.
        /// </summary>
        public static Guid? GetGUIDObject(string strGuid)
        {
            // Ensure no hyphens/separators
            strGuid = strGuid.Replace("-", "").Trim();
            if (strGuid.Contains("|"))
            {
                strGuid = GetFirstID(strGuid);
            }

            Guid retGuid;
            bool IsValidGuid = Guid.TryParse(strGuid, out retGuid);

            if (IsValidGuid) { return retGuid; }

            return null;
        }

        //parse  list and return with optional hyphens
        public static string GetFormattedGUIDs(string GuidList, bool inclHyphens = false)
        {
            // Anything shorter than 32 characters cannot hold one ID and gives an empty string.
            if (string.IsNullOrEmpty(GuidList) || GuidList.Length < 32) { return string.Empty; }

            char[] delimiters = { '|', ' ' };
            string[] arrayOfGUIDs = GuidList.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);
            StringBuilder Sb = new StringBuilder();
            for (int i = 0; i < arrayOfGUIDs.Length; i++)
            {
                arrayOfGUIDs[i] = inclHyphens ? arrayOfGUIDs[i].Replace("-", "").Trim() : arrayOfGUIDs[i].Trim();
                // Pieces shorter than 32 characters are dropped; longer ones keep any extra
                // characters in the unhyphenated form but only the first 32 in the hyphenated
                // form.
                if (arrayOfGUIDs[i].Length >= 32)
                {
                    if (Sb.Length > 0) { Sb.Append("|"); }
                    if (inclHyphens) //gather parts
                    {
                        Sb.Append(arrayOfGUIDs[i].Substring(0, 8)); Sb.Append("-");
                        Sb.Append(arrayOfGUIDs[i].Substring(8, 4)); Sb.Append("-");
                        Sb.Append(arrayOfGUIDs[i].Substring(12, 4)); Sb.Append("-");
                        Sb.Append(arrayOfGUIDs[i].Substring(16, 4)); Sb.Append("-");
                        // This splits into the 8-4-4-4-12 layout, so
                        // "0123456789ABCDEF0123456789ABCDEF" becomes
                        // "01234567-89AB-CDEF-0123-456789ABCDEF".
                        Sb.Append(arrayOfGUIDs[i].Substring(20, 12));
                    }
                    else { Sb.Append(arrayOfGUIDs[i]); }
                }
            }

            return Sb.ToString().ToUpper();
        }

        // Convert Guid list to Guid array
        public static Guid[] GetGuidArrayFromString(string GuidList)
        {
            if (string.IsNullOrEmpty(GuidList)) { return new Guid[0]; }

            char[] delimiters = { '|', ' ' };
            string[] arrayOfGUIDs = GuidList.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);
            Guid[] returnGUIDs = new Guid[arrayOfGUIDs.Length];
            for (int i = 0; i < arrayOfGUIDs.Length; i++)
            {
                arrayOfGUIDs[i] = arrayOfGUIDs[i].Replace("-", "");
                // Cutting to 32 characters drops the 4 checksum characters that GetNewUID and
                // ChecksummedUID append.
                if (arrayOfGUIDs[i].Length > 32)
                {
                    arrayOfGUIDs[i] = arrayOfGUIDs[i].Substring(0, 32);
                }

                // Parse into array of GUIDs
                Guid NewGuid;
                if (Guid.TryParse(arrayOfGUIDs[i], out NewGuid)) { returnGUIDs[i] = NewGuid; }
                else
                {
                    // An entry that fails to parse is logged and its slot stays Guid.Empty, so the
                    // array length always matches the number of pieces.
                    string msg = string.Format("Invalid GUID found while generating array: {0}", arrayOfGUIDs[i]);
                    LogUtil.Log(msg, ELogPriority.Warning);
                }
            }
            return returnGUIDs;
        }

        // appends the UIDs of uidList2 that are not yet in uidList1
        public static string CombineUIDLists(string uidList1, string uidList2)
        {
            if (string.IsNullOrEmpty(uidList1)) { uidList1 = string.Empty; }
            if (string.IsNullOrEmpty(uidList2)) { return uidList1; }

            char[] delimiters = { '|' };
            string[] arrayOfGUIDs = uidList2.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);

            // Comparison is on the upper-cased text, and the new IDs are upper-cased the same way.
            uidList1 = uidList1.ToUpper();
            StringBuilder Sb = new StringBuilder(uidList1);
            for (int i = 0; i < arrayOfGUIDs.Length; i++)
            {
                arrayOfGUIDs[i] = arrayOfGUIDs[i].Replace("-", "").Trim();
                if (arrayOfGUIDs[i].Length > 32) { arrayOfGUIDs[i] = arrayOfGUIDs[i].Substring(0, 32).ToUpper().Trim(); }
                else { arrayOfGUIDs[i] = arrayOfGUIDs[i].ToUpper().Trim(); }
                // This is a substring search, so an ID already present inside a longer entry of
                // uidList1 is treated as present.
                if (uidList1.IndexOf(arrayOfGUIDs[i]) == -1)
                {
                    // Entries are joined with " | ", and the split above drops nothing but empty
                    // pieces, so surrounding spaces are trimmed per ID.
                    if (Sb.Length > 0) { Sb.Append(" | "); }
                    Sb.Append(arrayOfGUIDs[i]);
                }
            }
            return Sb.ToString();
        }

        public static string GUIDListMatch(string guidList1, string guidList2)
        {
            Guid[] eGuids = GetGuidArrayFromString(guidList1);
            Guid[] tGuids = GetGuidArrayFromString(guidList2);

            for (int i = 0; i < eGuids.Length; i++)
            {
                // Returns the first common ID, in the order of guidList1, hyphenated in lower
                // case; an empty string means no match.
                for (int j = 0; j < tGuids.Length; j++) { if (eGuids[i] == tGuids[j]) return eGuids[i].ToString(); }
            }
            return "";
        }

        // places the specified UID at front or end of the UIDList
        public static string UseGUIDatPsn(string guid, string guidList, bool atEnd = false)
        {
            // Create a list of *existing* da GUIDs
            var guidArray = GetGuidArrayFromString(guidList);
            var guids = guidArray.ToList();

            // Get the GUID from the function input
            Guid? xGuid = GetGUIDObject(guid);
            // An unparsable guid leaves the list exactly as given, so no reformatting happens.
            if (!xGuid.HasValue) { return guidList; } // invalid, return original list

            // Remove the parameter GUID from the *existing* 'guids' if it is already there
            int i = -1;
            for (int j = 0; j < guids.Count; j++) { if (guids[j] == xGuid) { i = j; break; } }
            // Only the first occurrence is removed; the list is assumed to hold each ID once.
            if (i >= 0) { guids.RemoveAt(i); }

            // Start building the string
            StringBuilder Sb = new StringBuilder();

            // If not at the end, add the parameter GUID at the front
            if (!atEnd) { Sb.Append(xGuid.ToString()); }

            // Add all the *existing* da GUIDs
            foreach (Guid item in guids)
            {
                if (Sb.Length > 0) { Sb.Append(" | "); }
                Sb.Append(item.ToString());
            }

            // If at the end, add the parameter GUID back at the end
            if (atEnd)
            {
                if (Sb.Length > 0) { Sb.Append(" | "); }
                Sb.Append(xGuid.ToString());
            }

            // The result has no hyphens and is lower case, as Guid.ToString gives it, and any
            // checksum suffix the input had is lost.
            return Sb.ToString().Replace("-", "");
        }

        public static string GetFirstID(string IDList)
        {
            if (string.IsNullOrEmpty(IDList)) { return string.Empty; }

            // 32 char GUID length
            if (IDList.IndexOf("|") > 32) { return IDList.Substring(0, 32); } //return first GUID

            // With no pipe, or a pipe early in the string, the first 32 characters are taken if
            // there are enough.
            if (IDList.Length >= 32) { return IDList.Substring(0, 32); } // return single GUID

            return string.Empty; // not found
        }

        ////////////////////////////////////////////////////////////////////////////////////
        // Generates a GUID with added checksum
        public static string GetNewUID(bool bChecksum = true)
        {
            // NOTE:  IF THIS METHOD IS MODIFIED, ALSO UPDATE THE ChecksummedUID() method
            // So they are compatible, or you could break the reconciliation of GUIDs!!!!
            string strNewUID = null;
            int nChecksum1 = 0;
            int nChecksum2 = 0;

            // The byte order below reverses the first three groups, so the hex text reads like the
            // standard printed GUID form.
            byte[] invGUID = (Guid.NewGuid()).ToByteArray();

            // Bytes 0 through 3
            int i = 3;
            do
            {
                // These are two running sums mod 256 over the 16 bytes, in a Fletcher style; the
                // second sum depends on byte order, so swapped bytes change it.
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 0);

            // Bytes 5 through 4
            i = 5;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 4);

            // Bytes 7 through 6
            i = 7;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 6);

            // Bytes 8 through 15
            i = 8;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i += 1;
            } while (i <= 15);

            // Append the checksums
            if (bChecksum)
            {
                // With the checksum the UID is 36 hex characters: 32 for the GUID plus two for
                // each sum.
                strNewUID += nChecksum1.ToString("X2");
                strNewUID += nChecksum2.ToString("X2");
            }

            // The hex digits are upper case, from the "X2" format.
            return strNewUID;
        }

        ////////////////////////////////////////////////////////////////////////////////////

        public static string ChecksummedUID(string uid, bool bChecksum = true)
        {
            // NOTE:  IF THIS METHOD IS MODIFIED, ALSO UPDATE THE GetNewUID() method
            // So they are compatible, or you could break the reconciliation of GUIDs!!!!
            string strNewUID = null;
            int nChecksum1 = 0;
            int nChecksum2 = 0;

            // Input shorter than 32 characters is returned unchanged and never checked.
            if (uid.Length < 32) { return uid; }

            // Any existing checksum past 32 characters is dropped and computed again from the GUID
            // itself.
            uid = uid.Substring(0, 32);

            // Don't add checksum if false
            if (!bChecksum) { return uid; }

            // Guid.Parse throws if the first 32 characters are not hexadecimal.
            Guid g = Guid.Parse(uid);
            byte[] invGUID = g.ToByteArray();

            // Bytes 0 through 3
            int i = 3;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 0);

            // Bytes 5 through 4
            i = 5;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 4);

            // Bytes 7 through 6
            i = 7;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i -= 1;
            } while (i >= 6);

            // Bytes 8 through 15
            i = 8;
            do
            {
                nChecksum1 = (nChecksum1 + invGUID[i]) % 256;
                nChecksum2 = (nChecksum2 + nChecksum1) % 256;
                strNewUID += invGUID[i].ToString("X2");
                i += 1;
            } while (i <= 15);

            // Append the checksums
            strNewUID += nChecksum1.ToString("X2");
            strNewUID += nChecksum2.ToString("X2");

            return strNewUID.ToUpper();
        }

        ////////////////////////////////////////////////////////////////////////////////////
    }
}
