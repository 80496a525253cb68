using System;
using System.Collections;
using System.Runtime.ConstrainedExecution;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading;

namespace CrtImplementationDetails
{
    /// <summary>
    /// This class waits until the appdomain is unloaded or the process exits
    /// and then runs all handlers registered with it.
    /// </summary>
    internal class ModuleUninitializer : Stack
    {
        // the way this code will work is that we will maintain a stack of 
        // actions to invoke when the appDomain unloads or the process exits.

        // This lock protects mutual access to the stack
        private static object _lock = new object();

        // this is a singleton that will be initialized once per
        // app domain. Since this hosts a stack and the static 
        // lock reference above, it gets to be our single location for
        // synchronized access to the handler stack. 
        internal static ModuleUninitializer _ModuleUninitializer = new ModuleUninitializer();

        // Add a delegate to the stack of uninitialization code to run
        [SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            // Records whether Monitor.Enter actually acquired the lock, so the finally block
            // releases it only when it is held.
            bool taken = false;

            // mark the monitor as a critical section so even ThreadAborts won't
            // disrupt our pushing onto the stack (at least this will limit the 
            // problem somewhat

            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                RuntimeHelpers.PrepareConstrainedRegions();
                // The ref overload sets taken atomically with acquiring the lock, so an exception
                // between the two cannot leave the lock held with taken still false.
                Monitor.Enter(_lock, ref taken);

                // ensure the run-time prepare this delegate to run during
                // a no-fail context
                RuntimeHelpers.PrepareDelegate(handler);

                // and push it onto the stack
                this.Push(handler);
            }
            finally
            {
                // Exiting a monitor that was never entered would throw, so the release is guarded
                // by the flag.
                if (taken)
                {
                    Monitor.Exit(_lock);
                }
            }
        }

        // Constructor
        [SecuritySafeCritical]
        private ModuleUninitializer()
        {
            // One delegate serves both events, so the handler stack runs on whichever of unload or
            // process exit fires.
            EventHandler handler = new EventHandler(this.SingletonDomainUnload);

            // if the appDomain ever unloads, execute the 
            // delegates attached here. Also, if the process exits, then also make sure we clean-up.
            AppDomain.CurrentDomain.DomainUnload += handler;
            // When both events fire, the stack is walked again, because running it never pops the
            // handlers.
            AppDomain.CurrentDomain.ProcessExit += handler;
        }

        // Event handler to traverse and execute the delegate stack
        [PrePrepareMethod]
        [SecurityCritical]
        private void SingletonDomainUnload(Object source, EventArgs arguments)
        {
            bool taken = false;
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                // as in AddHandler, we are going to mark this as owned
                // by this code during this time. This will not prevent ThreadAborts,
                // but does help protect the stack operation overall
                RuntimeHelpers.PrepareConstrainedRegions();
                // AddHandler takes the same lock, so a registration cannot change the stack while
                // it is being enumerated.
                Monitor.Enter(_lock, ref taken);

                // as long as there are items left within the stack, run 
                // them sequentially proceeding from the last one added
                foreach(EventHandler eventHandler in this)
                {
                    // Stack enumeration yields the most recently pushed handler first. A handler
                    // that throws stops the remaining ones, but the lock is still released.
                    eventHandler(source, arguments);
                }
            }
            finally
            {
                if (taken)
                {
                    Monitor.Exit(_lock);
                }
            }
        }
    }
}
