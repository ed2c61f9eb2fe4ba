using System;
using System.Collections;
using System.Collections.Generic;
using System.Management.Automation;
using System.Text;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
using VCErrorHandling = EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using VcExceptionUtil = EvteTo.VimAutomation.ViCore.Util10.ExceptionHelper;
using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using VimException = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.VimException;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Tagging
{
   /// <summary>
   /// Set-Tag
   /// </summary>
   [Cmdlet(VerbsCommon.Set, "Tag", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Medium)]
#if !VSPHERE_5_0
   [OutputType(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag))]
#endif     
   public class SetTag : TaggingBaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// To be used like:
      /// Set-Tag -Tag tag1, tag2 -Name newName
      /// where tag1 and tag2 are existing Tag objects
      /// </summary>
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
      [ViParameterAttribute(Mandatory = true)]
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag))]
      public EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag[] Tag { get; set; }

      /// <summary>
      /// To be used like:
      /// Set-Tag -Name newName -Tag oldName
      /// </summary>
      [Parameter]
      [ValidateNotNullOrEmpty]
      public string Name { get; set; }

      /// <summary>
      /// To be used like:
      /// Set-Tag -Description newDescription -Tag tag1
      /// </summary>
      [Parameter]
      public string Description { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region Public overrides

      /// <summary>
      /// Gets from pipeline any objects that are required but cannot be obtained
      /// using Get-View.
      /// </summary>
      /// <param name="moList">The objects from the pipeline.</param>
      /// <param name="parameterName">The name of the parameter that accepts pipeline input.</param>
      /// <param name="isServerParameterObnOnly">Whether the parameter returns also Server objects.</param>
      protected override void GetMoListFromCmdletParameter(
         out IList<VIObjectCoreInterop> moList,
         out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(Tag);
         parameterName = nameof(Tag);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public SetTag()
      {
         _opName = Strings.ViCore_SetTag_OperationName;
      }

      #endregion

      #region Private helper methods

      /// <summary>
      /// Makes a string representation of the set tag operation
      /// which is to be used as a ShouldProcess message.
      /// </summary>
      /// <param name="tag">The tag being set.</param>
      /// <param name="name">The new name of the tag, if set.</param>
      /// <param name="description">The new description of the tag, if set.</param>
      /// <returns>The string with all the info.</returns>
      private static string FormatShouldProcessMessage(
         TagInterop tag,
         string name,
         string description)
      {
         var message = new StringBuilder(
            string.Format(Strings.ViCore_SetTag_DoWork_ActionMessage, tag));

         if (!string.IsNullOrEmpty(name))
            message.AppendFormat("\n\tNew Name: {0}", name);

         if (!string.IsNullOrEmpty(description))
            message.AppendFormat("\n\tNew Description: {0}", description);

         return message.ToString();
      }

      #endregion

      #region Overriden methods

      /// <summary>
      /// Gets called once for each cmdlet invocation right after any parameters are bound.
      /// </summary>
      protected override void TryValidateParameterList_OnBeginProcessing()
      {
         if (Name == null && Description == null)
         {
            // -Name, -Description are specified to <empty> or not specified
            throw ExceptionHelper.MakeDistributedTerminatingError(
               VcExceptionUtil.NewInvalidArgument(
                  "ViCore_SetTag_TryValidateParameterList_OnBeginProcessing_MissingArgument",
                  null,
                  new[] { "Name, Description" }));
         }
      }

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_SetTag_DoWork_Caption;
         string confirmMessage = null;

         foreach (TagInterop tagCurrent in moList)
         {
            confirmMessage = FormatShouldProcessMessage(tagCurrent, Name, Description);
            // Perform operation?
            if (ShouldProcess(confirmMessage, confirmMessage, activity))
            {
               try
               {
                  WriteObject(
                     tagCurrent.Client.InventoryService.TaggingService
                        .SetTag(tagCurrent, Name, Description));
               }
               catch (VimException vimException)
               {
                  CoreServiceFactory.CoreService.ErrorService
                     .ProcessError(vimException);
               }
            }
         }

         return null;
      }

      #endregion
   }

   /// <summary>
   /// Set-TagCategory
   /// </summary>
   [Cmdlet(VerbsCommon.Set, "TagCategory", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Medium)]
