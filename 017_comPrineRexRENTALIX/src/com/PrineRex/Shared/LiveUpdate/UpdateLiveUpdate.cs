namespace com.PrineRex.Shared.LiveUpdate
{
    /// <summary>
    /// Class for wrapping the LiveUpdate update.
    /// </summary>
    public class UpdateLiveUpdate

    {
        /// <summary>
        /// Always reports success to the caller.
        /// </summary>
        public static bool Update()
        {
            return true;
        }
    }
}
