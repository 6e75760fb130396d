using BRIRENEX.Cloud.Authentication;

namespace BRIRENEX.Cloud.Base
{
    /// <summary>
    /// Open, refresh and close of a storage service whose folder list comes with the signed-in
    /// account (Box, Dropbox, OneDrive): opening signs in, then ReadAccount fills Folders. Tokens
    /// are fetched and renewed through the service's own token request.
    /// </summary>
    public abstract class CloudAccountStorageBase<TItemType, TFolderType> : CloudStorageBase<TItemType, TFolderType>
        where TItemType : CloudStorageItemBase
        where TFolderType : CloudStorageFolderBase
    {
        /// <summary>
        /// Reads the signed-in account and sets _folders from it.
        /// </summary>
        protected abstract void ReadAccount();

        /// <summary>
        /// Posts the token request to the service's token address and keeps the tokens it returns
        /// in oauth.Values.
        /// </summary>
        protected abstract void StoreTokens(OAuth oauth, string tokenRequest);

        /// <summary>
        /// The request that renews the access token; null when the stored token cannot be renewed.
        /// </summary>
        protected abstract RequestParameters RefreshTokenRequest();

        protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled)
        {
            StoreTokens((OAuth)sender, url.Substring(1));
            handled = true;
        }

        protected override bool InternalRefreshAccess()
        {
            try
            {
                RequestParameters request = RefreshTokenRequest();
                if (request == null)
                    return false;
                StoreTokens(Authenticator, request.Text);
                return true;
            }
            catch
            {
                return false;
            }
        }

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
