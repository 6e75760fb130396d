/*
 * Builds one editable detail record for a subject-document link and appends it to the given data
 * set. It starts from the stored detail content (or an empty set during a database version
 * migration) and adds fixed subject fields, link items and blank template fields. It then attaches
 * group-required name rules chosen by subject type. Finally it copies identity and name values
 * onto the new record as dynamic properties and sets lock flags from them.
 */
namespace Fenvalix.DataService {
    public partial class DataContentLib {
        private void FillDetailedContent(Fenvalix.Models.DocumentSubjectModel subjDocItem, DynDataSet subjDocDetailData) {
            System.Collections.Generic.Dictionary<string, object> detailContent;
            // During a database version migration the stored details are not read at all, so the
            // record is built only from the subject, the link and the template.
            if (DataSvc.IsDbVersionMigration())
            {
                detailContent = new System.Collections.Generic.Dictionary<string, object>();
            }
            else
            {
                detailContent = GetDetailContent(subjDocItem);
            }
            // This is computed before any fixed keys are added, so it reflects only stored content
            // or a non-empty ACTUALNAME. In migration mode it therefore depends on ACTUALNAME
            // alone.
            subjDocItem.HASDETAILS = detailContent.Count > 0 || !string.IsNullOrEmpty(subjDocItem.ACTUALNAME);
            string idText, personNameKey1, personNameKey2, businessNameKey, nameValueKey, buildingNameKey, shipNameKey, artifactNameKey;
            ValidatingExpandoVM record;
            dynamic lastRecord;
            // A negative id gives an empty SUBJECTID. A null id also gives empty text, because the
            // lifted comparison is false and the interpolation renders null as "". Zero gives "0".
            if (subjDocItem.SUBJDOCLINK.SUBJECTID < 0)
            {
                // Dictionary.Add throws on a duplicate key, so the stored content from
                // GetDetailContent must not already contain SUBJECTID or any of the fixed keys
                // added below.
                detailContent.Add("SUBJECTID", TextToObject("", Fenvalix.Common.EInfoValueType.String));
            }
            else
            {
                detailContent.Add("SUBJECTID", TextToObject($"{subjDocItem.SUBJDOCLINK.SUBJECTID}", Fenvalix.Common.EInfoValueType.String));
            }
            detailContent.Add("SUBJECTTYPE", TextToObject($"{subjDocItem.Subject.SUBJECTTYPE}", Fenvalix.Common.EInfoValueType.Num));
            detailContent.Add("ALTERNATEID", TextToObject(subjDocItem.Subject.ALTERNATEID, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("NAME", TextToObject(subjDocItem.NAME, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ACTUALNAME", TextToObject(subjDocItem.ACTUALNAME, Fenvalix.Common.EInfoValueType.String));
            // The role for the actual name always starts empty, whatever is stored.
            detailContent.Add("ACTUALNAMEROLE", TextToObject(string.Empty, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("Name1", TextToObject(subjDocItem.Subject.Name1, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("Name2", TextToObject(subjDocItem.Subject.Name2, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("Name3", TextToObject(subjDocItem.Subject.Name3, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("Name4", TextToObject(subjDocItem.Subject.Name4, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ALIAS", TextToObject(subjDocItem.Subject.ALIAS, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("NICKNAME", TextToObject(subjDocItem.Subject.NICKNAME, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ALTFIELD1", TextToObject(subjDocItem.Subject.ALTFIELD1, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ALTFIELD2", TextToObject(subjDocItem.Subject.ALTFIELD2, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT1DATE", TextToObject(subjDocItem.Subject.EVENT1DATE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT1LOCATION", TextToObject(subjDocItem.Subject.EVENT1LOCATION, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT2DATE", TextToObject(subjDocItem.Subject.EVENT2DATE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT2LOCATION", TextToObject(subjDocItem.Subject.EVENT2LOCATION, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT3DATE", TextToObject(subjDocItem.Subject.EVENT3DATE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EVENT3LOCATION", TextToObject(subjDocItem.Subject.EVENT3LOCATION, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM0PLACE", TextToObject(subjDocItem.Subject.ADM0PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM1PLACE", TextToObject(subjDocItem.Subject.ADM1PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM2PLACE", TextToObject(subjDocItem.Subject.ADM2PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM3PLACE", TextToObject(subjDocItem.Subject.ADM3PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM4PLACE", TextToObject(subjDocItem.Subject.ADM4PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ADM5PLACE", TextToObject(subjDocItem.Subject.ADM5PLACE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("PLACELATITUDE", TextToObject(subjDocItem.Subject.PLACELATITUDE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("PLACELONGITUDE", TextToObject(subjDocItem.Subject.PLACELONGITUDE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EXTRA1", TextToObject(subjDocItem.Subject.EXTRA1, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EXTRA2", TextToObject(subjDocItem.Subject.EXTRA2, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("EXTRA3", TextToObject(subjDocItem.Subject.EXTRA3, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("ENTITYTYPE", TextToObject(subjDocItem.Subject.ENTITYTYPE, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("DESCRIPTION", TextToObject(subjDocItem.Subject.DESCRIPTION, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("OTHERSURNAMES", TextToObject(subjDocItem.Subject.OTHERSURNAMES, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("MARRIEDNAMES", TextToObject(subjDocItem.Subject.MARRIEDNAMES, Fenvalix.Common.EInfoValueType.String));
            detailContent.Add("SEX", TextToObject(subjDocItem.Subject.SEX, Fenvalix.Common.EInfoValueType.String));
            // The bool is turned into "1" or "0" text so TextToObject can convert it with the
            // Boolean value type.
            detailContent.Add("ISLIVING", TextToObject(subjDocItem.Subject.ISLIVING ? "1" : "0", Fenvalix.Common.EInfoValueType.Boolean));
            detailContent.Add("REMARKS", TextToObject(subjDocItem.Subject.REMARKS, Fenvalix.Common.EInfoValueType.String));
            idText = $"{subjDocItem.SUBJDOCLINK.SUBJECTID}";
            // Null, zero and negative ids all count as unsaved. For example, NAME "Smith" with id
            // 42 gives "Smith  [42]", and with a null id gives "Smith  [New]" (two spaces before
            // the bracket).
            if (subjDocItem.SUBJDOCLINK.SUBJECTID.GetValueOrDefault() <= 0) {
                idText = "New";
            }

            detailContent.Add("ROWHEADER", TextToObject($"{subjDocItem.NAME}  [{idText}]", Fenvalix.Common.EInfoValueType.String));
            // This value is stored as a raw bool rather than passed through TextToObject.
            detailContent.Add("COPYSOURCE", false);
            // The sort-value keys may already come from the stored content, so a blank entry is
            // added only when they are missing. This keeps stored sort values.
            if (!detailContent.ContainsKey("BIRTHDATESORTVALUE"))
            {
                detailContent.Add("BIRTHDATESORTVALUE", string.Empty);
            }

            if (!detailContent.ContainsKey("EVENTDATESORTVALUE"))
            {
                detailContent.Add("EVENTDATESORTVALUE", string.Empty);
            }

            if (!detailContent.ContainsKey("DEATHDATESORTVALUE"))
            {
                detailContent.Add("DEATHDATESORTVALUE", string.Empty);
            }

            // Link items are added after the fixed keys and before the template pass, so the loop
            // below only fills template fields that none of these sources supplied.
            AddDetailItemsFromSubjDocLink(detailContent, subjDocItem);
            // Each of these keys ends up holding the detail code of the template field with the
            // matching info type. If several fields share a type, the last one in template order
            // wins. An empty key means no such field, and the rule for it is then skipped.
            personNameKey1 = "";
            personNameKey2 = "";
            businessNameKey = "";
            nameValueKey = "";
            buildingNameKey = "";
            shipNameKey = "";
            artifactNameKey = "";
            // Template keys that are already present are left untouched. Keys that do not parse as
            // a long are skipped entirely.
            foreach (System.Collections.Generic.KeyValuePair<string, object> detailDef in _TemplateLib.GetDetailDefs())
            {
                if (!detailContent.ContainsKey(detailDef.Key))
                {
                    Fenvalix.Models.DOCUMENTDETAILSCONTENT contentRec = new Fenvalix.Models.DOCUMENTDETAILSCONTENT();
                    // A CONTENTID of -1 marks a placeholder record that has no stored row yet. It
                    // is appended to DetailContentRecs alongside the record's entry.
                    contentRec.CONTENTID = -1L;
                    if (long.TryParse(detailDef.Key, out var infoDescCode))
                    {
                        Fenvalix.Models.FieldModel fieldModel = _TemplateLib.GetDetailsFieldModel(infoDescCode);
                        contentRec.SUBJECTDOCUMENTID = subjDocItem.SUBJDOCLINK.SUBJECTDOCUMENTID;
                        contentRec.INFODESCCODE = infoDescCode;
                        contentRec.INFOTYPECODE = fieldModel.INFOTYPECODE;
                        contentRec.PRIMARYCLASSIFICATION = 0;
                        contentRec.SORTVALUE = "";
                        contentRec.VALUE = "";
                        contentRec.VALUESTRING = "";
                        contentRec.ISDETAIL = false;
                        contentRec.INPLACESUMMARY = fieldModel.INPLACESUMMARY;
                        contentRec.VALUETYPE = fieldModel.VALUETYPE;
                        contentRec.ISPLACETYPE = fieldModel.ISPLACETYPE;
                        contentRec.ISSOURCEDETAIL = fieldModel.ISSOURCEDETAIL;
                        contentRec.ISSOURCEFIELD = fieldModel.ISSOURCEFIELD;
                        contentRec.SORTABLE = fieldModel.SORTABLE;
                        contentRec.SORTTYPE = fieldModel.SORTTYPE;
                        contentRec.TABLENAMEID = fieldModel.TABLENAMEID;
                        contentRec.SUBJECTTYPE = fieldModel.SUBJECTTYPE;
                        contentRec.ROLECODE = fieldModel.ROLECODE;
                        subjDocItem.DetailContentRecs.Add(contentRec);
                        // The record's VALUE stays empty. Only the dictionary entry receives the
                        // preset value when the field model defines one.
                        string initialValue = string.Copy(contentRec.VALUE);
                        if (!string.IsNullOrEmpty(fieldModel.PRESETVALUE))
                        {
                            initialValue = fieldModel.PRESETVALUE;
                        }

                        // These checks are independent ifs, so a field is recorded under every
                        // name kind whose constant equals its info type.
                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_SURNAME_INFOTYPECODE)
                        {
                            personNameKey1 = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE)
                        {
                            personNameKey2 = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE)
                        {
                            shipNameKey = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE)
                        {
                            buildingNameKey = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE)
                        {
                            businessNameKey = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE)
                        {
                            nameValueKey = infoDescCode.ToString();
                        }

                        if (fieldModel.INFOTYPECODE == Common.Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE)
                        {
                            artifactNameKey = infoDescCode.ToString();
                        }

                        // Boolean fields get "0" on the content record. This does not change
                        // initialValue, which was captured above and is what the dictionary entry
                        // receives.
                        if (contentRec.VALUETYPE == Fenvalix.Common.EInfoValueType.Boolean && string.IsNullOrEmpty(contentRec.VALUE))
                        {
                            contentRec.VALUE = "0";
                            contentRec.VALUESTRING = "0";
                        }

                        // The entry key is the parsed code written back as text, so a template key
                        // such as "0305" is checked under that spelling but added as "305".
                        detailContent.Add($"{contentRec.INFODESCCODE}", TextToObject(initialValue, fieldModel.VALUETYPE));
                    }
                }
            }

            // HASDETAILS is added last, after the template pass, and keeps the value computed
            // before any keys were added.
            detailContent.Add("HASDETAILS", TextToObject(subjDocItem.HASDETAILS ? "1" : "0", Fenvalix.Common.EInfoValueType.Boolean));
            // The cast throws InvalidCastException if the data set returns any other record type.
            // The group-required calls below depend on this type.
            record = (ValidatingExpandoVM)subjDocDetailData.AddNewRecord(detailContent);
            // Only subject types 1, 2, 4, 8 and 16 get type-specific rules; any other value adds
            // none. The name-value field is grouped with the type's own name field for every
            // listed type except 1.
            switch (subjDocItem.Subject.SUBJECTTYPE)
            {
                // For type 1 the surname and given-name fields share one message, so filling
                // either one satisfies the group.
                case 1:
                    if (!string.IsNullOrEmpty(personNameKey1))
                    {
                        record.AddRequiredToGroup(personNameKey1, "At least one of the name values is required.");
                    }

                    if (!string.IsNullOrEmpty(personNameKey2))
                    {
                        record.AddRequiredToGroup(personNameKey2, "At least one of the name values is required.");
                    }

                    break;
                case 2:
                    if (!string.IsNullOrEmpty(businessNameKey))
                    {
                        record.AddRequiredToGroup(businessNameKey, "A name for the business is required.");
                    }

                    if (!string.IsNullOrEmpty(nameValueKey))
                    {
                        record.AddRequiredToGroup(nameValueKey, "A name value is required.");
                    }

                    break;
                case 4:
                    if (!string.IsNullOrEmpty(buildingNameKey))
                    {
                        record.AddRequiredToGroup(buildingNameKey, "A building name is required.");
                    }

                    if (!string.IsNullOrEmpty(nameValueKey))
                    {
                        record.AddRequiredToGroup(nameValueKey, "A name value is required.");
                    }

                    break;
                case 8:
                    if (!string.IsNullOrEmpty(shipNameKey))
                    {
                        record.AddRequiredToGroup(shipNameKey, "A ship name is required.");
                    }

                    if (!string.IsNullOrEmpty(nameValueKey))
                    {
                        record.AddRequiredToGroup(nameValueKey, "A name value is required.");
                    }

                    break;
                case 16:
                    if (!string.IsNullOrEmpty(artifactNameKey))
                    {
                        record.AddRequiredToGroup(artifactNameKey, "A name for the artifact is required.");
                    }

                    if (!string.IsNullOrEmpty(nameValueKey))
                    {
                        record.AddRequiredToGroup(nameValueKey, "A name value is required.");
                    }

                    break;
            }

            // ACTUALNAME and NAME join the required group for every subject type.
            record.AddRequiredToGroup("ACTUALNAME", "A name is required (in details of this subject).");
            record.AddRequiredToGroup("NAME", "A subject name is required.");
            // Group-required checks are enforced only when SUBJECTID reads as non-empty text,
            // which ties them to the id branch near the top of this method.
            record.ApplyGroupRequired = !string.IsNullOrEmpty((record["SUBJECTID"] ?? string.Empty).ToString());
            // The record appended by AddNewRecord is expected to be the last one. It is read back
            // as dynamic, so the property assignments below are resolved at run time.
            lastRecord = subjDocDetailData.Records[subjDocDetailData.Records.Count - 1];
            lastRecord.LinkedIndex = subjDocItem.SUBJDOCLINK.SUBJECTDOCUMENTID;
            lastRecord.SubjectID = subjDocItem.SUBJDOCLINK.SUBJECTID;
            lastRecord.SubjectType = subjDocItem.Subject.SUBJECTTYPE;
            // These read the values just stored under Name1 to Name4 and SEX; a null value there
            // would make ToString throw.
            lastRecord.Surname = lastRecord["Name1"].ToString();
            lastRecord.GivenName = lastRecord["Name2"].ToString();
            lastRecord.Title = lastRecord["Name3"].ToString();
            lastRecord.Suffix = lastRecord["Name4"].ToString();
            lastRecord.Sex = lastRecord["SEX"].ToString();
            // The name counts as locked as soon as either the surname or the given name is
            // non-empty, and is unlocked only when both are empty.
            lastRecord.NameLocked = !(string.IsNullOrEmpty(lastRecord.Surname) && string.IsNullOrEmpty(lastRecord.GivenName));
            // Sex is locked whenever any sex value is present.
            lastRecord.SexLocked = !string.IsNullOrEmpty(lastRecord.Sex);
        }
    }
}
