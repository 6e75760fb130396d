/*
 * Bundles one source template's code and name with its list of field descriptors.
 */
namespace Fenvalix.Models;

using System.Collections.Generic;

public class SourceTemplateFormatModel
{
    public long SourceTemplateCode { get; set; }
    public string SourceTemplateName { get; set; }
    public List<SOURCEFIELDDESCRIPTOR> CFieldDescriptors { get; set; }
}
