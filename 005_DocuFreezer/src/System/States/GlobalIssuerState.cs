/*
 * A plain holder of public fields for shared state. Only the dictionary is created at
 * construction; every other field keeps its default (null, 0, false or DateTime.MinValue) until
 * assigned.
 */
using System.Filters;
using System.Runtime.CompilerServices;

namespace System.States
{
	public class GlobalIssuerState
	{

		public string _ParamsIssuer;
		public string containerIssuer;
		public int _WrapperIssuer;
		public int m_AttributeIssuer;
		public Int64 _RefIssuer;
		public DateTime m_PublisherIssuer;
		public Boolean _RepositoryIssuer;
		public DateTime? m_DatabaseIssuer;
		public DocuFreezer.Mappers.SpecificationExpressionMapper.RegisterDirectiveAttribute prototypeIssuer;
		public Filters.ThreadIssuer m_TemplateIssuer;
		/// <summary>
		/// Created up front so entries can be added without a null check; keys use the default
		/// case-sensitive string comparer.
		/// </summary>
		public System.Collections.Generic.Dictionary<string, string> m_ErrorIssuer = new System.Collections.Generic.Dictionary<string, string>();
		[MethodImpl(MethodImplOptions.NoInlining)]
        public GlobalIssuerState()
		{
		}
	}
}
