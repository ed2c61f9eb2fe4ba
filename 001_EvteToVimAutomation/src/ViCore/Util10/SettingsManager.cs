/*
 * Resolves each setting by looking in the scopes from narrowest to widest. For Session scope, Get
 * returns the live per-session object. For User and AllUsers it builds a new object from that
 * scope's settings.xml on every call. Save writes such an object back and does nothing for
 * Session, because edits to the returned object already apply.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// The module's settings: Session scope in memory for each PowerShell session, User and AllUsers
   /// scope in a file each. A value set at a narrower scope wins.
   /// </summary>
   public static class SettingsManager
   {
      private static readonly SessionScoped<ModuleConfiguration> SessionSettings = new SessionScoped<ModuleConfiguration>();

      public static BadCertificateAction InvalidCertificateAction
      {
         get
         {
            // Unset means not chosen, so the first scope with any other value wins, and when every
            // scope is Unset, FirstOrDefault gives the enum's zero value.
            return new[] { ConfigurationScope.Session, ConfigurationScope.User, ConfigurationScope.AllUsers }
               .Select(scope => Get(scope).InvalidCertificateAction)
               .FirstOrDefault(action => action != BadCertificateAction.Unset);
         }
      }

      public static DefaultVIServerMode DefaultVIServerMode
      {
         // Null means not set at that scope; with Session unset and User set, the User value is
         // used.
         get { return Get(ConfigurationScope.Session).DefaultVIServerMode ?? Get(ConfigurationScope.User).DefaultVIServerMode ?? Get(ConfigurationScope.AllUsers).DefaultVIServerMode ?? DefaultVIServerMode.Multiple; }
      }

      /// <summary>
      /// The DisplayDeprecationWarnings setting; on unless it is set off.
      /// </summary>
      public static bool DisplayObsoleteWarnings
      {
         get { return Get(ConfigurationScope.Session).DisplayDeprecationWarnings ?? Get(ConfigurationScope.User).DisplayDeprecationWarnings ?? Get(ConfigurationScope.AllUsers).DisplayDeprecationWarnings ?? true; }
      }

      /// <summary>
      /// The folder of a scope's files, for the trusted certificates too.
      /// </summary>
      internal static string Folder(ConfigurationScope scope)
      {
         // Only User maps to the per-user application data folder, and any other scope maps to the
         // common one. DoNotVerify returns the path even when the folder does not exist.
         var root = scope == ConfigurationScope.User ? Environment.SpecialFolder.ApplicationData : Environment.SpecialFolder.CommonApplicationData;
         return Path.Combine(Environment.GetFolderPath(root, Environment.SpecialFolderOption.DoNotVerify), "EvteTo", "VimAutomation");
      }

      public static ModuleConfiguration Get(ConfigurationScope scope)
      {
         if (scope == ConfigurationScope.Session)
         {
            var session = SessionSettings.Value;
            // Scope is set on every call so Save can recognise this object and skip writing it.
            session.Scope = ConfigurationScope.Session;
            return session;
         }

         var settings = new ModuleConfiguration { Scope = scope };
         string path = Path.Combine(Folder(scope), "settings.xml");
         if (File.Exists(path))
         {
            foreach (var element in XDocument.Load(path).Root.Elements())
            {
               var property = typeof(ModuleConfiguration).GetProperty(element.Name.LocalName);
               var type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
               // Each child element names a property. Enums are parsed from their names and other
               // values are converted from text, with a nullable property using its underlying
               // type.
               property.SetValue(settings, type.IsEnum ? Enum.Parse(type, element.Value) : Convert.ChangeType(element.Value, type));
            }
         }
         return settings;
      }

      public static void Save(ModuleConfiguration settings)
      {
         // Session settings are the object Get returned, so they are stored already.
         if (settings.Scope == ConfigurationScope.Session)
         {
            return;
         }

         // Scope is left out because the file's location already fixes it, and null properties are
         // left out so they load as unset.
         var root = new XElement("settings", typeof(ModuleConfiguration).GetProperties()
            .Where(p => p.Name != nameof(ModuleConfiguration.Scope) && p.GetValue(settings) != null)
            .Select(p => new XElement(p.Name, p.GetValue(settings))));
         Directory.CreateDirectory(Folder(settings.Scope));
         root.Save(Path.Combine(Folder(settings.Scope), "settings.xml"));
      }
   }
}
