using Utils;

namespace DocuFreezer
{
    /// <summary>
    /// The program's activation (the base of InstanceExceptionWrapper): Utils.Activation under
    /// the names the windows call it by. The serial comes from the registry (HKLM), the activation
    /// key is checked against it and the machine's AuthID; nothing here makes or accepts a key
    /// that Activation's own checks refuse.
    /// </summary>
    internal class VisitorExceptionMock : Activation
    {
        /// <summary>Result of a key check: the values of Activation.RC.</summary>
        public enum ServerProcessing
        {
            BadOrMissingKey = global::Utils.Activation.RC.BadOrMissingKey,
            /// <summary>The serial needs no activation.</summary>
            Comparator = global::Utils.Activation.RC.ActivationDisabledForThisKey,
            /// <summary>The key activates the serial on this machine.</summary>
            Activation = global::Utils.Activation.RC.ActivationAlreadyDone,
            NeedActivation = global::Utils.Activation.RC.NeedActivation,
        }

        /// <summary>
        /// Error of the activation server ("err&lt;n&gt;" replies): the values of
        /// Activation.ServerRC, and Connection for a reply that cannot be read.
        /// </summary>
        public enum FallbackState
        {
            Identity = global::Utils.Activation.ServerRC.idErrSerialBlocked,
            Table = global::Utils.Activation.ServerRC.idErrPaymentNotReceived,
            Property = global::Utils.Activation.ServerRC.idErrActLimitExceeded,
            Value = global::Utils.Activation.ServerRC.idErrUnexpInputDataFmt,
            Parameter = global::Utils.Activation.ServerRC.idErrUnexpDBErr,
            Unknown = global::Utils.Activation.ServerRC.idErrUnknownErr,
            Connection,
        }

        /// <summary>The activation is kept for all users of the machine (saving it needs admin rights).</summary>
        protected readonly bool _FacadeService;

        /// <summary>Shown to the user (messages, elevation prompt) rather than run silently.</summary>
        protected readonly bool interactive;

        public VisitorExceptionMock(string productName, int versionMajor, int versionMinor, bool allUsers, bool interactive)
            : base(productName, versionMajor, versionMinor)
        {
            _FacadeService = allUsers;
            this.interactive = interactive;
        }

        /// <summary>True when the program is activated (or its serial needs no activation).</summary>
        public bool RevertSystem()
        {
            return Done();
        }

        /// <summary>Checks an activation key against the installed serial and this machine.</summary>
        public ServerProcessing MapModel(string actKey, int groupLength)
        {
            return (ServerProcessing)Check(actKey, groupLength);
        }

        /// <summary>The installed serial, grouped by groupLength characters.</summary>
        public string InstantiateModel(int groupLength)
        {
            return GetSerial(groupLength);
        }

        /// <summary>This machine's authentication number (AuthID).</summary>
        public string RemoveModel()
        {
            return GetAuthID();
        }

        /// <summary>The activation request address for this serial and machine.</summary>
        public string VisitModel()
        {
            return GetUrl();
        }

        /// <summary>Stores the activation key.</summary>
        public virtual bool PopAdapter(string actKey)
        {
            return SaveActivationKey(actKey);
        }

        /// <summary>
        /// The user agent of the program's web requests: Activation's agent text for the licence
        /// kind and custom number, with the build stamp after it.
        /// </summary>
        public static string CloneModel(string title, int verMajor, int verMinor, int build, string license, int customData, string regKey, string extra)
        {
            string agent = GetUserAgent(title, verMajor, verMinor, license, customData, regKey);
            agent += " build " + build;
            if (!extra.IsNullOrEmpty())
                agent += " " + extra;
            return agent;
        }
    }
}
