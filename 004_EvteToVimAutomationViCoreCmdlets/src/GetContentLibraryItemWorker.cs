/*
 * Performs the content library item lookup on behalf of Get-ContentLibraryItem for one connection.
 * The constructor stores the Id, Name and ItemType filters. DoWork gets the content library
 * service for the worker's client, queries by Id when Id was given and otherwise by Name and
 * ItemType, and writes each returned item as output.
 */
using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Worker class for the GetContentLibraryItem cmdlet.
   /// </summary>
   public class GetContentLibraryItemWorker : CmdletWorker
   {
      #region Private members
      /// <summary>
      /// The filters are copied from the cmdlet parameters. Any of them can be null when its
      /// parameter was not bound.
      /// </summary>
      private readonly string[] _id;
      private readonly string[] _name;
      private readonly string[] _itemType;
      #endregion

      public GetContentLibraryItemWorker(
         ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, 
         string[] id, string[] name, string[] itemType)
            : base(outputSink, connectionId, moList)
      {
         _id = id;
         _name = name;
         _itemType = itemType;
      }

      #region BaseCmdlet

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         try
         {
            IEnumerable<ContentLibraryItemInterop> result = null;

            // The service is resolved for this worker's Client, so each worker queries only its
            // own connection.
            ContentLibraryService contentLibraryService =
               (ContentLibraryService)ViCoreServiceFactory.ViCoreService.GetClientService(Client,
                  typeof(ContentLibraryService));

            /* When we need to get item by ID, hasn't encountered an exception and we get 0 results 
             * we output an ItemNotFound error in order to align with the vCenter 
             * behavior where a NotFound error is raised when ID is present. */
            if (_id != null)
            {
               // The callback is set to collect ManagedObjectNotFound while the Id query runs. The
               // foreach stays inside the using block, so enumerating the stream also happens
               // under this scope.
               using (new ErrorCallbackScope(new StandardErrorCallback(null)
                  .SetCollectedType(typeof(ManagedObjectNotFound))))
               {
                  result = contentLibraryService.GetContentLibraryItemStream(_id);
                  foreach (ContentLibraryItemInterop item in result)
                  {
                     this.WriteOutput(item);
                  }
                  // Returning here skips the name query. The scope is disposed on the way out.
                  return null;
               }
            }

            // The same call is made whether Name, ItemType, both or neither were given, and null
            // filters are passed unchanged.
            result = contentLibraryService.GetContentLibraryItemStream(_name, _itemType);
            foreach (ContentLibraryItemInterop item in result)
            {
               this.WriteOutput(item);
            }
         }
         catch (VimException ex)
         {
            // A VimException from either query goes to the error service and does not propagate.
            // Items already written stay in the output.
            CoreServiceFactory.CoreService.ErrorService.ProcessError(ex);
         }

         // No tasks are returned, because every result has already been written as output.
         return null;
      }

      #endregion
   }
}
