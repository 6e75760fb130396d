/*
 * Builds a view model describing a source template's field layout. It fetches the template's field
 * rows through the data access layer, maps each row onto a SOURCEFIELDDESCRIPTOR, and wraps the
 * list together with the template code and name the caller supplied.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;

using System;
using System.Collections.Generic;
using System.Linq;
using SOURCEFIELDDESCRIPTOR = Fenvalix.Models.SOURCEFIELDDESCRIPTOR;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        public SourceTemplateFormatModelVM GetSourceTemplateFormat(long sourceTemplateCode, string sourceTemplateName)
        {
            // Starting with an empty list means a non-positive code or a template without rows
            // still produces a model with an empty descriptor list rather than null.
            var result = new List<SOURCEFIELDDESCRIPTOR>();
            if (sourceTemplateCode > 0)
            {
                // Only codes above zero reach the data access layer, so 0 or -1 skips the query
                // entirely.
                var template = DataSvc.GetDataAccess().GetSourceTemplateFormat(sourceTemplateCode);
                if (template != null && template.Count() > 0)
                {
                    // Visibility and required flags become true only when the value cast to short
                    // equals 1, so a stored 2 yields false.
                    result = template.Select(s => new SOURCEFIELDDESCRIPTOR()
                    {
                        LINKID = s.lkID,
                        FIELDDESCCODE = s.fdCode,
                        SOURCETEMPLATECODE = s.ctCode,
                        INFOTYPECODE = s.itID,
                        CONTROLWIDTH = s.ctrlwidth,
                        LABELWIDTH = s.lblwidth,
                        C3FIELDID = s.c3fld,
                        EDITFORMLABEL = s.label,
                        SEQUENCENO = (int)s.forder,
                        InfoTypeName = s.fieldname,
                        ATTRIBUTE = s.attribute,
                        CITATIONFORM = (int)s.cform,
                        HELPTEXT = s.htext,
                        LANGUAGE = s.lang,
                        COLUMNNO = s.col,
                        LEFTDELIM = s.ldelim,
                        OPTIONALFLAG = (short)s.oflag,
                        PRIVACYFLAG = (short)s.pflag,
                        RIGHTDELIM = s.rdelim,
                        SAMPLETEXT = s.stext,
                        ISVISIBLE = (short)s.isvis == 1,
                        ISREQUIRED = (short)s.isreq == 1,
                        UPDATEDDATE = s.UPDATEDDATE,
                    }).ToList();
                }
            }
            // The template name is passed through exactly as given and is not looked up from the
            // fetched rows.
            return new SourceTemplateFormatModelVM(new SourceTemplateFormatModel() { CFieldDescriptors = result, SourceTemplateCode = sourceTemplateCode, SourceTemplateName = sourceTemplateName });
        }
    }
}
