using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli.Service
{
   /// <summary>
   /// The command line of the hosts of one connection.
   /// </summary>
   public interface EsxCliService
   {
      /// <summary>
      /// The host's command line: the namespaces of its command tree, whose methods run on the host.
      /// </summary>
      EsxCliInterop GetEsxCli(VMHostInterop vmHost);
   }
}
