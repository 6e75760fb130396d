/*
 * Pairs fields of a source template with fields of a target template, and turns the pairs into
 * tables from source description codes to target description codes. TemplateChangeProcessing sorts
 * the visible, content-type-0 fields of both sides into per-subject lists and a common list. It
 * then pairs each source entry with a target found by info type, subject type and role code, and
 * rebuilds the unmapped lists. BuildMappingDictionaries reads those shared lists:
 * FillHiddenConversions adds pairs for hidden, table, panel and extended-value fields, the mapped
 * lists add their pairs, and leftover unmapped entries map to 0. AppendUnmappedValueString formats
 * one label-and-value text line.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService
    {

        /// <summary>
        /// Scans the whole artifact target list without stopping at the first hit, so idx ends on
        /// the last matching entry. The method returns true only when exactly one entry matched.
        /// With two matches, idx still points at the second entry but the result is false, and the
        /// caller's &amp;&amp; check then skips the pairing. Role codes are compared as nullable
        /// longs, so a null role matches only a null role.
        /// </summary>
        private bool FindArtifactMatchingTargetField(long infoTypeCode, long subjectType, long? roleCode, out int idx)
        {
            // Counting every hit, rather than breaking on the first, is what lets an ambiguous
            // match be rejected instead of silently taking one candidate.
            int matchCount = 0;
            idx = -1;
            for (int i = 0; i < _MappedArtifactFieldsCollection.Count; i++)
            {
                // Subject type narrows the match only when both the entry and the argument carry a
                // positive subject type. For example, with an entry of subject 0 and an argument
                // of subject 5, the else branch runs and only info type and role code decide.
                if (_MappedArtifactFieldsCollection[i].SUBJECTTYPE > 0 && subjectType > 0)
                {
                    if (_MappedArtifactFieldsCollection[i].INFOTYPECODE == infoTypeCode
                        && _MappedArtifactFieldsCollection[i].SUBJECTTYPE == subjectType
                        && _MappedArtifactFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        matchCount++;
                    }
                }
                else
                {
                    // Here at least one side has a subject type of 0 or less, so that side acts as
                    // a wildcard and subject type is not compared.
                    if (_MappedArtifactFieldsCollection[i].INFOTYPECODE == infoTypeCode
                         && _MappedArtifactFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        matchCount++;
                    }
                }

            }

            // Zero matches and two or more matches both give false, so a caller can trust idx only
            // when the result is true.
            return matchCount == 1;
        }

        /// <summary>
        /// Returns the first common target whose info type equals the argument or forms a known
        /// place pair with it, and stops there. Unlike the per-subject lookups, role code and
        /// subject type play no part here. When nothing matches, the result is false and idx stays
        /// -1.
        /// </summary>
        private bool FindMatchingCommonTargetField(long infoTypeCode, out int idx)
        {
            bool retVal = false;
            idx = -1;
            for (int i = 0; i < _CommonMappedFieldsCollection.Count; i++)
            {
                // TestPlaceParts only recognises ordered pairs, so it is called in both directions
                // to make the place relation symmetric for common fields.
                if (_CommonMappedFieldsCollection[i].INFOTYPECODE == infoTypeCode
                    || TestPlaceParts(_CommonMappedFieldsCollection[i].INFOTYPECODE, infoTypeCode)
                    || TestPlaceParts(infoTypeCode, _CommonMappedFieldsCollection[i].INFOTYPECODE))
                {
                    idx = i;
                    retVal = true;
                    break;
                }
            }

            return retVal;
        }

        /// <summary>
        /// Rebuilds all twelve mappable and mapped lists from the source and target field
        /// collections, then pairs entries automatically. Mappable lists hold source fields and
        /// mapped lists hold target fields. A detail field goes to the list for its subject type
        /// and a non-detail field goes to the common pair. The unmapped lists are rebuilt only
        /// after every pairing pass has finished.
        /// </summary>
        private void TemplateChangeProcessing(long templateCode)
        {

            // Returns before any list is replaced when the current document already uses the
            // source merge document's template, so the existing lists and pairs stay as they are.
            if (this.GetCurrentDocument().TEMPLATECODE == this.GetMergeDocument(ETemplateType.Source).TEMPLATECODE)
                return;

            // Each list gets a new collection instead of being cleared, so nothing from an earlier
            // run survives. Any reference taken to an old collection before this call still sees
            // the old contents.
            _MappablePersonFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _MappedPersonFieldsCollection = new ObservableCollection<MappedFieldModel>();

            _MappableBusFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _MappedBusFieldsCollection = new ObservableCollection<MappedFieldModel>();

            _MappableBldgFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _MappedBldgFieldsCollection = new ObservableCollection<MappedFieldModel>();

            _MappableShipFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _MappedShipFieldsCollection = new ObservableCollection<MappedFieldModel>();

            _MappableArtifactFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _MappedArtifactFieldsCollection = new ObservableCollection<MappedFieldModel>();

            _CommonMappableFieldsCollection = new ObservableCollection<MappedFieldModel>();
            _CommonMappedFieldsCollection = new ObservableCollection<MappedFieldModel>();

            #region Build Source Field Lists

            // Builds one entry per qualifying source field. Only a field that is visible and has
            // content type 0 gets in.
            for (int i = 0; i < _SrcFieldsCollection.Count; i++)
            {
                // exclude serial number fields, and only process visible fields.

                if (_SrcFieldsCollection[i].ISVISIBLE  && _SrcFieldsCollection[i].CONTENTTYPE == 0)
                {
                    // The display text prefers HEADERLABEL and falls back to LABEL when the header
                    // is null or empty. For example, a header of "" with a label of "Name" gives
                    // "Name".
                    MappedFieldModel srcMappedFieldModel = new MappedFieldModel()
                    {
                        IsMapped = false,
                        SrcText = string.IsNullOrEmpty(_SrcFieldsCollection[i].HEADERLABEL)?_SrcFieldsCollection[i].LABEL:_SrcFieldsCollection[i].HEADERLABEL,
                        FieldModel = _SrcFieldsCollection[i],
                        SrcMappingModel = null,
						INFOTYPECODE = _SrcFieldsCollection[i].INFOTYPECODE,
                        ROLECODE = _SrcFieldsCollection[i].ROLECODE,
                        SUBJECTTYPE = _SrcFieldsCollection[i].SUBJECTTYPE
                    };

                    // Detail fields are sorted by subject type. Every other field goes to the
                    // common list, which is paired by info type alone.
                    if (_SrcFieldsCollection[i].ISDETAIL)
                    {
                        // A positive role code appends the role's descriptor in brackets, so
                        // "Name" with a role whose descriptor is "Owner" shows as "Name [Owner]".
                        // A null role or a role of 0 or less leaves the text unchanged.
                        if (srcMappedFieldModel.ROLECODE != null && srcMappedFieldModel.ROLECODE > 0)
                            srcMappedFieldModel.SrcText = srcMappedFieldModel.SrcText + string.Format(" [{0}]", GetRole((long)srcMappedFieldModel.ROLECODE).ROLEDESCRIPTOR);

                        // The long subject type is cast to ESubjectType. A value that matches none
                        // of the cases passes through the switch without being added anywhere.
                        switch ((ESubjectType)srcMappedFieldModel.SUBJECTTYPE)
                        {
                            // A source field with no specific subject is offered in all five
                            // per-subject lists, so each subject's pass can pair it.
                            case ESubjectType.Unknown:
                                {
                                    _MappablePersonFieldsCollection.Add(srcMappedFieldModel);
                                    _MappableBusFieldsCollection.Add(srcMappedFieldModel);
                                    _MappableBldgFieldsCollection.Add(srcMappedFieldModel);
                                    _MappableShipFieldsCollection.Add(srcMappedFieldModel);
                                    _MappableArtifactFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Person:
                                {
                                    _MappablePersonFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Business:
                                {
                                    _MappableBusFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Building:
                                {
                                    _MappableBldgFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Ship:
                                {
                                    _MappableShipFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Artifact:
                                {
                                    _MappableArtifactFieldsCollection.Add(srcMappedFieldModel);
                                    break;
                                }
                            // Vehicle, Airplane and Weapon fields are left out of every list, so
                            // this code never offers them for pairing.
                            case ESubjectType.Vehicle:
                                {
                                    break;
                                }
                            case ESubjectType.Airplane:
                                {
                                    break;
                                }
                            case ESubjectType.Weapon:
                                {
                                    break;
                                }


                        }
                    }
                    else
                    {
                        // Non-detail source fields are collected here whatever their subject type.
                        _CommonMappableFieldsCollection.Add(srcMappedFieldModel);
                    }
                }
            }

            #endregion

            #region Build Target Field Lists

            // Builds the target side with the same visibility and content-type filter as the
            // source loop, so only fields that passed on both sides can be paired.
            for (int i = 0; i < _TargetFieldsCollection.Count; i++)
            {
                if (_TargetFieldsCollection[i].ISVISIBLE && _TargetFieldsCollection[i].CONTENTTYPE == 0)
                {
                    // SrcText starts empty and SrcMappingModel starts null. A null SrcMappingModel
                    // is what marks this target as still free in the pairing passes below.
                    MappedFieldModel targMappedFieldModel = new MappedFieldModel()
                    {
                        IsMapped = false,
                        FieldModel = _TargetFieldsCollection[i],
                        TargetText = string.IsNullOrEmpty(_TargetFieldsCollection[i].HEADERLABEL) ? _TargetFieldsCollection[i].LABEL : _TargetFieldsCollection[i].HEADERLABEL,
                        SrcText = "",
                        SrcMappingModel = null,
                        INFOTYPECODE = _TargetFieldsCollection[i].INFOTYPECODE,
                        ROLECODE = _TargetFieldsCollection[i].ROLECODE,
                        SUBJECTTYPE = _TargetFieldsCollection[i].SUBJECTTYPE
                    };

                    // Detail targets are sorted by subject type exactly as the source entries
                    // were, so each source list is searched only against the target list of the
                    // same subject.
                    if (_TargetFieldsCollection[i].ISDETAIL)
                    {
                        // The role descriptor is appended to TargetText here, mirroring the suffix
                        // added to the source text.
                        if (targMappedFieldModel.ROLECODE != null && targMappedFieldModel.ROLECODE > 0)
                            targMappedFieldModel.TargetText = targMappedFieldModel.TargetText + string.Format(" [{0}]", GetRole((long)targMappedFieldModel.ROLECODE).ROLEDESCRIPTOR);

                        switch ((ESubjectType)targMappedFieldModel.SUBJECTTYPE)
                        {
                            // A target with no specific subject is listed under all five subjects,
                            // so a source of any subject can reach it.
                            case ESubjectType.Unknown:
                                {
                                    _MappedPersonFieldsCollection.Add(targMappedFieldModel);
                                    _MappedBusFieldsCollection.Add(targMappedFieldModel);
                                    _MappedBldgFieldsCollection.Add(targMappedFieldModel);
                                    _MappedShipFieldsCollection.Add(targMappedFieldModel);
                                    _MappedArtifactFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Person:
                                {
                                    _MappedPersonFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Business:
                                {
                                    _MappedBusFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Building:
                                {
                                    _MappedBldgFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Ship:
                                {
                                    _MappedShipFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            case ESubjectType.Artifact:
                                {
                                    _MappedArtifactFieldsCollection.Add(targMappedFieldModel);
                                    break;
                                }
                            // As on the source side, Vehicle, Airplane and Weapon targets are kept
                            // out of every list.
                            case ESubjectType.Vehicle:
                                {
                                    break;
                                }
                            case ESubjectType.Airplane:
                                {
                                    break;
                                }
                            case ESubjectType.Weapon:
                                {
                                    break;
                                }

                        }
                    }
                    else
                    {
                        // Non-detail targets form the common list that
                        // FindMatchingCommonTargetField searches.
                        _CommonMappedFieldsCollection.Add(targMappedFieldModel);
                    }

                }
            }

            #endregion

            #region Build Mappings
            // Each mappable source asks its subject's lookup for a target. The && short-circuits,
            // so the indexer is read only when the lookup reports a match and tmpIdx is a real
            // index. A target that already has a SrcMappingModel is passed over, so the first
            // source in list order keeps that target and later sources that match it are left out.
            foreach (MappedFieldModel unmapped in _MappablePersonFieldsCollection)
            {
                int tmpIdx;
                // The lookup arguments come from the underlying FieldModel. They hold the same
                // values that were copied onto the entry when it was created.
                if (FindPersonMatchingTargetField(unmapped.FieldModel.INFOTYPECODE, unmapped.FieldModel.SUBJECTTYPE, unmapped.FieldModel.ROLECODE, out tmpIdx)
                    && _MappedPersonFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _MappedPersonFieldsCollection[tmpIdx]);
                }
            }
            foreach (MappedFieldModel unmapped in _MappableBusFieldsCollection)
            {
                int tmpIdx;
                if (FindBusMatchingTargetField(unmapped.FieldModel.INFOTYPECODE, unmapped.FieldModel.SUBJECTTYPE, unmapped.FieldModel.ROLECODE, out tmpIdx)
                    && _MappedBusFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _MappedBusFieldsCollection[tmpIdx]);
                }
            }
            foreach (MappedFieldModel unmapped in _MappableBldgFieldsCollection)
            {
                int tmpIdx;
                if (FindBldgMatchingTargetField(unmapped.FieldModel.INFOTYPECODE, unmapped.FieldModel.SUBJECTTYPE, unmapped.FieldModel.ROLECODE, out tmpIdx)
                    && _MappedBldgFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _MappedBldgFieldsCollection[tmpIdx]);
                }
            }
            foreach (MappedFieldModel unmapped in _MappableShipFieldsCollection)
            {
                int tmpIdx;
                if (FindShipMatchingTargetField(unmapped.FieldModel.INFOTYPECODE, unmapped.FieldModel.SUBJECTTYPE, unmapped.FieldModel.ROLECODE, out tmpIdx)
                    && _MappedShipFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _MappedShipFieldsCollection[tmpIdx]);
                }
            }
            foreach (MappedFieldModel unmapped in _MappableArtifactFieldsCollection)
            {
                int tmpIdx;
                // This pass uses FindArtifactMatchingTargetField, which accepts only a single
                // unambiguous target. When two artifact targets fit, no pairing is made.
                if (FindArtifactMatchingTargetField(unmapped.FieldModel.INFOTYPECODE, unmapped.FieldModel.SUBJECTTYPE, unmapped.FieldModel.ROLECODE, out tmpIdx)
                    && _MappedArtifactFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _MappedArtifactFieldsCollection[tmpIdx]);
                }
            }
            // Common fields are paired by info type and the place-part pairs alone, so role code
            // and subject type do not restrict this pass.
            foreach (MappedFieldModel unmapped in _CommonMappableFieldsCollection)
            {
                int tmpIdx;
                if (FindMatchingCommonTargetField(unmapped.FieldModel.INFOTYPECODE, out tmpIdx)
                     && _CommonMappedFieldsCollection[tmpIdx].SrcMappingModel == null)
                {
                    SetSrcTargetMapping(unmapped, _CommonMappedFieldsCollection[tmpIdx]);
                }
            }


            // The unmapped lists are rebuilt only after all six pairing passes have run, so they
            // reflect the final pairs. BuildMappingDictionaries and FillHiddenConversions read
            // these unmapped lists later.
            RebuildUnmappedList(ESubjectType.Person);
            RebuildUnmappedList(ESubjectType.Business);
            RebuildUnmappedList(ESubjectType.Building);
            RebuildUnmappedList(ESubjectType.Ship);
            RebuildUnmappedList(ESubjectType.Artifact);
            RebuildCommonUnmappedList();
            #endregion
        }

        /// <summary>
        /// Scans the list linearly and returns the first entry whose field has the given
        /// description code. When there is no hit, the result is false and idx is -1, so callers
        /// call RemoveAt only after a true result.
        /// </summary>
        private bool FindUnmappedDescCode(ObservableCollection<MappedFieldModel> unmappedColl, long descCode, out int idx)
        {
            bool retVal = false;
            idx = -1;
            for (int i = 0; i < unmappedColl.Count; i++)
            {
                if (unmappedColl[i].FieldModel.INFODESCCODE == descCode)
                {
                    idx = i;
                    retVal = true;
                    break;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Tests a fixed set of ordered info-type pairs. The relation is one-way:
        /// TestPlaceParts(Constants.PLACE_INFOTYPE_STATE, 50922524713672901L) is true, but the
        /// reversed call is false because no branch accepts 50922524713672901L as the first
        /// argument. This is why each caller checks both argument orders.
        /// </summary>
        private bool TestPlaceParts(long infotype1, long infotype2)
        {
            if (infotype1 == 50922524721441076L) //Place-Description
            {
                if (infotype2 == Constants.PLACE_INFOTYPE_STATE  //Place-GeoPlitical
                || infotype2 == 50922524713672901L)   //Place-GeoPolitical
                {
                    return true;
                }
            }
            if ((infotype1 == Constants.PLACE_INFOTYPE_STATE)  &&  //Place-GeoPlitical
                (infotype2 == 50922524713672901L))   //Place-GeoPolitical
            {
                return true;
            }
            if (infotype1 == 50922524721093122L       //Place-Latitude
                && infotype2 == Constants.PLACE_INFOTYPE_COUNTY)  //Place-Latitude
            {
                return true;
            }
            // This first code pairs with either of two second codes. Any other pair falls through
            // to false.
            if ((infotype1 == 50922524713571722L) &&  //Place-zcr_43001_4
                ((infotype2 == 50922524714645677L)    //Place-zcr_44948_4
            || (infotype2 == 50922524713331162L)))     //Place-Longitude
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// For each source field, looks for target fields with the same role code and the same info
        /// type, or a place-part pair when both fields are place types. It records pairs for source
        /// fields that the visible, content-type-0 filter kept out of the mapped lists: hidden
        /// fields and table or panel content. When the info types do not match, an extended-value
        /// source may still be paired with an extended-value target through the unmapped lists.
        /// This method runs before the mapped and unmapped lists are loaded, so its entries go into
        /// the dictionaries first.
        /// </summary>
        private void FillHiddenConversions()
        {
            foreach (FieldModel sField in _SrcFieldsCollection)
            {
                if (sField.INFOTYPECODE != Constants.LABEL_ONLY_INFOTYPECODE) //Alias
                {

                    // Every target field is tried against the source field. One source field can
                    // therefore match more than one target; the detail tables keep the first
                    // target found, as the common table does.
                    for (int i = 0; i < _TargetFieldsCollection.Count; i++)
                    {
						// The flag is reset for every target, so a match against one target never
						// carries over to the next.
						bool infoCodeMatch = false;
                        // Role codes must be equal before info types are compared. Two null roles
                        // count as equal, and a null role never equals a non-null one.
                        if (_TargetFieldsCollection[i].ROLECODE == sField.ROLECODE)
                        {
                            if(_TargetFieldsCollection[i].INFOTYPECODE==sField.INFOTYPECODE)
                            {
                                infoCodeMatch = true;
                            }
                            else if (_TargetFieldsCollection[i].ISPLACETYPE && sField.ISPLACETYPE && TestPlaceParts(_TargetFieldsCollection[i].INFOTYPECODE,sField.INFOTYPECODE))
                            {
                                infoCodeMatch = true;
                            }
                            else if (_TargetFieldsCollection[i].ISPLACETYPE && sField.ISPLACETYPE
                            && TestPlaceParts(sField.INFOTYPECODE, _TargetFieldsCollection[i].INFOTYPECODE))
                            {
                                infoCodeMatch = true;
                            }
                        } 
                        if (infoCodeMatch)
                        {
                            // Only source fields that are hidden, or hold a table or a panel, are
                            // recorded here. Of those, a field is taken when it is on page 0 or is
                            // not repeating. A visible plain field fails the first test and is
                            // left to the mapped lists, and a repeating hidden field on page 2
                            // fails the second.
                            if ((!sField.ISVISIBLE || sField.CONTENTTYPE == EContentTypes.ContentTable || sField.CONTENTTYPE == EContentTypes.ContentPanel)
                                && (sField.PAGE == 0 || !(sField.IsRepeatingField)))
                            {
                                if (sField.ISDETAIL)
                                {
                                    switch ((ESubjectType)sField.SUBJECTTYPE)
                                    {
                                        case ESubjectType.Unknown:
                                            {
                                                // An Unknown-subject source takes only a target that
                                                // is also Unknown. The person table acts as the
                                                // single guard for all five adds, which are always
                                                // made together.
                                                if (_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE && !_PersonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                {
                                                    _PersonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    _BusinessDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    _BuildingDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    _ShipDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    _ArtifactDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                }
                                                break;
                                            }
                                        case ESubjectType.Person:
                                            {
                                                // A typed source also accepts an Unknown-subject
                                                // target. A non-detail target sends the pair to the
                                                // common table, which is guarded against duplicates.
                                                // The per-subject Add keeps the first target found.
                                                if ((_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE) ||
                                                    (_TargetFieldsCollection[i].SUBJECTTYPE == (long)ESubjectType.Unknown))
                                                {
                                                    // A detail target goes into this subject's table,
                                                    // keeping the first target found. A non-detail
                                                    // target sends the pair to the common table instead.
                                                    if (_TargetFieldsCollection[i].ISDETAIL)
                                                    {
                                                        if (!_PersonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                            _PersonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    }
                                                    else
                                                    {
                                                        if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                        {
                                                            _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                        }
                                                        else
                                                        {
                                                            // When the common table already holds this source
                                                            // code, the first target stays and the repeat is
                                                            // only logged as a warning.
                                                            LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                                        }
                                                    }

                                                }
                                                break;
                                            }
                                        case ESubjectType.Business:
                                            {
                                                if ((_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE) ||
                                                    (_TargetFieldsCollection[i].SUBJECTTYPE == (long)ESubjectType.Unknown))
                                                {
                                                    if (_TargetFieldsCollection[i].ISDETAIL)
                                                    {
                                                        if (!_BusinessDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                            _BusinessDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    }
                                                    else
                                                    {
                                                        if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                        {
                                                            _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                        }
                                                        else
                                                        {
                                                            LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                                        }
                                                    }

                                                }
                                                break;
                                            }
                                        case ESubjectType.Building:
                                            {
                                                if ((_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE) ||
                                                    (_TargetFieldsCollection[i].SUBJECTTYPE == (long)ESubjectType.Unknown))
                                                {
                                                    if (_TargetFieldsCollection[i].ISDETAIL)
                                                    {
                                                        if (!_BuildingDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                            _BuildingDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    }
                                                    else
                                                    {
                                                        if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                        {
                                                            _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                        }
                                                        else
                                                        {
                                                            LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                                        }
                                                    }
                                                }
                                                break;
                                            }
                                        case ESubjectType.Ship:
                                            {
                                                if ((_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE) ||
                                                    (_TargetFieldsCollection[i].SUBJECTTYPE == (long)ESubjectType.Unknown))
                                                {
                                                    if (_TargetFieldsCollection[i].ISDETAIL)
                                                    {
                                                        if (!_ShipDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                            _ShipDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    }
                                                    else
                                                    {
                                                        if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                        {
                                                            _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                        }
                                                        else
                                                        {
                                                            LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                                        }
                                                    }

                                                }
                                                break;
                                            }
                                        case ESubjectType.Artifact:
                                            {
                                                if ((_TargetFieldsCollection[i].SUBJECTTYPE == sField.SUBJECTTYPE) ||
                                                    (_TargetFieldsCollection[i].SUBJECTTYPE == (long)ESubjectType.Unknown))
                                                {
                                                    if (_TargetFieldsCollection[i].ISDETAIL)
                                                    {
                                                        if (!_ArtifactDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                            _ArtifactDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                    }
                                                    else
                                                    {
                                                        if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                                        {
                                                            _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                        }
                                                        else
                                                        {
                                                            LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                                        }
                                                    }
                                                }
                                                break;
                                            }
                                        // Vehicle, Airplane and Weapon sources add no entry to any
                                        // table.
                                        case ESubjectType.Vehicle:
                                            {
                                                break;
                                            }
                                        case ESubjectType.Airplane:
                                            {
                                                break;
                                            }
                                        case ESubjectType.Weapon:
                                            {
                                                break;
                                            }
                                    }
                                }
                                else
                                {
                                    // A non-detail source goes to the common table whatever the
                                    // target's subject or detail flag is. A later duplicate is
                                    // logged and the first target kept.
                                    if (!_CommonDescCodeMapping.ContainsKey(sField.INFODESCCODE))
                                    {
                                        _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                    }
                                    else
                                    {
                                        LogUtil.Log($"Document Conversion - Duplicate INFO Desc {sField.INFODESCCODE}", ELogPriority.Warning);
                                    }
                                }


                            }
                        }
                        else if (sField.USAGECATEGORY == (long)EUsageCategory.ExtendedValue &&
                                _TargetFieldsCollection[i].USAGECATEGORY == (long)EUsageCategory.ExtendedValue)
                        {
                            // This branch is reached only when role or info type did not match and
                            // both fields are extended values. It does not check visibility,
                            // content type or the target's subject. A pair is made only while the
                            // source code is still in the matching unmapped list, and removing it
                            // means a later target cannot pair it again.
                            if (sField.ISDETAIL)
                            {
                                switch ((ESubjectType)sField.SUBJECTTYPE)
                                {
                                    // An Unknown-subject source is checked against each of the
                                    // five unmapped lists independently, so it can gain a pair in
                                    // some subjects and not in others.
                                    case ESubjectType.Unknown:
                                        {
                                            int foundPersonIdx;
                                            if (FindUnmappedDescCode(_UnmappedPersonFieldsCollection, sField.INFODESCCODE, out foundPersonIdx))
                                            {
                                                _PersonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                // The entry is removed right after its pair is
                                                // added. Otherwise LoadUnMappedConversions would
                                                // later add the same code with target 0.
                                                _UnmappedPersonFieldsCollection.RemoveAt(foundPersonIdx);
                                            }
                                            int foundBusIdx;
                                            if (FindUnmappedDescCode(_UnmappedBusFieldsCollection, sField.INFODESCCODE, out foundBusIdx))
                                            {

                                                _BusinessDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedBusFieldsCollection.RemoveAt(foundBusIdx);
                                            }
                                            int foundBldgIdx;
                                            if (FindUnmappedDescCode(_UnmappedBldgFieldsCollection, sField.INFODESCCODE, out foundBldgIdx))
                                            {

                                                _BuildingDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedBldgFieldsCollection.RemoveAt(foundBldgIdx);
                                            }
                                            int foundShipIdx;
                                            if (FindUnmappedDescCode(_UnmappedShipFieldsCollection, sField.INFODESCCODE, out foundShipIdx))
                                            {

                                                _ShipDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedShipFieldsCollection.RemoveAt(foundShipIdx);
                                            }
                                            int foundArtifactIdx;
                                            if (FindUnmappedDescCode(_UnmappedArtifactFieldsCollection, sField.INFODESCCODE, out foundArtifactIdx))
                                            {

                                                _ArtifactDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedArtifactFieldsCollection.RemoveAt(foundArtifactIdx);
                                            }

                                            break;
                                        }
                                    case ESubjectType.Person:
                                        {
                                            int foundIdx;
                                            if (FindUnmappedDescCode(_UnmappedPersonFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                            {
                                                _PersonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedPersonFieldsCollection.RemoveAt(foundIdx);
                                            }
                                            break;
                                        }
                                    case ESubjectType.Business:
                                        {
                                            int foundIdx;
                                            if (FindUnmappedDescCode(_UnmappedBusFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                            {
                                                _BusinessDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedBusFieldsCollection.RemoveAt(foundIdx);
                                            }
                                            break;
                                        }
                                    case ESubjectType.Building:
                                        {
                                            int foundIdx;
                                            if (FindUnmappedDescCode(_UnmappedBldgFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                            {
                                                _BuildingDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedBldgFieldsCollection.RemoveAt(foundIdx);
                                            }
                                            break;
                                        }
                                    case ESubjectType.Ship:
                                        {
                                            int foundIdx;
                                            if (FindUnmappedDescCode(_UnmappedShipFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                            {
                                                _ShipDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedShipFieldsCollection.RemoveAt(foundIdx);
                                            }
                                            break;
                                        }
                                    case ESubjectType.Artifact:
                                        {
                                            int foundIdx;
                                            if (FindUnmappedDescCode(_UnmappedArtifactFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                            {
                                                _ArtifactDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                                _UnmappedArtifactFieldsCollection.RemoveAt(foundIdx);
                                            }
                                            break;
                                        }
                                    case ESubjectType.Vehicle:
                                        {
                                            break;
                                        }
                                    case ESubjectType.Airplane:
                                        {
                                            break;
                                        }
                                    case ESubjectType.Weapon:
                                        {
                                            break;
                                        }

                                }
                            }
                            else
                            {
                                // Non-detail extended-value sources are paired through the common
                                // unmapped list in the same way.
                                int foundIdx;
                                if (FindUnmappedDescCode(_CommonUnmappedFieldsCollection, sField.INFODESCCODE, out foundIdx))
                                {
                                    _CommonDescCodeMapping.Add(sField.INFODESCCODE, _TargetFieldsCollection[i].INFODESCCODE);
                                    _CommonUnmappedFieldsCollection.RemoveAt(foundIdx);
                                }
                            }
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Adds one pair for each target entry that has a source attached, mapping the source
        /// field's description code to the target field's description code. Targets with no source
        /// add nothing. Dictionary.Add throws ArgumentException for a key already present, so each
        /// source code must not already be in mapDict.
        /// </summary>
        private void LoadMappedConversions(Dictionary<long, long> mapDict, ObservableCollection<MappedFieldModel> mappedCollection)
        {
            foreach (MappedFieldModel mapModel in mappedCollection)
            {
                if (mapModel.SrcMappingModel != null)
                {
                        mapDict.Add(mapModel.SrcMappingModel.FieldModel.INFODESCCODE, mapModel.FieldModel.INFODESCCODE);

                }
            }
        }

        /// <summary>
        /// Each field still left in the unmapped list is recorded with target code 0, which marks a
        /// source code that has no target. Entries paired and removed by FillHiddenConversions are
        /// no longer in the list, so they do not get a 0.
        /// </summary>
        private void LoadUnMappedConversions(Dictionary<long, long> mapDict, ObservableCollection<MappedFieldModel> unmappedCollection)
        {
            foreach (MappedFieldModel unmapModel in unmappedCollection)
            {
                mapDict.Add(unmapModel.FieldModel.INFODESCCODE, 0);
            }
        }

        /// <summary>
        /// Appends one "label: value" line and appends nothing when the value is null or empty.
        /// With higherLabel "Address, ", hdrLabel "City" and value "Paris", the result is "Address,
        /// City: Paris" followed by a newline. With hdrLabel "Town:" it gives "Address, Town:
        /// Paris", because a header that already ends in a colon gets only a space.
        /// </summary>
        private void AppendUnmappedValueString(StringBuilder unmappedStrBldr, string higherLabel, string hdrLabel, string unmappedValue)
        {
            if (!string.IsNullOrEmpty(unmappedValue))
                {

                if (!string.IsNullOrEmpty(hdrLabel))
                {
                    unmappedStrBldr.Append(higherLabel);
                    unmappedStrBldr.Append(hdrLabel);
                    if (hdrLabel.Trim().EndsWith(":"))
                    {
                        unmappedStrBldr.Append(" ");
                    }
                    else
                    {
                        unmappedStrBldr.Append(": ");
                    }
                }
                else
                {
                    // With no header, the trailing ", " is removed, so "Address, " with value
                    // "Paris" gives "Address: Paris". Only the local copy of higherLabel changes,
                    // and higherLabel must be non-null in this branch because EndsWith is called
                    // on it.
                    if(higherLabel.EndsWith(", "))
                    {
                        higherLabel = higherLabel.Substring(0, higherLabel.Length - 2);
                    }
                    unmappedStrBldr.Append(higherLabel);
                    unmappedStrBldr.Append(hdrLabel);
                    unmappedStrBldr.Append(": ");
                }
                unmappedStrBldr.Append(unmappedValue);
                unmappedStrBldr.Append(Environment.NewLine);
            }
        }

    /// <summary>
    /// Builds the six lookup tables in a fixed order. It creates new dictionaries, then adds hidden
    /// and extended-value pairs, then mapped pairs, then unmapped codes with 0. The hidden pass
    /// must come before the unmapped load, because it removes the entries it pairs from the
    /// unmapped lists. It reads the lists that TemplateChangeProcessing and the unmapped rebuild
    /// produce.
    /// </summary>
    private void BuildMappingDictionaries()
        {
            // New dictionaries are created on every call, so codes from a previous template never
            // remain.
            _CommonDescCodeMapping = new Dictionary<long, long>();
            _PersonDescCodeMapping = new Dictionary<long, long>();
            _BusinessDescCodeMapping = new Dictionary<long, long>();
            _BuildingDescCodeMapping = new Dictionary<long, long>();
            _ShipDescCodeMapping = new Dictionary<long, long>();
            _ArtifactDescCodeMapping = new Dictionary<long, long>();

            // Runs first so that hidden, table, panel and extended-value pairs are in place, and
            // the unmapped lists have shrunk, before the remaining loads.
            FillHiddenConversions();

            // Each mapped target list feeds the dictionary for the same subject, and the common
            // list feeds the common dictionary.
            LoadMappedConversions(_CommonDescCodeMapping, _CommonMappedFieldsCollection);
            LoadMappedConversions(_PersonDescCodeMapping, _MappedPersonFieldsCollection);
            LoadMappedConversions(_BusinessDescCodeMapping, _MappedBusFieldsCollection);
            LoadMappedConversions(_BuildingDescCodeMapping, _MappedBldgFieldsCollection);
            LoadMappedConversions(_ShipDescCodeMapping, _MappedShipFieldsCollection);
            LoadMappedConversions(_ArtifactDescCodeMapping, _MappedArtifactFieldsCollection);

            // The unmapped loads come last, adding a 0 target for every source code still without
            // a pair.
            LoadUnMappedConversions(_CommonDescCodeMapping, _CommonUnmappedFieldsCollection);
            LoadUnMappedConversions(_PersonDescCodeMapping, _UnmappedPersonFieldsCollection);
            LoadUnMappedConversions(_BusinessDescCodeMapping, _UnmappedBusFieldsCollection);
            LoadUnMappedConversions(_BuildingDescCodeMapping, _UnmappedBldgFieldsCollection);
            LoadUnMappedConversions(_ShipDescCodeMapping, _UnmappedShipFieldsCollection);
            LoadUnMappedConversions(_ArtifactDescCodeMapping, _UnmappedArtifactFieldsCollection);
        }
    }
}
