/*
 * Helpers for the data access class: one turns stored image bytes into a frozen WPF image, and the
 * other climbs the template group hierarchy, one database lookup at a time, to return an
 * ancestor's title.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Models = Fenvalix.Models;
using System.Windows.Interop;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Private Functions
        // Convert byte[] to BitmapImage
        private ImageSource ConvertToImageSource(byte[] imageData)
        {
            if (imageData == null || imageData.Length == 0)
            {
                return null;
            }

            using (var stream = new MemoryStream(imageData))
            {
                var bitmap = new BitmapImage();
                bitmap.BeginInit();
                // OnLoad decodes the whole stream inside EndInit, so the bitmap stays usable after
                // the using block disposes the MemoryStream.
                bitmap.CacheOption = BitmapCacheOption.OnLoad;
                bitmap.StreamSource = stream;
                bitmap.EndInit();
                bitmap.Freeze(); // For cross-thread use

                return bitmap;
            }
        }

        private string GetTopLevelTemplateGroupTitle(long templateGroupCode)
        {
            string result = "";

            long currentGroupCode = templateGroupCode;

            // An unknown code returns an empty title.
            TEMPLATEGROUP templateGroup = _ClzConnection.GetList<TEMPLATEGROUP>("where TEMPLATEGROUPCODE = @TCode", new { TCode = currentGroupCode }).FirstOrDefault();
            if (templateGroup == null)
            {
                return result;
            }

            result = templateGroup.GROUPTITLE;
            // A null parent becomes 0, which stops the climb below.
            long parentCode = templateGroup.PARENTGROUPCODE.GetValueOrDefault();
            long parentLevel = templateGroup.LEVEL;

            // Climbs while the group just read has a parent and sits above level 2; for example, a
            // level 4 group climbs to level 3, then level 2, and returns the level 2 title.
            while (parentCode > 0 && parentLevel > 2)
            {
                TEMPLATEGROUP pTemplateGroup = _ClzConnection.GetList<TEMPLATEGROUP>("where TEMPLATEGROUPCODE = @PCode", new { PCode = parentCode }).FirstOrDefault();
                if (pTemplateGroup == null)
                {
                    // A missing parent row keeps the last title found.
                    break;
                }

                parentCode = pTemplateGroup.PARENTGROUPCODE.GetValueOrDefault();
                parentLevel = pTemplateGroup.LEVEL;
                result = pTemplateGroup.GROUPTITLE;
            }
            return result;
        }
        #endregion
    }
}
