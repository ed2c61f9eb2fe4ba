using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   public static class CommonUtil
   {
      public static T FirstOrDefault<T>(IEnumerable<T> items)
      {
         return items.FirstOrDefault();
      }

      public static List<TTo> UpcastList<TFrom, TTo>(IEnumerable<TFrom> items) where TFrom : TTo
      {
         return items.Select(item => (TTo)item).ToList();
      }

      /// <summary>
      /// True for null and for a collection without items.
      /// </summary>
      public static bool IsEmpty(this IEnumerable collection)
      {
         return collection == null || !collection.GetEnumerator().MoveNext();
      }

      public static bool HasValue(this IEnumerable collection)
      {
         return !collection.IsEmpty();
      }

      /// <summary>
      /// Puts the value at the end of the array, which null stands for empty.
      /// </summary>
      public static void AppendValue<T>(ref T[] array, T value)
      {
         array = (array ?? new T[0]).Append(value).ToArray();
      }

      /// <summary>
      /// The value, or a new empty one for null.
      /// </summary>
      public static T NullToDefault<T>(this T value) where T : class, new()
      {
         return value ?? new T();
      }

      /// <summary>
      /// The items of the list as the narrower type; null stays null.
      /// </summary>
      public static List<TTo> DowncastList<TFrom, TTo>(this List<TFrom> list)
      {
         return list?.Cast<TTo>().ToList();
      }

      /// <summary>
      /// Puts each item into the first list whose item type it is of; an item of none is left out.
      /// </summary>
      public static void DispatchItemsByType(IEnumerable items, params IList[] lists)
      {
         foreach (var item in items ?? new object[0])
         {
            lists.FirstOrDefault(list => list.GetType().GetGenericArguments()[0].IsInstanceOfType(item))?.Add(item);
         }
      }
   }
}