#if !VSPHERE_5_0
   [OutputType(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory))]
#endif     
   public class SetTagCategory : TaggingBaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// To be used like:
      /// Set-TagCategory -Category cat1, cat2 -Description newDescription
      /// </summary>
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
      [ViParameterAttribute(Mandatory = true)]
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory))]
      public EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory[] Category { get; set; }

      /// <summary>
      /// To be used like:
      /// Set-TagCategory -Cat1 -Name newName
      /// </summary>
      [Parameter]
      [ValidateNotNullOrEmpty]
      public string Name { get; set; }

      /// <summary>
      /// To be used like:
      /// Set-TagCategory -Cat1 -Description newDescription
      /// Set-TagCategory -Cat1 -Description ""
      /// </summary>
      private string _description;
      private bool _descriptionSpecified;  // default value is false
      [Parameter]
      public string Description
      {
         get
         {
            return _description;
         }
         set
         {
            _description = value;
            _descriptionSpecified = true;
         }
      }

      /// <summary>
      /// To be used like:
      /// Set-TagCategory -Cat1 -Cardinality multiple
      /// </summary>
      [ValidateNotNull]
      [Parameter]
      public Cardinality? Cardinality { get; set; }

      /// <summary>
      /// To be used like:
      /// Set-TagCategory -Cat1 -AddEntityType folder
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter]
      public string[] AddEntityType { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region Public overrides

      /// <summary>
      /// Gets from pipeline any objects that are required but cannot be obtained
      /// using Get-View.
      /// </summary>
      /// <param name="moList">The objects from the pipeline.</param>
      /// <param name="parameterName">The name of the parameter that accepts pipeline input.</param>
      /// <param name="isServerParameterObnOnly">Whether the parameter returns also Server objects.</param>
      protected override void GetMoListFromCmdletParameter(
         out IList<VIObjectCoreInterop> moList,
         out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(Category);
         parameterName = nameof(Category);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public SetTagCategory()
      {
         _opName = Strings.ViCore_SetTagCategory_OperationName;
      }

      #endregion

      #region Private helper methods

      /// <summary>
      /// Makes a string representation of the set tag operation
      /// which is to be used as a ShouldProcess message.
      /// </summary>
      /// <param name="category">The category being set.</param>
      /// <param name="name">The new name of the category, if set.</param>
      /// <param name="description">The new description of the category, if set.</param>
      /// <param name="cardinality">The new cardinality of the category, if set.</param>
      /// <param name="addEntityType">The new entity types of the category if set.</param>
      /// <returns>The string with all the info.</returns>
      private static string FormatShouldProcessMessage(
         TagCategoryInterop category,
         string name,
         string description,
         Cardinality? cardinality,
         string[] addEntityType)
      {
         var message = new StringBuilder(
            string.Format(Strings.ViCore_SetTagCategory_DoWork_ActionMessage, category.Name));

         if (!string.IsNullOrEmpty(name))
            message.AppendFormat("\n\tNew Name: {0}", name);

         if (description != null)
            message.AppendFormat("\n\tNew Description: {0}", description);

         if (cardinality.HasValue)
            message.AppendFormat("\n\tNew Cardinality: {0}", cardinality.Value.ToString());

         if (!CommonUtil.IsEmpty(addEntityType))
            message.AppendFormat("\n\tAdd entity types: {0}", string.Join(", ", addEntityType));

         return message.ToString();
      }
      #endregion

      #region Overriden methods

      /// <summary>
      /// Gets called once for each cmdlet invocation right after any parameters are bound.
      /// </summary>
      protected override void TryValidateParameterList_OnBeginProcessing()
      {
         if (Name == null && !_descriptionSpecified &&
             !Cardinality.HasValue && CommonUtil.IsEmpty(AddEntityType))
         {
            // -Name, -Description, -Cardinality and -AddEntityType are all specified to <empty> or not specified
            throw ExceptionHelper.MakeDistributedTerminatingError(
               VcExceptionUtil.NewInvalidArgument(
                  "ViCore_SetTagCategory_TryValidateParameterList_OnBeginProcessing_MissingArgument",
                  null,
                  new[] { "Name, Description, Cardinality, AddEntityType" }));
         }

         if (Cardinality.HasValue && Cardinality.Value == EvteTo.VimAutomation.ViCore.Types.V1.Cardinality.Undefined)
         {
            throw ExceptionHelper.MakeDistributedTerminatingError(
               VcExceptionUtil.NewInvalidArgument(
                  "ViCore_SetTagCategory_TryValidateParameterList_OnBeginProcessing_InvalidCardinality",
                  nameof(Cardinality),
                  new string[0]));
         }
      }

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_SetTagCategory_DoWork_Caption;
         // make sure that the provided parameter
         // <empty> is sent appropriately to the server
         string description = _descriptionSpecified && _description == null
            ? string.Empty
            : _description;

         string confirmMessage = null;

         foreach (TagCategoryInterop categoryCurrent in moList)
         {
            confirmMessage = FormatShouldProcessMessage(
               categoryCurrent, Name, description, Cardinality, AddEntityType);
            // Perform operation?
            if (ShouldProcess(confirmMessage, confirmMessage, activity))
            {
               try
               {
                  WriteObject(
                     categoryCurrent.Client.InventoryService.TaggingService
                        .SetCategory(
                           categoryCurrent,
                           Name,
                           description,
                           Cardinality,
                           AddEntityType));
               }
               catch (VCErrorHandling.InvalidArgument e)
               {
                  // Make error terminating
                  throw ExceptionHelper.MakeDistributedTerminatingError(e);
               }
               catch (VimException vimException)
               {
                  CoreServiceFactory.CoreService.ErrorService
                     .ProcessError(vimException);
               }
            }
         }

         return null;
      }

      #endregion
   }

   /// <summary>
   /// Remove-TagCategory
   /// </summary>
   [Cmdlet(VerbsCommon.Remove, "TagCategory", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.High)]
