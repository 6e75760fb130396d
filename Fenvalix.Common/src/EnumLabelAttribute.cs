/*
 * Holds the display label that GetLabel reads from an enum member's field.
 */
using System;

namespace Fenvalix.Common
{
    public class EnumLabelAttribute : Attribute
    {
        public string Label { get; private set; }

        public EnumLabelAttribute(string label)
        {
            this.Label = label;
        }
    }
}
