using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Security.Permissions;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// To retrieve DocumentDetail value for a list from DOCUMENTDETAILSCONTENT and add the value in LISTVALUELOOKUP and populate the id in DOCUMENTDETAILSCONTENT
        /// </summary>
        /// <param name="infoType"></param>
        public void ChangeDetailtoListLink(Int64 infoType)
        {
            string sqlQuery = "SELECT * FROM DOCUMENTDETAILSCONTENT WHERE INFOTYPECODE = @InfoType;";
            var DocumentDetailValueList = _ClzConnection.Query(sqlQuery, new { InfoType = infoType }, buffered: true);
            string listValueId = ""; // lv.LISTVALUEID
            // When no details match the info type, nothing is read or written.
            if (DocumentDetailValueList != null)
            {
                foreach (var ddvDetail in DocumentDetailValueList)
                {
                    // A null detail value is stored and matched as an empty string, so all null
                    // details share one list entry.
                    string strVal = ddvDetail.VALUE ?? "";
                    var newValList = new LISTVALUELOOKUP() { INFOTYPECODE = infoType, VALUE = strVal };
                    LISTVALUELOOKUP lv = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val", new { newITC = infoType.ToString(), val= strVal }).FirstOrDefault();
                    if (lv != null)
                    {
                        // Reuses an existing lookup row with the same info type and value, so
                        // repeated runs and duplicate detail values map to one list entry instead
                        // of inserting copies.
                        listValueId = lv.LISTVALUEID.GetValueOrDefault().ToString();
                    }
                    else
                    {
                        // Only this insert is enlisted in the current transaction; the lookup
                        // query above and the update below run without it.
                        listValueId = _ClzConnection.Insert(newValList, transaction: _ClzTransaction).ToString();
                    }
                    // Fill the DocumentDetailContent table with LISTVALUEID
                    try
                    {
                        DOCUMENTDETAILSCONTENT clzDocumentDetailsContent = new DOCUMENTDETAILSCONTENT()
                        {
                            CONTENTID = ddvDetail.CONTENTID,
                            SUBJECTDOCUMENTID = ddvDetail.SUBJECTDOCUMENTID,
                            INFODESCCODE = ddvDetail.INFODESCCODE,
                            INFOTYPECODE = ddvDetail.INFOTYPECODE,
                            PRIMARYCLASSIFICATION = (int)ddvDetail.PRIMARYCLASSIFICATION,
                            SORTVALUE = ddvDetail.SORTVALUE,
                            VALUE = listValueId
                        };
                        UpdateRecord(clzDocumentDetailsContent);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        _DialogService.ShowExceptionMessage("An attempt to update the document details failed.", "Contact Fenvalix support.", ex.Message);
                    }
                }
            }
        }
        /// <summary>
        /// Should be called only once to change the relevant subject EntityTypeIDs for updated versions
        /// </summary>
        /// <param name="subjType"></param>
        /// 
        public void UpdateSubjectDocLinkEntityTypes(ESubjectType subjType)
        {
            long infoType = 0;
            switch (subjType)
            {
                // Organization, People and any other type have no list-based detail to convert, so
                // the method returns without changes.
                case ESubjectType.ALL: return;    // none
                case ESubjectType.Person: return;    // none
                case ESubjectType.Business: infoType = Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE; break;
                // Thing converts two info types: this one first, then the one set below, which is
                // converted after the switch.
                case ESubjectType.Building: // list of named thingTypes
                    infoType = Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE;
                    ChangeDetailtoListLink(infoType);
                    infoType = Constants.SUBJ_DOC_BLDG_OWNERNAME_INFOTYPECODE;
                    break;
                case ESubjectType.Ship: infoType = Constants.SUBJ_SHIPTYPE_INFOTYPECODE; break;
                case ESubjectType.Artifact: infoType = Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE; break;
                default: return;
            }
            // Runs a second time on data already converted would look up the stored ids as values
            // and create list entries for them, so this should run once per database.
            ChangeDetailtoListLink(infoType);
        }


        /// <summary>
        /// Change subjectdoclink entitytypes from LISTVALUELOOKUP
        /// </summary>
        public void UpdateSubjectReferences(int subjectType)
        {
            var subjList = _ClzConnection.GetList<SUBJECT>("where SUBJECTTYPE=@stype", new { stype = subjectType.ToString() });
            foreach (var sub in subjList)
            {
                // Only Place, Thing, Event and Recurring subjects carry an entity type that points
                // at a list entry; other types are skipped.
                switch ((ESubjectType)subjectType)
                {
                    case ESubjectType.Building:
                    case ESubjectType.Artifact:
                    case ESubjectType.Business:
                    case ESubjectType.Ship:
                        if (sub.ENTITYTYPEID.HasValue)
                        {
                            var valueType = sub.ENTITYTYPEID.Value;
                            // Check that value type exists otherwise clear it
                            var lv = GetRecord<LISTVALUELOOKUP>(valueType);
                            if (lv is null)
                            {
                                // Clearing the dangling reference leaves the subject in place
                                // while removing a link to a list entry that no longer exists.
                                sub.ENTITYTYPEID = null; // clear and allow the user to pick another one
                                _ClzConnection.Update(sub);
                            }
                        }
                        break;
                    default: continue;
                }
            }
        }

        /// <summary>
        /// For new installs this will clear out sources with no MediaTypeID in the new tables
        /// </summary>
        public void UpdateSourceMediaTypeReferences()
        {
            var sourceList = _ClzConnection.GetList<SOURCE>("where MEDIATYPEID IS NOT NULL");
            foreach (var srce in sourceList)
            {
                // The query already excludes null media types, so the zero fallback is not
                // expected to be used.
                var valueType = srce.MEDIATYPEID.HasValue ? srce.MEDIATYPEID.Value : 0;
                // Check that value type exists otherwise clear it
                var lv = GetRecord<LISTVALUELOOKUP>(valueType);
                if (lv is null)
                {
                    // A media type that points at a missing list entry is cleared instead of
                    // deleting the source.
                    srce.MEDIATYPEID = null;
                    _ClzConnection.Update(srce);
                }
            }
        }

        #region "Helper Methods"

        /// <summary>
        /// Get all "UniqueID" attributed properties or, if no type is attributed, get all 
        /// properties explicitly attributed with "Key" or by the duplicate Dapper key (as
        /// there may be conflicts amongst 3rd party - use the local "UniqueID".
        /// 
        /// Note: This does not convey a primary key attribute that Dapper or EF would recognize
        ///   as a table ID used by the engine and not the underlying storage layer.
        /// 
        /// </summary>
        /// <param name="entity"></param>
        /// <returns></returns>
        private IEnumerable<PropertyInfo> GetUniqueIDProperties(object entity)
        {
            Type type = entity.GetType();
            return GetUniqueIDProperties(type);
        }
        private IEnumerable<PropertyInfo> GetUniqueIDProperties(Type type)
        {
            var idProps = type.GetProperties()
                .Where(p => p.GetCustomAttributes(true)
                .Any(attr => attr.GetType().Name == typeof(UniqueIDAttribute).Name)).ToList();

            // Falls back to key properties only when no property carries the unique id attribute.
            return idProps.Any()
                ? idProps
                : GetIDProperties(type);
        }

        /// <summary>
        /// Get all "Id" or explicitly attributed "Key" attributed properties.
        /// Note: May not actually be a "Key" table column... but EntityConnector
        ///   does use attrib to id the properties for its purposes
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        private IEnumerable<PropertyInfo> GetIDProperties(Type type)
        {
            var idProps = type.GetProperties()
                .Where(p => p.GetCustomAttributes(true)
                .Any(attr => attr.GetType().Name == typeof(KeyAttribute).Name)).ToList();

            // With no key attribute present, any property named Id in any casing is used; the
            // result may be empty.
            return idProps.Any()
                ? idProps
                : type.GetProperties().Where(p => p.Name.Equals("Id", StringComparison.OrdinalIgnoreCase));
        }
        #endregion


        /// <summary>
        /// Links exist looking at an alt target that a source has linked to, might need to 
        /// change the target ID for several sources, always going with the one first found,
        /// if get a dupe error delete the one - should work in theory because alt targets
        /// are not unique at all.
        /// </summary>
        /// <param name="oldValue"></param>
        /// <param name="newValue"></param>
        /// <returns></returns>
        public int UpdateAltTargetID(Int64 oldValue, Int64 newValue)
        {
            int success = 0;
            IEnumerable<ALTERNATETARGETLINK> atLinks = GetRecordList<ALTERNATETARGETLINK>("WHERE TARGETID = @NewValue", new { NewValue = newValue });
            // If links to the new target already exist, the old ones are deleted instead of
            // re-pointed, and the method returns 0 even when rows are deleted.
            if (atLinks != null && atLinks.Count() > 0)
            {
                DeleteListByField<ALTERNATETARGETLINK>(oldValue, "TARGETID");
            }
            else
            {
                string sql = $"UPDATE ALTERNATETARGETLINK SET TARGETID = @NewValue " +
                             $" WHERE TARGETID = @OldValue";
                // Returns the number of re-pointed rows; 0 when no link had the old target id.
                success = _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
            }
            return success;
        }
        /// <summary>
        /// The "TARGETID" can be either an objectLink or an excerpt so just try to change the id
        /// if get a dupe error delete the one with the old value. 
        /// </summary>
        /// <param name="oldValue"></param>
        /// <param name="newValue"></param>
        /// <returns></returns>
        public int UpdateObjTargetID(Int64 oldValue, Int64 newValue)
        {
            int success = 0;
            IEnumerable<RESEARCHTARGETLINK> bsLinks = GetRecordList<RESEARCHTARGETLINK>("WHERE TARGETID = @NewValue", new { NewValue = newValue });
            // Same rule as for alternate target links: existing links on the new id win, the old
            // ones are removed and 0 is returned.
            if (bsLinks != null && bsLinks.Count() > 0)
            {
                DeleteListByField<RESEARCHTARGETLINK>(oldValue, "TARGETID");
            }
            else
            {
                string sql = $"UPDATE RESEARCHTARGETLINK SET TARGETID = @NewValue " +
                             $" WHERE TARGETID = @OldValue";
                success = _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
            }
            return success;
        }
    }
}