#if !VSPHERE_5_0
   [OutputType(typeof(void))]
#endif     
   public class RemoveTagCategory : TaggingBaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// To be used like:
      /// Remove-TagCategory -Category category1, category2
      /// where category1 and category2 are existing TagCategory objects
      /// </summary>
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
      [ViParameterAttribute(Mandatory = true)]
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory))]
      public EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory[] Category { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region Public overrides

      /// <summary>
      /// Gets from pipeline any objects that are required but cannot be obtained
      /// using Get-View.
      /// </summary>
      /// <param name="moList">The objects from the pipeline.</param>
      /// <param name="parameterName">The name of the parameter that accepts pipeline input.</param>
      /// <param name="isServerParameterObnOnly">Whether the parameter returns also Server objects.</param>
      protected override void GetMoListFromCmdletParameter(
         out IList<VIObjectCoreInterop> moList,
         out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(Category);
         parameterName = nameof(Category);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public RemoveTagCategory()
      {
         _opName = Strings.ViCore_RemoveTagCategory_OperationName;
      }

      #endregion

      #region Overriden methods

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_RemoveTagCategory_DoWork_Caption;
         string confirmMessage = null;

         foreach (TagCategoryInterop categoryCurrent in moList)
         {
            confirmMessage = string.Format(Strings.ViCore_RemoveTagCategory_DoWork_ActionMessage, categoryCurrent.Name);
            // Perform operation?
            if (ShouldProcess(confirmMessage, confirmMessage, activity))
            {
               try
               {
                  categoryCurrent.Client.InventoryService.TaggingService
                     .RemoveTagCategory(categoryCurrent);
               }
               catch (VimException vimException)
               {
                  CoreServiceFactory.CoreService.ErrorService
                     .ProcessError(vimException);
               }
            }
         }

         return null;
      }

      #endregion
   }

   /// <summary>
   /// Remove-Tag
   /// </summary>
   [Cmdlet(VerbsCommon.Remove, "Tag", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.High)]
