/*
 * Converts version 3 document records, place-name lookup tables and per-document name links into
 * version 4 document models. ProcessDocuments walks the version 3 documents one at a time, each
 * inside its own data-access transaction. For each one it builds a new document from the mapped
 * template and fills the common fields through ProcessCommonDoc. It then appends one subject per
 * linked person or business through ProcessDocSubjLink, which fills that subject's detail row
 * through BuildDynDetails. XRefSources, XRefPeople, XRefBusinesses and AccessDatesDict are only
 * read here, so they need their entries before ProcessDocuments runs; each saved document is
 * recorded in XRefDocuments. FillPlacePartDicts loads the place lookup tables and resets their
 * cross-reference maps, and ProcessPlacePart writes one lookup table as place-part rows.
 */
namespace Fenvalix.DataService
{
    #region

    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Windows;

    using Fenvalix.AccessSupport;
    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.DataService.Wrappers;

    #endregion

    public partial class SQLiteDataService : IDataService
    {
        #region Document Conversion

        /// <summary>
        /// Each document is saved and added to XRefDocuments, skipped, or sent to the catch, and in
        /// every case the loop moves on to the next one. Progress is reported with the count of
        /// converted documents, so skipped or failed documents do not advance it.
        /// </summary>
        private void ProcessDocuments(V3Migration v3Data)
        {
            List<Dictionary<string, string>> v3Docs = v3Data.Documents;
            // Each time the converted count passes 500, 1000, 1500 and so on, the loop yields once
            // more through DoEvents and raises this threshold by 500.
            int nextMsg = 500;
            this.ConversionLogMessage(string.Format("Found {0} documents in version 3 database.", v3Docs.Count), ELogPriority.Information, true);

            this.BeginConversionTask("Processing document records...", v3Docs.Count);
            DocumentDataModelVM v4DataModelVM;
            // template_v3 and iDescList cache the descriptor list of the last template loaded.
            // They live outside the loop so that consecutive documents sharing a template code
            // reuse the list instead of querying again.
            long? template_v3 = null;
            List<CommonFieldModel> iDescList = new List<CommonFieldModel>();
            // Declared outside the try so the catch can name the document in its error message.
            long docIDv3 = 0;

            foreach (Dictionary<string, string> v3Doc in v3Docs)
            {
                try
                {
                    // Every path out of the try body closes this transaction before the next
                    // document. The skip paths and normal completion pass true, and only the catch
                    // passes false.
                    _SQLiteDataAccess.BeginTransaction();
                    // A record without a DocumentTypeID is dropped silently: no log entry and no
                    // progress update.
                    if (!v3Doc.ContainsKey("DocumentTypeID"))
                    {
                        _SQLiteDataAccess.CloseTransaction(true);
                        continue;
                    }
                    string v3DocTypeID = v3Doc["DocumentTypeID"];
                    long docTypeID_v3 = long.Parse(v3DocTypeID);

                    // The DocumentID key is read directly, so a record lacking it, or holding
                    // non-numeric text, throws and ends up in the catch.
                    docIDv3 = long.Parse(v3Doc["DocumentID"]);
                    long? titleID_v3  = null;
                    if (v3Doc.ContainsKey("TitleID"))
                    {
                        string v3TitleID = v3Doc["TitleID"];
                        if (!string.IsNullOrEmpty(v3TitleID))
                        {
                            titleID_v3 = long.Parse(v3TitleID);
                        }
                    }

                    string updatedBy_v3 = "";
                    if (v3Doc.ContainsKey("UpdatedBy"))
                    {
                        updatedBy_v3 = v3Doc["UpdatedBy"];
                    }
                    // A template code of zero or less sends the document to the else branch, which
                    // logs an invalid document type.
                    long template_v4 = this.GetTemplateCode(v3DocTypeID);
                    DateTime? updateDate_v3 = null;
                    if (v3Doc.ContainsKey("UpdateDate"))
                    {
                        // The text is converted as a Date. When the key is absent, the created and
                        // updated dates later fall back to the current UTC time.
                        updateDate_v3 = (DateTime?)DataContentLib.TextToObject(v3Doc["UpdateDate"], EInfoValueType.Date);
                    }

                    if (template_v4 > 0)
                    {
                        v4DataModelVM = this.CreateNewDocument(template_v4);
                        // DocumentID is set to -1 before saving, and the source is cleared so that
                        // only a mapped title sets it.
                        v4DataModelVM.DocumentID = -1;
                        v4DataModelVM.SOURCEID = null;
                        v4DataModelVM.V3DocID = docIDv3;
                        // A title ID that is absent or zero leaves the document without a source
                        // and without a download date.
                        if (titleID_v3.HasValue && (titleID_v3 > 0))
                        {
                            if (this.XRefSources.ContainsKey(titleID_v3.GetValueOrDefault()))
                            {
                                v4DataModelVM.SOURCEID = this.XRefSources[titleID_v3.GetValueOrDefault()];
                                v4DataModelVM.SOURCE = this.GetSource(v4DataModelVM.SOURCEID.GetValueOrDefault());
                            }
                            else
                            {
                                // The missing source goes both to the general log and, as an
                                // error, to the conversion log. The document itself is still
                                // converted, without a source.
                                LogUtil.Log(string.Format("Version 3 source {0} missing in v3 document {1}.", titleID_v3, docIDv3), ELogPriority.Information);
                                this.ConversionLogMessage(string.Format("Source missing in version 3 database for version 3 document ID {0}.", docIDv3), ELogPriority.Error, true);
                                v4DataModelVM.SOURCEID = null;
                            }
                            if (this.AccessDatesDict.ContainsKey(titleID_v3.GetValueOrDefault()))
                            {
                                long accessDate = this.AccessDatesDict[titleID_v3.GetValueOrDefault()];
                                if (accessDate > 0)
                                {
                                    // Adding DownloadDate to the version 3 record before
                                    // ProcessCommonDoc lets a descriptor whose version 3 field
                                    // name is DownloadDate pick up the title's access date like
                                    // any other column. An access date of zero is not added.
                                    v3Doc.Add("DownloadDate", accessDate.ToString());
                                }
                            }
                        }
                        // The created and updated fields get the same researcher and date, because
                        // the record supplies only UpdatedBy and UpdateDate.
                        v4DataModelVM.CREATEDBYID = V4ResearcherID(updatedBy_v3);
                        v4DataModelVM.CREATEDDATE = V4UpdateDate(updateDate_v3.GetValueOrDefault(DateTime.Now.ToUniversalTime()));
                        v4DataModelVM.UPDATEDBYID = V4ResearcherID(updatedBy_v3);
                        v4DataModelVM.UPDATEDDATE = V4UpdateDate(updateDate_v3.GetValueOrDefault(DateTime.Now.ToUniversalTime()));

                        // Descriptors are fetched only when the template code differs from the
                        // cached one. For example, documents with template codes A, A, B cause two
                        // queries: one for A, then one for B.
                        if (v4DataModelVM.TEMPLATECODE != template_v3)
                        {
                            IEnumerable<CommonFieldModel> opDescList = this._SQLiteDataAccess.GetTemplateV3FieldsInfoDescriptors(v4DataModelVM.TEMPLATECODE.GetValueOrDefault());
                            if (opDescList != null)
                            {
                                template_v3 = v4DataModelVM.TEMPLATECODE;
                                iDescList = opDescList.ToList();
                                // An empty descriptor list resets the cache to null, so the next
                                // document with the same template queries again and is skipped
                                // again if the list is still empty.
                                if (iDescList.Count == 0)
                                {
                                    this.ConversionLogMessage(($"Empty set of descriptors for templatecode {v4DataModelVM.TEMPLATECODE}."), ELogPriority.Error, true);
                                    template_v3 = null;
                                    _SQLiteDataAccess.CloseTransaction(true);
                                    continue;
                                }
                            }
                            else
                            {
                                // A null result skips the document, and the cache keeps the
                                // earlier template code and its descriptor list.
                                this.ConversionLogMessage(($"Version 3 has unidentified templatecode {v4DataModelVM.TEMPLATECODE}."), ELogPriority.Error, true);
                                _SQLiteDataAccess.CloseTransaction(true);
                                continue;
                            }
                        }

                        // Version 3: tblDocCommon
                        this.ProcessCommonDoc(v3Doc, v4DataModelVM, iDescList);

                        // Version 3: tblv3DocSP, tblDocSBU, tblDocPP or tblDocBevital, plus related tblSourcePortions, tblDocRelationships or tblBevitalLDSInfo
                        // One line in doc details for each name in the doc
                        List<Dictionary<string, string>> docWdetails = v3Data.GetDetailsForDoc(docIDv3, docTypeID_v3, "People", v4DataModelVM.TEMPLATECODE.GetValueOrDefault());
                        // lineNo starts at -1 and rises by one before each accepted link, so the
                        // first accepted subject uses detail row 0. The same counter continues
                        // through the business loop, so business rows follow person rows.
                        int lineNo = -1;
                        int linesCount = docWdetails.Count;
                        double pctline = 0;
                        // Documents with more than 40 detail rows get their own progress display.
                        if (linesCount > 40)
                        {
                            this.BeginLongDocConversion(linesCount);
                        }
                        foreach (Dictionary<string, string> docSubjLink in docWdetails)
                        {
                            long personID_v3 = 0;

                            if (docSubjLink.ContainsKey("PersonID"))
                            {
                                personID_v3 = long.Parse(docSubjLink["PersonID"]);
                            }
                            // Rows without a positive PersonID add no subject but still count
                            // toward the percentage. XRefPeople is indexed directly, so every
                            // positive person ID must already be mapped there.
                            if (personID_v3 > 0)
                            {
                                lineNo += 1;
                                this.ProcessDocSubjLink(docSubjLink, lineNo, this.XRefPeople[personID_v3], v4DataModelVM, ESubjectType.Person, iDescList);
                            }
                            if (linesCount > 40)
                            {
                                pctline += 1;
                                // pctline counts every row visited. For 41 rows, after the 20th
                                // row the display shows (int)(20 / 41 * 100) = 48.
                                this.UpdateLongDocConversion((int)((pctline / linesCount) * 100));
                            }
                        }
                        // The list is cleared before the variable is reused for the business rows.
                        docWdetails.Clear();

                        // Version 3 has this only for Record Mapping
                        if (this.XRefBusinesses.Count > 0)
                        {
                            // Business rows are read only when XRefBusinesses has entries, since
                            // each accepted business ID is looked up in it directly.
                            docWdetails = v3Data.GetDetailsForDoc(docIDv3, docTypeID_v3, "Business", v4DataModelVM.TEMPLATECODE.GetValueOrDefault());
                            foreach (Dictionary<string, string> docSubjLink in docWdetails)
                            {
                                long businessID_v3 = 0;
                                // BusinessLinkedID takes precedence. BusinessID is used only when
                                // the linked ID is absent and the template is not one of the two
                                // listed codes.
                                if (docSubjLink.ContainsKey("BusinessLinkedID"))
                                {
                                    businessID_v3 = long.Parse(docSubjLink["BusinessLinkedID"]);
                                }
                                else if (docSubjLink.ContainsKey("BusinessID") && v4DataModelVM.TEMPLATECODE != 50922030588007640 && v4DataModelVM.TEMPLATECODE != 50922030588237734 )
                                {
                                    businessID_v3 = long.Parse(docSubjLink["BusinessID"]);
                                }
                                if (businessID_v3 > 0)
                                {
                                    lineNo += 1;
                                    this.ProcessDocSubjLink(docSubjLink, lineNo, this.XRefBusinesses[businessID_v3], v4DataModelVM, ESubjectType.Business, iDescList);
                                }
                            }

                            docWdetails.Clear();
                        }

                        // There were certain versions 3 templates that had place info outside the name table
                        switch (v4DataModelVM.TEMPLATECODE)
                        {
                            // These templates get FillDocCommonPlaces after all subjects are
                            // added, using the same descriptor list; other templates skip this
                            // step.
                            case Constants.DOC_VOTERSLIST_TEMPLATECODE:
                            case Constants.DOC_IRISHVAL_TEMPLATECODE:
                            case Constants.DOC_BIRTH_TEMPLATECODE:
                            case Constants.DOC_BURIAL_TEMPLATECODE:
                            case Constants.DOC_DEATH_TEMPLATECODE:
                            case Constants.DOC_MARRIAGE_TEMPLATECODE:
                            case Constants.DOC_IRISHTITHE_TEMPLATECODE:
                            case Constants.DOC_SSDI_TEMPLATECODE:
                            case Constants.DOC_DEED_TEMPLATECODE:
                            case Constants.DOC_GENERIC_TEMPLATECODE:
                            case Constants.DOC_NATURALIZATION_TEMPLATECODE:
                                this.FillDocCommonPlaces(v4DataModelVM, iDescList);
                                break;
                        }

                        // Saving happens only after common fields, subjects and places are filled,
                        // and still inside this document's transaction.
                        this.DataContentLib.SaveDocumentModel(v4DataModelVM, false);

                        // Maps the version 3 document ID to DocumentID as it stands after the
                        // save. Dictionary.Add throws if this version 3 ID is already present,
                        // which sends the document to the catch.
                        this.XRefDocuments.Add(docIDv3, v4DataModelVM.DocumentID);
                        if (linesCount > 50)
                        {
                            this.EndLongDocConversion();
                        }
                    }
                    else
                    {
                        // No document is created for an unmapped type, but the transaction is
                        // still closed and progress reported.
                        this.ConversionLogMessage(string.Format("Invalid document type for document {0}.", docIDv3), ELogPriority.Error, true);
                    }
                    _SQLiteDataAccess.CloseTransaction(true);
                    // EndRowConversion receives the converted count, not the loop position.
                    this.EndRowConversion(this.XRefDocuments.Count);
                    // Yielding after every document keeps the interface responding during a long
                    // conversion.
                    DBUtils.DoEvents();
                }
                catch (Exception ex)
                {
                    // This is the only place the transaction is closed with false. The error is
                    // logged twice and shown in a dialog, and then the loop continues with the
                    // next document.
                    this._SQLiteDataAccess.CloseTransaction(false);
                    this.ConversionLogMessage(string.Format("Error while converting version 3 document {0}. [{1}]", docIDv3, ex.Message), ELogPriority.Error, true);
                    LogUtil.LogException(ex);
                    this._dialogService.ShowExceptionMessage(
                        "An error occurred while upgrading your Fenvalix database file.",
                        "Contact Fenvalix support.",
                        ex.Message);
                    // The long-document progress is ended here whether or not it was begun for
                    // this document.
                    this.EndLongDocConversion();
                }
                // This check sits after the try, so it runs for skipped and failed documents too.
                if (this.XRefDocuments.Count > nextMsg)
                {
                    nextMsg += 500;
                    DBUtils.DoEvents();
                }
            }
            
            // ClearCurrentDocument runs once, after all documents.
            this.EndConversionTask();
            this.ConversionLogMessage(string.Format("Conversion of {0} documents completed.", this.XRefDocuments.Count), ELogPriority.Information, true);
            this.ClearCurrentDocument();
        }

