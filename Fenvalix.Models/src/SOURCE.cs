/*
 * Holds one source row together with its loaded detail: the repository, field content rows, media
 * links, tasks, info records and a custom document column string. The constructor creates InfoRecs
 * and nothing else. The other lists start null until a caller assigns them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SOURCE
	{
		/// <summary>
		/// Because InfoRecs starts as an empty list, callers can add to it at once without a null
		/// check.
		/// </summary>
		public SOURCE()
		{
			InfoRecs = new List<SourceInfoRecListModel>();
		}

		[Key]
		public long SOURCEID { get; set; }

		public string ALTERNATEID { get; set; }
		public string SOURCETITLE { get; set; }
		public string SOURCELABEL { get; set; }
		public string ARTICLETITLE { get; set; }
		public string COLLECTIONNAME { get; set; }
		public long? SOURCETEMPLATECODE { get; set; }
		public long? SOURCEAUTHORID { get; set; }
		public long? WEBSITEOWNERID { get; set; }
		public long? PUBLISHERID { get; set; }
		public long? REPOSITORYID { get; set; }
		public string URL { get; set; }
		public string QUICKURL { get; set; }
		public string BULKCAPTURE { get; set; }
		/// <summary>
		/// ACCESSDATE is a nullable long, as in DOCUMENT.
		/// </summary>
		public long? ACCESSDATE { get; set; }
		public long? USERRATING { get; set; }
		public long? MEDIATYPEID { get; set; }
		public string SOURCELOCATION { get; set; }
		public string REMARKS { get; set; }
		public long? DISPLAYONEDIT { get; set; }
		public string DETAILOVERRIDE { get; set; }
		public long? CREATEDBYID { get; set; }
		public DateTime? CREATEDDATE { get; set; }
		public long? UPDATEDBYID { get; set; }
		public DateTime? UPDATEDDATE { get; set; }

		/// <summary>
		/// Repository is marked Editable(false), unlike the REPOSITORYID column beside it.
		/// </summary>
		[Editable(false)]
		public REPOSITORY Repository { get; set; }

		public List<SOURCEFIELDCONTENT> SourceContentRecs { get; set; }
		public List<MediaLinkModel> SourceMediaLinks { get; set; }

		public List<TaskPanelRecord> Tasks { get; set; }

		public List<SourceInfoRecListModel> InfoRecs { get; set; }

		public string CustomDocColumns { get; set; }
	}
}
