using GalaSoft.MvvmLight;

namespace JalsaNix.Models
{
	/// <summary>
	/// This class store every folder path options of Photos setting.
	/// </summary>
	public class PhotoFolderItem : ObservableObject
	{
		private string path;
		/// <summary>
		/// Raises a change notification on every set, even when the value is unchanged.
		/// </summary>
		public string Path
		{
			get
			{
				return path;
			}
			set
			{
				path = value;
				this.RaisePropertyChanged(nameof(Path));
			}
		}

		public PhotoFolderItem(string path)
		{
			this.Path = path;
		}
	}
}
