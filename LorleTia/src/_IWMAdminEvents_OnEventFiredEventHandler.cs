/*
 * Declares a void delegate taking one 32-bit integer, marshaled as input only and hidden from COM.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMAdminEvents_OnEventFiredEventHandler([System.Runtime.InteropServices.In()] int lValue);
}
