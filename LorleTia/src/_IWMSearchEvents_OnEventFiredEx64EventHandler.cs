namespace LorleTia
{
    using System.Runtime.InteropServices;


    /// <summary>
    /// Hidden from COM; the 64-bit variant of OnEventFired.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMSearchEvents_OnEventFiredEx64EventHandler([System.Runtime.InteropServices.In()] long a, [System.Runtime.InteropServices.In()] string b, [System.Runtime.InteropServices.In()] object c);
}
