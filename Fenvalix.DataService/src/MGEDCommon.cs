/*
 * Static helpers for GEDCOM text: building a name value in the "given /surname/" form, mapping
 * month numbers to English names, and scanning a GEDCOM file for the source system named in its
 * header. The scan drives a GedcomReader through its node stream and tracks nesting depth by
 * counting element and end-element nodes. Once the reader is open, it is closed on each path that
 * leaves the scan. Errors while opening or reading are shown to the user in message boxes and
 * turned into an empty result.
 */
using Fenvalix.Common;
using System;
using System.Windows;
using System.Xml;

namespace Fenvalix.DataService
{
    public static class MGEDCommon
    {

        static MGEDCommon()
        {
        }

        /// <summary>
        /// Closes the reader before handing back the value, so each early return from the scan
        /// releases the file.
        /// </summary>
        private static string CloseAndReturn(GedcomReader pReader, string pValue)
        {
            pReader.Close();
            return pValue;
        }

        /// <summary>
        /// Null parts count as empty and each part is trimmed; for given "G", surname "S", prefix
        /// "P" and no suffix the result is "P G /S/". When every part is empty the bare " //" trims
        /// to "//" and an empty string is returned instead.
        /// </summary>
        public static string FormatName(string pGiven, string pSurname, string pPrefix, string pSuffix)
        {
            var GenNameToGedcom = default(string);
            if (pGiven == null) pGiven = "";
            if (pSurname == null) pSurname = "";
            if (pPrefix == null) pPrefix = "";
            if (pSuffix == null) pSuffix = "";
            GenNameToGedcom = pGiven.Trim() + " /" + pSurname.Trim() + "/";
            if (pPrefix.Length > 0) GenNameToGedcom = pPrefix.Trim() + " " + GenNameToGedcom;
            if (pSuffix.Length > 0) GenNameToGedcom = GenNameToGedcom + " " + pSuffix.Trim();
            if (GenNameToGedcom.Trim() == "//") GenNameToGedcom = string.Empty;
            return GenNameToGedcom;
        }

