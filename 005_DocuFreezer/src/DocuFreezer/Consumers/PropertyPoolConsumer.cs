/*
 * A plain class with a public watcher string. SearchParser takes a string and returns an IniFile,
 * and PublishParser takes a string and an IniFile. Both SearchParser and MapParser return null, so
 * callers must handle null.
 */
namespace DocuFreezer.Consumers
{
    public class PropertyPoolConsumer
    {
        public string watcher = null;

        public IniFile SearchParser(string init)
        {
            return null;
        }

        public void PublishParser(string reference, IniFile cust)
        {
        }

        internal PropertyPoolConsumer MapParser()
        {
            return null;
        }

        internal void PrepareParser(PropertyPoolConsumer param)
        {
        }
    }
}
