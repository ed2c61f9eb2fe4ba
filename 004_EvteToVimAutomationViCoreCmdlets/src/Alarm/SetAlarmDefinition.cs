/*
 * Lets the user change the name, description, enabled state or action repeat interval of one or
 * more alarm definitions. Each optional setting is held in a nullable field, so a parameter the
 * user did not give stays null and reaches the alarm service as null. The overrides supply the
 * base cmdlet with the bound definitions, reject a call that sets nothing, and then do the work
 * per definition in DoWork. DoWork asks for confirmation with a summary from GetActionDescription,
 * calls the alarm service and writes the updated definition. A VimException for one definition is
 * reported without stopping the others.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Text;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Alarm;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.Alarm;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Alarm
{
   /// <summary>
   /// Modifies the settings of existing alarm definitions.
   /// </summary>
   [Cmdlet(VerbsCommon.Set, "AlarmDefinition", ConfirmImpact = ConfirmImpact.Medium, SupportsShouldProcess = true)]
   [OutputType(typeof(AlarmDefinition))]
   public class SetAlarmDefinition : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      private AlarmDefinition[] _alarmDefinition;
      /// <summary>
      /// Null means the parameter was not bound; the public property cannot show this, but the
      /// field keeps it.
      /// </summary>
      private int? _actionRepeatMinutes;
      private string _description;
      private bool? _enabled;
      private string _name;
      private EvteTo.VimAutomation.ViCore.Types.V1.VIServer[] _server;

      #region Parameters

      [ViParameter(Mandatory = true)]
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ObnArgumentTransformation(new Type[] { typeof(AlarmDefinition) })]
      [ValidateNotNullOrEmpty]
      public AlarmDefinition[] AlarmDefinition
      {
         get { return _alarmDefinition; }
         set { _alarmDefinition = value; }
      }

      [Parameter]
      public int ActionRepeatMinutes
      {
         // Reports -1 when unset, but DoWork passes the field, so the service gets null rather
         // than -1.
         get { return _actionRepeatMinutes.HasValue ? _actionRepeatMinutes.GetValueOrDefault() : -1; }
         set { _actionRepeatMinutes = value; }
      }

      [Parameter]
      public string Description
      {
         get { return _description; }
         set { _description = value; }
      }

      [Parameter]
      public bool Enabled
      {
         // Reports false when unset; the field stays null and is what the service receives.
         get { return _enabled.HasValue ? _enabled.GetValueOrDefault() : false; }
         set { _enabled = value; }
      }

      [Parameter]
      public string Name
      {
         get { return _name; }
         set { _name = value; }
      }

      [Parameter]
      [ObnArgumentTransformation(new Type[] { typeof(EvteTo.VimAutomation.ViCore.Types.V1.VIServer) }, Critical = true)]
      public EvteTo.VimAutomation.ViCore.Types.V1.VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      #endregion

      #region BaseCmdlet logic methods

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                           out string parameterName,
                                                           out bool isServerParameterObnOnly)
      {
         // The bound definitions are handed back as core interop objects under the parameter name
         // "AlarmDefinition".
         moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(_alarmDefinition);
         parameterName = "AlarmDefinition";
         isServerParameterObnOnly = false;
      }

      protected override Type[] AffectedObjectTypes
      {
         get { return new Type[] { typeof(AlarmDefinition) }; }
      }

      protected override void TryValidateParameterList_OnBeginProcessing()
      {
         // Only null counts as not given, so an empty Name or Description passes this check.
         if (!_actionRepeatMinutes.HasValue && _description == null && !_enabled.HasValue && _name == null)
         {
            throw new ParameterBindingException(Strings.Core_SetAlarmDefinition_TryValidateParameterList_OnBeginProcessing);
         }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // Every object in the list must be an AlarmDefinitionInterop, or the cast throws.
         List<AlarmDefinitionInterop> alarmDefinitions =
            moList.ConvertAll<AlarmDefinitionInterop>(coreInterop => (AlarmDefinitionInterop)coreInterop);

         foreach (AlarmDefinitionInterop definition in alarmDefinitions)
         {
            try
            {
               var alarmService = (AlarmService)ViCoreServiceFactory.ViCoreService.GetClientService(
                  client, typeof(AlarmService));
               string actionDescription = GetActionDescription(definition);

               if (ShouldProcess(definition.Name, actionDescription))
               {
                  // The nullable fields go through unchanged, so only the settings the user
                  // supplied are non-null.
                  AlarmDefinitionInterop result = alarmService.SetAlarmDefinition(definition,
                                                                                  _actionRepeatMinutes,
                                                                                  _description,
                                                                                  _enabled,
                                                                                  _name);
                  WriteObject(result);
               }
            }
            catch (VimException vimException)
            {
               // Only VimException is caught here; the loop then goes on with the next definition,
               // and other exception types end the call.
               _messageHelper.WriteNonTerminatingError(vimException);
            }
         }

         // Results have already been written by WriteObject, so no task objects are returned.
         return new List<TaskInterop>();
      }

      private string GetActionDescription(AlarmDefinitionInterop definition)
      {
         StringBuilder description = new StringBuilder();
         // Example: alarm 'A' with Name "B" and Enabled true gives "Modifying alarm 'A' with the
         // following parameters:Name = B, Enabled = True". There is no space after the colon.
         description.AppendFormat("Modifying alarm '{0}' with the following parameters:", definition.Name);

         // An empty Name is left out of the summary, though it is still sent to the service.
         if (!string.IsNullOrEmpty(_name))
         {
            description.AppendFormat("Name = {0}, ", _name);
         }

         if (_actionRepeatMinutes.HasValue)
         {
            description.AppendFormat("ActionRepeatMinutes = {0}, ", _actionRepeatMinutes);
         }

         if (!string.IsNullOrEmpty(_description))
         {
            description.AppendFormat("Description = {0}, ", _description);
         }

         if (_enabled.HasValue)
         {
            description.AppendFormat("Enabled = {0}, ", _enabled);
         }

         // Drops the trailing ", ". If every value is an empty string, only the header is left.
         if (description.ToString().EndsWith(", "))
         {
            description.Remove(description.Length - 2, 2);
         }
         return description.ToString();
      }

      #endregion
   }
}
