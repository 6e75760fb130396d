/*
 * MemoryStream whose whole content can be read or replaced as UTF-8 text through StringData.
 */
using System.Text;

using System.IO;



namespace BRIRENEX.Cloud.Base

{
    public class CloudStringStream : MemoryStream

    {

        public string StringData

        {

            // Decodes the entire buffer regardless of Position.
            get

            {

                return Encoding.UTF8.GetString(ToArray());

            }

            // Null empties the stream. Any other string replaces the content and rewinds to 0,
            // ready for a reader.
            set

            {

                if (value == null)

                {

                    SetLength(0);

                    return;

                }



                byte[] buf = new UTF8Encoding().GetBytes(value);

                SetLength(0);

                Write(buf, 0, buf.Length);

                Position = 0;

            }



        }



    }

}
