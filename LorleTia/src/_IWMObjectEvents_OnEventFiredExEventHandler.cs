namespace LorleTia
{
    using System.Runtime.InteropServices;


    /// <summary>
    /// Hidden from COM; d is by reference, so a handler's assignment flows back to the caller.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMObjectEvents_OnEventFiredExEventHandler([System.Runtime.InteropServices.In()] int a, [System.Runtime.InteropServices.In()] string b, [System.Runtime.InteropServices.In()] object c, ref object d);
}
