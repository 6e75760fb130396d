/*
 * Builds the view-model objects that stand for a family and its members in an assertion target
 * list, and finds the string that follows a given one in a collection. CreateFamilyATM makes the
 * family's top-level target item. CreateFamilyMemberATM makes its member entries, which are not
 * target items, and tags each one as parent or child. ATMOverrideViewModel later groups family
 * names by that parent or child tag.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
    public static class ATMHelpers
    {
        public static AssertedTargetModelVM CreateFamilyATM(string HSurname, string WSurname, long MRIN)
        {
            // Null or empty surnames become "Unknown", so the title always has two halves; for
            // example "Smith" and null give "Smith / Unknown".
            if (String.IsNullOrEmpty(HSurname))
                HSurname = "Unknown";
            if (String.IsNullOrEmpty(WSurname))
                WSurname = "Unknown";

            // A positive MRIN marks the family as already stored; zero or a negative value means a
            // new one.
            AssertedTargetModel amodel = new AssertedTargetModel
            {
                TargetTitle = $"{HSurname} / {WSurname}",
                TargetTitleLocked = false,
                IsTargetItem = true,
                ParentItemID = null,
                AssertType = EAssertionSubjType.Family,
                TargetTypeCode = null,
                IsExisting = MRIN > 0,

            };
            AssertedTargetModelVM model = new AssertedTargetModelVM(amodel);
            model.RIN = MRIN;

            return model;
        }

        public static AssertedTargetModelVM CreateFamilyMemberATM(string clzID, string given, string surname, string prefix, string suffix,
            long RIN, string role, string abmd, string fampsn, String sex, bool locked=false)
        {
            long? clzID1 = null;
            long lclzID = 0;
            // An ID that does not parse as a 64-bit integer, including null or empty, leaves
            // SUBJECT1ID null; "42" gives 42 and "abc" gives null.
            if (Int64.TryParse(clzID, out lclzID))
                clzID1 = lclzID;

            AssertedTargetModel amodel = new AssertedTargetModel
            {
                SUBJECT1ID = clzID1,
                GivenName = given,
                Surname = surname,
                Prefix = prefix,
                Suffix = suffix,
                SubjectName = TextUtils.BuildFullName(surname, given, prefix, suffix, ESubjectType.Person),
                ROLE1CODE = null,
                ROLE2CODE = null,
                Sex = sex,

                IsTargetItem = false,
                ParentItemID = null,
                AssertType = EAssertionSubjType.Family,
                        
                IsExisting = RIN > 0
            };
            AssertedTargetModelVM model = new AssertedTargetModelVM(amodel);
            model.BMD = abmd;
            // Only "Parent", in any letter case, makes a parent; every other value, null included,
            // makes a child.
            model.PARENTCHILD = (String.Compare(fampsn, "Parent", true) == 0) ? EParentChild.Parent : EParentChild.Child;
            model.RIN = RIN;
            model.Role1 = "";
            model.Role2 = "";

            return model;
        }


        /// <summary>
        /// Returns the element after the first one equal to current, in enumeration order, or null
        /// when current is last or absent; with a, b, c and "b" it returns "c", with "c" it returns
        /// null.
        /// </summary>
        public static String GetNextItemEfficient(ICollection<string> collection, string current)
        {
            if (collection == null || current == null)
            {
                throw new ArgumentNullException();
            }

            bool found = false;
            foreach (string item in collection)
            {
                if (found)
                {
                    return item;
                }
                else if (item == current)
                {
                    found = true;
                }
            }
            return null;
        }
    }
}
