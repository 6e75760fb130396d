/*
 * Models a vCard file holding any number of contacts, kept in a collection registered in
 * vProperties under VCARD. Saving fills empty contact ids and writes the rendered text as UTF-8
 * over the stream's old contents. Loading clears, reads properties into vProperties through
 * vReader, and adopts the version of the first contact read. Setting the file-level version pushes
 * it down to the contacts already present.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

#endregion

// ReSharper disable CheckNamespace
namespace BRIRENEX.vFormats
// ReSharper restore CheckNamespace
{
    [ToolboxBitmap(typeof (vCard))]
    [DesignTimeVisible(true)]
    public class vCard : vFormat
    {
        protected vCardVersion _vCardVersion = vCardVersion.v30;

        private readonly vComponentCollection<vContact> _contacts = new vComponentCollection<vContact>();

        public vCard()
        {
        }

        public vCardVersion vCardVersion
        {
            get { return _vCardVersion; }
            // Pushes the new version into each contact already in the collection before storing
            // it; contacts added later are not updated by this setter.
            set
            {
                foreach (vContact contact in _contacts)
                {
                    contact.vCardVersion = value;
                }
                _vCardVersion = value;
            }
        }

        public vComponentCollection<vContact> Contacts
        {
            get { return vProperties.GetProperty<vComponentCollection<vContact>>("VCARD"); }
        }


        public override void InitProperties()
        {
            vProperties.AddComponent("VCARD", _contacts);
        }

        public override void SaveToStream(Stream stream)
        {
            // Seeded from a new Guid, so separate saves draw different id sequences.
            var rnd = new Random(Guid.NewGuid().GetHashCode());

            // Same id scheme as the calendar: four random numbers joined by '-', applied only
            // where Id is empty.
            foreach (vContact vContact in Contacts)
            {
                if (String.IsNullOrEmpty(vContact.Id))
                {
                    vContact.Id = rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(5000000);
                }
            }

            var sb1 = new StringBuilder();

            stream.SetLength(0);
            var utf8 = new UTF8Encoding();

            vProperties.AppendToStringBuilder(sb1, vFormatType.vCard, (int) vCardVersion);

            Byte[] b = utf8.GetBytes(sb1.ToString());


            stream.Write(b, 0, b.Length);
        }

        public override void InsertFromStream(Stream stream)
        {
            CloudStringStream text = new CloudStringStream();
            stream.CopyTo(text);

            text.Position = 0;
            using (vStringFormat sf = new vStringFormat(text.StringData))
            {
                using (var vReader = new vReader(vProperties))
                {
                    String v = sf.ReadProperty();

                    while (v != null)
                    {
                        vReader.Interpret(Utility.ConvertFromCrLf(v));

                        v = sf.ReadProperty();
                    }
                }
            }

            // The file takes the version of the first contact read; with no contacts, the previous
            // version stays.
            if (Contacts.Count > 0)
            {
                vCardVersion = Contacts[0].vCardVersion;
            }
        }

        public override void LoadFromStream(Stream stream)
        {
            // Rewinds before clearing, so the stream must be seekable; Clear then empties both the
            // serializer and Contacts.
            stream.Position = 0;

            Clear();
            InsertFromStream(stream);
        }

        public override void Clear()
        {
            vProperties.Cleanup();
            Contacts.Clear();
        }
    }
}
