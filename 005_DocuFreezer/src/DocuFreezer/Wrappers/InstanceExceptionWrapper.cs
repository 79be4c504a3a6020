/*
 * Adds an elevation step to saving an activation key. When _FacadeService is set and the process
 * is not elevated, PopAdapter warns the user. It then starts its own executable again through the
 * shell with the "runas" verb and a -savekey argument, and waits for that process to end.
 * Otherwise the base class handles the key.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using Utils.Controls;
using Localization = Utils.Localization;
using DocuFreezer.Annotations;
using DocuFreezer.Mocks;
using Utils;
using DocuFreezer.Attributes;
using System.Security;

namespace DocuFreezer.Wrappers
{
    /// <summary>
    /// Instance that asks for admin rights before saving the activation key.
    /// </summary>
    internal class InstanceExceptionWrapper : VisitorExceptionMock
    {
        internal InstanceExceptionWrapper( string reference, int vis_offset, int proc_max, bool allowfirst2)
            :
            base( reference, vis_offset, proc_max, allowfirst2, true)
        {
            // The activation URL comes from application settings on each construction; the base
            // constructor always gets true as its last argument.
            ActivationUrl = Properties.Settings.Default.ActivationUrl;
        }

        public override bool PopAdapter(string last)
        {
            if (_FacadeService && !Win32.IsRunAsAdmin())
            {
                RichMsgBox.Show(string.Format(Localization.T._("You need Admin rights to activate {0}.\nPlease confirm the next dialog window to continue."), "DocuFreezer"),
                    Localization.T._("Warning"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Exclamation);

                // A null key becomes empty, and embedded quotes get a backslash, so the key stays
                // one quoted argument. For example, a"b becomes -savekey "a\"b".
                string command = "-savekey \"" + (last ?? "").Replace("\"", "\\\"") + "\"";
                try
                {
                    var x = new ProcessStartInfo()
                    {
                        UseShellExecute = true,
                        FileName = Assembly.GetExecutingAssembly().Location,
                        WorkingDirectory = LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                        Arguments = command,
                        Verb = "runas"
                    };
                    // This blocks until the elevated process exits, and returns true whatever that
                    // process's exit code was.
                    Process.Start(x).WaitForExit();
                    return true;
                }
                catch
                {
                    // Any exception gives false, such as the Win32Exception raised when the user
                    // declines the elevation prompt.
                    return false;
                }
            }
            // Reached when elevation is not required or the process is already elevated.
            return base.PopAdapter(last);
        }

    }
}
