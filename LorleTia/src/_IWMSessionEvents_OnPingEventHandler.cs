/*
 * Declares a delegate whose handlers must assign the unsigned 32-bit token out parameter before
 * returning.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMSessionEvents_OnPingEventHandler(out uint pdwToken);
}
