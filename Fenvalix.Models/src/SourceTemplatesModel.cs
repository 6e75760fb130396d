/*
 * Wraps a list of source templates so they can be passed around as one object.
 */
namespace Fenvalix.Models;

using System.Collections.Generic;

public class SourceTemplatesModel
{
    public List<SOURCETEMPLATE> SourceTemplates { get; set; }
}
