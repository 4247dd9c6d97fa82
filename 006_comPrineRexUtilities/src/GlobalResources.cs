namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Just a place to park static global resources.
    /// Accessed like GlobalResources.Resource
    /// </summary>
    static public class GlobalResources
    {
        /// <summary>
        /// A single shared instance built without a language, so every lookup returns its fallback
        /// until ReInit loads one.
        /// </summary>
        public static International Resource = new International();
    }
}
