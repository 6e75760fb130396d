/*
 * Gathers one EXTERNALSYNCFILE with separate lists of EXTERNALSYNC link records, one list per kind
 * of linked entity. Every list has the same element type, and which kind a record belongs to
 * depends only on the list that holds it.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class ExternalLinkModel 
    {
        public EXTERNALSYNCFILE ExternalFile { get; set; }

        /// <summary>
        /// No constructor exists here, so this list and every list below it are null until
        /// assigned; callers must create them before adding to them.
        /// </summary>
        public List<EXTERNALSYNC> ExternalSubjectLinks { get; set; }

        public List<EXTERNALSYNC> ExternalSourceLinks { get; set; }

        public List<EXTERNALSYNC> ExternalEventTypeLinks { get; set; }

        public List<EXTERNALSYNC> ExternalDocumentLinks { get; set; }

        public List<EXTERNALSYNC> ExternalRepositoryLinks { get; set; }

        public List<EXTERNALSYNC> ExternalMediaLinks { get; set; }

        public List<EXTERNALSYNC> ExternalEventLinks { get; set; }

        public List<EXTERNALSYNC> ExternalFamilyLinks { get; set; }

        public List<EXTERNALSYNC> ExternalGroupLinks { get; set; }

        public List<EXTERNALSYNC> ExternalProjectLinks { get; set; }

        public List<EXTERNALSYNC> ExternalObjectiveLinks { get; set; }

        public List<EXTERNALSYNC> ExternalTaskLinks { get; set; }

        public List<EXTERNALSYNC> ExternalResearcherLinks { get; set; }
    }
}
