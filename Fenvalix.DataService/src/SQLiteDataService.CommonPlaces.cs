/*
 * Fills a document's header place columns (province, regency and the other place types named in
 * EInfoRegistered, plus address and RT) from its detail records. A first pass walks every detail
 * record against every detail description in iDescList and keeps one string value and one flag per
 * place type. For each match it asks GetDetailPlace for the new flag, a candidate value and
 * whether that value is usable. A second pass then writes the gathered values into the first
 * common record, under the header descriptions of the same place types, as reference values built
 * by DataContentLib.TextToObject.
 */
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Data.SqlClient;
using Fenvalix.DataAccess;
using Devart.Data.SQLite;
using Newtonsoft.Json;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm.Native;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// The result is written into v4DataModelVM.CommonContent. iDescList supplies both the
        /// detail column codes read in the first pass and the header column codes written in the
        /// second.
        /// </summary>
        private void FillDocCommonPlaces(DocumentDataModelVM v4DataModelVM, List<CommonFieldModel> iDescList)
        {
            // Both out targets are shared by all six cases and overwritten on every GetDetailPlace
            // call, so they are read only right after the call that set them.
            string strResult;
            bool blResult;
            // These start empty, and a place type that no detail row supplies stays empty and
            // leaves its header column as it was.
            string strPlaceProvCode = "";
            string strPlaceKabCode = "";
            string strPlaceKecCode = "";
            string strPlaceDesaCode = "";
            string strPlaceAddress = "";
            string strPlaceRt = "";

            // Each flag starts true and is replaced by whatever GetDetailPlace returns for its
            // type. Once it becomes false, the type is skipped for all remaining detail rows and
            // its header column is left alone in the second pass.
            bool blPlaceProv = true;
            bool blPlaceKab = true;
            bool blPlaceKec = true;
            bool blPlaceDesa = true;
            bool blPlaceAddress = true;

            bool blPlaceRt = true;

            // With no detail rows, every flag stays true and every string stays empty. The second
            // pass then writes nothing to the header.
            dynamic dynDetData = v4DataModelVM.DetailContent.Records;
            // Records are the outer loop, so every description is checked against the first record
            // before any against the second. A later record can replace an earlier value only
            // while that type's flag is still true.
            foreach (var tData in dynDetData)
            {
                foreach (var dr in iDescList)
                {
                    // Header descriptions (ISDETAIL 0) are skipped here and handled in the second
                    // pass. Any other ISDETAIL value is ignored in both passes.
                    if (dr.ISDETAIL == 1)
                    {
                        // A description with no code becomes 0, and every case below then does
                        // nothing for it.
                        long lDesCode = dr.INFODESCCODE ?? 0;
                        switch (dr.INFOTYPECODE)
                        {
                            case EInfoRegistered.infoRegisUserProv:
                                {
                                    if ((lDesCode > 0) && blPlaceProv)
                                    {
                                        // The current flag and value are passed along with the
                                        // record. For example, say record 1 yields a province with
                                        // both results true, so strPlaceProvCode takes it. If the
                                        // call for record 2 then returns false, blPlaceProv turns
                                        // false and no later record is asked about the province.
                                        blPlaceProv = (bool)GetDetailPlace(tData, lDesCode, blPlaceProv, strPlaceProvCode, out strResult, out blResult);
                                        // The candidate is kept only when the returned flag and
                                        // blResult are both true. A true flag with blResult false
                                        // leaves the earlier value in place.
                                        if (blPlaceProv && blResult)
                                        {
                                            strPlaceProvCode = strResult;
                                        }
                                    }
                                }
                                break;
                            case EInfoRegistered.infoRegisUserKab:
                                {
                                    if ((lDesCode > 0) && blPlaceKab)
                                    {
                                        blPlaceKab = (bool)GetDetailPlace(tData, lDesCode, blPlaceKab, strPlaceKabCode, out strResult, out blResult);
                                        if (blPlaceKab && blResult)
                                        {
                                            strPlaceKabCode = strResult;
                                        }
                                    }
                                }
                                break;
                            case EInfoRegistered.infoRegisUserKec:
                                {
                                    if ((lDesCode > 0) && blPlaceKec)
                                    {
                                        blPlaceKec = (bool)GetDetailPlace(tData, lDesCode, blPlaceKec, strPlaceKecCode, out strResult, out blResult);
                                        if (blPlaceKec && blResult)
                                        {
                                            strPlaceKecCode = strResult;
                                        }
                                    }
                                }
                                break;
                            case EInfoRegistered.infoRegisUserKel:
                                {
                                    if ((lDesCode > 0) && blPlaceDesa)
                                    {
                                        blPlaceDesa = (bool)GetDetailPlace(tData, lDesCode, blPlaceDesa, strPlaceDesaCode, out strResult, out blResult);
                                        if (blPlaceDesa && blResult)
                                        {
                                            strPlaceDesaCode = strResult;
                                        }
                                    }
                                }
                                break;
                            case EInfoRegistered.infoRegisUserAddress:
                                {
                                    if ((lDesCode > 0) && blPlaceAddress)
                                    {
                                        blPlaceAddress = (bool)GetDetailPlace(tData, lDesCode, blPlaceAddress, strPlaceAddress, out strResult, out blResult);
                                        if (blPlaceAddress && blResult)
                                        {
                                            strPlaceAddress = strResult;
                                        }
                                    }
                                }
                                break;
                            case EInfoRegistered.infoRegisUserRT:
                                {
                                    if ((lDesCode > 0) && blPlaceRt)
                                    {
                                        blPlaceRt = (bool)GetDetailPlace(tData, lDesCode, blPlaceRt, strPlaceRt, out strResult, out blResult);
                                        if (blPlaceRt && blResult)
                                        {
                                            strPlaceRt = strResult;
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
            }
            // The header must hold at least one record, and only the first is updated. Columns are
            // read and written through the dynamic indexer, keyed by the description code as a
            // string.
            dynamic tCommData = v4DataModelVM.CommonContent.Records[0];
            foreach (var dr in iDescList)
            {
                // Only header descriptions are written here. If the same place type appears under
                // several header descriptions, each of those columns receives the same gathered
                // value.
                if (dr.ISDETAIL == 0)
                {
                    // As in the first pass, a missing code becomes 0 and the case is skipped.
                    long lDesCode = dr.INFODESCCODE ?? 0;
                    switch (dr.INFOTYPECODE)
                    {
                        case EInfoRegistered.infoRegisUserProv:
                            {
                                // The province is written only when the header column is currently
                                // empty, so an existing province is kept. A null entry in that
                                // column counts as empty.
                                if ((lDesCode > 0) && blPlaceProv && string.IsNullOrEmpty(tCommData[lDesCode.ToString()]?.ToString()))
                                {
                                    // The value is converted with the reference value type, the
                                    // same as all six place types below.
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceProvCode, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                        case EInfoRegistered.infoRegisUserKab:
                            {
                                // Unlike the province, this overwrites the header while the flag
                                // is true and a detail row held a regency value. For example, if
                                // none did, the header regency keeps the value it had before.
                                if ((lDesCode > 0) && blPlaceKab && !string.IsNullOrEmpty(strPlaceKabCode))
                                {
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceKabCode, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                        case EInfoRegistered.infoRegisUserKec:
                            {
                                // The district follows the regency rule. It is written when its
                                // flag is still true and a value was gathered, and the current
                                // header content is not checked.
                                if ((lDesCode > 0) && blPlaceKec && !string.IsNullOrEmpty(strPlaceKecCode))
                                {
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceKecCode, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                        case EInfoRegistered.infoRegisUserKel:
                            {
                                // The same rule holds for the village code gathered from the
                                // detail rows under the Kel type.
                                if ((lDesCode > 0) && blPlaceDesa && !string.IsNullOrEmpty(strPlaceDesaCode))
                                {
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceDesaCode, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                        case EInfoRegistered.infoRegisUserAddress:
                            {
                                // The address is stored as a reference value too, the same as the
                                // place codes, and is overwritten whenever one was gathered.
                                if ((lDesCode > 0) && blPlaceAddress && !string.IsNullOrEmpty(strPlaceAddress))
                                {
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceAddress, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                        case EInfoRegistered.infoRegisUserRT:
                            {
                                // The RT is the last place type. An RT gathered from the detail
                                // rows replaces any RT the header already held, provided the flag
                                // is still true.
                                if ((lDesCode > 0) && blPlaceRt && !string.IsNullOrEmpty(strPlaceRt))
                                {
                                    tCommData[lDesCode.ToString()] = DataContentLib.TextToObject(strPlaceRt, EInfoValueType.infoValueRef);
                                }
                            }
                            break;
                    }
                }
            }
        }
    }
}
