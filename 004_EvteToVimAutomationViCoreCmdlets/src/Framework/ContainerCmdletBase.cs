using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework
{
   /// <summary>
   /// The base of the Get cmdlets of the inventory's containers: names (with wildcards) or ids (the
   /// ById parameter set), the locations to search under (the whole inventory when none is given,
   /// direct children only with NoRecursion) and the servers. A location of a type outside
   /// ValidLocationTypes is reported and left out; names and ids that match nothing written are
   /// reported at the end.
   /// </summary>
   public abstract class ContainerCmdletBase : BaseCmdlet
   {
      protected string[] _name;
      protected string[] _id;
      protected bool _noRecursion;
      protected VIContainer[] _containers = DefaultContainerValue.ArrayInstance;

      public virtual string[] Name
      {
         get { return _name; }
         set { _name = value; }
      }

      [Parameter(ParameterSetName = "ById", Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public virtual string[] Id
      {
         get { return _id; }
         set { _id = value; }
      }

      public virtual SwitchParameter NoRecursion
      {
         get { return _noRecursion; }
         set { _noRecursion = value; }
      }

      public abstract VIServer[] Server { get; set; }

      protected abstract IEnumerable<Type> ValidLocationTypes { get; }

      /// <summary>
      /// Leaves out the locations of other types, each with an error; false (nothing to search) when
      /// none is left of those given.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (_containers == null)
         {
            return true;
         }
         var valid = _containers.Where(container => ValidLocationTypes.Any(type => type.IsInstanceOfType(container))).ToArray();
         foreach (var invalid in _containers.Except(valid))
         {
            CoreServiceFactory.CoreService.ErrorService.ProcessError(ViCore.Util10.ExceptionHelper.NewInvalidArgument(
               "Core_ContainerCmdletBase_TryValidateParameterListEx_InvalidLocation", invalid, invalid.Name,
               string.Join(", ", ValidLocationTypes.Select(type => type.Name))));
         }
         bool searchable = valid.Length > 0 || _containers.Length == 0;
         _containers = valid;
         return searchable;
      }

      protected override void EndProcessingErrorHandled()
      {
         _outputHelper.ReportErrorIfNotFound(_name);
         _outputHelper.ReportErrorIfNotFound(_id, typeof(VIObject).GetProperty(nameof(VIObject.Id)));
         base.EndProcessingErrorHandled();
      }
   }
}
