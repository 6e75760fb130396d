/*
 * Marker attribute with no members, usable on properties only.
 */
using System;

namespace Fenvalix.DataAccess
{
    [AttributeUsage(AttributeTargets.Property)]
    public class UniqueIDAttribute : Attribute
    {
    }
}
