namespace BRIRENEX.Cloud.Base
{
    /// <summary>
    /// Open, refresh and close of a storage service whose folder list comes with the signed-in
    /// account (Box, Dropbox, OneDrive): opening signs in, then ReadAccount fills Folders.
    /// </summary>
    public abstract class CloudAccountStorageBase<TItemType, TFolderType> : CloudStorageBase<TItemType, TFolderType>
        where TItemType : CloudStorageItemBase
        where TFolderType : CloudStorageFolderBase
    {
        /// <summary>
        /// Reads the signed-in account and sets _folders from it.
        /// </summary>
        protected abstract void ReadAccount();

        protected override bool OpenInit()
        {
            if (OnBeforeOpen()) return true;
            if (base.OpenInit())
            {
                _active = true;
                ReadAccount();
                OnAfterOpen();
                return true;
            }
            return false;
        }

        public override void Open()
        {
            try
            {
                if (CantOpen) return;
                BeginOpen();
                if (Active) return;
                if (OpenInit())
                    _active = true;
            }
            finally
            {
                EndOpen();
            }
        }

        public override void Close()
        {
            _folders = null;
            base.Close();
        }

        public override void Refresh()
        {
            if (_folders != null)
                _folders.Refresh(false);
        }
    }
}
