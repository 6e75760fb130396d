/*
 * A themed window for composing a support email with a sender, subject, message and optional log
 * attachment, sent through SendMail. Each of the three constructors fills subject and message
 * differently, then applies the same log check. An empty log path or a missing file hides the
 * display-log button and unchecks and disables the include-log box. Only the internal constructor
 * scales the window by the global zoom. Sending validates the sender, drops the attachment when
 * not wanted, transmits, reports the result through the dialog service and closes the window.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for SupportReport.xaml
    /// </summary>
    public partial class SupportReport : ThemedWindow
    {
        private IFenvalixDialogService _dialogService;
        /// <summary>
        /// Starts as the current log path; BtnSend_Click sets it to empty when no log is to be
        /// attached.
        /// </summary>
        private string _attachPath = "";

        /// <summary>
        /// Blank subject and message, for a report written from scratch.
        /// </summary>
        internal SupportReport(IFenvalixDialogService dSvc)
        {
            this.InitializeComponent();
            txtSubject.Text = ""; 
            txtMessage.Text = "";
            _attachPath = LogUtil.LogFilePath; 
            if (string.IsNullOrEmpty(LogUtil.LogFilePath) || !File.Exists(LogUtil.LogFilePath))
            {
		        // No current log file exists
                btnDisplayLog.Visibility = Visibility.Hidden;
                ckboxIncLog.IsChecked = false;
                ckboxIncLog.IsEnabled = false;
            }
            else
            {
                btnDisplayLog.Visibility = Visibility.Visible;
                ckboxIncLog.IsChecked = true;
                ckboxIncLog.IsEnabled = true;
            }
            _dialogService = dSvc;

            //Dialos box Zoom //U2025
            double stdz = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(stdz, stdz);
            this.Height *= stdz;
            this.Width *= stdz;
        }

        /// <summary>
        /// Fixed error-report subject with the caller's text as body; this is the overload
        /// ShowSupportWindow uses, and it does not apply zoom scaling.
        /// </summary>
        public SupportReport(string emessage, IFenvalixDialogService dSvc)
        {
            this.InitializeComponent();
            txtSubject.Text = "Fenvalix Error Report";
            txtMessage.Text = emessage; 
            _attachPath = LogUtil.LogFilePath;
            if (string.IsNullOrEmpty(LogUtil.LogFilePath) || !File.Exists(LogUtil.LogFilePath))
            {
                btnDisplayLog.Visibility = Visibility.Hidden;
                ckboxIncLog.IsChecked = false;
                ckboxIncLog.IsEnabled = false;
            }
            else
            {
                btnDisplayLog.Visibility = Visibility.Visible;
                ckboxIncLog.IsChecked = true;
                ckboxIncLog.IsEnabled = true;
            }
            _dialogService = dSvc;
        }

        /// <summary>
        /// Caller supplies both subject and body; no zoom scaling is applied here either.
        /// </summary>
        public SupportReport(string emessage, string subject, IFenvalixDialogService dSvc)
        {
            this.InitializeComponent();
            txtSubject.Text = subject;
            txtMessage.Text = emessage;
            _attachPath = LogUtil.LogFilePath;
            if (string.IsNullOrEmpty(LogUtil.LogFilePath) || !File.Exists(LogUtil.LogFilePath))
            {
                btnDisplayLog.Visibility = Visibility.Hidden;
                ckboxIncLog.IsChecked = false;
                ckboxIncLog.IsEnabled = false;
            }
            else
            {
                btnDisplayLog.Visibility = Visibility.Visible;
                ckboxIncLog.IsChecked = true;
                ckboxIncLog.IsEnabled = true;
            }
            _dialogService = dSvc;
        }

        #region Submit
        private void BtnDisplayLog_Click(object sender, RoutedEventArgs e)
        {
            // An empty path makes the button do nothing.
            if (!string.IsNullOrEmpty(_attachPath))
            {
                Process p = new Process();
                p.EnableRaisingEvents = false;
                p.StartInfo.FileName = _attachPath;
                p.Start();
            }
        }

        private bool IsValidEmail(string frmStr)
        {
            EmailAddressAttribute regEMailCheck = new EmailAddressAttribute();
            // Validation uses the DataAnnotations EmailAddressAttribute rather than a hand-written
            // pattern.
            return regEMailCheck.IsValid(frmStr);
        }

        private void BtnSend_Click(object sender, RoutedEventArgs e)
        {
            string _emailFrom = "";
            try
            {
                _emailFrom = txtFrom.Text.Trim();
                // A blank sender is replaced by the support address, so leaving the field empty
                // still passes validation.
                if (string.IsNullOrEmpty(_emailFrom))
                    _emailFrom = "support@helpdesk.example";
                // On an invalid address the method returns before sending, and the window stays
                // open for correction.
                if (!IsValidEmail(_emailFrom))
                {
                    _dialogService.ShowWarningMessage("Your email address appears to be invalid." + Environment.NewLine 
                        + "Please enter a valid email address, or leave blank (for no return message).", "Invalid Email Address");
                    return;
                }

                // Check there is a log file, and if attached
                if (!ckboxIncLog.IsChecked.Value || !File.Exists(_attachPath))
                    _attachPath = "";

                //Sent with EMail Server
                try
                {
                    // The using block disposes the mailer whether transmission succeeds or throws.
                    using (var ml = new SendMail())
                    {
                        string resmsg = "", key = SendMail.ClzMailKey;
                        // The transmit result is converted to text; only the exact text "OK"
                        // counts as success, and any other text is shown as the error message.
                        resmsg = ml.TransmitSupportMessage(_emailFrom, "", key, txtSubject.Text, txtMessage.Text, _attachPath).ToString();
                        if (resmsg == "OK")
                        {
                            _dialogService.ShowInfoMessage("The report was successfully sent.", "EMail Sent");
                        }
                        else
                            this._dialogService.ShowErrorMessage(resmsg, "EMail Failure");
                    }
                }
                catch (Exception sendEx)
                {
                    // Exceptions from transmission are handled here and not rethrown, so the
                    // window still closes afterwards.
                    this._dialogService.ShowErrorMessage("The email transmission failed." + Environment.NewLine + sendEx.Message + Environment.NewLine
                        + "Send email using your regular email provider to support@helpdesk.example",
                        "Transmission Error");
                }
            }
            catch (Exception ex)
            {
                // Errors outside transmission are shown and then rethrown, so the Close below is
                // skipped and the exception reaches the caller.
                this._dialogService.ShowErrorMessage("There was an error building the email." + Environment.NewLine + ex.Message + Environment.NewLine
                    + "Send email using your regular email provider to support@helpdesk.example",
                    "Email Processing Error");
                throw;
            }
            // Reached after a success, a reported failure or a handled transmission error.
            this.Close();
        }

        #endregion
        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Closes without sending anything.
            this.Close();
        }
    }
}