#if !VSPHERE_5_0
   [OutputType(typeof(void))]
#endif     
   public class RemoveTag : TaggingBaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// To be used like:
      /// Remove-Tag -Tag tag1, tag2
      /// where tag1 and tag2 are existing Tag objects
      /// </summary>
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
      [ViParameterAttribute(Mandatory = true)]
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag))]
      public EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag[] Tag { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region Public overrides

      /// <summary>
      /// Gets from pipeline any objects that are required but cannot be obtained
      /// using Get-View.
      /// </summary>
      /// <param name="moList">The objects from the pipeline.</param>
      /// <param name="parameterName">The name of the parameter that accepts pipeline input.</param>
      /// <param name="isServerParameterObnOnly">Whether the parameter returns also Server objects.</param>
      protected override void GetMoListFromCmdletParameter(
         out IList<VIObjectCoreInterop> moList,
         out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(Tag);
         parameterName = nameof(Tag);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public RemoveTag()
      {
         _opName = Strings.ViCore_RemoveTag_OperationName;
      }

      #endregion

      #region Overriden methods

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_RemoveTag_DoWork_Caption;
         string confirmMessage = null;

         foreach (TagInterop tagCurrent in moList)
         {
            confirmMessage = string.Format(Strings.ViCore_RemoveTag_DoWork_ActionMessage, tagCurrent.Name,
               tagCurrent.Category);
            // Perform operation?
            if (ShouldProcess(confirmMessage, confirmMessage, activity))
            {
               try
               {
                  tagCurrent.Client.InventoryService.TaggingService
                     .RemoveTag(tagCurrent);
               }
               catch (VimException vimException)
               {
                  CoreServiceFactory.CoreService.ErrorService
                     .ProcessError(vimException);
               }
            }
         }

         return null;
      }

      #endregion
   }

   /// <summary>
   /// New-Tag
   /// </summary>
   [Cmdlet(VerbsCommon.New, "Tag", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Low)]
#if !VSPHERE_5_0
   [OutputType(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.Tag))]
#endif     
   public class NewTag : TaggingBaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// To be used like:
      /// New-Tag -Name tag1 -Category category1
      /// tag1 is new Tag object
      /// category1 is an existing TagCategory object
      /// </summary>
      [Parameter(Position = 0, Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public string Name { get; set; }

      /// <summary>
      /// To be used like:
      /// New-Tag -Name tag1 -Category category1
      /// tag1 is new Tag object
      /// category1 is an existing TagCategory object
      /// New-Tag -Category category1 -Name tag1
      /// </summary>
      [Parameter(Position = 1, Mandatory = true, ValueFromPipeline = true)]
      [ViParameterAttribute(Mandatory = true)]
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory))]
      public EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory Category { get; set; }

      /// <summary>
      /// To be used like:
      /// New-Tag -Name tag1 -Category category1 -Description "description text"
      /// </summary>
      [Parameter]
      public string Description { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region Public overrides

      /// <summary>
      /// Gets from pipeline any objects that are required but cannot be obtained
      /// using Get-View.
      /// </summary>
      /// <param name="moList">The objects from the pipeline.</param>
      /// <param name="parameterName">The name of the parameter that accepts pipeline input.</param>
      /// <param name="isServerParameterObnOnly">Whether the parameter returns also Server objects.</param>
      protected override void GetMoListFromCmdletParameter(
         out IList<VIObjectCoreInterop> moList,
         out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = new List<VIObjectCoreInterop>();

         moList.Add(MoHelper.ConvertToVersion<VIObjectCoreInterop>(Category));
         parameterName = nameof(Category);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public NewTag()
      {
         _opName = Strings.ViCore_NewTag_OperationName;
      }

      #endregion

      #region Overriden methods

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_NewTagCategory_DoWork_Caption;
         string confirmMessage = string.Format(Strings.ViCore_NewTag_DoWork_ActionMessage, Name, Category.Name);
         // Perform operation?
         if (ShouldProcess(confirmMessage, confirmMessage, activity))
         {
            WriteObject(
               client.InventoryService.TaggingService
                   .NewTag((TagCategoryInterop)moList[0], Name, Description)
            );
         }

         return null;
      }

      #endregion

   }

   /// <summary>
   /// New-TagCategory
   /// </summary>
   [Cmdlet(VerbsCommon.New, "TagCategory", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Low)]
