/*
 * Runs host command line calls through a host's command manager. GetEsxCli builds the top-level
 * namespace elements and hands each one this service, so that elements can later call Invoke.
 * Invoke turns the arguments into key-value pairs and runs the command. It then reshapes the
 * server's reply into PowerShell objects with ToOutput.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Impl.V1.EsxCli;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The command line of a host through the host's command manager on the server.
   /// </summary>
   internal class EsxCliServiceImpl : VimServiceBase, EsxCliService
   {
      public EsxCliServiceImpl(VIAutomation client) : base(client)
      {
      }

      public EsxCliInterop GetEsxCli(VMHostInterop vmHost)
      {
         // The command manager is found through the host's view; the host object is only used to
         // locate that view.
         var manager = (Vim.HostCommandManager)TryGetView(((Vim.HostSystem)GetView(vmHost)).CommandManager);
         // Top-level elements get a null parent; the same manager is shared by every element built
         // from it.
         return new EsxCliImpl(manager.Namespace.Select(top => (EsxCliElement)new EsxCliElementImpl(this, manager, null, top)).ToList());
      }

      internal object Invoke(Vim.HostCommandManager manager, string path, string methodName, IDictionary<string, object> arguments)
      {
         // PowerShell wrappers are unwrapped to their base objects, so the server receives the
         // plain value and not the PSObject.
         var given = arguments?.Select(argument => new Vim.KeyAnyValue { Key = argument.Key, Value = argument.Value is PSObject value ? value.BaseObject : argument.Value });
         // With no arguments at all, a null array is passed to Execute instead of an empty one.
         return ToOutput(Call(() => manager.Execute(path, methodName, given?.ToArray())));
      }

      /// <summary>
      /// A structure (its fields) as an object with a property per field, a list item by item.
      /// </summary>
      private static object ToOutput(object result)
      {
         switch (result)
         {
            // This case must come before the Array case, because a KeyAnyValue array is also an
            // Array and would otherwise be flattened as a plain list.
            case Vim.KeyAnyValue[] fields:
               var structure = new PSObject();
               // Field values are converted recursively; a field holding {1, 2} becomes a property
               // holding an object array of 1 and 2.
               Array.ForEach(fields, field => structure.Properties.Add(new PSNoteProperty(field.Key, ToOutput(field.Value))));
               return structure;
            case Array list:
               return list.Cast<object>().Select(ToOutput).ToArray();
            default:
               return result;
         }
      }
   }
}
