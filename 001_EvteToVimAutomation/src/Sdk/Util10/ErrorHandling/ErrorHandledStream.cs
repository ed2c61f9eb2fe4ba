/*
 * Wraps a sequence so that a VimException raised while fetching its next item stops the
 * enumeration instead of propagating. The error goes to the error service, which writes it to the
 * running command or ends the command when its severity is Terminating.
 */
using System.Collections;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Util10.ErrorHandling
{
   /// <summary>
   /// A stream that ends at its first error instead of failing: the error goes to the error service.
   /// </summary>
   public class ErrorHandledStream<T> : IEnumerable<T>
   {
      private readonly IEnumerable<T> _stream;

      public ErrorHandledStream(IEnumerable<T> stream)
      {
         _stream = stream;
      }

      public IEnumerator<T> GetEnumerator()
      {
         // The using disposes the source enumerator even when an error stops the loop early.
         using (var items = _stream.GetEnumerator())
         {
            while (MoveNext(items))
            {
               yield return items.Current;
            }
         }
      }

      IEnumerator IEnumerable.GetEnumerator()
      {
         return GetEnumerator();
      }

      private static bool MoveNext(IEnumerator<T> items)
      {
         try
         {
            return items.MoveNext();
         }
         catch (VimException e)
         {
            CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            // False ends the loop: items already yielded stand, and no further items are read.
            return false;
         }
      }
   }
}
