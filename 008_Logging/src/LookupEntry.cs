/*
 * Holds a name with an optional alias and a rank that defaults to -1.
 */
namespace Logging
{
    public class LookupEntry
    {
        public string Name;
        public string Alias;
        public int Rank = -1;
        public LookupEntry(string name, string alias = null, int rank = -1)
        {
            this.Name = name;
            Alias = alias;
            Rank = rank;
        }
    }
}
