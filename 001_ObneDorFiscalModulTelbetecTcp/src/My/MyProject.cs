namespace My
{
    /// <summary>
    /// The Visual Basic "My" object that the converted code expects.
    /// </summary>
    internal static class MyProject
    {
        private static readonly Microsoft.VisualBasic.Devices.Computer s_Computer = new Microsoft.VisualBasic.Devices.Computer();

        internal static Microsoft.VisualBasic.Devices.Computer Computer
        {
            get { return s_Computer; }
        }
    }
}
