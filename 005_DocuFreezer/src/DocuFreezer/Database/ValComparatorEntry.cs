using System;
using System.Collections.Generic;
using DocuFreezer.Expressions;

namespace DocuFreezer.Database
{
    /// <summary>
    /// Compares list items by duplicate key without regard to case.
    /// </summary>
    class ValComparatorEntry : IEqualityComparer<FileListItem>
    {
        public bool Equals(FileListItem first, FileListItem pred)
        {
            return first.GetDuplicateKey().Equals(pred.GetDuplicateKey(), StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(FileListItem res)
        {
            // This hash ignores case, as Equals does, so keys that differ only in case
            // hash alike.
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(res.GetDuplicateKey());
        }
    }
}
