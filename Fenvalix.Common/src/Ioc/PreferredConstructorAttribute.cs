/*
 * Marker attribute that holds no data and may only be placed on constructors.
 */
using System;

namespace Fenvalix.Common.Ioc
{
    [AttributeUsage(AttributeTargets.Constructor)]
    public sealed class PreferredConstructorAttribute : Attribute
    {
        public PreferredConstructorAttribute() { }
    }
}
