// Stands in for the platform's host command line as its web services reach it: each host has a command manager that
// describes the host's command tree (namespaces such as system.hostname, their methods, the methods' arguments and
// results, with help texts), read from the <commandTree> element of the host's <server> in the inventory, and runs its
// methods. A method's answer is computed from the host's own state; a method that changes the host changes it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class HostSystem
   {
      public ManagedObjectReference CommandManager { get; set; }
   }

   public partial class HostCommandManager : ViewBase
   {
      public HostCommandManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference Host { get; set; }

      // The top namespaces of the tree.
      public CommandNamespaceInfo[] Namespace { get; set; }

      // Runs the method of the namespace (its full name, "system.hostname") with the named arguments. A structure comes
      // back as its fields (KeyAnyValue[]), a list as an array.
      public object Execute(string namespaceName, string methodName, KeyAnyValue[] arguments)
      {
         return Client.LoggedIn().ExecuteCommand(MoRef, namespaceName, methodName, arguments);
      }
   }

   public partial class CommandNamespaceInfo : DynamicData
   {
      public string Name { get; set; }
      public string Help { get; set; }
      public CommandMethodInfo[] Method { get; set; }
      public CommandNamespaceInfo[] Namespace { get; set; }
   }

   // Output and a parameter's Type name a type: string, boolean, long, structure, or one of these followed by [] for a
   // list.
   public partial class CommandMethodInfo : DynamicData
   {
      public string Name { get; set; }
      public string Help { get; set; }
      public string Output { get; set; }
      public CommandParamInfo[] Param { get; set; }
   }

   public partial class CommandParamInfo : DynamicData
   {
      public string Name { get; set; }
      public string Help { get; set; }
      public string Type { get; set; }
      public bool Optional { get; set; }
   }

   public partial class StandInServer
   {
      // What each method of the tree does on a host, by its full name.
      private static readonly Dictionary<string, Func<StandInServer, HostSystem, IDictionary<string, object>, object>> Commands =
         new Dictionary<string, Func<StandInServer, HostSystem, IDictionary<string, object>, object>>
         {
            ["system.hostname.get"] = (server, host, args) => Fields(
               ("HostName", HostPart(host.Name)),
               ("DomainName", DomainPart(host.Name)),
               ("FullyQualifiedDomainName", host.Name)),
            ["system.hostname.set"] = (server, host, args) =>
            {
               host.Name = args.TryGetValue("fqdn", out var fqdn)
                  ? (string)fqdn
                  : Join(args.TryGetValue("host", out var part) ? (string)part : HostPart(host.Name),
                     args.TryGetValue("domain", out var domain) ? (string)domain : DomainPart(host.Name));
               return true;
            },
            ["system.maintenanceMode.get"] = (server, host, args) => host.Runtime.InMaintenanceMode ? "Enabled" : "Disabled",
            ["system.maintenanceMode.set"] = (server, host, args) =>
            {
               host.Runtime.InMaintenanceMode = (bool)args["enable"];
               return true;
            },
            ["network.nic.list"] = (server, host, args) => ((HostNetworkSystem)server.Lookup(host.ConfigManager.NetworkSystem)).NetworkInfo.Pnic
               .Select(nic => Fields(("Name", nic.Device), ("MACAddress", nic.Mac))).ToArray(),
            ["system.service.list"] = (server, host, args) => ((HostServiceSystem)server.Lookup(host.ConfigManager.ServiceSystem)).ServiceInfo.Service
               .Select(service => Fields(("Key", service.Key), ("Label", service.Label), ("Running", service.Running), ("Required", service.Required))).ToArray(),
            ["system.version.get"] = (server, host, args) => Fields(
               ("Product", host.Summary.Config.Product.Name),
               ("Version", host.Summary.Config.Product.Version),
               ("Build", host.Summary.Config.Product.Build)),
         };

      // Every host of the server gets a command manager over the server's tree.
      private void AddCommandManagers(XElement server)
      {
         var tree = Namespaces(server.Element("commandTree"));
         foreach (var host in objects.Values.OfType<HostSystem>().ToList())
         {
            var manager = new HostCommandManager(null, Ref("HostCommandManager", "commands-" + host.MoRef.Value)) { Host = host.MoRef, Namespace = tree };
            host.CommandManager = manager.MoRef;
            Add(manager);
         }
      }

      // The arguments are checked against the method's parameters and converted to their types.
      internal object ExecuteCommand(ManagedObjectReference managerRef, string namespaceName, string methodName, KeyAnyValue[] arguments)
      {
         lock (this)
         {
            var manager = (HostCommandManager)Lookup(managerRef);
            CommandNamespaceInfo found = null;
            var level = manager.Namespace;
            foreach (var name in namespaceName.Split('.'))
            {
               found = level.FirstOrDefault(n => n.Name == name);
               level = found?.Namespace ?? new CommandNamespaceInfo[0];
            }
            var method = found?.Method.FirstOrDefault(m => m.Name == methodName);
            if (method == null || !Commands.TryGetValue(namespaceName + "." + methodName, out var command))
            {
               throw new VimFaultException("NotFound", $"The command {namespaceName}.{methodName} does not exist.");
            }
            var given = (arguments ?? new KeyAnyValue[0]).ToDictionary(a => a.Key, a => a.Value);
            var unknown = given.Keys.FirstOrDefault(key => method.Param.All(p => p.Name != key));
            if (unknown != null)
            {
               throw new VimFaultException("InvalidArgument", $"The command {namespaceName}.{methodName} has no argument '{unknown}'.");
            }
            var missing = method.Param.FirstOrDefault(p => !p.Optional && !given.ContainsKey(p.Name));
            if (missing != null)
            {
               throw new VimFaultException("InvalidArgument", $"The command {namespaceName}.{methodName} needs the argument '{missing.Name}'.");
            }
            var args = method.Param.Where(p => given.ContainsKey(p.Name)).ToDictionary(p => p.Name, p => Convert.ChangeType(given[p.Name],
               p.Type == "boolean" ? typeof(bool) : p.Type == "long" ? typeof(long) : typeof(string), System.Globalization.CultureInfo.InvariantCulture));
            var host = (HostSystem)Lookup(manager.Host);
            return DynamicData.Copy(command(this, host, args));
         }
      }

      private static CommandNamespaceInfo[] Namespaces(XElement parent) =>
         (parent?.Elements("namespace") ?? Enumerable.Empty<XElement>()).Select(n => new CommandNamespaceInfo
         {
            Name = Text(n, "name"),
            Help = Text(n, "help"),
            Namespace = Namespaces(n),
            Method = n.Elements("method").Select(m => new CommandMethodInfo
            {
               Name = Text(m, "name"),
               Help = Text(m, "help"),
               Output = Text(m, "output"),
               Param = m.Elements("param").Select(p => new CommandParamInfo
               {
                  Name = Text(p, "name"),
                  Help = Text(p, "help"),
                  Type = Text(p, "type"),
                  Optional = Text(p, "optional") == "true",
               }).ToArray(),
            }).ToArray(),
         }).ToArray();

      private static KeyAnyValue[] Fields(params (string Key, object Value)[] fields) =>
         fields.Select(field => new KeyAnyValue { Key = field.Key, Value = field.Value }).ToArray();

      private static string HostPart(string name) => name.Split('.')[0];

      private static string DomainPart(string name) => name.Contains(".") ? name.Substring(name.IndexOf('.') + 1) : "";

      private static string Join(string hostPart, string domain) => domain == "" ? hostPart : hostPart + "." + domain;
   }
}
