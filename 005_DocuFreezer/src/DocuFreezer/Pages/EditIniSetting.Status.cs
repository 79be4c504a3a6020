namespace DocuFreezer.Pages
{
    /// <summary>The low-level settings editor under the names Status calls it by (AttributeService).</summary>
    public partial class EditIniSetting
    {
        /// <summary>The help link of the editor.</summary>
        public void SetMerchant(string link) { SetSupportLink(link); }

        /// <summary>The edited settings.</summary>
        public IniFile ConnectModel() { return ToIniFile(); }
    }
}
