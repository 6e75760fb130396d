/*
 * Builds a two-level summary tree for one document: a "Subject" node for each subject linked to
 * it, whose children describe that subject's events and family links within the same document. For
 * each subject, a display line is composed from its names and vital dates. Two further data-access
 * queries then fetch the subject's events and families for this document. Consecutive rows sharing
 * an event or family ID collapse into a single child node.
 */
using System.Collections.ObjectModel;
using System.Text;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        public ObservableCollection<DetailSummaryModel> GetDocumentLinkDetails(long documentID)
        {
            var subjects = GetDataAccess().GetSubjectsForDocument(documentID);
            var documentLinkDetails = new ObservableCollection<DetailSummaryModel>();
            foreach (var s in subjects)
            {
                var sb = new StringBuilder();
                // Null name parts become empty strings before BuildFullName receives them.
                var family = (string)(s.Name1 ?? "");
                var first = (string)(s.Name2 ?? "");
                var middle = (string)(s.Name3 ?? "");
                var nick = (string)(s.Name4 ?? "");
                var subjectTypeString = (ESubjectType)s.SUBJECTTYPE;
                var FullName = BuildFullName(family, first, middle, nick, subjectTypeString);
                var actual1 = (string)s.ACTUALNAME1;
                var and = " ";
                var actual2 = (string)s.ACTUALNAME2;
                // Joins the second actual name and then the first, e.g. "Ann" and "Lee" give "Ann
                // Lee"; Trim drops the separating space when either part is empty.
                var name = actual2 + and + actual1;
                name = name.Trim();
                var event1 = (string)(s.EVENT1DATE ?? "");
                var event2 = (string)(s.EVENT2DATE ?? "");
                var event3 = (string)(s.EVENT3DATE ?? "");
                var subjectType = (ESubjectType)s.SUBJECTTYPE;
                var vitalDates = StringBuilderHelpers.BuildVitalDatesString(event1, event2, event3, subjectType);
                // Content reads like "Ann Lee [full name] (dates)", with the bracket and
                // parenthesis parts omitted when empty.
                sb.Append(name + " ");
                if (!string.IsNullOrEmpty(FullName))
                    sb.Append(string.Format("[{0}] ", FullName));
                if (!string.IsNullOrEmpty(vitalDates))
                    sb.Append(string.Format("({0})", vitalDates));
                var linkDetails = new ObservableCollection<DetailSummaryModel>();
                // A null SUBJECTID becomes 0, which is still passed to both per-subject queries.
                var subjectID = (long)(s.SUBJECTID ?? 0);
                var events = GetDataAccess().GetEventsForSubjDoc(subjectID, documentID);
                // Holds the previous row's event ID, so repeated IDs are skipped only when
                // adjacent; starting at 0 also skips a first row whose ID is 0.
                long eventID = 0;
                foreach (var e in events)
                {
                    var eventDetails = new StringBuilder();
                    if (eventID != (long)e.EVENTID)
                    {
                        // A role name takes precedence over the description; the description is
                        // used only when there is no role name.
                        if (!string.IsNullOrEmpty((string)e.ROLENAME))
                        {
                            eventDetails.Append((string)e.ROLENAME + ", ");
                        }
                        else if (!string.IsNullOrEmpty((string)e.EVENTDESC))
                        {
                            var eventDesc = (string)e.EVENTDESC;
                            // Descriptions longer than 35 characters keep their first 35; the "...
                            // , " suffix is appended whatever the length.
                            eventDetails.Append((eventDesc.Length > 35 ? eventDesc.Substring(0, 35) : eventDesc) + "... , ");
                        }
                        // Gives "date, place" when both exist, the date alone, the place alone, or
                        // nothing.
                        if (!string.IsNullOrEmpty((string)e.EVENTDATE))
                        {
                            eventDetails.Append((string)e.EVENTDATE);
                            if (!string.IsNullOrEmpty((string)e.PLSUMMARY))
                            {
                                eventDetails.Append(", " + (string)e.PLSUMMARY);
                            }
                        }
                        else if (!string.IsNullOrEmpty((string)e.PLSUMMARY))
                        {
                            eventDetails.Append((string)e.PLSUMMARY);
                        }
                        linkDetails.Add(new DetailSummaryModel()
                        {
                            FieldName = (string)e.EVENTTYPENAME,
                            Content = eventDetails.ToString(),
                            Children = null
                        });
                        // Records this ID so following rows for the same event are ignored.
                        eventID = (long)e.EVENTID;
                    }
                }
                var families = GetDataAccess().GetFamiliesForSubjDoc(subjectID, documentID);
                // Same adjacent-only duplicate rule as events, keyed on FAMILYID.
                long familyID = 0;
                foreach (var f in families)
                {
                    if (familyID != (long)f.FAMILYID)
                    {
                        var title = "{0}, {1}";
                        var familyTitle = (string)f.FAMILYTITLE;
                        // Only the value 1 means "Parent"; every other value is shown as "Child".
                        var parentChild = (short)f.PARENTCHILD == 1? "Parent" : "Child";
                        var detail = string.Format(title, familyTitle, parentChild);
                        linkDetails.Add(new DetailSummaryModel()
                        {
                            FieldName = "Family",
                            Content = detail,
                            Children = null
                        });
                        familyID = (long)f.FAMILYID;
                    }
                }
                // Every subject gets a node even when it has no event or family children.
                documentLinkDetails.Add(new DetailSummaryModel()
                {
                    FieldName = "Subject",
                    Content = sb.ToString().Trim(),
                    Children = linkDetails
                });
            }

            return documentLinkDetails;
        }
    }
}
