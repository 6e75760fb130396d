/*
 * Declares ICursorSupport on a Google Drive collection without supporting it. Every cursor
 * property getter and setter, and every navigation method, throws NotSupportedException. Code that
 * finds the interface through a type check must therefore avoid calling any member on these
 * collections.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.GoogleDrive
{
    public abstract class GoogleCollectionCursorSupported<T> : GoogleCollectionBase<T>, ICursorSupport where T : GoogleItemBase
    {
        #region ICursorSupport Members

        /// <summary>
        /// Even reading PageSize throws, so callers cannot probe it before use.
        /// </summary>
        public int PageSize
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        public CursorPageCountType CursorPageCountType
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        public CursorLoadType CursorLoadType
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// More, Next, Prior, HaveNext and HavePrior never return a boolean; each throws before any
        /// result exists.
        /// </summary>
        public bool More()
        {
            throw new NotSupportedException();
        }

        public bool Next()
        {
            throw new NotSupportedException();
        }

        public bool Prior()
        {
            throw new NotSupportedException();
        }

        public bool HaveNext()
        {
            throw new NotSupportedException();
        }

        public bool HavePrior()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Reading CursorObjects throws rather than giving an empty dictionary.
        /// </summary>
        public Dictionary<string, object> CursorObjects
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// CurrentPage has no readable value; both the getter and the setter throw.
        /// </summary>
        public int CurrentPage
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        #endregion
    }
}
