/*
 * Singleton placeholders that mark an inventory parameter as not given. Each sealed class
 * implements one inventory interface, so its Instance fits a parameter of that type, and its
 * ArrayInstance, a one-element array holding that same Instance, fits an array parameter. Every
 * placeholder has a null Id, Uid and Name.
 */
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue
{
   /// <summary>
   /// "Not given": the value a ViParameter parameter starts with, one placeholder per parameter type,
   /// until the base settles it (ViCore's BaseCmdlet: the object of the context, or nothing).
   /// </summary>
   public abstract class DefaultMoValue : VIObject
   {
      public string Id => null;

      public string Uid => null;

      public string Name => null;
   }

   public sealed class DefaultContainerValue : DefaultMoValue, VIContainer
   {
      public static readonly DefaultContainerValue Instance = new DefaultContainerValue();
      /// <summary>
      /// The array holds one element rather than none, so an array parameter that holds the
      /// placeholder is not an empty value. ContainerCmdletBase starts its locations with the
      /// container one.
      /// </summary>
      public static readonly DefaultContainerValue[] ArrayInstance = { Instance };
   }

   public sealed class DefaultFolderValue : DefaultMoValue, Folder
   {
      public static readonly DefaultFolderValue Instance = new DefaultFolderValue();
      public static readonly DefaultFolderValue[] ArrayInstance = { Instance };
   }

   public sealed class DefaultDatastoreValue : DefaultMoValue, Datastore
   {
      public static readonly DefaultDatastoreValue Instance = new DefaultDatastoreValue();
      public static readonly DefaultDatastoreValue[] ArrayInstance = { Instance };
   }

   /// <summary>
   /// With VmHostContextParameter, the host of the context.
   /// </summary>
   public sealed class DefaultVmHostValue : DefaultMoValue, VMHost
   {
      public static readonly DefaultVmHostValue Instance = new DefaultVmHostValue();
      public static readonly DefaultVmHostValue[] ArrayInstance = { Instance };

      /// <summary>
      /// The zero value of VMHostState, since a placeholder host has no state.
      /// </summary>
      public VMHostState State => default;
   }

   public sealed class DefaultVAppValue : DefaultMoValue, VApp
   {
      /// <summary>
      /// This type has only a single Instance: unlike the others, it has no ArrayInstance.
      /// </summary>
      public static readonly DefaultVAppValue Instance = new DefaultVAppValue();
   }

   public sealed class DefaultVmValue : DefaultMoValue, VirtualMachine
   {
      public static readonly DefaultVmValue Instance = new DefaultVmValue();
      public static readonly DefaultVmValue[] ArrayInstance = { Instance };
   }
}
