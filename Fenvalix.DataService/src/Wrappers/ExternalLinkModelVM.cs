/*
 * Wraps an ExternalLinkModel so that its EXTERNALSYNCFILE member and thirteen link lists are
 * exposed as wrapper objects registered with the ModelWrapper base. InitializeComplexProperties
 * wraps the file in an EXTERNALSYNCFILEVM and passes it to RegisterComplex.
 * InitializeCollectionProperties builds one ChangeTrackingCollection of EXTERNALSYNCVM per list
 * and passes each one, together with the model's own list, to RegisterCollection. Both overrides
 * reject a null source member with an ArgumentException before wrapping it.
 */
namespace Fenvalix.DataService.Wrappers
{
    using Fenvalix.Models;
    using System;
    using System.Linq;

    /// <summary>
    /// Wraps ExternalLinkModel. EXTERNALSYNCFILE becomes a
    /// complex property; link lists become collections.
    /// </summary>
    public class ExternalLinkModelVM
        : ModelWrapper<ExternalLinkModel>
    {
        /// <summary>
        /// The constructor forwards the model to the base and adds nothing. The wrapper properties
        /// below are assigned inside the two overrides, not here.
        /// </summary>
        public ExternalLinkModelVM(ExternalLinkModel model)
            : base(model)
        {
        }

        /// <summary>
        /// Assigned in InitializeComplexProperties from model.ExternalFile, which must not be null.
        /// </summary>
        public EXTERNALSYNCFILEVM ExternalFile { get; set; }

        /// <summary>
        /// Each of the thirteen collections holds one EXTERNALSYNCVM per element of the matching
        /// model list and is assigned in InitializeCollectionProperties.
        /// </summary>
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalSubjectLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalSourceLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalEventTypeLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalDocumentLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalRepositoryLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalMediaLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalEventLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalFamilyLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalGroupLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalProjectLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalObjectiveLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalTaskLinks { get; set; }
        public ChangeTrackingCollection<EXTERNALSYNCVM> ExternalResearcherLinks { get; set; }

        /// <summary>
        /// The null check runs first, so a missing file is reported as an ArgumentException naming
        /// ExternalFile before any wrapper is built.
        /// </summary>
        protected override void InitializeComplexProperties(ExternalLinkModel model)
        {
            if (model.ExternalFile == null)
            {
                throw new ArgumentException("ExternalFile cannot be null");
            }

            this.ExternalFile = new EXTERNALSYNCFILEVM(model.ExternalFile);
            // The generic argument is the model type EXTERNALSYNCFILE, while the object passed is
            // the wrapper instance just created.
            RegisterComplex<EXTERNALSYNCFILE>(this.ExternalFile);
        }

        /// <summary>
        /// The thirteen lists are handled one after another in a fixed order, and each is checked,
        /// wrapped and registered before the next is examined. If, say, ExternalMediaLinks is null,
        /// the subject, source, event type, document and repository collections have already been
        /// created and registered when the exception is thrown.
        /// </summary>
        protected override void InitializeCollectionProperties(ExternalLinkModel model)
        {
            // The check must come before Select, which throws ArgumentNullException on a null
            // source; doing it first gives the caller an ArgumentException whose message names the
            // missing list. An empty list passes the check and yields no wrappers.
            if (model.ExternalSubjectLinks == null)
            {
                throw new ArgumentException("ExternalSubjectLinks cannot be null");
            }

            // Select creates a new EXTERNALSYNCVM for each model element, in the list's order, so
            // each wrapper is built from exactly one element.
            this.ExternalSubjectLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalSubjectLinks.Select(e => new EXTERNALSYNCVM(e)));

            // Both the wrapper collection and the model list go to RegisterCollection, pairing
            // them. The same build-then-register pattern repeats for every list below.
            RegisterCollection(
                this.ExternalSubjectLinks,
                model.ExternalSubjectLinks);

            if (model.ExternalSourceLinks == null)
            {
                throw new ArgumentException("ExternalSourceLinks cannot be null");
            }

            this.ExternalSourceLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalSourceLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalSourceLinks,
                model.ExternalSourceLinks);

            if (model.ExternalEventTypeLinks == null)
            {
                throw new ArgumentException("ExternalEventTypeLinks cannot be null");
            }

            this.ExternalEventTypeLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalEventTypeLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalEventTypeLinks,
                model.ExternalEventTypeLinks);

            if (model.ExternalDocumentLinks == null)
            {
                throw new ArgumentException("ExternalDocumentLinks cannot be null");
            }

            this.ExternalDocumentLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalDocumentLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalDocumentLinks,
                model.ExternalDocumentLinks);

            if (model.ExternalRepositoryLinks == null)
            {
                throw new ArgumentException("ExternalRepositoryLinks cannot be null");
            }

            this.ExternalRepositoryLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalRepositoryLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalRepositoryLinks,
                model.ExternalRepositoryLinks);

            if (model.ExternalMediaLinks == null)
            {
                throw new ArgumentException("ExternalMediaLinks cannot be null");
            }

            this.ExternalMediaLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalMediaLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalMediaLinks,
                model.ExternalMediaLinks);

            if (model.ExternalEventLinks == null)
            {
                throw new ArgumentException("ExternalEventLinks cannot be null");
            }

            this.ExternalEventLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalEventLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalEventLinks,
                model.ExternalEventLinks);

            if (model.ExternalFamilyLinks == null)
            {
                throw new ArgumentException("ExternalFamilyLinks cannot be null");
            }

            this.ExternalFamilyLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalFamilyLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalFamilyLinks,
                model.ExternalFamilyLinks);

            if (model.ExternalGroupLinks == null)
            {
                throw new ArgumentException("ExternalGroupLinks cannot be null");
            }

            this.ExternalGroupLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalGroupLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalGroupLinks,
                model.ExternalGroupLinks);

            if (model.ExternalProjectLinks == null)
            {
                throw new ArgumentException("ExternalProjectLinks cannot be null");
            }

            this.ExternalProjectLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalProjectLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalProjectLinks,
                model.ExternalProjectLinks);

            if (model.ExternalObjectiveLinks == null)
            {
                throw new ArgumentException("ExternalObjectiveLinks cannot be null");
            }

            this.ExternalObjectiveLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalObjectiveLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalObjectiveLinks,
                model.ExternalObjectiveLinks);

            if (model.ExternalTaskLinks == null)
            {
                throw new ArgumentException("ExternalTaskLinks cannot be null");
            }

            this.ExternalTaskLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalTaskLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalTaskLinks,
                model.ExternalTaskLinks);

            if (model.ExternalResearcherLinks == null)
            {
                throw new ArgumentException("ExternalResearcherLinks cannot be null");
            }

            // ExternalResearcherLinks is the last list. Adding another link list means adding its
            // property above and a matching check, wrap and register block here.
            this.ExternalResearcherLinks
                = new ChangeTrackingCollection<EXTERNALSYNCVM>(
                  model.ExternalResearcherLinks.Select(e => new EXTERNALSYNCVM(e)));

            RegisterCollection(
                this.ExternalResearcherLinks,
                model.ExternalResearcherLinks);
        }
    }
}
