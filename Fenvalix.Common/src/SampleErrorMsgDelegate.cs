/*
 * Example message box action: it records the message, details and current time, then asks a yes/no
 * question and beeps when the answer is Yes.
 */
using System.Media;
using System.Windows;

namespace Fenvalix.Common
{
    /// <summary>
    /// For implementation of ClzMessageBox errorResponseAction
    /// </summary>
	public class SampleErrorMsgDelegate : MsgBoxExDelegate
	{
		public override MessageBoxResult PerformAction(string message, string details = null)
		{
			Message = message;
			Details = details;

			MessageDate = System.DateTime.Now;

			MessageBoxResult result = ClzMessageBox.Show("You're about to do something because this is an error message (clicking yes with play a beep sound). Are you sure?", "Send Error Message To Support", MessageBoxButton.YesNo, MessageBoxImage.Question);

			if (result == MessageBoxResult.Yes)
			{
				SystemSounds.Beep.Play();
			}

			// The user's answer is returned whichever button was pressed.
			return result;
		}
	}
}
