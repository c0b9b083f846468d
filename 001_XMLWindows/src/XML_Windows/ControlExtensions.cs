/*
 * Extension methods that run an action on the thread that owns a WinForms control.
 */
using System;
using System.Windows.Forms;

namespace XML_Windows
{
    static class ControlExtensions
    {
        /// <summary>
        /// Off the UI thread this queues the action with BeginInvoke and returns at once.
        /// </summary>
        public static void UIThread(this Control control, Action code)
        {
            if (control.InvokeRequired)
            {
                control.BeginInvoke(code);
            }
            else
            {
                code.Invoke();
            }
        }

        /// <summary>
        /// Off the UI thread this blocks until the action has run.
        /// </summary>
        public static void UIThreadInvoke(this Control control, Action code)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(code);
            }
            else
            {
                code.Invoke();
            }
        }
    }
}
