using System.Collections.Generic;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   /// <summary>
   /// What workers on other threads hand to the pipeline thread, in the order they added it.
   /// </summary>
   public class ThreadSafeList
   {
      private readonly List<object> _items = new List<object>();

      public void Add(object item)
      {
         lock (_items)
         {
            _items.Add(item);
         }
      }

      public List<object> TakeAll()
      {
         lock (_items)
         {
            var items = new List<object>(_items);
            _items.Clear();
            return items;
         }
      }
   }
}
