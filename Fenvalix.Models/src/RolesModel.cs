/*
 * Wraps a list of role lookup rows so they can be passed around as one object.
 */
namespace Fenvalix.Models;

using System.Collections.Generic;

public class RolesModel
{
    public List<ROLELOOKUP> Roles { get; set; }


}
