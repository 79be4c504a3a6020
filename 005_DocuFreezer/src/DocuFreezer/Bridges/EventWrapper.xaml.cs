using DocuFreezer.Configurations;
using DocuFreezer.Containers;
using DocuFreezer.Descriptors;
using DocuFreezer.Instances;
using DocuFreezer.Items;
using DocuFreezer.Wrappers;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;
using Utils.Win32;

#pragma warning disable CA2100,CA1416
namespace DocuFreezer.Bridges
{
    public class EventWrapper : System.Windows.Application
    {
        public const string Name = "DocuFreezer";
        internal SingleAppInstance candidateWrapper = new SingleAppInstance(Name);
        public List<String> _CustomerWrapper = new List<String>();

        internal string _TestsWrapper = "123";

        internal RoleWrapperItem _HelperWrapper = new RoleWrapperItem();
        internal Factories.DatabasePublisherFactory m_ResolverWrapper = new Factories.DatabasePublisherFactory();
        private bool m_ProcessWrapper;

        static EventWrapper()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        private string CountUtils(int taskmin = 5, int col_X = 0, bool extractrole = true)
        {
            string jobname = "";
            return jobname;
        }

        public string StartUtils(string first, string pol)
        {
            string retmsg = "";
            return retmsg;
        }

        public string ForgotUtils(string value, string cont)
        {
            string retmsg = "";
            return retmsg;
        }

        public string ConcatUtils()
        {
            string retmsg = "";
            return retmsg;
        }

        public string GetUtils(string i)
        {
            string retmsg = "";
            return retmsg;
        }

        public string PopUtils(string ident)
        {
            string retmsg = "";
            if (ident.Length == 0)
            {
                retmsg = DocuFreezer.Properties.Resources.Error_no_input_file_specified;
                return retmsg;
            }

            if (!File.Exists(ident))
            {
                retmsg = DocuFreezer.Properties.Resources.Input_file_doesnot_exist + ": " + ident;
                return retmsg;
            }

            return retmsg;
        }

        public string NewUtils(string def, string ord)
        {
            string retmsg = "";
            return retmsg;
        }

        public string ListUtils(string i)
        {
            string retmsg = "";
            return retmsg;
        }

        public string RestartUtils()
        {
            string retmsg = "";

            return retmsg;
        }

        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        [System.Security.SecurityCritical]
        private void ManageUtils(object value, UnhandledExceptionEventArgs vis)
        {
            try
            {
                Exception e = (Exception)vis.ExceptionObject;
                System.Windows.MessageBox.Show(e.Message + Environment.NewLine +
                    e.StackTrace + Environment.NewLine +
                    e.InnerException?.Message + Environment.NewLine +
                    e.InnerException?.StackTrace + Environment.NewLine
                    );
            }
            catch (Exception exc)
            {
                System.Windows.MessageBox.Show(exc.Message);
            }
        }

        private void UpdateUtils(object setup, StartupEventArgs vis)
        {
            for (int i = 0; i < vis.Args.Length; i++)
            {
                string se = vis.Args[i];
                this._CustomerWrapper.Insert(0, se);
            }
        }

        public void CustomizeUtils(Window reference, Utils.Styles.WindowChrome_Style.WindowKind cust)
        {
            if (reference == null)
            {
                reference = MainWindow;
            }

            if (cust == Utils.Styles.WindowChrome_Style.WindowKind.Normal)
            {
                reference.Topmost = true;
                reference.Activate();
            }
            reference.Topmost = false;
        }

        [System.Diagnostics.DebuggerNonUserCode]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        public void AwakeUtils()
        {
            this.StartupUri = new System.Uri("Bridges/MainWindow.xaml", System.UriKind.Relative);
        }

        [System.Diagnostics.DebuggerNonUserCode]
        [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [System.STAThread()]
        public static void PostUtils()
        {
            global::DocuFreezer.Bridges.EventWrapper app = new global::DocuFreezer.Bridges.EventWrapper();
            app.AwakeUtils();
            app.Run();
        }
    }
}
