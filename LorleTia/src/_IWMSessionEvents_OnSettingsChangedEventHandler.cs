/*
 * Declares a parameterless void handler delegate that ComVisible(false) hides from COM.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMSessionEvents_OnSettingsChangedEventHandler();
}
