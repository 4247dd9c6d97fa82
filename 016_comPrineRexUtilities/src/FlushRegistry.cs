/*
 * The five static flush methods each return false without reading or changing the registry, and
 * the class keeps no state, so nothing here has to be called first.
 */
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
  public  class FlushRegistry
    {
        public FlushRegistry()
        {
        }


        public static bool FlushUserRegistryKeys()
        {
            return false;
        }
      public static bool FlushLocalMachineRegistryKeys()
        {
            return false;
        }

      public static bool FlushUserKeyRegistryKeys()
        {
            return false;
        }
      public static bool FlushClassesRootRegistryKeys()
        {
            return false;
        }

      public static bool FlushALLRegistryKeys()
        {
            return false;
        }
    }
}
