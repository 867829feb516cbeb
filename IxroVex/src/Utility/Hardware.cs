namespace IxroVex.Utility
{
    /// <summary>
    /// What every status light class of a device model offers.
    /// </summary>
    public interface Hardware
    {
        int ComponentCount();
        string[] AvailableColours();
        string DefaultOnColour();
        void SetLED(int from, int to);
    }
}
