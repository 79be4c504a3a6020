/*
 * Pairs a file's full path with an integer root value.
 */
namespace DocuFreezer
{
    public class RootedFileEntry
    {
        public int root;
        public string fullpath;
    }
}
