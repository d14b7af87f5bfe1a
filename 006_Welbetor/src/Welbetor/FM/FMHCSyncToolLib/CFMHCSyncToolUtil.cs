using std;
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Reports installation settings by creating a short-lived native helper for each call.
    /// </summary>
    unsafe public class CFMHCSyncToolUtil: System.IDisposable
    {
        public CFMHCSyncToolUtil() {}

        ///<summary>
        ///Checks if FM is of the advance type or of the basic type by extracting the related value.
        ///</summary>
        public int GetFMInstallEdition()
        {
            // Allocates one byte of raw storage and constructs the helper in place; if
            // construction throws, the finally block frees the storage.
            CFMHCUsingDBUtility* usingDbUtility = (CFMHCUsingDBUtility*) Module1.@new(1U);
            bool flag = false;
            CFMHCUsingDBUtility* _ptr;
            try
            {
                if ((IntPtr) (void*) usingDbUtility != IntPtr.Zero)
                {
                    _ptr = Module1.ConstructCFMHCUsingDBUtility(usingDbUtility);
                    flag = true;
                }
                else
                {
                    // A failed allocation leaves a null pointer, which is still passed to the
                    // native getter below.
                    _ptr = (CFMHCUsingDBUtility*) 0;
                    flag = true;
                }
            }
            finally
            {
                // The flag is false only when the constructor threw, so memory is freed exactly
                // once on that path.
                if (!flag)
                    Module1.delete((void*) usingDbUtility);
            }
            int installEdition = Module1.GetFMInstallEdition(_ptr);
            // The destructor runs before delete, mirroring the placement construction above.
            if ((IntPtr) (void*) _ptr != IntPtr.Zero)
            {
                Module1.DestructCFMHCUsingDBUtility(_ptr);
                Module1.delete((void*) _ptr);
            }
            return installEdition;
        }

        ///<summary>
        ///Checks the FM TAG mode by extracting the related value.
        ///</summary>
        public int GetFMTagMode()
        {
            // Follows the same allocate, construct and free sequence as GetFMInstallEdition.
            CFMHCUsingDBUtility* usingDbUtility = (CFMHCUsingDBUtility*) Module1.@new(1U);
            bool flag = false;
            CFMHCUsingDBUtility* _ptr;
            try
            {
                if ((IntPtr) (void*) usingDbUtility != IntPtr.Zero)
                {
                    _ptr = Module1.ConstructCFMHCUsingDBUtility(usingDbUtility);
                    flag = true;
                }
                else
                {
                    _ptr = (CFMHCUsingDBUtility*) 0;
                    flag = true;
                }
            }
            finally
            {
                if (!flag)
                    Module1.delete((void*) usingDbUtility);
            }
            int fmTagMode = Module1.GetFMTagMode(_ptr);
            if ((IntPtr) (void*) _ptr != IntPtr.Zero)
            {
                Module1.DestructCFMHCUsingDBUtility(_ptr);
                Module1.delete((void*) _ptr);
            }
            return fmTagMode;
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
