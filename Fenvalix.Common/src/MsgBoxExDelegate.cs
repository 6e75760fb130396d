using System;
using System.Windows;

namespace Fenvalix.Common
{
	//
	// Summary:
	//     Base for an action performed from a message box. Subclasses override
	//     PerformAction to carry out the action.
	public abstract class MsgBoxExDelegate
	{
		public string Message { get; set; }

		public string Details { get; set; }

		public DateTime MessageDate { get; set; }

		/// <summary>
		/// The base action does nothing, records nothing and returns None; subclasses decide what
		/// Message, Details and MessageDate hold.
		/// </summary>
		public virtual MessageBoxResult PerformAction(string message, string details = null)
		{
			return MessageBoxResult.None;
		}
	}
}
