namespace WELVOLOR.ADixCHelper
{
    /// <summary>
    /// Class with helper functions
    /// </summary>
    public class ADixHelper
    {
        /// <summary>
        /// Returns a Long from high and low part (int)
        /// </summary>
        /// <param name="highPart">high part</param>
        /// <param name="lowPart">low part</param>
        public static long LongFromHighLowPart(int highPart, int lowPart)
            => ((long)highPart << 32) | (uint)lowPart;
    }
}
