/*
 * Holds per-instance fields for this part of the partial class, naming the current project,
 * research objective, task, search result, document, source, repository, subject and researcher.
 * It also fills display names and role text onto assertion models. The data access layer supplies
 * both the names and the role records.
 */
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        private ITemplateLib _TemplateLib;
        private DateField dateHelper;
        private Fenvalix.DataService.Wrappers.PROJECTVM _currentProject;
        private Fenvalix.DataService.Wrappers.RESEARCHOBJECTIVEVM _currentResearchObjective;
        private Fenvalix.DataService.Wrappers.RESEARCHTASKVM _currentResearchTask;
        private Fenvalix.DataService.Wrappers.SEARCHRESULTLINKVM _currentSearchResult;
        protected Wrappers.DocumentDataModelVM CurrentDocumentVM;
        protected Wrappers.SOURCEVM CurrentSourceVM;
        protected Wrappers.REPOSITORYVM CurrentRepositoryVM;
        protected Wrappers.SubjectDataModelVM CurrentSubjectVM;
        private List<string> _nameInfoDescs;
        private string  _sexInfoDesc;

        private Fenvalix.Models.RESEARCHER _CurrentResearcher;

        /// <summary>
        /// Updates each assertion in place and returns nothing; a null or empty list leaves
        /// everything untouched.
        /// </summary>
        private void FillAssertionNames(List<AssertedTargetModel> asserts)
        {
            if (asserts is not null && asserts.Count > 0)
            {
                foreach (var assert in asserts)
                {
                    if (!assert.IsTargetItem)
                    {
                        // With nullable ids, a null SUBJECT1ID or DOCUMENTID makes the lifted `>
                        // 0` test false, so the item is skipped and the GetValueOrDefault calls
                        // below always receive positive ids.
                        if (assert.SUBJECT1ID > 0 && assert.DOCUMENTID > 0)
                        {
                            var subjectNames = DataSvc.GetDataAccess().GetDocSubjectName(assert.DOCUMENTID.GetValueOrDefault(), assert.SUBJECT1ID.GetValueOrDefault());
                            if (subjectNames is not null && subjectNames.Count() > 0)
                            {
                                // Every returned row overwrites the same fields, so with several
                                // rows the last one wins; with no rows the name fields keep their
                                // earlier values, though the roles are still set below.
                                foreach (dynamic item in subjectNames)
                                {
                                    // Null name parts become empty strings before the full name is
                                    // built, and a null SUBJECT1TYPE is cast as subject type 0.
                                    assert.ActualName = TextUtils.BuildFullName((string)(item.ACTUALNAME1 ?? ""), (string)(item.ACTUALNAME2 ?? ""), (string)(item.ACTUALNAME3 ?? ""), (string)(item.ACTUALNAME4 ?? ""), (ESubjectType)(int)assert.SUBJECT1TYPE.GetValueOrDefault());
                                    assert.SubjectName = TextUtils.BuildFullName((string)(item.Name1 ?? ""), (string)(item.Name2 ?? ""), (string)(item.Name3 ?? ""), (string)(item.Name4 ?? ""), (ESubjectType)(int)assert.SUBJECT1TYPE.GetValueOrDefault());
                                    assert.ActualSurname = (string)(item.ACTUALNAME1 ?? "");
                                    assert.ActualGiven = (string)(item.ACTUALNAME2 ?? "");
                                    assert.ActualPrefix = (string)(item.ACTUALNAME3 ?? "");
                                    assert.ActualSuffix = (string)(item.ACTUALNAME4 ?? "");
                                    assert.Surname = (string)(item.Name1 ?? "");
                                    assert.GivenName = (string)(item.Name2 ?? "");
                                    assert.Prefix = (string)(item.Name3 ?? "");
                                    assert.Suffix = (string)(item.Name4 ?? "");
                                }
                            }
                            // A null role code is looked up as 0, and ROLEDESCRIPTOR is read
                            // straight from the returned role.
                            assert.Role1 = GetRole(assert.ROLE1CODE.GetValueOrDefault()).ROLEDESCRIPTOR;
                            assert.Role2 = GetRole(assert.ROLE2CODE.GetValueOrDefault()).ROLEDESCRIPTOR;
                        }
                    }
                }
            }
        }
    }
}
