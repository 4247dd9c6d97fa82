/*
 * Plain classes that SaveJSON serializes into the events file: an Events list of entries with
 * DateTime and Label.
 */
using System;
using System.Collections.Generic;

namespace com.PrineRex.FileLocation
{
   public class jEventTag
   {
      public DateTime DateTime { get; set; }
      public string Label { get; set; }
      public jEventTag()
      {
      }
   }

   public class jEvents
   {
       public List<jEventTag> Events = new List<jEventTag>();
      public jEvents()
      {
      }
   }
}
