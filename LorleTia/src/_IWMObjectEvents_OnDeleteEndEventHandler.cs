/*
 * Declares a parameterless void delegate that ComVisible(false) keeps out of COM type exposure.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnDeleteEndEventHandler();
}
