/*
 * Sends an error report as a multipart HTTP form post to a support web endpoint rather than
 * through a mail server. TransmitSupportMessage is the entry point: it rejects a caller whose key
 * does not match the class's key constant, fills in the default sender and recipient, and calls
 * SendMailHTTP. SendMailHTTP builds the form, attaches at most one file, blocks until the post
 * completes and turns the response into a status string.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Http;

namespace Fenvalix.Common
{
    public class SendMail : IDisposable
    {
        // Automated email
        const string ClzMailFrom = "support.response@helpdesk.example";
        const string ClzMailSubject = "Automated Fenvalix 5 Error Reporting";
        const int ClzMailMaxAttachments = 1;
        const string ClzMailTo = "bugreports@helpdesk.example";
        const string ClzMailHost = "https://helpdesk.example/";
        const string ClzMailScript = "wp-content/plugins/mail-endpoint/error_report_sender.php";
        internal const string ClzMailKey = "YOUR_MAIL_KEY";


        /// <summary>
        /// Returns "OK" only when the server answers 200. Any other status code gives a failure
        /// message that includes the server's reason phrase. Empty sender or recipient values are
        /// replaced with the defaults, so this method works even when called directly.
        /// </summary>
        string SendMailHTTP(string strHost, string strPHPScript, string strPassword, string strFrom, string strTo, string strBCC, string strSubject, string strMessage, string attachmentPath)
        {
            var status = "Thank you!";

            if (string.IsNullOrEmpty(strFrom)) strFrom = ClzMailFrom;
            if (string.IsNullOrEmpty(strTo)) strTo = ClzMailTo;

            using (var client = new HttpClient())
            {
                var values = new[]
                {
                    new KeyValuePair<string, string>("password", strPassword),
                    new KeyValuePair<string, string>("emailto", strTo),
                    new KeyValuePair<string, string>("emailfrom", strFrom),
                    new KeyValuePair<string, string>("message", strMessage),
                    new KeyValuePair<string, string>("subject", strSubject)
                };

                using (var content = new MultipartFormDataContent())
                {
                    // Add the values:
                    foreach (var keyValuePair in values)
                    {
                        content.Add(new StringContent(keyValuePair.Value), keyValuePair.Key);
                    }

                    // Support BCC if we want it later...
                    if (!string.IsNullOrEmpty(strBCC))
                    {
                        content.Add(new StringContent(strBCC), "emailbcc");
                    }

                    // If there is an attachment to the message, add it.
                    if (!string.IsNullOrEmpty(attachmentPath) && File.Exists(attachmentPath))
                    {
                        // FileShare.ReadWrite allows a file that another writer still holds open,
                        // such as an active log, to be read. The stream belongs to the form
                        // content and is released with it.
                        content.Add(new StreamContent(File.Open(attachmentPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)), "upfile", Path.GetFileName(attachmentPath));
                    }

                    // Post email to host:
                    var response = client.PostAsync(strHost + strPHPScript, content);
                    // Wait blocks the calling thread until the post finishes. A transport failure
                    // surfaces here as an exception rather than as a status string.
                    response.Wait();

                    // Verify post was ok
                    if (response.Result.StatusCode == HttpStatusCode.OK)
                        status = "OK";
                    else
                        status = $"The report email to Fenvalix Support failed.{Environment.NewLine}({response.Result.ReasonPhrase})";
                }
            }


            return status;
        }

        /// <summary>
        /// Only a caller presenting the matching key gets a send; any other value returns the
        /// refusal text without any network traffic.
        /// </summary>
        public string TransmitSupportMessage(string strFrom, string strTo, string strPassword, string strSubject, string strMessage, string strFilePath)
        {
            if (strPassword != ClzMailKey)
            {
                return "Email support not authorized.";
            }

            var strBCC = "";
            if (string.IsNullOrEmpty(strFrom)) strFrom = ClzMailFrom;
            if (string.IsNullOrEmpty(strTo)) strTo = ClzMailTo;
            return SendMailHTTP(ClzMailHost, ClzMailScript, ClzMailKey, strFrom, strTo, strBCC, strSubject, strMessage, strFilePath).ToString();
        }

        /// <summary>
        /// Nothing to release: SendMailHTTP creates and disposes its own HttpClient on each call.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
