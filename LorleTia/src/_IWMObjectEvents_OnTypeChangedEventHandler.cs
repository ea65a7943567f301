/*
 * Declares a parameterless void delegate that ComVisible(false) hides from COM.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnTypeChangedEventHandler();
}
