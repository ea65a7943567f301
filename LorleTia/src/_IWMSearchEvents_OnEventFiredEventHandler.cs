namespace LorleTia
{
    using System.Runtime.InteropServices;


    /// <summary>
    /// Hidden from COM; 32-bit first argument.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IWMSearchEvents_OnEventFiredEventHandler([System.Runtime.InteropServices.In()] int a, [System.Runtime.InteropServices.In()] string b, [System.Runtime.InteropServices.In()] object c);
}
