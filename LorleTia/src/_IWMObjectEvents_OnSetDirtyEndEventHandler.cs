/*
 * Declares a parameterless void handler delegate that its attribute excludes from COM exposure.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnSetDirtyEndEventHandler();
}
