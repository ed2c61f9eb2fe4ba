using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Interop.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Util10.ErrorHandling
{
   /// <summary>
   /// What the error service does with the errors given to it on this thread while an
   /// ErrorCallbackScope holds the callback.
   /// </summary>
   public abstract class ErrorCallback
   {
      /// <summary>
      /// True when the error was dealt with; false leaves it to the error service.
      /// </summary>
      public abstract bool Handle(VimException error);
   }

   /// <summary>
   /// Collects the errors of the collected types, which so stay out of the command's output (a
   /// command reports the ids it did not find once, at its end), and hands the others to its handler.
   /// </summary>
   public class StandardErrorCallback : ErrorCallback
   {
      private readonly ErrorHandler _handler;
      private readonly List<Type> _collectedTypes = new List<Type>();

      public StandardErrorCallback(ErrorHandler handler = null)
      {
         _handler = handler;
      }

      public StandardErrorCallback SetCollectedType(Type type)
      {
         _collectedTypes.Add(type);
         return this;
      }

      public override bool Handle(VimException error)
      {
         return _collectedTypes.Any(type => type.IsInstanceOfType(error)) || (_handler != null && _handler(error));
      }
   }

   /// <summary>
   /// Hands every error to its handler, which deals with it (true) or leaves it to the error service.
   /// </summary>
   public class CustomErrorCallback : ErrorCallback
   {
      private readonly ErrorHandler _handler;

      public CustomErrorCallback(ErrorHandler handler)
      {
         _handler = handler;
      }

      public override bool Handle(VimException error)
      {
         return _handler(error);
      }
   }

   /// <summary>
   /// Hands the errors given to the error service on this thread to the callback until disposed; the
   /// innermost scope decides.
   /// </summary>
   public sealed class ErrorCallbackScope : IDisposable
   {
      [ThreadStatic]
      private static Stack<ErrorCallback> _callbacks;

      public ErrorCallbackScope(ErrorCallback callback)
      {
         (_callbacks ??= new Stack<ErrorCallback>()).Push(callback);
      }

      public void Dispose()
      {
         _callbacks.Pop();
      }

      internal static bool Handle(VimException error)
      {
         return _callbacks?.Count > 0 && _callbacks.Peek().Handle(error);
      }
   }
}
