/*
 * Runs an action against an ISynchronizeInvoke target on that target's own thread, and marshals
 * the call through Invoke only when the caller is on another thread.
 */
using System;
using System.ComponentModel;

namespace libPrivifen
{
    public static class ISynchronizeInvokeExtensions
    {
        public static void InvokeEx<T>(this T @this, Action<T> action) where T : ISynchronizeInvoke
        {
            if (@this.InvokeRequired)
            {
                // Invoke waits until the action has run on the target's thread, and passes the
                // target itself as the action's only argument.
                @this.Invoke(action, new object[] { @this });
            }
            else
            {
                action(@this);
            }
        }
    }
}
