using System.ComponentModel;

namespace Fenvalix.MainApp
{
    // Create a shared settings instance (singleton pattern)
    public class GlobalFontSettings : INotifyPropertyChanged
    {
        // Shared instance that all controls will bind to
        public static GlobalFontSettings Instance => _instance;
        // Private static instance
        private static readonly GlobalFontSettings _instance = new GlobalFontSettings();

        // The actual font size property
        private double _globalFontSize = 12;
        /// <summary>
        /// Shared by every screen through Instance, so setting this one value resizes text
        /// everywhere that binds to it.
        /// </summary>
        public double GlobalFontSize
        {
            get => _globalFontSize;
            set
            {
                // Raises the change notice only when the value really changes, so assigning the
                // same size again causes no rebinding.
                if (_globalFontSize != value)
                {
                    _globalFontSize = value;
                    PropertyChanged?.Invoke(this,
                        new PropertyChangedEventArgs(nameof(GlobalFontSize)));
                }
            }
        }

        // Required by INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;
    }

}
