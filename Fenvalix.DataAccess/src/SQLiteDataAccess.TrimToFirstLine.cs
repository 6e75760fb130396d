/*
 * Keeps only the text before a string's first Environment.NewLine.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        private string TrimtoFirstLine(string s)
        {
            if (s.Contains(Environment.NewLine))
            {
                // Removing from the newline's index drops it and everything after, so on Windows
                // "ab\r\ncd" gives "ab".
                return s.Remove(s.IndexOf(Environment.NewLine));
            }
            return s;
        }
    }
}
