/*
 * Holds the publisher's state as internal or public fields that other code reads and writes. These
 * are an observable unique collection of ContainerListenerInstance items, a FileType, a validation
 * error, two GlobalMappingResolver lists, string lists and flags. The static constructor calls
 * CandidateParser.InitMock once, before the type is first used.
 */
using DocuFreezer.Configurations;
using DocuFreezer.Instances;
using DocuFreezer.Resolver;
using System.Collections.Generic;
using Utils;

namespace DocuFreezer.Factories
{
    internal class DatabasePublisherFactory
    {
        internal ObservableUniqueCollection<ContainerListenerInstance> m_FactoryWrapper = new ObservableUniqueCollection<ContainerListenerInstance>();
        internal string m_RepositoryWrapper = "";

        internal FileType _ModelWrapper = new FileType();

        internal bool m_InstanceWrapper = true;
        internal bool m_TagWrapper = false;
        internal bool _ItemWrapper = false;
        internal bool decoratorWrapper;
        internal bool stateWrapper;

        internal bool _CreatorWrapper = true;
        internal bool ruleWrapper = false;
        internal string m_ContainerWrapper = "";

        /// <summary>
        /// Starts at ItemValidationError.Empty until other code assigns a result.
        /// </summary>
        internal ObserverParserConfig.ItemValidationError systemWrapper = ObserverParserConfig.ItemValidationError.Empty;

        public List<string> statusWrapper = new List<string>();

        internal bool m_WorkerWrapper = false;
        internal List<GlobalMappingResolver> prototypeWrapper = new List<GlobalMappingResolver>();
        internal List<GlobalMappingResolver> m_ReponseWrapper = new List<GlobalMappingResolver>();

        internal List<string> queueWrapper = new List<string>();

        static DatabasePublisherFactory()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        /// <summary>
        /// Returns an empty string for any param, including null or empty.
        /// </summary>
        internal static string InterruptUtils(string param)
        {
            string mMcount = "";

            return mMcount;
        }

    }
}
