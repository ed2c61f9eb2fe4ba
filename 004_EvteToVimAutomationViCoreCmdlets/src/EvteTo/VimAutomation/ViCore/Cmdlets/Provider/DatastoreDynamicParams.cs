/*
 * Defines a pipeline-bindable dynamic parameter, also reachable as Location, that accepts only a
 * datastore object and stores it after unwrapping any PowerShell wrapper.
 */
using System.Management.Automation;

using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider
{
   public class DatastoreDynamicParams
   {
      [Alias("Location")]
      [Parameter(ValueFromPipeline = true)]
      public object Datastore
      {
         get { return _datastore; }
         set
         {
            // Pipeline values can arrive wrapped in a PSObject, so the type check runs on the
            // underlying object and wrapped datastores are still accepted.
            object objValue = value is PSObject ? ((PSObject) value).BaseObject : value;

            if (objValue is DatastoreInterop)
            {
               _datastore = objValue;
            }
            else
            {
               // Any other value, null included, fails binding instead of being stored, so the
               // getter returns either null or a DatastoreInterop.
               throw new ParameterBindingException(
                  Strings.Core_DatastoreProvider_DynamicParams_Location_Set_InvalidLocationType);
            }
         }
      }

      // Backing field
      private object _datastore;
   }
}
