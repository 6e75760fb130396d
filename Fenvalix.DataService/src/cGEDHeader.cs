/*
 * Represents the HEAD block of a GEDCOM file, both for writing and for reading. A parameterless
 * instance starts from defaults for export, and Print renders its properties as GEDCOM lines. The
 * path constructor instead fills the properties by walking the file's header with a GedcomReader,
 * setting HeaderSuccessful to false if the header cannot be read. Reading tracks nesting depth by
 * counting element and end-element nodes, and uses two flags to decide whether a NAME or VERS tag
 * belongs to the source system or to the GEDC block.
 */
using Fenvalix.Common;
using System;
using System.Text;
using System.Xml;

namespace Fenvalix.DataService
{
    public class cGEDHeader : cGEDObject
    {
        #region Class Members

        public string Source { get; set; } = "FENVALIX";

        public string Version { get; set; } = SystemInfo.ApplicationVersion();

        public string Name { get; set; } = "Fenvalix";

        public string Corp { get; set; } = "Sample Software Co";

        public string Addr1 { get; set; } = "";

        public string Addr2 { get; set; } = "";    

        public string Addr3 { get; set; } = "";

        public string Phone { get; set; } = "";

        public string Destination { get; set; } = "";

        public string Date { get; set; } = "";

        public string CharEncoding { get; set; } = "UTF-8";

        public string GedcomVers { get; set; } = "5.5.1";

        public string GedForm { get; set; } = "LINEAGE-LINKED";

        public string Filename { get; set; } = "";

        /// <summary>
        /// Starts true and is set to false only by ReadHeader, so a parameterless instance always
        /// reports success.
        /// </summary>
        public bool HeaderSuccessful { get; set; } = true;

        #endregion

        #region Constructors    

        public cGEDHeader() : base()
        {

        }

        /// <summary>
        /// Failures inside the reading loop are logged and only clear HeaderSuccessful; the reader
        /// is created before that try block, so an exception from creating it reaches the caller of
        /// this constructor.
        /// </summary>
        public cGEDHeader(string FilePath) : this()
        {
            this.ReadHeader(FilePath);
        }

        #endregion
        #region Readers