        /// <summary>
        /// Loads nine version 3 place lookup tables into dictionaries keyed by ID, and gives each a
        /// new empty cross-reference map, discarding any earlier mappings. The task is sized at 10
        /// and advanced through steps 1 to 9, one step per table.
        /// </summary>
        private void FillPlacePartDicts(V3Migration v3Data)
        {
            this.BeginConversionTask("Reading place name lookup records...", 10);
            this.cityDict = v3Data.GetLookupDict("tblCities");
            this.XRefCities = new Dictionary<long, long>();
            this.EndRowConversion(1);
            this.ConversionLogMessage(string.Format("Found {0} city names in version 3 database.", this.cityDict.Count), ELogPriority.Information, true);
            this.countryDict = v3Data.GetLookupDict("tblCountry");
            this.XRefCountries = new Dictionary<long, long>();
            this.EndRowConversion(2);
            this.ConversionLogMessage(string.Format("Found {0} country names in version 3 database.", this.countryDict.Count), ELogPriority.Information, true);
            this.countyDict = v3Data.GetLookupDict("tblCounty");
            this.XRefCounties = new Dictionary<long, long>();
            this.EndRowConversion(3);
            this.ConversionLogMessage(string.Format("Found {0} county names in version 3 database.", this.countyDict.Count), ELogPriority.Information, true);
            this.parishDict = v3Data.GetLookupDict("tblParish");
            this.XRefParishes = new Dictionary<long, long>();
            this.EndRowConversion(4);
            this.ConversionLogMessage(string.Format("Found {0} parish names in version 3 database.", this.parishDict.Count), ELogPriority.Information, true);
            this.stateDict = v3Data.GetLookupDict("tblState");
            this.XRefStates = new Dictionary<long, long>();
            this.EndRowConversion(5);
            this.ConversionLogMessage(string.Format("Found {0} state names in version 3 database.", this.stateDict.Count), ELogPriority.Information, true);
            this.townshipDict = v3Data.GetLookupDict("tblTownship");
            this.XRefTownships = new Dictionary<long, long>();
            this.EndRowConversion(6);
            this.ConversionLogMessage(string.Format("Found {0} township names in version 3 database.", this.townshipDict.Count), ELogPriority.Information, true);
            this.villageDict = v3Data.GetLookupDict("tblVillage");
            this.XRefVillages = new Dictionary<long, long>();
            this.EndRowConversion(7);
            this.ConversionLogMessage(string.Format("Found {0} village names in version 3 database.", this.villageDict.Count), ELogPriority.Information, true);
            this.streetDict = v3Data.GetLookupDict("tblStreet");
            this.XRefStreets = new Dictionary<long, long>();
            this.EndRowConversion(8);
            this.ConversionLogMessage(string.Format("Found {0} street names in version 3 database.", this.streetDict.Count), ELogPriority.Information, true);
            this.farmDict = v3Data.GetLookupDict("tblFarm");
            this.XRefFarms = new Dictionary<long, long>();
            this.EndRowConversion(9);
            // The task ends before the farm count is logged, so that message appears after the
            // progress closes.
            this.EndConversionTask();
            this.ConversionLogMessage(string.Format("Found {0} farm names in version 3 database.", this.farmDict.Count), ELogPriority.Information, true);
        }

