/*
 * Builds the empty value holder for a calendar or card property. A value type is mapped to its
 * concrete v-class, or to a vTypeCollection of that class when the property may repeat. The holder
 * is then given the property's name, order and flags through IvType. The non-generic overload
 * covers the fixed value types; the generic overload exists for vAttendee, whose
 * participation-status type the caller supplies. Callers get back object and must cast it to the
 * class the value type selects.
 */
using System;

namespace BRIRENEX.vFormats
{
    internal static class Factory
    {
        /// <summary>
        /// Returns one instance, or a collection of that class when isIterative is true. For
        /// example, (Date, true) yields vTypeCollection&lt;vDate&gt; and (Date, false) yields
        /// vDate.
        /// </summary>
        public static
        object
        CreateType(string propertyName, vValueType type, bool isIterative, bool required, bool fillIfEmpty, int order)
        {
            // Every path through the switch below assigns holder, because the default branch
            // catches any value type without its own case.
            object
                holder = null;

            // Each case pairs an enum value with its class, so a new value type needs a case here
            // or it silently becomes text through the default branch.
            switch (type)
            {
                case vValueType.Period:
                    if (isIterative) holder = new vTypeCollection<vPeriod>(); else holder = new vPeriod();
                    break;

                case vValueType.Boolean:
                    if (isIterative) holder = new vTypeCollection<vBoolean>(); else holder = new vBoolean();
                    break;
                case vValueType.CalAddress:
                    if (isIterative) holder = new vTypeCollection<vCalAddress>(); else holder = new vCalAddress();
                    break;
                case vValueType.Data:
                    if (isIterative) holder = new vTypeCollection<vData>(); else holder = new vData();
                    break;
                case vValueType.Date:
                    if (isIterative) holder = new vTypeCollection<vDate>(); else holder = new vDate();
                    break;
                case vValueType.DateTime:
                    if (isIterative) holder = new vTypeCollection<vDateTime>(); else holder = new vDateTime();
                    break;
                case vValueType.DateTimeExtended:
                    if (isIterative) holder = new vTypeCollection<vDateTimeExtended>(); else holder = new vDateTimeExtended();
                    break;
                case vValueType.Duration:
                    if (isIterative) holder = new vTypeCollection<vDuration>(); else holder = new vDuration();
                    break;
                case vValueType.Float:
                    if (isIterative) holder = new vTypeCollection<vFloat>(); else holder = new vFloat();
                    break;
                case vValueType.Integer:
                    if (isIterative) holder = new vTypeCollection<vInteger>(); else holder = new vInteger();
                    break;
                case vValueType.Recur:
                    if (isIterative) holder = new vTypeCollection<vRecur>(); else holder = new vRecur();
                    break;
                case vValueType.Text:
                    if (isIterative) holder = new vTypeCollection<vTextString>(); else holder = new vTextString();
                    break;
                case vValueType.TextMemo:
                    if (isIterative) holder = new vTypeCollection<vTextMemo>(); else holder = new vTextMemo();
                    break;
                case vValueType.Time:
                    if (isIterative) holder = new vTypeCollection<vTime>(); else holder = new vTime();
                    break;
                case vValueType.Uri:
                    if (isIterative) holder = new vTypeCollection<vUri>(); else holder = new vUri();
                    break;
                case vValueType.UtcOffset:
                    if (isIterative) holder = new vTypeCollection<vUtcOffset>(); else holder = new vUtcOffset();
                    break;
                case vValueType.Organizer:
                    if (isIterative) holder = new vTypeCollection<vOrganizer>(); else holder = new vOrganizer();
                    break;
                case vValueType.CardPhone:
                    if (isIterative) holder = new vTypeCollection<vCardPhone>(); else holder = new vCardPhone();
                    break;
                case vValueType.CardEmail:
                    if (isIterative) holder = new vTypeCollection<vCardEmail>(); else holder = new vCardEmail();
                    break;
                case vValueType.CardAddress:
                    if (isIterative) holder = new vTypeCollection<vCardAddress>(); else holder = new vCardAddress();
                    break;
                case vValueType.CardName:
                    if (isIterative) holder = new vTypeCollection<vCardName>(); else holder = new vCardName();
                    break;
                case vValueType.Photo:
                    if (isIterative) holder = new vTypeCollection<vPhoto>(); else holder = new vPhoto();
                    break;
                case vValueType.GeoLocation:
                    if (isIterative) holder = new vTypeCollection<vGeoLocation>(); else holder = new vGeoLocation();
                    break;
                // TextComma produces the same vTextMemo class as TextMemo, so both value types
                // share one holder class.
                case vValueType.TextComma:
                    if (isIterative) holder = new vTypeCollection<vTextMemo>(); else holder = new vTextMemo();
                    break;
                case vValueType.Trigger:
                    if (isIterative) holder = new vTypeCollection<vTrigger>(); else holder = new vTrigger();
                    break;
                // Any value type without a case becomes a plain vTextString or a collection of it.
                // This includes vAttendee, which only the generic overload builds.
                default:
                    if (isIterative) holder = new vTypeCollection<vTextString>(); else holder = new vTextString();
                    break;
            }

            (holder as IvType).Order = order;
            (holder as IvType).Required = required;
            (holder as IvType).FillIfEmpty = fillIfEmpty;
            (holder as IvType).PropertyName = propertyName;

            // The name, order, required and fill-if-empty settings above are applied the same way
            // whether holder is a single value or a collection.
            return holder;
        }

        /// <summary>
        /// Used when the holder class needs a type argument. Only vAttendee is built, with T as its
        /// participation-status type. Every other value type yields vTextString or its collection,
        /// and T plays no part.
        /// </summary>
        public static
        object
        CreateType<T>(string propertyName, vValueType type, bool isIterative, bool required, bool fillIfEmpty, int order)
        {
            object
                holder = null;

            if (type == vValueType.vAttendee)
            {
                if (isIterative) holder = new vTypeCollection<vAttendee<T>>(); else holder = new vAttendee<T>();
            }
            else
            {
                if (isIterative) holder = new vTypeCollection<vTextString>(); else holder = new vTextString();
            }

            (holder as IvType).Order = order;
            (holder as IvType).Required = required;
            (holder as IvType).FillIfEmpty = fillIfEmpty;
            (holder as IvType).PropertyName = propertyName;

            return holder;
        }
    }
}
