namespace IxroVex.Peripherals
{
    /// <summary>
    /// The peripheral power control of one device model.
    /// </summary>
    public interface Device
    {
        bool IsHardwarePresent(string Hardware);
        int GetDevicePower(string Hardware);
        bool SetDevicePower(string Hardware, int ps);
    }
}
