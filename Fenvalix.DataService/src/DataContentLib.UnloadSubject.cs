/*
 * Fills a subject document's view model from one dynamic detail record, within the partial
 * DataContentLib class. Each column is read by its name and turned into text through ObjectToText.
 * A few sex codes are then rewritten to single letters, and the living flag is cast directly. A
 * missing view model, subject or record stops the copy and is logged rather than thrown, so the
 * caller gets no signal and the view keeps its previous values.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
#pragma warning disable S3241
        /// <summary>
        /// Copies one person record into the editable view. The target and the record must both be
        /// non-null, otherwise nothing is copied and an error is logged. Every text column goes
        /// through ObjectToText as EInfoValueType.String, including dates and coordinates.
        /// </summary>
        private void UnloadSubjectContent(DocumentSubjectModelVM subjDocModelVM, dynamic detailRec)
        {
            // Subject is checked as well as the view model, because nearly every assignment below
            // writes through it; without that check the first such write would throw instead of
            // reaching the logged branch.
            if (subjDocModelVM != null && subjDocModelVM.Subject != null && detailRec != null)
            {
                subjDocModelVM.Subject.ALTERNATEID = ObjectToText(detailRec["ALTERNATEID"], EInfoValueType.String);
                // NAME and ACTUALNAME go onto the view model itself, not onto Subject like the
                // other columns.
                subjDocModelVM.NAME = ObjectToText(detailRec["NAME"], EInfoValueType.String);
                subjDocModelVM.ACTUALNAME = ObjectToText(detailRec["ACTUALNAME"], EInfoValueType.String);
                subjDocModelVM.Subject.Name1 = ObjectToText(detailRec["Name1"], EInfoValueType.String);
                subjDocModelVM.Subject.Name2 = ObjectToText(detailRec["Name2"], EInfoValueType.String);
                subjDocModelVM.Subject.Name3 = ObjectToText(detailRec["Name3"], EInfoValueType.String);
                subjDocModelVM.Subject.Name4 = ObjectToText(detailRec["Name4"], EInfoValueType.String);
                subjDocModelVM.Subject.ALIAS = ObjectToText(detailRec["ALIAS"], EInfoValueType.String);
                subjDocModelVM.Subject.NICKNAME = ObjectToText(detailRec["NICKNAME"], EInfoValueType.String);
                subjDocModelVM.Subject.ALTFIELD1 = ObjectToText(detailRec["ALTFIELD1"], EInfoValueType.String);
                subjDocModelVM.Subject.ALTFIELD2 = ObjectToText(detailRec["ALTFIELD2"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT1DATE = ObjectToText(detailRec["EVENT1DATE"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT1LOCATION = ObjectToText(detailRec["EVENT1LOCATION"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT2DATE = ObjectToText(detailRec["EVENT2DATE"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT2LOCATION = ObjectToText(detailRec["EVENT2LOCATION"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT3DATE = ObjectToText(detailRec["EVENT3DATE"], EInfoValueType.String);
                subjDocModelVM.Subject.EVENT3LOCATION = ObjectToText(detailRec["EVENT3LOCATION"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM0PLACE = ObjectToText(detailRec["ADM0PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM1PLACE = ObjectToText(detailRec["ADM1PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM2PLACE = ObjectToText(detailRec["ADM2PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM3PLACE = ObjectToText(detailRec["ADM3PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM4PLACE = ObjectToText(detailRec["ADM4PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.ADM5PLACE = ObjectToText(detailRec["ADM5PLACE"], EInfoValueType.String);
                subjDocModelVM.Subject.PLACELATITUDE = ObjectToText(detailRec["PLACELATITUDE"], EInfoValueType.String);
                subjDocModelVM.Subject.PLACELONGITUDE = ObjectToText(detailRec["PLACELONGITUDE"], EInfoValueType.String);
                subjDocModelVM.Subject.OTHERSURNAMES = ObjectToText(detailRec["OTHERSURNAMES"], EInfoValueType.String);
                subjDocModelVM.Subject.DESCRIPTION = ObjectToText(detailRec["DESCRIPTION"], EInfoValueType.String);
                subjDocModelVM.Subject.EXTRA1 = ObjectToText(detailRec["EXTRA1"], EInfoValueType.String);
                subjDocModelVM.Subject.EXTRA2 = ObjectToText(detailRec["EXTRA2"], EInfoValueType.String);
                subjDocModelVM.Subject.EXTRA3 = ObjectToText(detailRec["EXTRA3"], EInfoValueType.String);
                subjDocModelVM.Subject.ENTITYTYPE = ObjectToText(detailRec["ENTITYTYPE"], EInfoValueType.String);
                subjDocModelVM.Subject.MARRIEDNAMES = ObjectToText(detailRec["MARRIEDNAMES"], EInfoValueType.String);

                // The raw text is stored first so that the normalisation below can read it back
                // and overwrite it in place.
                subjDocModelVM.Subject.SEX = ObjectToText(detailRec["SEX"], EInfoValueType.String);
                // A null or empty value is left as it is, which also keeps Substring(0, 1) from
                // throwing on an empty string.
                if (!String.IsNullOrEmpty(subjDocModelVM.Subject.SEX))
                {
                    // Only the first character decides the case, and it is upper-cased, so "w",
                    // "W" and "Wxyz" all match the same branch.
                    string sex_value = subjDocModelVM.Subject.SEX.Substring(0, 1).ToUpper();
                    // Values that match no case keep their full original text, not just one
                    // letter: "Male" stays "Male", while "kvinna" becomes "F" and "!x" becomes
                    // "U".
                    switch (sex_value)
                    {
                        case "!":
                            subjDocModelVM.Subject.SEX = "U";
                            break;
                        case "K":
                        case "W":
                            subjDocModelVM.Subject.SEX = "F";
                            break;
                    }
                }

                // Unlike the other columns, this one does not go through ObjectToText. The stored
                // value must already convert to bool, because a null, DBNull or text value makes
                // the dynamic cast fail at run time and ends the copy partway, after the earlier
                // fields are written.
                subjDocModelVM.Subject.ISLIVING = (bool)detailRec["ISLIVING"];
                subjDocModelVM.Subject.REMARKS = ObjectToText(detailRec["REMARKS"], EInfoValueType.String);
            }
            else
            {
                // Error priority is used, but execution continues normally after logging.
                LogUtil.Log("Null item found when unloading Subject Content", Common.ELogPriority.Error);
            }
        }
#pragma warning restore S3241

    }
}
