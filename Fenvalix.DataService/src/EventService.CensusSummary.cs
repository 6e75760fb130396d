/*
 * Builds the census part of one person's event summary, choosing the layout from the document's
 * template code and appending the text to a summary builder shared with the caller.
 * FillCensusSummary reads the year from _DocDataVM.YEAR and the template from
 * _DocDataVM.TEMPLATECODE. For the listed census templates it writes sections of age-bracket rows,
 * each collected in its own StringBuilder by the UpdateCensusSummary helpers and added to
 * evtPerson.EventSummary under a heading. Other templates either append GetCountFieldSummary
 * output, add nothing, or write one run of personal details. For many templates the method also
 * rewrites evtPerson's role fields, and the caller sees those changes; at the end a non-empty
 * evtPerson.EventSummary is copied into evtSummary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.DataService
{
    public partial class EventService
    {
        /// <summary>
        /// Fill a census event summary to mimic a printed abstract.
        /// </summary>
        private void FillCensusSummary(DocumentSubjectModelVM docSubj, StringBuilder evtSummary, AssertedTargetModelVM evtPerson)
        {
            // Set by int.TryParse below. It is passed as the year argument to most age-bracket
            // rows. The US_1820 rows pass the literal 1820 instead, and rows that are not age
            // brackets pass 0.
            int dataYear;//The census date year
            // A YEAR that is null, empty or not a plain integer, such as "abt 1850", makes
            // TryParse return false. The method then leaves evtPerson.EventSummary and evtSummary
            // as they were. A YEAR of "1850" parses to 1850 and continues.
            if (!int.TryParse(_DocDataVM.YEAR, out dataYear)) //conversion failed
            {
                // Returning here also skips every role change in the switch, so Role1 and
                // ROLE1CODE keep their incoming values.
                return;
            }
            // Because && binds tighter than ||, the method returns when GivenName is null or
            // empty, or when Role1 is null or empty. In either case nothing is written and no role
            // field is changed.
            if (string.IsNullOrEmpty(evtPerson.GivenName) && string.IsNullOrEmpty(evtPerson.GivenName)
                || string.IsNullOrEmpty(evtPerson.Role1))
            {
                return;
            }

            // GetValueOrDefault turns a missing template code into 0, and that 0 goes through the
            // same switch as any other value. The code chooses both the printed layout and whether
            // evtPerson's role is rewritten.
            long templateCode = _DocDataVM.TEMPLATECODE.GetValueOrDefault();
            // counts holds the rows of one section at a time. Each section starts with a new
            // StringBuilder, so the Length test after it sees only that section's rows. If the old
            // builder were reused, an empty section would inherit earlier text and lose its "None"
            // line.
            StringBuilder counts;
            // The cases are of four kinds: templates that write age-bracket sections and set the
            // head-of-household role, eighteen codes that append GetCountFieldSummary, two codes
            // that add nothing, and the default, which writes personal details. Stacked case
            // labels share one body.
            switch (templateCode)
            {
                case Common.Constants.US_1790_Census_Template:
                    // Role1 is overwritten even though the guard required it to be non-empty. The
                    // three role assignments change the caller's object and remain after the
                    // method returns. Every age-bracket case begins with the same three lines.
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    // Males section. Rows are added in call order, so the 16-and-upwards row comes
                    // before the under-16 row. Each call gets the detail string for one info type
                    // code, the printed label, the year, and lower and upper age limits. The
                    // upwards row passes 999 as its upper limit.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714364101), "Of 16 years and upwards", dataYear, 16, 999);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714257880), "Under 16 years", dataYear, 0, 16);
                    // counts.Length is the only test of whether any row was produced. With rows,
                    // the text is "Free White Males:" on its own line, then the rows, then a line
                    // break. With none, it is "Free White Males:   None" followed by a blank line,
                    // so the section still appears.
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Free White Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Free White Males:   None" + Environment.NewLine + Environment.NewLine);

                    // Females are one row with year and both limits set to 0. Unlike the males
                    // section, no heading is put in front when the row produced text: counts is
                    // appended as it is, plus a line break. An empty result still gets its own
                    // "None" line.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714400081), "Free White Females", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Free White Females:   None" + Environment.NewLine + Environment.NewLine);

                    // The last two rows share one builder, so "All Other Free Persons" and
                    // "Slaves" come out together. This section has no "None" fallback and adds no
                    // line break. If both rows are empty, nothing is written.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714721080), "All Other Free Persons", 0, 0, 0);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714475454), "Slaves", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts.ToString());
                    // Control goes on to the final copy into evtSummary.
                    break;

                // US_1800 and US_1810 share this body. Each age row passes dataYear, so the same
                // rows receive 1800 or 1810, depending on the parsed YEAR.
                case Common.Constants.US_1810_Census_Template:
                case Common.Constants.US_1800_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    // Five male rows run from under 10 to 45 and over. Their limit pairs are 0–10,
                    // 10–15, 16–25, 26–44 and 45–999.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714295219), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714338067), "10 thru 15", dataYear, 10, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714709381), "16 thru 25", dataYear, 16, 25);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714529046), "26 thru 44", dataYear, 26, 44);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714398198), "45 and over", dataYear, 45, 999);
                    // As in the US_1790 layout, an empty male section prints the heading with
                    // "None" and a blank line, not nothing.
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Free White Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Free White Males:   None" + Environment.NewLine + Environment.NewLine);

                    // The female rows use the same labels, year and limits as the male rows. Each
                    // reads a different info type code, so male and female values come from
                    // separate details.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714323589), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714225018), "10 thru 15", dataYear, 10, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714450325), "16 thru 25", dataYear, 16, 25);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714615985), "26 thru 44", dataYear, 26, 44);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714357589), "45 and over", dataYear, 45, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Free White Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Free White Females:   None" + Environment.NewLine + Environment.NewLine);

                    // These two closing rows read the same info type codes as the two closing rows
                    // of the US_1790 layout.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714721080), "All Other Free Persons", 0, 0, 0);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714475454), "Slaves", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts.ToString());
                    break;

                // Every age row in this layout passes the literal year 1820, not dataYear.
                // dataYear still had to parse at the top for control to get here.
                case Common.Constants.US_1820_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    // Six male rows, including a 16-to-18 row beside the 16-to-26 row. Every row
                    // except the 16-to-18 one reads the same info type code as the matching
                    // US_1800/1810 male row.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714295219), "Under 10 years", 1820, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714338067), "Of 10 and under 16", 1820, 10, 16);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714215524), "Between 16 and 18", 1820, 16, 18);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714709381), "Of 16 and under 26", 1820, 16, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714529046), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714398198), "Of 45 and upwards", 1820, 45, 999);
                    // From US_1820 on, the US layouts test with != 0 and have no else. A section
                    // with no rows is left out entirely instead of printing a "None" line.
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free White Males:" + Environment.NewLine + counts + Environment.NewLine);

                    // All five female rows read the same info type codes as the US_1800/1810
                    // female rows, under this layout's own labels.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714323589), "Under 10 years", 1820, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714225018), "Of 10 and under 16", 1820, 10, 16);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714450325), "Of 16 and under 26", 1820, 16, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714615985), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714357589), "Of 45 and upwards", 1820, 45, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free White Females:" + Environment.NewLine + counts + Environment.NewLine);

                    // Slave sections use four brackets, from under 14 to 45 and upwards, with
                    // limit pairs 0–14, 14–26, 26–45 and 45–999. Each section has its own codes
                    // and heading and is skipped when empty.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714381432), "Under 14", 1820, 0, 14);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714619718), "Of 14 and under 26", 1820, 14, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714452001), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714362661), "Of 45 and upwards", 1820, 45, 999);
                    // The heading is added only when at least one of the four rows produced text.
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Male Slaves:" + Environment.NewLine + counts + Environment.NewLine);

                    // Female slaves use the same four labels and limits as the male slave rows,
                    // with different info type codes.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714722058), "Under 14", 1820, 0, 14);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714344140), "Of 14 and under 26", 1820, 14, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714653603), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714576406), "Of 45 and upwards", 1820, 45, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Female Slaves:" + Environment.NewLine + counts + Environment.NewLine);

                    // The free colored sections follow the same four-bracket pattern as the slave
                    // sections. Only the info type codes and the heading differ.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714250645), "Under 14", 1820, 0, 14);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714585392), "Of 14 and under 26", 1820, 14, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714456256), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714310547), "Of 45 and upwards", 1820, 45, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free Colored Males:" + Environment.NewLine + counts + Environment.NewLine);

                    // Free colored females close the age sections of this layout. The same != 0
                    // test drops the section when it has no rows.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714273949), "Under 14", 1820, 0, 14);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714206862), "Of 14 and under 26", 1820, 14, 26);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714501062), "Of 26 and under 45", 1820, 26, 45);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714425904), "Of 45 and upwards", 1820, 45, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free Colored Females:" + Environment.NewLine + counts + Environment.NewLine);

                    // Only "All Other Free Persons" ends this layout. It reads the same code as in
                    // the earlier US layouts and, as in them, gets no heading and no line break of
                    // its own.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714721080), "All Other Free Persons", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts.ToString());
                    break;

                // US_1830 and US_1840 share this body. The white sections have thirteen rows in
                // five- and ten-year brackets, while the slave and free colored sections have six
                // wider brackets.
                case Common.Constants.US_1840_Census_Template:
                case Common.Constants.US_1830_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    // Rows run from under 5 to 100 and upwards. Each passes dataYear, and the last
                    // passes 999 as its upper limit, like the other open-ended rows.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714548325), "Under 5 years of age", dataYear, 0, 5);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714563920), "Of 5 and under 10", dataYear, 5, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714331389), "Of 10 and under 15", dataYear, 10, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714286497), "Of 15 and under 20", dataYear, 15, 20);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714335734), "Of 20 and under 30", dataYear, 20, 30);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714274442), "Of 30 and under 40", dataYear, 30, 40);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715120206), "Of 40 and under 50", dataYear, 40, 50);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715172105), "Of 50 and under 60", dataYear, 50, 60);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715116232), "Of 60 and under 70", dataYear, 60, 70);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715024677), "Of 70 and under 80", dataYear, 70, 80);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715246922), "Of 80 and under 90", dataYear, 80, 90);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715063432), "Of 90 and under 100", dataYear, 90, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714890827), "Of 100 and upwards", dataYear, 100, 999);
                    // With no male rows produced, this whole section, heading included, is left
                    // out.
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free White Males:" + Environment.NewLine + counts + Environment.NewLine);

                    // The female rows use the male labels and limits with their own info type
                    // codes.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715249573), "Under 5 years of age", dataYear, 0, 5);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715112390), "Of 5 and under 10", dataYear, 5, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715054592), "Of 10 and under 15", dataYear, 10, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714748796), "Of 15 and under 20", dataYear, 15, 20);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715044198), "Of 20 and under 30", dataYear, 20, 30);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714806898), "Of 30 and under 40", dataYear, 30, 40);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714989450), "Of 40 and under 50", dataYear, 40, 50);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715226459), "Of 50 and under 60", dataYear, 50, 60);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714733904), "Of 60 and under 70", dataYear, 60, 70);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715144412), "Of 70 and under 80", dataYear, 70, 80);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715126408), "Of 80 and under 90", dataYear, 80, 90);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715181565), "Of 90 and under 100", dataYear, 90, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714789105), "Of 100 and upwards", dataYear, 100, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free White Females:" + Environment.NewLine + counts + Environment.NewLine);

                    // Male slaves use six brackets of uneven width, with limit pairs 0–10, 10–24,
                    // 24–36, 36–55, 55–100 and 100–999.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714940656), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714765372), "Of 10 and under 24", dataYear, 10, 24);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714799894), "Of 24 and under 36", dataYear, 24, 36);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714953705), "Of 36 and under 55", dataYear, 36, 55);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715089533), "Of 55 and under 100", dataYear, 55, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714788954), "Of 100 and upwards", dataYear, 100, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Male Slaves:" + Environment.NewLine + counts + Environment.NewLine);

                    // Female slaves repeat the six slave brackets with separate codes.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714907069), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715163289), "Of 10 and under 24", dataYear, 10, 24);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714934844), "Of 24 and under 36", dataYear, 24, 36);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715054566), "Of 36 and under 55", dataYear, 36, 55);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714811460), "Of 55 and under 100", dataYear, 55, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714862773), "Of 100 and upwards", dataYear, 100, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Female Slaves:" + Environment.NewLine + counts + Environment.NewLine);

                    // Free colored males use the same six brackets as the slave sections.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714843912), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715134709), "Of 10 and under 24", dataYear, 10, 24);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714754784), "Of 24 and under 36", dataYear, 24, 36);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714948744), "Of 36 and under 55", dataYear, 36, 55);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714827260), "Of 55 and under 100", dataYear, 55, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715013674), "Of 100 and upwards", dataYear, 100, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free Colored Males:" + Environment.NewLine + counts + Environment.NewLine);

                    // Free colored females also use the six slave brackets, read from their own
                    // codes.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714910874), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715226457), "Of 10 and under 24", dataYear, 10, 24);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714775572), "Of 24 and under 36", dataYear, 24, 36);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714764843), "Of 36 and under 55", dataYear, 36, 55);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715025261), "Of 55 and under 100", dataYear, 55, 100);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714735393), "Of 100 and upwards", dataYear, 100, 999);
                    if (counts.Length != 0)
                        evtPerson.EventSummary.Append("Free Colored Females:" + Environment.NewLine + counts + Environment.NewLine);

                    // A single "Total" row ends this layout, with year and limits 0 like the other
                    // rows that are not age brackets. It is appended without a heading and without
                    // a line break.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715075276), "Total", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts.ToString());
                    break;

                // Four Canada templates share this body. It uses "Males" and "Females" headings
                // and, like the early US layouts, prints "None" for an empty section.
                case Common.Constants.CanadaFr_1831_Census_Template:
                case Common.Constants.CanadaFr_1825_Census_Template:
                case Common.Constants.CanadaE_1825_Census_Template:
                case Common.Constants.CanadaE_1831_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    // Males mix one-value rows with UpdateCensusSummary3 rows.
                    // UpdateCensusSummary3 takes two detail strings, two more value strings, then
                    // label, year and limits. This layout passes empty strings for the third and
                    // fourth values of every such row.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524721065670), "Under 6 years of age", dataYear, 0, 6);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524721203466), "6 thru 13", dataYear, 6, 13);
                    // This row reads the same two info type codes as the 14-thru-17 row of the
                    // 1842 layout below.
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567535853702830), GetDetailStringForInfoType(docSubj, 74567578093816304), "", "", "14 thru 17", dataYear, 14, 17);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721577912), GetDetailStringForInfoType(docSubj, 50922524721176968), "", "", "18 thru 24", dataYear, 18, 24);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721616728), GetDetailStringForInfoType(docSubj, 50922524721042718), "", "", "25 thru 39", dataYear, 25, 39);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721856116), GetDetailStringForInfoType(docSubj, 50922524721036254), "", "", "40 thru 59", dataYear, 40, 59);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721671249), GetDetailStringForInfoType(docSubj, 50922524721119701), "", "", "60 and upwards", dataYear, 60, 999);
                    // Empty male sections print "Males:   None" and a blank line, so the abstract
                    // always shows both sex headings.
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Males:   None" + Environment.NewLine + Environment.NewLine);

                    // Females have one single-value row and two two-value rows. The first row is
                    // labelled "Under 14 years of age" and passes limits 0 and 13. That is the
                    // pattern of the "thru" rows, whose upper limit is the last age named, such as
                    // 6 and 13 for "6 thru 13".
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524721668608), "Under 14 years of age", dataYear, 0, 13);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721991566), GetDetailStringForInfoType(docSubj, 50922524721871229), "", "", "14 thru 44", dataYear, 14, 44);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 50922524721765954), GetDetailStringForInfoType(docSubj, 50922524721680132), "", "", "45 and upwards", dataYear, 45, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Females:   None" + Environment.NewLine + Environment.NewLine);

                    // "Family members absent" closes this layout with year and limits 0. It is
                    // appended, with a line break, only when it produced text. The 1842 layout
                    // reads the same info type code for this row.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524721090953), "Family members absent", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts + Environment.NewLine);
                    break;

                // Three 1842 templates share this body. It has the same section structure as the
                // 1825/1831 layout, but different brackets and mostly different info type codes.
                case Common.Constants.CanadaFr_1842_Census_Template:
                case Common.Constants.CanadaE_1842_Census_Template:
                case Common.Constants.CanadaWEng_1842_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    counts = new StringBuilder();
                    // The label and the limits 0 and 5 are separate arguments. The printed label
                    // comes only from the string, and the limits are only passed on to the call.
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 74567342400833838), "5 years of age and under", dataYear, 0, 5);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 74567466927919244), "5 thru 13", dataYear, 5, 13);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567535853702830), GetDetailStringForInfoType(docSubj, 74567578093816304), "", "", "14 thru 17", dataYear, 14, 17);
                    // The remaining male brackets, from 18 thru 20 up to 60 and upwards, each read
                    // two values and leave the third and fourth value strings empty.
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567633856070321), GetDetailStringForInfoType(docSubj, 74567658349245600), "", "", "18 thru 20", dataYear, 18, 20);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567680976254644), GetDetailStringForInfoType(docSubj, 74567711623759318), "", "", "21 thru 29", dataYear, 21, 29);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567730022535003), GetDetailStringForInfoType(docSubj, 74567752330172430), "", "", "30 thru 59", dataYear, 30, 59);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567770791502963), GetDetailStringForInfoType(docSubj, 74567794388055362), "", "", "60 and upwards", dataYear, 60, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Males:   None" + Environment.NewLine + Environment.NewLine);

                    // Females have two single-value rows for the young brackets, then two-value
                    // rows for 14 thru 44 and for 45 and upwards.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 74567433009291882), "5 years of age and under", dataYear, 0, 5);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 74567489991371070), "5 thru 13", dataYear, 5, 13);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567814291820836), GetDetailStringForInfoType(docSubj, 74567856534090812), "", "", "14 thru 44", dataYear, 14, 44);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 74567877877628123), GetDetailStringForInfoType(docSubj, 74567901007396396), "", "", "45 and upwards", dataYear, 45, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Females:   None" + Environment.NewLine + Environment.NewLine);

                    // The closing row is the same as in the 1825/1831 layout: same code, same zero
                    // year and limits.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524721090953), "Family members absent", 0, 0, 0);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append(counts + Environment.NewLine);
                    break;

                // The CanadaNS_1851 layout has six single-value rows for each sex in ten-year
                // brackets and no closing row. The rows for under 10, 20 thru 29, 30 thru 39 and
                // 40 thru 49 reuse info type codes from the US layouts, while the 10-thru-19 and
                // 50-and-over rows have their own.
                case Common.Constants.CanadaNS_1851_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714295219), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 117056746103813107), "10 thru 19", dataYear, 10, 19);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714335734), "20 thru 29", dataYear, 20, 29);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714274442), "30 thru 39", dataYear, 30, 39);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715120206), "40 thru 49", dataYear, 40, 49);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 117056794701532246), "50 and over", dataYear, 50, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Males:   None" + Environment.NewLine + Environment.NewLine);

                    // The female rows follow the male brackets. The rows that reuse US codes take
                    // them from the US female rows.
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714323589), "Under 10 years of age", dataYear, 0, 10);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 117056672880620432), "10 thru 19", dataYear, 10, 19);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524715044198), "20 thru 29", dataYear, 20, 29);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714806898), "30 thru 39", dataYear, 30, 39);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 50922524714989450), "40 thru 49", dataYear, 40, 49);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 117056814095622746), "50 and over", dataYear, 50, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Females:   None" + Environment.NewLine + Environment.NewLine);
                    break;

                // The CanadaNS_1861 layout has single-year rows up to 4, then five- and ten-year
                // brackets, and a final "Ages not given" row. UpdateCensusSummary1 takes two
                // detail strings, then label, year and limits.
                case Common.Constants.CanadaNS_1861_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    counts = new StringBuilder();
                    // "Under 1 year of age" passes limits 0 and 0, and "1 year" passes 1 and 1.
                    // Each single-year row gives the same value for both limits.
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060320721442802), GetDetailStringForInfoType(docSubj, 117060356477396262), "Under 1 year of age", dataYear, 0, 0);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060070737346085), GetDetailStringForInfoType(docSubj, 117060132593203684), "1 year", dataYear, 1, 1);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060180556147821), GetDetailStringForInfoType(docSubj, 117060218194644616), "2 years", dataYear, 2, 2);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060622943951309), GetDetailStringForInfoType(docSubj, 117060655072921630), "3 years", dataYear, 3, 3);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060685981145958), GetDetailStringForInfoType(docSubj, 117060726628716891), "4 years", dataYear, 4, 4);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060757275337220), GetDetailStringForInfoType(docSubj, 117060785120452449), "5 thru 9", dataYear, 5, 9);
                    // From 10 thru 14 on, rows use UpdateCensusSummary3 with up to four detail
                    // strings. This row leaves the third value as an empty string but fills the
                    // fourth. From 15 thru 19 upward, all four values are read.
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117060827366743602), GetDetailStringForInfoType(docSubj, 117060843138631440), "", GetDetailStringForInfoType(docSubj, 117060898732125402), "10 thru 14", dataYear, 10, 14);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117060926518475958), GetDetailStringForInfoType(docSubj, 117060945586848048), GetDetailStringForInfoType(docSubj, 117060959992437996), GetDetailStringForInfoType(docSubj, 117061055020818044), "15 thru 19", dataYear, 15, 19);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061115564028898), GetDetailStringForInfoType(docSubj, 117061130598711566), GetDetailStringForInfoType(docSubj, 117061139210710950), GetDetailStringForInfoType(docSubj, 117061148941151309), "20 thru 29", dataYear, 20, 29);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061152335868382), GetDetailStringForInfoType(docSubj, 117061156022892979), GetDetailStringForInfoType(docSubj, 117061157503041873), GetDetailStringForInfoType(docSubj, 117061166069397816), "30 thru 39", dataYear, 30, 39);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061169030466532), GetDetailStringForInfoType(docSubj, 117061170872699913), GetDetailStringForInfoType(docSubj, 117061172347981251), GetDetailStringForInfoType(docSubj, 117061178624143737), "40 thru 49", dataYear, 40, 49);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061181371682565), GetDetailStringForInfoType(docSubj, 117061182902368522), GetDetailStringForInfoType(docSubj, 117061184291360834), GetDetailStringForInfoType(docSubj, 117061192018658444), "50 thru 59", dataYear, 50, 59);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061195498064476), GetDetailStringForInfoType(docSubj, 117061211019605002), GetDetailStringForInfoType(docSubj, 117061213095177344), GetDetailStringForInfoType(docSubj, 117061218910266779), "60 thru 69", dataYear, 60, 69);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061223615363459), GetDetailStringForInfoType(docSubj, 117061224954704994), GetDetailStringForInfoType(docSubj, 117061226048998106), GetDetailStringForInfoType(docSubj, 117061231367438154), "70 thru 79", dataYear, 70, 79);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061234136682723), GetDetailStringForInfoType(docSubj, 117062096426957589), GetDetailStringForInfoType(docSubj, 117062099091843468), GetDetailStringForInfoType(docSubj, 117062105380811301), "80 thru 89", dataYear, 80, 89);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117062109095147928), GetDetailStringForInfoType(docSubj, 117062112220367392), GetDetailStringForInfoType(docSubj, 117062113487738729), GetDetailStringForInfoType(docSubj, 117062121789557198), "90 thru 99", dataYear, 90, 99);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117062124506481884), GetDetailStringForInfoType(docSubj, 117062125825177737), GetDetailStringForInfoType(docSubj, 117062127010295747), GetDetailStringForInfoType(docSubj, 117062132489552413), "100 and over", dataYear, 100, 999);
                    // "Ages not given" passes 0 as its year and 999 for both limits, while the age
                    // rows pass dataYear and their bracket ages.
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117062135031600037), GetDetailStringForInfoType(docSubj, 117062137472788961), "Ages not given", 0, 999, 999);
                    // Both sections of this layout print "None" when empty. Nothing follows the
                    // Females section.
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Males:   None" + Environment.NewLine + Environment.NewLine);

                    // Females use the same labels, limits and value-slot pattern as the males,
                    // each row with its own info type codes.
                    counts = new StringBuilder();
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060337148720314), GetDetailStringForInfoType(docSubj, 117060370061493606), "Under 1 year of age", dataYear, 0, 0);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060104249374417), GetDetailStringForInfoType(docSubj, 117060149430785717), "1 year", dataYear, 1, 1);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060205165898954), GetDetailStringForInfoType(docSubj, 117060237490866149), "2 years", dataYear, 2, 2);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060634695144787), GetDetailStringForInfoType(docSubj, 117060669107891322), "3 years", dataYear, 3, 3);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060698846565293), GetDetailStringForInfoType(docSubj, 117060738554745643), "4 years", dataYear, 4, 4);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117060769700479821), GetDetailStringForInfoType(docSubj, 117060796802538441), "5 thru 9", dataYear, 5, 9);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117060862568112534), GetDetailStringForInfoType(docSubj, 117060877485458294), "", GetDetailStringForInfoType(docSubj, 117060910662813194), "10 thru 14", dataYear, 10, 14);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061002464383134), GetDetailStringForInfoType(docSubj, 117061025362124377), GetDetailStringForInfoType(docSubj, 117061036622268137), GetDetailStringForInfoType(docSubj, 117061066317123683), "15 thru 19", dataYear, 15, 19);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061142746342366), GetDetailStringForInfoType(docSubj, 117061144927177492), GetDetailStringForInfoType(docSubj, 117061147251029643), GetDetailStringForInfoType(docSubj, 117061150699729342), "20 thru 29", dataYear, 20, 29);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061159067847748), GetDetailStringForInfoType(docSubj, 117061160498033986), GetDetailStringForInfoType(docSubj, 117061164453664779), GetDetailStringForInfoType(docSubj, 117061167545638963), "30 thru 39", dataYear, 30, 39);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061174107263732), GetDetailStringForInfoType(docSubj, 117061175515491789), GetDetailStringForInfoType(docSubj, 117061176942217251), GetDetailStringForInfoType(docSubj, 117061180112749958), "40 thru 49", dataYear, 40, 49);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061185805528818), GetDetailStringForInfoType(docSubj, 117061189291091306), GetDetailStringForInfoType(docSubj, 117061190524077858), GetDetailStringForInfoType(docSubj, 117061193520103560), "50 thru 59", dataYear, 50, 59);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061214404490897), GetDetailStringForInfoType(docSubj, 117061215860862748), GetDetailStringForInfoType(docSubj, 117061217227838758), GetDetailStringForInfoType(docSubj, 117061220239381261), "60 thru 69", dataYear, 60, 69);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117061227299350771), GetDetailStringForInfoType(docSubj, 117061228661925957), GetDetailStringForInfoType(docSubj, 117061230075960836), GetDetailStringForInfoType(docSubj, 117061232760188323), "70 thru 79", dataYear, 70, 79);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117062100546679963), GetDetailStringForInfoType(docSubj, 117062102022847974), GetDetailStringForInfoType(docSubj, 117062103356544085), GetDetailStringForInfoType(docSubj, 117062107419542526), "80 thru 89", dataYear, 80, 89);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117062117736529389), GetDetailStringForInfoType(docSubj, 117062119153371488), GetDetailStringForInfoType(docSubj, 117062120450327806), GetDetailStringForInfoType(docSubj, 117062123092635652), "90 thru 99", dataYear, 90, 99);
                    UpdateCensusSummary3(ref counts, GetDetailStringForInfoType(docSubj, 117062128253019235), GetDetailStringForInfoType(docSubj, 117062129808960209), GetDetailStringForInfoType(docSubj, 117062131236042827), GetDetailStringForInfoType(docSubj, 117062133811120507), "100 and over", dataYear, 100, 999);
                    UpdateCensusSummary1(ref counts, GetDetailStringForInfoType(docSubj, 117062136218806965), GetDetailStringForInfoType(docSubj, 117062138676651445), "Ages not given", 0, 999, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Females:   None" + Environment.NewLine + Environment.NewLine);
                    break;

                // The CanadaPEI_1861 layout has six single-value rows for each sex and no closing
                // row. "Under 5 years of age" passes limits 0 and 4, each "thru" row passes the
                // two ages named, and "60 and over" passes 60 and 999.
                case Common.Constants.CanadaPEI_1861_Census_Template:
                    evtPerson.Role1 = "Head of Household";
                    evtPerson.ROLE1CODE = Common.Constants.ROLECODE_HEADOFHOUSEHOLD;
                    evtPerson.RoleIsRelation = false;

                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383855956278125), "Under 5 years of age", dataYear, 0, 4);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383890054567137), "5 thru 15", dataYear, 5, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383924771024774), "16 thru 20", dataYear, 16, 20);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383942938153251), "21 thru 44", dataYear, 21, 44);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383955993348506), "45 thru 59", dataYear, 45, 59);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76383970519567245), "60 and over", dataYear, 60, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Males:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Males:   None" + Environment.NewLine + Environment.NewLine);

                    // Same labels and limits as the males, with separate codes. An empty section
                    // still prints "Females:   None".
                    counts = new StringBuilder();
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384036474758800), "Under 5 years of age", dataYear, 0, 4);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384060112459129), "5 thru 15", dataYear, 5, 15);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384081400946188), "16 thru 20", dataYear, 16, 20);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384095806444160), "21 thru 44", dataYear, 21, 44);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384110253283900), "45 thru 59", dataYear, 45, 59);
                    UpdateCensusSummary(ref counts, GetDetailStringForInfoType(docSubj, 76384144051253421), "60 and over", dataYear, 60, 999);
                    if (counts.Length > 0)
                        evtPerson.EventSummary.Append("Females:" + Environment.NewLine + counts + Environment.NewLine);
                    else
                        evtPerson.EventSummary.Append("Females:   None" + Environment.NewLine + Environment.NewLine);
                    break;

                // These eighteen template codes skip the role change and the row builders. The
                // text comes from GetCountFieldSummary(docSubj) and is appended here with no
                // heading and no line break. Role1 keeps the value that passed the guard.
                case 50922030588007640:
                case 50922030588043784:
                case 50922030588101225:
                case 50922030588232908:
                case 50922030588237734:
                case 50922030588332578:
                case 50922030588339253:
                case 50922030588355182:
                case 50922030588372353:
                case 50922030588374852:
                case 50922030588463225:
                case 50922030588551840:
                case 50922030588649412:
                case 50922030588750786:
                case 50922030588774701:
                case 50922030588828684:
                case 50922030588833469:
                case 80294625484672769:
                    evtPerson.EventSummary.Append(
                        GetCountFieldSummary(docSubj));
                    break;

                // These two codes add nothing and leave the role fields as they were. The final
                // step still copies evtPerson.EventSummary if it already holds text.
                case 80403330695553595:
                case 80403990823707293:
                    break;

                default:
                    // Any template not matched above lands here, including a missing code turned
                    // into 0. isDeceased starts false, only the inner switch sets it, and it
                    // decides whether the illness line is written.
                    bool isDeceased = false;
                    // For six template codes, the inner switch changes the person's role to
                    // "Deceased". This runs before the detail lines, so the role written below is
                    // "Deceased" for those codes.
                    switch (templateCode)
                    {
                        case 50922030587990218:
                        case 50922030588047297:
                        case 50922030588353364:
                        case 50922030588390192:
                        case 50922030588395742:
                        case 50922030588813690:
                            evtPerson.Role1 = "Deceased";
                            evtPerson.ROLE1CODE = Common.Constants.ROLECODE_DECEASED;
                            isDeceased = true;
                            break;
                    }

                    // The detail lines are written only when at least one of the sex, marital
                    // status or age info types is found. || stops at the first true call, so the
                    // later checks are not made. When none is found, this branch appends nothing.
                    if (HasInfoType(Common.Constants.SUBJ_DOC_SEX_INFOTYPECODE, true, out List<long> docs)
                        || HasInfoType(Common.Constants.SUBJ_DOC_MARITALSTATUS_INFOTYPECODE, true, out docs)
                        || HasInfoType(Common.Constants.SUBJ_DOC_AGE_INFOTYPECODE, true, out docs))
                    {
                        // Each UpdateCensusSummary2 call pairs a format with one value. The order
                        // of the calls is the order of the parts: name, role, sex, age, birth
                        // date, birth place, marital status, occupation, immigration year, then
                        // naturalization year. Reordering these lines reorders the text.
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", evtPerson.ActualName);
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", evtPerson.Role1);
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", GetSexDetail(docSubj));
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", GetAge(docSubj));
                        // The birth date comes from BirthDateToken of the person's SUBJECT1ID, not
                        // from docSubj. Its format places the value between "[b. " and "]".
                        UpdateCensusSummary2(evtPerson.EventSummary, "[b. {0}]", BirthDateToken(evtPerson.SUBJECT1ID));
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", GetBirthPlaceDetails(docSubj));
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", GetMaritalStatusDetail(docSubj));
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0}", GetOccupationDetail(docSubj));
                        UpdateCensusSummary2(evtPerson.EventSummary, "immigrated in {0}", GetImmigrationYearDetail(docSubj));
                        UpdateCensusSummary2(evtPerson.EventSummary, "naturalized in {0}", GetNaturalizationYearDetail(docSubj));
                        // Real and personal estate values are raw detail strings read by info type
                        // code. Each format puts a literal dollar sign before the value and the
                        // kind of estate after it.
                        UpdateCensusSummary2(evtPerson.EventSummary, "${0} real estate", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_REALESTATE_INFOTYPECODE)); //PERSONREALESTATE
                        UpdateCensusSummary2(evtPerson.EventSummary, "${0} personal estate", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_PERSONALESTATE_INFOTYPECODE));

                        // The marriage lines come next, each read straight from its info type code
                        // and wrapped in a short phrase.
                        UpdateCensusSummary2(evtPerson.EventSummary, "first married age {0}", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_AGEFIRSTMARRIAGE_INFOTYPECODE));
                        UpdateCensusSummary2(evtPerson.EventSummary, "married {0} years", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_YEARSMARRIED_INFOTYPECODE)); //PERSONMARRIEDYEARS

                        // The children-born and children-living counts follow, in that order, and
                        // are formatted the same way.
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0} children born", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_CHILDRENBORN_INFOTYPECODE)); //PERSONCHILDRENCOUNT
                        UpdateCensusSummary2(evtPerson.EventSummary, "{0} children still living", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_CHILDRENLIVING_INFOTYPECODE)); //PERSONCHILDRENLIVINGCOUNT
                        // The illness line is written only for the six template codes marked
                        // above. For other templates that detail is not read.
                        if (isDeceased)
                        {
                            UpdateCensusSummary2(evtPerson.EventSummary, "length of illiness was {0}", GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_NUMBERDAYSILL_INFOTYPECODE)); //PERSONILLNESSLENGTH
                        }
                        GetDetailStringForInfoType(docSubj, Common.Constants.SUBJ_DOC_SEX_INFOTYPECODE);
                    }
                    break;
            }
            // Every case ends here. A non-empty evtPerson.EventSummary is appended to the caller's
            // evtSummary, followed by one line break that separates it from whatever is appended
            // next. evtPerson.EventSummary is not cleared, so any text it held before this call is
            // copied too.
            if (evtPerson.EventSummary.Length > 0)
            {
                evtSummary.Append(evtPerson.EventSummary.ToString());
                evtSummary.Append(Environment.NewLine);
            }
        }
    }
}
