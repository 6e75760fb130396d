/*
 * Permission scopes as single bits from 1 up to 262144 that combine with bitwise OR; None, zero,
 * means no bit set.
 */
using System;

namespace BRIRENEX.Cloud.OneDrive
{
    [Flags]
    public enum Permission
    {
        None = 0,
        BirthDay = 1,
        /// <summary>
        /// For example, Calendars|CalendarsUpdate is 6, and HasFlag(Calendars) on that value is
        /// true.
        /// </summary>
        Calendars = 2,
        CalendarsUpdate = 4,
        ContactsBirthDay = 8,
        ContactsCreate = 16,
        ContactsCalendars = 32,
        CotnactsPhotos = 64,
        ContactsSkydrive = 128,
        Emails = 256,
        EventsCreate = 512,
        IMap = 1024,
        PhoneNumbers = 2048,
        Photos = 4096,
        PostalAddresses = 8192,
        Share = 16384,
        OneDrive = 32768,
        OneDriveUpdate = 65536,
        WorkProfile = 131072,
        ContactsPhotos = 262144
    }
}
