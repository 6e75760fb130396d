/*
 * Reads and deletes source-related rows by their numeric codes through the shared _ClzConnection,
 * and builds the name lists used to pick templates and sources. Single-row getters match on a code
 * column and take the first hit, and deletes remove every row matching the same filter. The list
 * methods run raw SQL whose column aliases become the property names read from each dynamic row,
 * so a query alias and its property must be renamed together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Dapper;
using System.Data;
using Fenvalix.Models;
using Fenvalix.Common;
using Devart.Data.SQLite;
using Microsoft.CSharp;
using System.Dynamic;


namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{
		public void DeleteSourceContent(long sourceID)
		{
			// Removes every content row attached to the source in one statement, whatever field
			// descriptor each row belongs to.
			_ClzConnection.DeleteList<SOURCEFIELDCONTENT>("where SOURCEID = @SrcID ", new { SrcID = sourceID });
		}

		public SOURCEFIELDCONTENT GetSourceFieldContentWithCode(Int64 sourceID, Int64 fieldDescCode)
		{
			// First() throws InvalidOperationException when the source has no content row for that
			// descriptor code, so callers must be sure the pair exists.
			return _ClzConnection.GetList<SOURCEFIELDCONTENT>("where SOURCEID = @SId and FIELDDESCCODE = @FDC ", new { SId = sourceID, FDC = fieldDescCode }).First();
		}

		public SOURCETEMPLATE GetSourceTemplateByCode(Int64 sourceTemplateCode)
		{
			// Throws when no template has this code; if several match, only the first returned row
			// is used.
			return _ClzConnection.GetList<SOURCETEMPLATE>("where SOURCETEMPLATECODE = @STC ", new { STC = sourceTemplateCode }).First();
		}

		public void DeleteSourceTemplateByCode(Int64 sourceTemplateCode)
		{
			_ClzConnection.DeleteList<SOURCETEMPLATE>("where SOURCETEMPLATECODE = @STC ", new { STC = sourceTemplateCode });
		}

		public SOURCECATEGORYLOOKUP GetSourceCatLookupByCode(Int64 categoryCode)
		{
			return _ClzConnection.GetList<SOURCECATEGORYLOOKUP>("where CATEGORYCODE = @CCode ", new { CCode = categoryCode }).First();
		}

		public void DeleteSourceCatLookupByCode(Int64 categoryCode)
		{
			// Deletes all category rows sharing the code, not just one.
			_ClzConnection.DeleteList<SOURCECATEGORYLOOKUP>("where CATEGORYCODE = @CCode ", new { CCode = categoryCode });
		}

		public SOURCECATEGORYFORMLOOKUP GetSrcCatFormLookupByCode(Int64 catFormCode)
		{
			return _ClzConnection.GetList<SOURCECATEGORYFORMLOOKUP>("where CATEGORYFORMCODE = @CTC ", new { CTC = catFormCode }).First();
		}
		public void DeleteSrcCatFormLookupbyCode(Int64 catFormCode)
		{
			_ClzConnection.DeleteList<SOURCECATEGORYFORMLOOKUP>("where CATEGORYFORMCODE = @CTC ", new { CTC = catFormCode });
		}

		public SOURCETYPELOOKUP GetSourceTypeByCode(long srcTypeCode)
		{
			return _ClzConnection.GetList<SOURCETYPELOOKUP>("where SOURCETYPECODE = @STC ", new { STC = srcTypeCode }).First();
		}

		public void DeleteSourceTypeByCode(long srcTypeCode)
		{
			_ClzConnection.DeleteList<SOURCETYPELOOKUP>("where SOURCETYPECODE = @STC ", new { STC = srcTypeCode });
		}

		public IEnumerable<dynamic> GetSourceTemplateFormat(Int64 sourceTemplateCode)
		{
			// The inner join drops any descriptor whose INFOTYPECODE has no INFORMATIONTYPE row.
			// Rows sort by SEQUENCENO and then COLUMNNO, so fields sharing a sequence number come
			// out left to right by column. Callers read the short aliases, such as lkID or forder,
			// as dynamic members.
			var query2 = "SELECT sfd.LINKID as lkID, sfd.SOURCETEMPLATECODE as ctCode, sfd.FIELDDESCCODE as fdCode, sfd.INFOTYPECODE as itID, sfd.C3FIELDID as c3fld, sfd.SEQUENCENO as forder, sfd.EDITFORMLABEL as label, itype.LABEL as fieldname, sfd.ATTRIBUTE as attribute, sfd.CITATIONFORM as cform, sfd.CONTROLWIDTH as ctrlwidth, sfd.LABELWIDTH as lblwidth, sfd.ISVISIBLE as isvis, sfd.ISREQUIRED as isreq, sfd.HELPTEXT as htext, sfd.COLUMNNO as col, sfd.LANGUAGE as lang, sfd.LEFTDELIM as ldelim, sfd.RIGHTDELIM as rdelim, sfd.OPTIONALFLAG as oflag, sfd.PRIVACYFLAG as pflag,  sfd.SAMPLETEXT as stext FROM SOURCEFIELDDESCRIPTOR sfd INNER JOIN INFORMATIONTYPE itype ON itype.INFOTYPECODE = sfd.INFOTYPECODE WHERE sfd.SOURCETEMPLATECODE = @STC ORDER BY sfd.SEQUENCENO, sfd.COLUMNNO;";

			// Because buffered is true, every row is loaded into memory before the method returns.
			return _ClzConnection.Query(query2, new { STC = sourceTemplateCode }, buffered: true);
		}

		public SOURCEFIELDDESCRIPTOR GetSrcFieldDescriptorByCode(long fieldDescCode)
		{
			// Unlike the other getters, this returns null instead of throwing when the code is
			// missing.
			return _ClzConnection.GetList<SOURCEFIELDDESCRIPTOR>("where FIELDDESCCODE = @FDCode ", new { FDCode = fieldDescCode }).FirstOrDefault();
		}

		public SOURCEFIELDDESCRIPTOR GetSrcFieldDescriptorByCodes(long sourceTemplateCode, long infoTypeCode)
		{
			// A template may link an information type only once for this lookup to be unambiguous;
			// otherwise the first match wins.
			return _ClzConnection.GetList<SOURCEFIELDDESCRIPTOR>("where SOURCETEMPLATECODE = @STC and INFOTYPECODE = @ITCode ", new { STC = sourceTemplateCode, ITCode = infoTypeCode }).First();
		}

		public void DeleteSrcFieldDescriptorByCodes(long sourceTemplateCode, long infoTypeCode)
		{
			_ClzConnection.DeleteList<SOURCEFIELDDESCRIPTOR>("where SOURCETEMPLATECODE = @STC and INFOTYPECODE = @ITCode ", new { STC = sourceTemplateCode, ITCode = infoTypeCode });
		}

		public IEnumerable<SOURCEFIELDDESCRIPTOR> GetSourceFieldDescriptors(long citeTemplateCode)
		{
			// Visible fields (ISVISIBLE DESC) come before hidden ones, and each group is sorted by
			// sequence and then column.
			return _ClzConnection.GetList<SOURCEFIELDDESCRIPTOR>("where SOURCETEMPLATECODE = @STC order by ISVISIBLE DESC, SEQUENCENO ASC, COLUMNNO ASC ", new { STC = citeTemplateCode });
		}

		public IEnumerable<IndexedNameListItem> GetSourceTemplatesList()
		{
			// There is no ORDER BY, so the list order is whatever SQLite returns.
			var query2= "SELECT SOURCETEMPLATECODE as STCode, SOURCETEMPLATENAME as STName FROM SOURCETEMPLATE;";
			// The query runs here, but the Select projection runs only when the result is
			// enumerated, and it maps the STCode and STName aliases onto ID and Name.
			return _ClzConnection.Query(query2, buffered: true).Select(t => new IndexedNameListItem()
			{
				ID = t.STCode,
				Name = t.STName
			});
		}

		public IEnumerable<IndexedNameListItem> GetSourceNamesList()
		{
			var query2 = "SELECT SOURCEID as SrcId, SOURCELABEL as SrcName FROM SOURCE ORDER BY SOURCELABEL;";
			return _ClzConnection.Query(query2, buffered: true).Select(t => new IndexedNameListItem()
			{
				ID = t.SrcId,
				Name = t.SrcName
			});
		}

		public IEnumerable<IndexedNameListItem> GetSourceTitlesList()
		{
			var query2 = "SELECT SOURCEID as SrcId, SOURCETITLE as SrcName FROM SOURCE ORDER BY SOURCETITLE;";
			return _ClzConnection.Query(query2, buffered: true).Select(t => new IndexedNameListItem()
			{
				ID = t.SrcId,
				Name = t.SrcName
			});
		}

		public IEnumerable<IndexedNameListItem> GetSourceURLList()
		{
			// GROUP BY yields one entry per distinct non-empty URL. When several sources share a
			// URL, SQLite takes SrcId from one row of that group.
			var query2 = "SELECT SOURCEID as SrcId, URL as URL FROM SOURCE WHERE URL IS NOT NULL AND URL <> '' GROUP BY URL ORDER BY URL;";
			return _ClzConnection.Query(query2, buffered: true).Select(t => new IndexedNameListItem()
			{
				ID = t.SrcId,
				Name = t.URL
			});
		}

		public IEnumerable<IndexedNameListItem> GetSourceQUICKURLList()
		{
			// Same grouping as the URL list, applied to QUICKURL, so each ID is one source among
			// those sharing the value.
			var query2 = "SELECT SOURCEID as SrcId, QUICKURL as QUICKURL FROM SOURCE WHERE QUICKURL IS NOT NULL AND QUICKURL <> '' GROUP BY QUICKURL ORDER BY QUICKURL;";
			return _ClzConnection.Query(query2, buffered: true).Select(t => new IndexedNameListItem()
			{
				ID = t.SrcId,
				Name = t.QUICKURL 
			});
		}
	}
}