        private void ReadHeader(string FilePath)
        {
            GedcomReader moGedReader = new GedcomReader(FilePath, "");

            // -1 means outside any top-level record; HEAD is processed at -1 and then raises the
            // depth, so its direct children such as SOUR, DEST, DATE and GEDC are seen at 0.
            int miLevel = -1;
            bool mbHeader = false;
            // These two flags remember which level-0 tag owns the following NAME or VERS; for "1
            // SOUR X", "2 VERS A", "1 GEDC", "2 VERS B" the first VERS goes to Version and the
            // second to GedcomVers.
            bool mbSource = false;
            bool mbGedcVers = false;
            bool mbReadComplete = false;

            try
            {
                // The loop ends once mbReadComplete is set, either when the header's end element
                // brings the depth back to -1 or when the first top-level record is not HEAD.
                while (moGedReader.Read() && !mbReadComplete)
                {
                    //Check for the root element
                    if (moGedReader.Name == "GEDCOM")
                    {
                        miLevel = -1;
                        continue;
                    }
                    else if (moGedReader.NodeType == XmlNodeType.EndElement)//Record end element tag
                    {
                        miLevel--;

                        if (miLevel == -1)
                        {
                            mbReadComplete = true;
                            continue;
                        }

                    }

                    if (moGedReader.NodeType != XmlNodeType.Element) continue;

                    string lsTag = moGedReader.Name;
                    string lsText = "";

                    //Concatenate Attribute Values
                    for (int liAtt = 0; liAtt <= moGedReader.AttributeCount - 1; liAtt++)
                    {
                        lsText += moGedReader.GetAttribute(liAtt);
                        if (liAtt < moGedReader.AttributeCount - 1 & moGedReader.AttributeCount > 1) lsText += " | ";
                    }

                    // Inside the header the tag alone picks the property; only DATE and the
                    // default case look at the depth, so a DATE nested under another tag is
                    // ignored.
                    if (mbHeader == true)
                    {

                        switch (lsTag.ToUpper())
                        {
                            case (@"NAME"):
                                if (mbSource == true) this.Name = lsText;
                                break;
                            case (@"VERS"):
                                if (mbSource == true) this.Version = lsText;
                                else if (mbGedcVers == true) this.GedcomVers = lsText;
                                break;
                            case (@"SOUR"):
                                this.Source = lsText;
                                mbSource = true;
                                mbGedcVers = false;
                                break;
                            case (@"DEST"):
                                this.Destination = lsText;
                                mbSource = false;
                                mbGedcVers = false;
                                break;
                            case (@"CHAR"):
                                this.CharEncoding = lsText;
                                mbSource = false;
                                mbGedcVers = false;
                                break;
                            case (@"DATE"):
                                if (miLevel == 0)
                                {
                                    this.Date = lsText;
                                    mbSource = false;
                                    mbGedcVers = false;
                                }
                                break;
                            case (@"FORM"):
                                this.GedForm = lsText;
                                break;
                            // GEDC holds no value of its own; it only routes the VERS that follows
                            // to GedcomVers.
                            case (@"GEDC"):
                                mbGedcVers = true;
                                mbSource = false;
                                break;
                            case (@"FILE"):
                                this.Filename = lsText;
                                mbSource = false;
                                mbGedcVers = false;
                                break;
                            // Any other level-0 tag ends the SOUR or GEDC context so later NAME or
                            // VERS tags are ignored, while a deeper unknown tag such as CORP under
                            // SOUR keeps the context.
                            default:
                                if (miLevel == 0)
                                {
                                    mbSource = false;
                                    mbGedcVers = false;
                                }
                                break;
                        }
                    }
                    else if (miLevel == -1)
                    {
                        // Reaching HEAD clears the properties a header normally carries, so ones
                        // missing from the file read back as empty rather than as export defaults;
                        // Addr1 to Addr3, Phone and Filename keep their current values.
                        if (moGedReader.Name == "HEAD")
                        {
                            mbHeader = true;
                            mbReadComplete = false;
                            this.Name = "";
                            this.Version = "";
                            this.Source = "";
                            this.Corp = "";
                            this.Date = "";
                            this.Destination = "";
                            this.GedForm = "";
                            this.GedcomVers = "";
                            this.CharEncoding = "";
                        }
                        else
                        {//Not in Header when before starting INDI block

                            // A first record that is not HEAD still sets the completion flag, so
                            // no warning is logged and HeaderSuccessful stays true.
                            mbReadComplete = true;
                        }

                    }
                    miLevel++;
                }

                moGedReader.Close();

                // Only a stream that ends before the header closes gets here, since both ways of
                // finishing set the flag.
                if (!mbReadComplete)
                {
                    LogUtil.Log("Error reading GEDCOM file header.  Invalid format.", ELogPriority.Warning);
                    HeaderSuccessful = false;

                }

            }
            catch (System.Exception excep)
            {
                LogUtil.Log("Error reading GEDCOM file header", ELogPriority.Warning);
                LogUtil.LogException(excep);
                HeaderSuccessful = false;
            }

        }
        #endregion

        /// <summary>
        /// Builds the HEAD block with one line per tag at its GEDCOM level, skipping the optional
        /// address, phone, destination and file lines when empty; address lines nest under CORP at
        /// level 3 with continuations at level 4.
        /// </summary>
        public StringBuilder Print()
        {
            StringBuilder lsbFile = new StringBuilder();

            //Date format
            string lsDtFormat = "dd MMM yyyy";

            lsbFile.AppendLine("0 HEAD");
            lsbFile.AppendLine("1 SOUR " + this.Source);
            lsbFile.AppendLine("2 VERS " + this.Version);
            lsbFile.AppendLine("2 NAME " + this.Name);
            lsbFile.AppendLine("2 CORP " + this.Corp);
            if (!string.IsNullOrEmpty(this.Addr1)) lsbFile.AppendLine("3 ADDR " + this.Addr1);
            if (!string.IsNullOrEmpty(this.Addr2)) lsbFile.AppendLine("4 CONT " + this.Addr2);
            if (!string.IsNullOrEmpty(this.Addr3)) lsbFile.AppendLine("4 CONT " + this.Addr3);
            if (!string.IsNullOrEmpty(this.Phone)) lsbFile.AppendLine("3 PHON " + this.Phone);
            if (!string.IsNullOrEmpty(Destination)) lsbFile.AppendLine("1 DEST " + this.Destination);
            // Always writes today's date in "dd MMM yyyy" form, with the current culture's month
            // abbreviation, and ignores the Date property.
            lsbFile.AppendLine("1 DATE " + DateTime.Today.ToString(lsDtFormat));
            if (!string.IsNullOrEmpty(Filename)) lsbFile.AppendLine("1 FILE " + this.Filename);
            lsbFile.AppendLine("1 GEDC");
            lsbFile.AppendLine("2 VERS " + this.GedcomVers);
            lsbFile.AppendLine("2 FORM " + this.GedForm);
            lsbFile.AppendLine("1 CHAR " + this.CharEncoding);

            return lsbFile;
        }
    }
}
