/*
 * Declares a parameterless void handler delegate whose attribute excludes it from COM visibility.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnLockEndEventHandler();
}
