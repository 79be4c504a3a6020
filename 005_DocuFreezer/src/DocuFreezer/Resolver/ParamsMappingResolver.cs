/*
 * A plain data holder with public fields: two strings, two ints, a long, a DateTime, a nullable
 * DateTime, a bool and a PropertyPoolConsumer reference.
 */
using System;

namespace DocuFreezer.Resolver
{
    public class ParamsMappingResolver
    {
        public string m_Client;
        public string m_Identifier;
        public int _Producer;
        public int m_Invocation;
        public long order;
        public DateTime reg;
        public bool m_Collection;
        public DateTime? _Record;
        public DocuFreezer.Consumers.PropertyPoolConsumer m_Method;
    }
}