        /// <summary>
        /// Returns the text of the SOUR tag directly under HEAD, but only once the first record
        /// after the header has closed; an empty path, an unopenable file, an error, or a file that
        /// ends before such a record closes all give an empty string.
        /// </summary>
        public static string GetGedSource(string gedFilePath)
        {
            // -1 means outside any top-level record; a record's opening element is processed at -1
            // and then raises the depth, so HEAD's direct children are seen at 0.
            int liLevel = -1;
            GedcomReader moGedReader = null;

            string lsSource = "";
            bool lbIndiBlock = false;
            bool lbFamBlock = false;
            bool lbSourBlock = false;
            bool lbRepoBlock = false;
            bool lbHeader = false;
            bool lbMedia = false;

            try
            {
                if (string.IsNullOrEmpty(gedFilePath)) return "";

                try
                {
                    moGedReader = new GedcomReader(gedFilePath, "");
                }
                catch (Exception)
                {
                    MessageBox.Show("External GEDCOM file is invalid or missing.", "Error while opening external GEDCOM file", MessageBoxButton.OK, MessageBoxImage.Hand);
                }

                // Opening failed and was already reported, so there is no reader to read or close.
                if (moGedReader == null) return "";

                while (moGedReader.Read())
                {

                    // The root element resets the depth so the first record is again processed at
                    // -1.
                    if (moGedReader.Name == "GEDCOM")
                    {

                        liLevel = -1;
                        continue;

                    }
                    else if (moGedReader.NodeType == XmlNodeType.EndElement)//Record end element tag
                    {

                        // Each end element closes one open element; only the one that brings the
                        // depth back to -1 ends a whole record.
                        liLevel = checked(liLevel - 1);
                        if (liLevel != -1) continue;
                        // Closing the header only clears the flag so the scan moves on to the next
                        // record; closing any other flagged record ends the search with the source
                        // found so far.
                        if (lbHeader == true)
                        {
                            lbHeader = false;
                            continue;
                        }   
                        else if (lbIndiBlock == true)
                            return CloseAndReturn(moGedReader, lsSource);
                        else if (lbFamBlock == true)
                            return CloseAndReturn(moGedReader, lsSource);
                        else if (lbSourBlock == true)
                            return CloseAndReturn(moGedReader, lsSource);
                        else if (lbRepoBlock == true)
                            return CloseAndReturn(moGedReader, lsSource);
                        else if (lbMedia)
                            return CloseAndReturn(moGedReader, lsSource);
                        else
                            continue;
                    }


                    // Only element nodes carry tags and values; other kinds are skipped without
                    // changing the depth.
                    if (moGedReader.NodeType != XmlNodeType.Element) continue;

                    string lsTag = moGedReader.Name;
                    // Attribute values are joined with " | " between them and none after the last,
                    // so values "x" and "y" become "x | y".
                    string lsText = "";

                    //Concatenate Attribute Values
                    for (int liAtt = 0; liAtt < moGedReader.AttributeCount; liAtt++)
                    {
                        lsText = lsText + moGedReader.GetAttribute(liAtt);
                        if (liAtt < moGedReader.AttributeCount - 1 & moGedReader.AttributeCount > 1) lsText = lsText + " | ";
                    }

                    if (lbHeader == true)
                    {       
                        switch (lsTag.ToUpper())
                        {
                            case ("NAME"):
                            case ("VERS"):
                            case ("DEST"):
                            case ("DATE"):
                            case ("CHAR"):
                            case ("FORM"):
                            case ("GEDC"):
                                break;
                            // Depth 0 limits this to HEAD's own SOUR line, not a SOUR nested
                            // deeper under another header tag.
                            case ("SOUR"):
                                if (liLevel == 0)
                                    lsSource = lsText;
                                break;
                            default:

                                break;
                        }
                    }
                    else if (liLevel == -1)
                    {//Not in any top-level record block identified below
                        // Every top-level tag other than HEAD sets one of the record flags, the
                        // default case included, so the close of that record ends the scan.
                        switch (moGedReader.Name)
                        {
                            case "HEAD":
                                // Clearing the source here means a later HEAD starts fresh instead
                                // of keeping an earlier value.
                                lbHeader = true;
                                lsSource = "";
                                break;
                            case "INDI":
                                lbIndiBlock = true;
                                break;
                            case "FAM":
                                lbFamBlock = true;
                                break;
                            case "SOUR":
                                lbSourBlock = true;
                                break;
                            case "REPO":
                                lbRepoBlock = true;
                                break;
                            case "_PLAC":
                                lbMedia = true;
                                break;
                            default:
                                lbMedia = true;
                                break;
                        }

                    }
                    // Counts this element as open; its matching end element undoes this.
                    liLevel += 1;
                }


                moGedReader.Close();
            }
            catch (System.Exception ex)
            {
                // Any failure during the scan is shown to the user, the reader is closed if it
                // exists, and the caller gets an empty string.
                MessageBox.Show(ex.Message + "\r\nGEDCOM Source could not be identified.", "Error while reading external GEDCOM file", MessageBoxButton.OK, MessageBoxImage.Hand);
                if (moGedReader != null)
                {
                    moGedReader.Close();
                }
                return "";
            }

            return "";
        }

        /// <summary>
        /// Maps 1 to "January" through 12 to "December"; any other number, including 0 or 13,
        /// returns null.
        /// </summary>
        public static string GetMonthNameByNumber(int Month)
        {
            string GetMonthNameByNumber = default;
            switch (Month)
            {
                case 1:
                    {
                        GetMonthNameByNumber = "January";
                        break;
                    }

                case 2:
                    {
                        GetMonthNameByNumber = "February";
                        break;
                    }

                case 3:
                    {
                        GetMonthNameByNumber = "March";
                        break;
                    }

                case 4:
                    {
                        GetMonthNameByNumber = "April";
                        break;
                    }

                case 5:
                    {
                        GetMonthNameByNumber = "May";
                        break;
                    }

                case 6:
                    {
                        GetMonthNameByNumber = "June";
                        break;
                    }

                case 7:
                    {
                        GetMonthNameByNumber = "July";
                        break;
                    }

                case 8:
                    {
                        GetMonthNameByNumber = "August";
                        break;
                    }

                case 9:
                    {
                        GetMonthNameByNumber = "September";
                        break;
                    }

                case 10:
                    {
                        GetMonthNameByNumber = "October";
                        break;
                    }

                case 11:
                    {
                        GetMonthNameByNumber = "November";
                        break;
                    }

                case 12:
                    {
                        GetMonthNameByNumber = "December";
                        break;
                    }
            }

            return GetMonthNameByNumber;
        }
    }
}
