/*
 * Wraps a DocumentSubjectModel together with its nested parts. Its four scalar fields use the same
 * keyed accessor triples as the other wrappers. The link and the subject are wrapped as complex
 * members, and the detail-content records become a change-tracking collection. The two Initialize
 * overrides build these wrappers from the model and register each one with the base class,
 * throwing ArgumentException if any of the three parts is null.
 */
using System;
using System.Linq;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class DocumentSubjectModelVM : ModelWrapper<DocumentSubjectModel>
	{
		public DocumentSubjectModelVM(DocumentSubjectModel model) : base(model)
		{
		}

				public string ROLE
				{
					get { return GetValue<string>("ROLE"); }
					set { SetValue(value, "ROLE"); }
				}

				public string ROLEOriginalValue
				{
					get { return GetOriginalValue<string>("ROLE"); }
				}

				public bool ROLEIsChanged
				{
					get { return GetIsChanged("ROLE"); }
				}
				public string NAME
				{
					get { return GetValue<string>("NAME"); }
					set { SetValue(value, "NAME"); }
				}

				public string NAMEOriginalValue
				{
					get { return GetOriginalValue<string>("NAME"); }
				}

				public bool NAMEIsChanged
				{
					get { return GetIsChanged("NAME"); }
				}
				public string ACTUALNAME
				{
					get { return GetValue<string>("ACTUALNAME"); }
					set { SetValue(value, "ACTUALNAME"); }
				}

				public string ACTUALNAMEOriginalValue
				{
					get { return GetOriginalValue<string>("ACTUALNAME"); }
				}

				public bool ACTUALNAMEIsChanged
				{
					get { return GetIsChanged("ACTUALNAME"); }
				}
				public bool HASDETAILS
				{
					get { return GetValue<bool>("HASDETAILS"); }
					set { SetValue(value, "HASDETAILS"); }
				}

				public bool HASDETAILSOriginalValue
				{
					get { return GetOriginalValue<bool>("HASDETAILS"); }
				}

				public bool HASDETAILSIsChanged
				{
					get { return GetIsChanged("HASDETAILS"); }
				}
		/// <summary>
		/// Plain auto-properties: assigning a new wrapper through a setter does not call
		/// RegisterComplex or RegisterCollection, which happen only in the Initialize overrides
		/// below.
		/// </summary>
		public SUBJECTDOCUMENTLINKVM SUBJDOCLINK { get; set; }
		public SUBJECTVM Subject { get; set; }
		public ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM> DetailContentRecs { get; set; }
		protected override void InitializeComplexProperties(DocumentSubjectModel model)
		{
			// SUBJDOCLINK is checked, wrapped and registered before Subject is checked, so a model
			// with a null Subject fails only after the link wrapper has already been registered.
			if(model.SUBJDOCLINK == null)
			{
				throw new ArgumentException("SUBJDOCLINK cannot be null");
			}
			SUBJDOCLINK = new SUBJECTDOCUMENTLINKVM(model.SUBJDOCLINK);
			RegisterComplex<SUBJECTDOCUMENTLINK>(SUBJDOCLINK);
			if(model.Subject == null)
			{
				throw new ArgumentException("Subject cannot be null");
			}
			Subject = new SUBJECTVM(model.Subject);
			RegisterComplex<SUBJECT>(Subject);
		}

		protected override void InitializeCollectionProperties(DocumentSubjectModel model)
		{
			if(model.DetailContentRecs == null)
			{
				throw new ArgumentException("DetailContentRecs cannot be null");
			}
			// Each model record is wrapped in a new DOCUMENTDETAILSCONTENTVM. The model's own list
			// is then passed to RegisterCollection alongside the wrapper collection built from it.
			DetailContentRecs = new ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM>(model.DetailContentRecs.Select(e => new DOCUMENTDETAILSCONTENTVM(e)));
			RegisterCollection<DOCUMENTDETAILSCONTENTVM, DOCUMENTDETAILSCONTENT>(DetailContentRecs, model.DetailContentRecs);
		}
	}
}
