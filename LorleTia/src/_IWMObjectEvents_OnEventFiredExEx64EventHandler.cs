namespace LorleTia
{
    using System.Runtime.InteropServices;


    /// <summary>
    /// Hidden from COM; the 64-bit variant of OnEventFiredEx; d is by reference.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnEventFiredExEx64EventHandler([System.Runtime.InteropServices.In()] long a, [System.Runtime.InteropServices.In()] string b, [System.Runtime.InteropServices.In()] object c, ref object d);
}
