/*
 * Builds the text lines of a tooltip for one media item and returns the item's stored thumbnail
 * through the out parameter. Unless both the ID and the path are missing, the list opens with the
 * file path and a blank line. If a MEDIA record is then found, it adds lines for linked info
 * records, then sources, then repositories, each read through this class's GetMedia…Links methods.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Windows;

namespace Fenvalix.DataAccess {
    public partial class SQLiteDataAccess {
        
        public List<String> GetUseToolTipForMediaByID(Int64? medID, 
                                                      String  filePath, 
                                                  out byte[]  thumbnail) {
            // A missing ID becomes 0, and that 0 is still passed to GetRecord when only a path is
            // given.
            Int64 mediaID = medID.GetValueOrDefault();

            List<String> sList = new List<String>();
            // Only when both the ID and the path are missing does this return an empty list with
            // no thumbnail; with an ID but a null path, the path is treated as empty.
            if (medID.HasValue == false && String.IsNullOrEmpty(filePath)) {
                thumbnail = null;
                return sList;
            }


            // If this is a Windows file path, it will be preceded by a garbage character
            // that we wish to remove...
            String fileName = filePath ?? String.Empty;
            // The prefix is 8 characters long, so "\\?\UNC\server\share\a.jpg" becomes
            // "server\share\a.jpg"; a plain "\\?\" prefix is left unchanged.
            if (fileName.StartsWith(@"\\?\UNC\")) {
                fileName = fileName.Substring(startIndex: 8);
            }

            // The path line and the blank separator line are added before the lookup, so they
            // appear even when no MEDIA record exists.
            sList.Add(item: fileName);
            sList.Add(item: String.Empty);
            MEDIA media = GetRecord<MEDIA>(recId: mediaID);

            if (media == null) {
                thumbnail = null;
            }
            else {
                thumbnail = media.THUMBNAIL;
                // All three link queries use the record's own MEDIAID rather than the argument,
                // and each list is skipped when it is null.
                var linkDocList = GetMediaDocLinks(mediaID: media.MEDIAID.GetValueOrDefault());

                if (linkDocList != null) {
                    // Add all the Doc entities to this tooltip descriptor
                    foreach (var entity in linkDocList) {
                        Int64 docID = (Int64)(entity.DOCUMENTID ?? 0);
                        String userId = (entity.USERFILEID ?? "").ToString();
                        if (!String.IsNullOrEmpty(userId)) {
                            userId = "  (" + userId + ")";
                        }

                        String year = (entity.YEAR ?? "").ToString();
                        String shortLbl = (entity.SHORTLABEL ?? "").ToString();
                        Int64 templateID = (Int64)entity.TEMPLATECODE;
                        String entityType = (entity.EVENTTYPENAME ?? "").ToString();
                        // The event description is assembled from the year, the event type name,
                        // the short label and the template code, with empty strings for the last
                        // two arguments.
                        String descr = StringBuilderHelpers.UpdateEventDesc(year, entityType, shortLbl, templateID, "", "");

                        String subj = (entity.SUBJECT ?? "").ToString();

                        // For example, document 12 with user file ID "A7" gives "Info Record: 12
                        // (A7)  -  " followed by the description and the place summary; an
                        // indented subject line follows only when the subject is non-empty.
                        sList.Add(item: String.Format("Info Record: {0}{1}  -  {2}   {3}", docID, userId, descr,
                                                      (entity.PLACESUMMARY ?? "").ToString()));
                        if (!String.IsNullOrEmpty(value: subj)) {
                            sList.Add(String.Format(format: "             Subject: {0}", arg0: subj));
                        }
                    }
                }

                var linkSrcList = GetMediaSrcLinks(mediaID: media.MEDIAID.GetValueOrDefault());

                if (linkSrcList != null) {

                    foreach (var entity in linkSrcList) {
                        var sourceID = (Int64)(entity.SOURCEID ?? 0);
                        var sourceTemplate = (entity.SOURCETEMPLATENAME ?? "").ToString();
                        var shortLbl = (entity.SOURCELABEL ?? "").ToString();
                        // The source's title is used when its short label is empty.
                        var srcLbl = String.IsNullOrEmpty(shortLbl) ? (entity.SOURCETITLE ?? "").ToString() : shortLbl;

                        sList.Add(item: String.Format(format: "Source: {0} ({1})  -  {2}", arg0: sourceID,
                                                      arg1: sourceTemplate, arg2: srcLbl));
                    }
                }

                var linkRepList = GetMediaReposLinks(mediaID: media.MEDIAID.GetValueOrDefault());

                if (linkRepList != null) {

                    foreach (var entity in linkRepList) {
                        sList.Add(item: String.Format(format: "Repository: {0} ", arg0: (entity.REPOSITORYNAME ?? "").ToString()));
                    }
                }
            }

            return sList;
        }

    }
}