#if !VSPHERE_5_0
   [OutputType(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Tagging.TagCategory))]
#endif     
   public class NewTagCategory : TaggingBaseCmdlet
   {
      #region Private members

      private Cardinality _cardinality;

      #endregion
      #region Parameters

      /// <summary>
      /// To be used like:
      /// New-TagCategory -Name cat1 -Cardinality multiple -EntityType vm, folder
      /// </summary>
      [Parameter(Position = 0, Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public string Name { get; set; }

      /// <summary>
      /// To be used like:
      /// New-TagCategory -Name cat1 -Cardinality multiple -EntityType vm, folder -Description "some description"
      /// </summary>
      [Parameter]
      public string Description { get; set; }

      /// <summary>
      /// To be used like:
      /// New-TagCategory -Name cat1 -Cardinality Multiple -EntityType vm, folder
      /// </summary>
      [Parameter]
      public Cardinality Cardinality
      {
         get
         {
            return _cardinality;
         }
         set
         {
            _cardinality = value;
         }
      }

      /// <summary>
      /// To be used like:
      /// New-TagCategory -Name cat1 -Cardinality Multiple -EntityType vm, folder
      /// </summary>
      [Parameter]
      public string[] EntityType { get; set; }

      /// <summary>
      /// The servers the cmdlet will change tags from.
      /// </summary>
      [Parameter(ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }


      #endregion

      #region Public overrides

      /// <summary>
      /// Returns the MO types on which the cmdlet would do changes.
      /// Returns null if there are multiple types of affected objects.
      /// </summary>
      protected override Type[] AffectedObjectTypes => null;

      /// <summary>
      /// Constructor.
      /// </summary>
      public NewTagCategory()
      {
         _opName = Strings.ViCore_NewTagCategory_OperationName;
      }

      /// <summary>
      /// Gets called for each record processed by the cmdlet.
      /// </summary>
      /// <returns>True if should process this object, false otherwise.</returns>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         ValidateConnectionList();

         return base.TryValidateParameterListEx_OnProcessRecord();
      }

      #endregion

      #region Overriden methods

      /// <summary>
      /// Does the actual work after all the parameter validations of the cmdlet have been done.
      /// </summary>
      /// <param name="client">The IViServerInterop client to be used for the operation.</param>
      /// <param name="moList">The objects for which to do the operation.</param>
      /// <returns>A list of tasks that are currently processing the operation.</returns>
      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         string activity = Strings.ViCore_NewTagCategory_DoWork_Caption;
         string confirmMessage = string.Format(Strings.ViCore_NewTagCategory_DoWork_ActionMessage, Name, client.ConnectivityService.ServerAddress);
         // Perform operation?
         if (ShouldProcess(confirmMessage, confirmMessage, activity))
         {
            try
            {
               WriteObject(
                  client.InventoryService.TaggingService
                        .NewCategory(
                           Name,
                           Description,
                           Cardinality,
                           EntityType)
               );
            }
            catch (VCErrorHandling.InvalidArgument e)
            {
               // Make error terminating
               throw ExceptionHelper.MakeDistributedTerminatingError(e);
            }
         }

         return null;
      }
      #endregion

   }
}
