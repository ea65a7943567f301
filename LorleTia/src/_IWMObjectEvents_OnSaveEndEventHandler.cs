/*
 * Declares a parameterless void delegate that ComVisible(false) keeps hidden from COM clients.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnSaveEndEventHandler();
}
