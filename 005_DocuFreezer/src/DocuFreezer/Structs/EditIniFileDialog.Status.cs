using DocuFreezer.Visitors;

namespace DocuFreezer.Structs
{
    /// <summary>The INI editor under the names Status calls it by (MethodService).</summary>
    public partial class EditIniFileDialog
    {
        /// <summary>The editor's find and replace.</summary>
        public FindReplaceMgr _StructService
        {
            get { return _FindReplace; }
        }
    }
}
