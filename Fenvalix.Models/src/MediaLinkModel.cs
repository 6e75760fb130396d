/*
 * Wraps a media link and its media for data binding. IsPrimary and DisplayOnEdit raise change
 * notifications through BindableBase, while Height and Width read the media's thumbnail size.
 */
using DevExpress.Mvvm;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class MediaLinkModel : BindableBase
	{
		private bool _isPrimary;
		private bool _displayOnEdit;
		private double _height;
		private double _width;

		public OWNERMEDIALINK MediaLink { get; set; }
		public MEDIA Media { get; set; }

		/// <summary>
		/// The setter raises PropertyChanged on every assignment, even when the value is unchanged.
		/// </summary>
		public bool IsPrimary
		{
			get { return _isPrimary; }

			set
			{
				_isPrimary = value;
				RaisePropertyChanged("IsPrimary");
			}
		}

		public bool DisplayOnEdit
		{
			get { return _displayOnEdit; }

			set
			{
				_displayOnEdit = value;
				RaisePropertyChanged("DisplayOnEdit");
			}
		}

		[Editable(false)]
		public double Height
		{
			// Reads through Media, so Media must be set before this is read or it throws a
			// NullReferenceException.
			get { return Media.THUMBHEIGHT; }
			set { _height = value; }
		}

		[Editable(false)]
		public double Width
		{
			get { return Media.THUMBWIDTH; }
			set { _width = value; }
		}
	}
}
