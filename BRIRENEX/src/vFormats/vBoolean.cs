/*
 * Holds a nullable boolean and converts it to and from the upper-case text TRUE or FALSE.
 */
using System;

namespace BRIRENEX.vFormats
{
    public class vBoolean: vTypeBase
    {
        public bool? Value { get; set; }

        public override void Encode(vCalenderVersion version)
        {
            // A null Value encodes as an empty string.
            base.Value = Value.ToString().ToUpper();
        }

        public override void Decode(vCalenderVersion version)
        {
            // Only the exact text TRUE gives true; anything else, including lower-case true or
            // empty, gives false, so decoding never yields null.
            Value = base.Value == "TRUE";
        }

        public override vValueType ValueType { get { return vValueType.Boolean; } }
    }
}
