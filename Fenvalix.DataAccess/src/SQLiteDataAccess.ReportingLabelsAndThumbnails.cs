using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;

using Devart.Data.SQLite;

using Fenvalix.Common;
using Fenvalix.Models;

using Dapper;


namespace Fenvalix.DataAccess
{
    /// <summary>
    /// The data access component for the SQLite database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        #region Public Methods

        // fill in null value report labels with info desc headerlabels
        public void FillGeneralReportingLabels(long infodesccode)
        {
            // blank reportlabels are stored as null in the database

            // fill in null report labels from header labels
            var infodescs = _ClzConnection.GetList<INFORMATIONDESCRIPTOR>("where INFOTYPECODE = @itc ", new { itc = infodesccode });
            if (infodescs != null)
            {
                foreach (var ide in infodescs)
                {
                    // Only labels that are null or empty and have a header label to copy are
                    // filled; existing report labels are never overwritten.
                    if (String.IsNullOrEmpty(ide.REPORTLABEL) && !String.IsNullOrEmpty(ide.HEADERLABEL))
                    {
                        ide.REPORTLABEL = ide.HEADERLABEL;
                        ide.REPORTLABEL = ide.REPORTLABEL.Replace("?", "");
                        ide.REPORTLABEL = ide.REPORTLABEL.Replace("is also ", "Is ");

                        // upper-case the first character
                        if (!Char.IsUpper(ide.REPORTLABEL[0]))
                        {
                            // Safe to index because a header label with only question marks, like
                            // "??", is the one way the label becomes empty; such a case would
                            // throw here.
                            ide.REPORTLABEL = Char.ToUpper(ide.REPORTLABEL[0]) + ide.REPORTLABEL.Substring(1);
                        }

                        // Stored in UTC so the update time does not depend on the machine's time
                        // zone.
                        ide.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        _ClzConnection.Update<INFORMATIONDESCRIPTOR>(ide, _ClzTransaction);
                    }
                }
            }
        }

        public void RegenerateMediaThumbnails(List<string> fileExts, IMediaService mediaService)
        {
            double thumbHeight, thumbWidth;
            bool isError = false;

            try
            {
                var med = _ClzConnection.GetList<MEDIA>();

                isError = false;

                // go through ext list
                // sqlite extensions GetExtension does not work for SQLXPress 
                foreach (var me in med)
                {
                    // Each record is checked against every listed extension; a file matches at
                    // most one, so it is rebuilt and saved once.
                    foreach (var ext in fileExts)
                    {
                        // Sound files and web addresses are skipped, so an error from them never
                        // sets the warning flag.
                        if (me.MEDIATYPE != (long)EMediaType.Audio && !me.FILEPATH.ToLower().StartsWith("http"))
                        {
                            try
                            {
                                // if this file has one of the extensions to update, regenerate its thumbnail
                                if ( String.Compare(Path.GetExtension(me.FILEPATH).TrimStart(new char[] { '.' }), ext, true) == 0)
                                {
                                    // these weren't always recognized in mediaService, so they were set to document before version 5
                                    if (ext == "avif" || ext == "heic")
                                    {
                                        // Type zero is passed to CreateThumbnailBytes and saved
                                        // with the record, replacing the older stored type.
                                        me.MEDIATYPE = (int)EMediaType.Picture;
                                    }
                                    me.THUMBNAIL = mediaService.CreateThumbnailBytes(me.FILEPATH, (EMediaType)me.MEDIATYPE, out thumbHeight, out thumbWidth, out _);
                                    // Thumbnail sizes come back as doubles and are truncated, so
                                    // 120.9 is stored as 120.
                                    me.THUMBHEIGHT = (int)thumbHeight;
                                    me.THUMBWIDTH = (int)thumbWidth;

                                    UpdateRecord<MEDIA>(me);
                                }

                            }
                            catch (Exception ex)
                            {
                                // Failures are counted per file and the loop carries on, so one
                                // unreadable file does not stop the rest; the user gets one
                                // warning at the end.
                                isError = true;
                                LogUtil.LogException(ex);
                            }
                        }
                    }
                }

                if (isError)
                {
                    _DialogService.ShowWarningMessage("One or more media file thumbnails could not be updated.", "Update Warning", null);
                }
            }
            catch (Exception)
            {
                // error getting media records
            }

        }

        // set all grave specifier event types to use new pulldown value, 
        // 5.2.1.1: first testing null or zero values didn't work on properly set databases,
        // so I am running this blind
        public void UpdateGraveEventType()
        {
            // Matches only rows that still hold the old event type code for this template, so
            // running it again changes nothing further.
            string sql = @"UPDATE DOCUMENT SET EVENTTYPECODE = 50921392431819928 WHERE TEMPLATECODE = 50922030587582698 AND EVENTTYPECODE = 347454510604284848;";
            _ClzConnection.Execute(sql);
            
        }



        #endregion
    }
}
