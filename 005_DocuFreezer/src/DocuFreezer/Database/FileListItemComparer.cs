using System;
using System.Collections.Generic;
using DocuFreezer.Expressions;

namespace DocuFreezer.Database
{
    /// <summary>
    /// Compares list items by duplicate key without regard to case.
    /// </summary>
    class FileListItemComparer : IEqualityComparer<FileListItem>
    {
        public bool Equals(FileListItem x, FileListItem y)
        {
            return x.GetDuplicateKey().Equals(y.GetDuplicateKey(), StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(FileListItem item)
        {
            // This hash ignores case, as Equals does, so keys that differ only in case
            // hash alike.
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(item.GetDuplicateKey());
        }
    }
}