        /// <summary>
        /// Inserts each entry of one lookup dictionary as a PLACEPART row, with the dictionary key
        /// as INFOTYPECODE and the text as PLACENAME.
        /// </summary>
        private void ProcessPlacePart(Dictionary<long, string> dict)
        {
            // The try surrounds the whole loop, so the first failing insert stops the remaining
            // entries. The error is logged and shown, and the method returns normally.
            try
            {
                foreach (KeyValuePair<long, string> kp in dict)
                {
                    var pp = new PLACEPART
                                 {
                                     PLACENAME = kp.Value, 
                                     INFOTYPECODE = kp.Key
                                 };
                    this._SQLiteDataAccess.InsertRecord<PLACEPART>(pp);
                }
            }
            catch (Exception exp)
            {
                LogUtil.LogException(exp);
                this.DialogService().ShowExceptionMessage(
                    "Place part failed to be added to the database", 
                    "Contact Fenvalix support.", 
                    exp.Message);
            }
        }

        /// <summary>
        /// Copies the document-level version 3 columns into the common record, matching columns to
        /// fields through the template descriptors.
        /// </summary>
        private void ProcessCommonDoc(Dictionary<string, string> v3Doc, DocumentDataModelVM v4DataModelVM, List<CommonFieldModel> iDescList)
        {
            // Records[0] is read outside the try, so a document without a common record throws to
            // ProcessDocuments instead of being handled here.
            dynamic rec = v4DataModelVM.CommonContent.Records[0];
            try
            {
                // The media and display fields are reset first. MediaFilePath is preferred, and
                // File is used only when MediaFilePath is absent.
                v4DataModelVM.PRIMARYMEDIAID = null;
                v4DataModelVM.DISPLAYONEDIT = null;
                if (v3Doc.ContainsKey("MediaFilePath"))
                {
                    string mediaFilePath = v3Doc["MediaFilePath"];
                    v4DataModelVM.PRIMARYMEDIAID = GetPrimaryMediaID(mediaFilePath);
                }
                else if (v3Doc.ContainsKey("File"))
                {
                    string mediaFilePath = v3Doc["File"];
                    v4DataModelVM.PRIMARYMEDIAID = GetPrimaryMediaID(mediaFilePath);
                }

                foreach (CommonFieldModel idesc in iDescList)
                {
                    // Only non-detail descriptors apply here; detail descriptors are handled per
                    // subject in BuildDynDetails.
                    if (idesc.ISDETAIL == 0)
                    {
                        string v3FieldName = idesc.C3FIELDNAME;
                        switch (v3FieldName)
                        {
                            // These five columns are handled by ProcessDocuments itself, so they
                            // are not copied as fields.
                            case "DocumentID":
                            case "TitleID":
                            case "UpdatedBy":
                            case "UpdateDate":
                            case "DocumentTypeID":
                                break;
                            default:
                                // A value is written only when four conditions hold: the
                                // descriptor names a column, the record has that column, its text
                                // is non-empty, and the descriptor has no preset value. Otherwise
                                // the field keeps what CreateNewDocument gave it.
                                if (!string.IsNullOrEmpty(v3FieldName))
                                {
                                    if (v3Doc.ContainsKey(v3FieldName))
                                    {
                                        string v3Value = v3Doc[v3FieldName];
                                        if (!string.IsNullOrEmpty(v3Value))
                                        {
                                            // Some templates have a preset value for this field in v3, which will be used in v4
                                            // Also some v3 templates have fewer fields than the same v4 template
                                            if (string.IsNullOrEmpty(idesc.PRESETVALUE))
                                            {
                                                // The dynamic record is indexed by the descriptor
                                                // code as a string, and the text is converted to the
                                                // descriptor's value type.
                                                rec[idesc.INFODESCCODE.ToString()] = DataContentLib.TextToObject(v3Value, (EInfoValueType)idesc.VALUETYPE);
                                            }
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure is logged and shown but not rethrown, so ProcessDocuments still saves
                // the document with whatever fields were set before the failure.
                LogUtil.LogException(ex);
                this._dialogService.ShowExceptionMessage(
                    "An error occurred while upgrading your Fenvalix database file.",
                    "Contact Fenvalix support.",
                    ex.Message);
            }
        }

        /// <summary>
        /// Maps version 3 flag text to "0" or "1" using the trimmed upper-case text. Text that is
        /// exactly "0" or "1" after trimming is returned as given, with any spaces kept.
        /// </summary>
        private string ConvertToBooleanCompatible(string value)
        {
            string valueup = value.ToUpper().Trim();
            if (valueup == "0" || valueup == "1")
            {
                return value;
            }

            // "-1" is treated as true.
            if (valueup == "-1")
            {
                return "1";
            }

            // Text starting with any of these nine letters becomes "1", and anything else,
            // including an empty string, becomes "0". For example, "yes" gives "1" and "No" gives
            // "0".
            if (valueup.StartsWith("Y") || 
                valueup.StartsWith("T") ||
                valueup.StartsWith("X") ||
                valueup.StartsWith("R") ||
                valueup.StartsWith("O") ||
                valueup.StartsWith("B") || 
                valueup.StartsWith("D") ||
                valueup.StartsWith("U") ||
                valueup.StartsWith("C"))
            {
                return "1";
            }

            return "0";
        }

        /// <summary>
        /// Fills one detail row of the document from a version 3 link row. It uses descriptors
        /// marked as detail whose SUBJECTTYPE is 0 (any subject) or equal to this subject type.
        /// </summary>
        private void BuildDynDetails(Dictionary<string, string> docSubjLink, int lineNo, DocumentDataModelVM v4DataModelVM, ESubjectType subjType, List<CommonFieldModel> iDescList)
        {
            // The row is picked by lineNo outside the try, so the detail content must already hold
            // a record at that index or the exception reaches the caller.
            dynamic drec = v4DataModelVM.DetailContent.Records[lineNo];
            try
            {

                foreach (CommonFieldModel idesc in iDescList)
                {
                    if (idesc.ISDETAIL == 1 && (idesc.SUBJECTTYPE == 0 || idesc.SUBJECTTYPE == (int)subjType))
                    {
                        string v3FieldName = idesc.C3FIELDNAME;
                        switch (v3FieldName)
                        {
                            case "DocumentID":
                            case "TitleID":
                            case "UpdatedBy":
                            case "UpdateDate":
                            case "DocumentTypeID":
                                break;
                            default:
                                if (!string.IsNullOrEmpty(v3FieldName))
                                {
                                    if (docSubjLink.ContainsKey(v3FieldName))
                                    {
                                        string v3Value = docSubjLink[v3FieldName];
                                        // Boolean descriptors get their text normalized unless the
                                        // column name contains "Yes/No" or the value is already
                                        // exactly "0" or "1".
                                        if (idesc.VALUETYPE == (long)EInfoValueType.Boolean && !v3FieldName.Contains("Yes/No") && v3Value != "0" && v3Value != "1")
                                        {
                                            // For example, a Boolean column Read holding "yes" is
                                            // cleared and not written. Another Boolean column
                                            // holding "Y" becomes "1", and one holding an empty
                                            // value becomes "0", which is then written.
                                            switch (v3FieldName)
                                            {
                                                // Version 3 uses these fields both to indicate a person, and a text value about the person. 
                                                // If this detached field contains something other than a 0 or 1, it must indicate a text value.
                                                // Skip these fields if they contain text values.

                                                case "Primary":
                                                case "English":
                                                case "Males21":
                                                case "French":
                                                case "Read":
                                                case "Write":
                                                case "ReadWrite":
                                                    v3Value = string.Empty;
                                                    break;
                                                default:
                                                    v3Value = ConvertToBooleanCompatible(v3Value);
                                                    break;
                                            }
                                        }

                                        // Empty values are skipped, so a cleared text value leaves
                                        // the field unset.
                                        if (!string.IsNullOrEmpty(v3Value))
                                        {
                                            drec[idesc.INFODESCCODE.ToString()] = DataContentLib.TextToObject(v3Value, (EInfoValueType)idesc.VALUETYPE);
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and shown without being rethrown, so ProcessDocSubjLink and
                // the document conversion carry on.
                LogUtil.LogException(ex);
                this._dialogService.ShowExceptionMessage(
                    "An error occurred while upgrading your Fenvalix database file.",
                    "Contact Fenvalix support.",
                    ex.Message);
            }
        }

        /// <summary>
        /// Appends one subject to the document, copies the link's names, page, line, principal flag
        /// and role, and then fills its detail row. When several keys feed the same field, the
        /// later check wins.
        /// </summary>
        private void ProcessDocSubjLink(Dictionary<string, string> docSubjLink, int lineNo, long subjID, DocumentDataModelVM v4DataModelVM, ESubjectType subjType, List<CommonFieldModel> iDescList)
        {
            // The new subject goes at the current end of DocSubjects, so index is its position
            // after Add.
            int index = v4DataModelVM.DocSubjects.Count;
            v4DataModelVM.DocSubjects.Add(this.DataContentLib.NewSubjDocument(index, (int)subjType, v4DataModelVM));
            v4DataModelVM.DocSubjects[index].SUBJDOCLINK.SUBJECTID = subjID;
            v4DataModelVM.DocSubjects[index].Subject.SUBJECTID = subjID;
            // SUBJECTID is set on both the link and the subject, and AcceptChanges is called on
            // the subject only after its ID is set.
            v4DataModelVM.DocSubjects[index].Subject.AcceptChanges();
            if (subjType == ESubjectType.Person)
            {
                if (docSubjLink.ContainsKey("SurnameID"))
                {
                    // For a person, SurnameID goes to ACTUALNAME1 and GivenID to ACTUALNAME2.
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME1 = docSubjLink["SurnameID"];
                }
                if (docSubjLink.ContainsKey("GivenID"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME2 = docSubjLink["GivenID"];
                }
                if (docSubjLink.ContainsKey("Page"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.PAGE = docSubjLink["Page"];
                }
                if (docSubjLink.ContainsKey("Line"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Line"];
                }
                if (docSubjLink.ContainsKey("LineNo"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["LineNo"];
                }
                if (docSubjLink.ContainsKey("Order"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Order"];
                }
                v4DataModelVM.DocSubjects[index].HASDETAILS = true;
                if (docSubjLink.ContainsKey("Primary"))
                {
                    // Only the exact text "1" marks the principal subject; any other value gives
                    // false.
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ISPRINCIPALSUBJECT = docSubjLink["Primary"] == "1";
                }
                if (docSubjLink.ContainsKey("RoleID"))
                {
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RoleID"];
                }
                if (docSubjLink.ContainsKey("RelationID"))
                {
                    // RelationID overrides RoleID when both exist.
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RelationID"];
                }
            }
            else if (subjType == ESubjectType.Business)
            {
                // For a business, ACTUALNAME1 takes Company over AKA over Name, and the surname
                // and given name move to ACTUALNAME2 and ACTUALNAME3.
                if (docSubjLink.ContainsKey("Name"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME1 = docSubjLink["Name"];
                }
                if (docSubjLink.ContainsKey("AKA"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME1 = docSubjLink["AKA"];
                }
                if (docSubjLink.ContainsKey("Company"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME1 = docSubjLink["Company"];
                }
                if (docSubjLink.ContainsKey("SurnameID"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME2 = docSubjLink["SurnameID"];
                }
                if (docSubjLink.ContainsKey("GivenID"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME3 = docSubjLink["GivenID"];
                }
                if (docSubjLink.ContainsKey("Page"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.PAGE = docSubjLink["Page"];
                }
                if (docSubjLink.ContainsKey("Line"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Line"];
                }
                if (docSubjLink.ContainsKey("LineNo"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["LineNo"];
                }
                if (docSubjLink.ContainsKey("Order"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Order"];
                }
                v4DataModelVM.DocSubjects[index].HASDETAILS = true;
                if (docSubjLink.ContainsKey("Primary"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ISPRINCIPALSUBJECT = docSubjLink["Primary"] == "1";
                }
                if (docSubjLink.ContainsKey("RoleID"))
                {
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RoleID"];
                }
                if (docSubjLink.ContainsKey("RelationID"))
                {
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RelationID"];
                }
            }
            else if (subjType == ESubjectType.Building)
            {
                // Page is read without a key check, so a building link must carry a Page column.
                v4DataModelVM.DocSubjects[index].SUBJDOCLINK.PAGE = docSubjLink["Page"];
                if (docSubjLink.ContainsKey("BuildingName"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ACTUALNAME1 = docSubjLink["BuildingName"];
                }
                if (docSubjLink.ContainsKey("Line"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Line"];
                }
                if (docSubjLink.ContainsKey("LineNo"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["LineNo"];
                }
                if (docSubjLink.ContainsKey("Order"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.LINE = docSubjLink["Order"];
                }
                v4DataModelVM.DocSubjects[index].HASDETAILS = true;
                if (docSubjLink.ContainsKey("Primary"))
                {
                    v4DataModelVM.DocSubjects[index].SUBJDOCLINK.ISPRINCIPALSUBJECT = docSubjLink["Primary"] == "1";
                }
                if (docSubjLink.ContainsKey("RoleID"))
                {
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RoleID"];
                }
                if (docSubjLink.ContainsKey("RelationID"))
                {
                    v4DataModelVM.DocSubjects[index].ROLE = docSubjLink["RelationID"];
                }
            }

            // Details are built for every subject type, using the same lineNo to pick the detail
            // row.
            this.BuildDynDetails(docSubjLink, lineNo, v4DataModelVM, subjType, iDescList);
        }

        #endregion
    }
}
