using System.Linq;
using System.Text;
using DocuFreezer.Expressions;
using Utils.Localization;

namespace DocuFreezer.Stubs
{
    /// <summary>
    /// The report after loading files: how many files were tried
    /// and added, and which were not added and why.
    /// </summary>
    public partial class LoadReportDialog
    {
        public LoadReportDialog(MainWindow.StatusComparator counters) : this()
        {
            counters.CountMerchant();
            var text = new StringBuilder();
            text.AppendFormat(T._("{0} file(s) tried, {1} file(s) added to the list."), counters.serviceComparator, counters.comparatorComparator).Append('\n');
            if (counters.m_ContainerComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) not found:"), counters.m_ContainerComparator).Append('\n')
                    .Append(string.Join("\n", counters._FilterComparator)).Append('\n');
            if (counters.m_ModelComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) are not documents ({1}):"), counters.m_ModelComparator, string.Join(", ", counters._ValueComparator)).Append('\n')
                    .Append(string.Join("\n", counters.m_PrototypeComparator)).Append('\n');
            if (counters._MerchantComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) can't be converted: {1}"), counters._MerchantComparator,
                    string.Join(", ", counters.m_CollectionComparator.Select(x => x.Item2 == Utils.AppId.Unknown ? x.Item1 : x.Item1 + " (" + x.Item2 + ")"))).Append('\n');
            if (counters.objectComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} archive item(s) of unsupported types: {1}"), counters.objectComparator, string.Join(", ", counters.infoComparator)).Append('\n');
            if (counters.singletonComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) are in the list already."), counters.singletonComparator).Append('\n');
            if (counters.proccesorComparator > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) could not be loaded:"), counters.proccesorComparator).Append('\n')
                    .Append(string.Join("\n", counters.exceptionComparator.Select(x => x.Item1 + ": " + x.Item2))).Append('\n');
            if (counters._AdapterComparator)
                text.Append('\n').Append(T._("Please update the OCR engine to convert these files.")).Append('\n');
            reportText = text.ToString();
            Text_txt.Text = reportText;
        }
    }
}
