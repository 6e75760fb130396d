/*
 * Builds a two-level summary tree for a subject, with one "Information Record" node for each
 * linked document and child nodes for that document's events and families. Each document returned
 * by the data access layer triggers two more queries, both keyed by the subject ID and the
 * document ID. Child rows are deduplicated only against the row just before them, so a repeated ID
 * collapses only when its rows arrive one after another.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Utils;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Gets the summary data for subject document elements associated with a subject
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetSubjectLinkDetails(long subjectID)
        {
            var dets = GetDataAccess().GetDocumentsForSubject(subjectID);
            ObservableCollection<DetailSummaryModel> linkModel = new ObservableCollection<DetailSummaryModel>();
            foreach (var det in dets)
            {
                string infoContent;
                // The event type is bracketed onto the text only when it is non-empty and not
                // already contained in the short title. For example, year "1850", title "Parish
                // Census" and type "Census" give "1850 Parish Census", while type "Baptism" gives
                // "1850 Parish Census; [Baptism]". The Contains check is case-sensitive.
                if (string.IsNullOrEmpty(det.EVENTTYPENAME) || ((string)det.SHORTTITLE).Contains((string)det.EVENTTYPENAME))
                {
                    infoContent = string.Format("{0} {1}", (string)det.YEAR, (string)det.SHORTTITLE);
                }
                else
                {
                    infoContent = string.Format("{0} {1}; [{2}]", (string)det.YEAR, (string)det.SHORTTITLE, (string)det.EVENTTYPENAME);
                }

                var elements = new ObservableCollection<DetailSummaryModel>();
                // A null DOCUMENTID becomes 0, and that 0 is then passed as the document key to
                // both the event query and the family query.
                long prevEvID = (long)(det.DOCUMENTID ?? 0);
                var events = GetDataAccess().GetEventsForSubjDoc(subjectID, prevEvID);
                // Holds the ID of the last event added. Because it starts at 0, the first row
                // always passes the check below.
                long evid = 0;
                foreach(var evnt in events)
                {
                    StringBuilder evcomps = new StringBuilder();
                    // Consecutive rows that share an EVENTID produce a single node, built from the
                    // first of those rows.
                    if (evid != (long)evnt.EVENTID)
                    {
                        if (!string.IsNullOrEmpty((string)evnt.ROLENAME))
                        {
                            // A role name of 50 characters or more is cut to its first 35
                            // characters plus "... , ". A shorter one is kept whole and followed
                            // by ", ".
                            if (((string)evnt.ROLENAME).Length < 50)
                            {
                                evcomps.Append((string)evnt.ROLENAME + ", ");
                            }
                            else
                            {
                                evcomps.Append(((string)evnt.ROLENAME).Substring(0, 35) + "... , ");
                            }
                        }
                        // The content reads role, date, PLSUMMARY, with any empty part dropped.
                        // When the date is empty, PLSUMMARY follows the role without a separator.
                        if (!string.IsNullOrEmpty((string)evnt.EVENTDATE))
                        {
                            evcomps.Append((string)evnt.EVENTDATE);
                            if (!string.IsNullOrEmpty((string)evnt.PLSUMMARY))
                            {
                                evcomps.Append(", " + (string)evnt.PLSUMMARY);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty((string)evnt.PLSUMMARY))
                            {
                                evcomps.Append((string)evnt.PLSUMMARY);
                            }

                        }

                        elements.Add(new DetailSummaryModel()
                        {
                            FieldName = (string)evnt.EVENTTYPENAME,
                            Content = evcomps.ToString(),
                            Children = null
                        });
                        evid = (long)evnt.EVENTID;
                    }
                    
                }

                var families = GetDataAccess().GetFamiliesForSubjDoc(subjectID, prevEvID);
                long prevFamID = 0;
                foreach(var fam in families)
                {
                    if (prevFamID != (long)fam.FAMILYID)
                    {
                        // A PARENTCHILD value of 1 shows as "Parent", and any other value shows as
                        // "Child".
                        string fdet = string.Format("{0}, {1}", (string)fam.FAMILYTITLE, ((short)fam.PARENTCHILD == 1 ? "Parent" : "Child"));
                        elements.Add(new DetailSummaryModel()
                        {
                            FieldName = "Family",
                            Content = fdet,
                            Children = null
                        });
                        prevFamID = (long)fam.FAMILYID;
                    }
                    
                }
                // Each document node receives the elements collection, which may be empty.
                linkModel.Add(new DetailSummaryModel
                {
                    FieldName = "Information Record",
                    Content = infoContent,
                    Children = elements
                });
            }
            return linkModel;
        }

    }
}
