/*
 * Declares a void delegate taking one 64-bit integer, marshaled as input only and hidden from COM.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMAdminEvents_OnEventFiredEx64EventHandler([System.Runtime.InteropServices.In()] long p_i64Value);
}
