/*
 * Describes one sort key: a property name, a sort direction, a comparer type and a position among
 * several keys. The name is trimmed and must not be blank; both the setter and every constructor
 * throw ArgumentException otherwise. A default(SortProperty), created without a constructor, skips
 * that check and has a null Name, ascending direction and SortOrder 0.
 */
using Fenvalix.Common;
using System;

namespace Fenvalix.DataService.Wrappers
{
    public struct SortProperty
    {
        private string name;
        private bool descending;
        private int sortOrder;
        private ESortComparerType sortComparerType;

        public string Name
        {
            get { return this.name; }
            set
            {
                // " Surname " is stored as "Surname", while a null, empty or whitespace-only name
                // throws.
                if (value == null || value.Trim().Length == 0)
                {
                    throw new ArgumentException("A property cannot have an empty name.");
                }
                else
                {
                    this.name = value.Trim();
                }
            }
        }

        public bool Descending
        {
            get { return this.descending; }
            set { this.descending = value; }
        }

        /// <summary>
        /// Stored as given, with no range or uniqueness check against other keys.
        /// </summary>
        public int SortOrder
        {
            get { return this.sortOrder; }
            set { this.sortOrder = value; }
        }

        public ESortComparerType SortComparerType
        {
            get { return this.sortComparerType; }
            set { this.sortComparerType = value; }
        }

        /// <summary>
        /// Creates an ascending key that uses the Default comparer type.
        /// </summary>
        public SortProperty(string propertyName, int sOrder)
        {
            if (propertyName == null || propertyName.Trim().Length == 0)
            {
                throw new ArgumentException("A property cannot have an empty name.");
            }
            else
            {
                this.name = propertyName.Trim();
                this.descending = false;
                sortComparerType = ESortComparerType.Default;
                sortOrder = sOrder;
            }
        }

        /// <summary>
        /// Takes the direction from the caller and uses the Default comparer type.
        /// </summary>
        public SortProperty(string propertyName, bool sortDescending, int sOrder)
        {
            if (propertyName == null || propertyName.Trim().Length == 0)
            {
                throw new ArgumentException("A property cannot have an empty name.");
            }
            else
            {
                this.name = propertyName.Trim();
                this.descending = sortDescending;
                sortComparerType = ESortComparerType.Default;
                sortOrder = sOrder;
            }
        }

        /// <summary>
        /// Sets every field from the arguments.
        /// </summary>
        public SortProperty(string propertyName, bool sortDescending, ESortComparerType sortComparerType, int sOrder)
        {
            if (propertyName == null || propertyName.Trim().Length == 0)
            {
                throw new ArgumentException("A property cannot have an empty name.");
            }
            else
            {
                this.name = propertyName.Trim();
                this.descending = sortDescending;
                this.sortComparerType = sortComparerType;
                sortOrder = sOrder;
            }
        }
    }
}
