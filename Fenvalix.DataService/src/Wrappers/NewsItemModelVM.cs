/*
 * Wraps a NewsItemModel so that each of its eight fields is read and written through the base
 * ModelWrapper by a string key, not by direct model access. Each field gets three members that
 * share one literal key: a get/set property calling GetValue and SetValue, a read-only property
 * calling GetOriginalValue, and a bool from GetIsChanged. The class declares no fields of its own,
 * so everything it exposes passes through the wrapped model and the base.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class NewsItemModelVM : ModelWrapper<NewsItemModel>
	{
		#region Constructors

		/// <summary>
		/// The model goes straight to the base constructor, and nothing in this class checks it for
		/// null first.
		/// </summary>
		public NewsItemModelVM(NewsItemModel model) : base(model) { }

		#endregion Constructors

		#region Properties

		public long ID
		{
			// The key is a string literal, not nameof. Renaming this property leaves the key "ID"
			// unchanged, so the ID, IDOriginalValue and IDIsChanged members must keep the same
			// spelling.
			get { return this.GetValue<long>("ID"); }
			set { this.SetValue<long>(value, "ID"); }
		}

		public long IDOriginalValue
		{
			// With no setter, the original value can only be read through this wrapper, never
			// written.
			get { return this.GetOriginalValue<long>("ID"); }
		}

		public bool IDIsChanged
		{
			get { return GetIsChanged("ID"); }
		}
		public string TabCaption
		{
			get { return this.GetValue<string>("TabCaption"); }
			set { this.SetValue<string>(value, "TabCaption"); }
		}

		public string TabCaptionOriginalValue
		{
			get { return this.GetOriginalValue<string>("TabCaption"); }
		}

		public bool TabCaptionIsChanged
		{
			get { return GetIsChanged("TabCaption"); }
		}
		/// <summary>
		/// PublishDate is typed as a string, so this wrapper does no date parsing or validation.
		/// Whatever text sits under this key is passed through as it is.
		/// </summary>
		public string PublishDate
		{
			get { return this.GetValue<string>("PublishDate"); }
			set { this.SetValue<string>(value, "PublishDate"); }
		}

		public string PublishDateOriginalValue
		{
			get { return this.GetOriginalValue<string>("PublishDate"); }
		}

		public bool PublishDateIsChanged
		{
			get { return GetIsChanged("PublishDate"); }
		}
		public int MajorVersionNo
		{
			get { return this.GetValue<int>("MajorVersionNo"); }
			set { this.SetValue<int>(value, "MajorVersionNo"); }
		}

		public int MajorVersionNoOriginalValue
		{
			get { return this.GetOriginalValue<int>("MajorVersionNo"); }
		}

		public bool MajorVersionNoIsChanged
		{
			get { return GetIsChanged("MajorVersionNo"); }
		}
		public int MinorVersionNo
		{
			get { return this.GetValue<int>("MinorVersionNo"); }
			set { this.SetValue<int>(value, "MinorVersionNo"); }
		}

		public int MinorVersionNoOriginalValue
		{
			get { return this.GetOriginalValue<int>("MinorVersionNo"); }
		}

		public bool MinorVersionNoIsChanged
		{
			get { return GetIsChanged("MinorVersionNo"); }
		}
		public int ReleaseVersionNo
		{
			get { return this.GetValue<int>("ReleaseVersionNo"); }
			set { this.SetValue<int>(value, "ReleaseVersionNo"); }
		}

		public int ReleaseVersionNoOriginalValue
		{
			get { return this.GetOriginalValue<int>("ReleaseVersionNo"); }
		}

		public bool ReleaseVersionNoIsChanged
		{
			get { return GetIsChanged("ReleaseVersionNo"); }
		}
		public int BuildVersionNo
		{
			get { return this.GetValue<int>("BuildVersionNo"); }
			set { this.SetValue<int>(value, "BuildVersionNo"); }
		}

		public int BuildVersionNoOriginalValue
		{
			get { return this.GetOriginalValue<int>("BuildVersionNo"); }
		}

		public bool BuildVersionNoIsChanged
		{
			get { return GetIsChanged("BuildVersionNo"); }
		}
		/// <summary>
		/// FileURL is a plain string, and the wrapper does no URL parsing or checking on get or
		/// set.
		/// </summary>
		public string FileURL
		{
			get { return this.GetValue<string>("FileURL"); }
			set { this.SetValue<string>(value, "FileURL"); }
		}

		public string FileURLOriginalValue
		{
			get { return this.GetOriginalValue<string>("FileURL"); }
		}

		public bool FileURLIsChanged
		{
			get { return GetIsChanged("FileURL"); }
		}

		#endregion Properties
	}
}
