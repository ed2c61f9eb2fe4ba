/*
 * Turns a host's command tree, as its command manager describes it, into a tree of namespace
 * objects that PowerShell can browse. The whole tree is built when the root namespaces are built.
 * Each namespace keeps its dotted path and exposes its methods as method infos with their argument
 * and output types. Calls are passed to the EsxCli service together with that path, and the help
 * texts are built from the same description.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using EvteTo.VimAutomation.Sdk.Util10Ps.ObjectCustomization;
using EvteTo.VimAutomation.ViCore.Impl.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.EsxCli
{
   internal class EsxCliImpl : EsxCliInterop
   {
      public EsxCliImpl(List<EsxCliElement> childElements)
      {
         ChildElements = childElements;
      }

      public List<EsxCliElement> ChildElements { get; }
   }

   /// <summary>
   /// A namespace of the host's command tree as its command manager describes it; its help texts
   /// come from that description.
   /// </summary>
   internal class EsxCliElementImpl : EsxCliElementInterop
   {
      private readonly EsxCliServiceImpl _service;
      private readonly Vim.HostCommandManager _manager;
      private readonly Vim.CommandNamespaceInfo _info;
      private readonly string _path;

      public EsxCliElementImpl(EsxCliServiceImpl service, Vim.HostCommandManager manager, string parentPath, Vim.CommandNamespaceInfo info)
      {
         _service = service;
         _manager = manager;
         _info = info;
         // A top-level namespace has no parent path, so "network" stays "network", and its child
         // "ip" becomes "network.ip".
         _path = parentPath == null ? info.Name : parentPath + "." + info.Name;
         // Builds every child namespace, and through them the whole subtree, right away in the
         // constructor.
         ChildElements = info.Namespace.Select(child => (EsxCliElement)new EsxCliElementImpl(service, manager, _path, child)).ToList();
      }

      public string Name
      {
         get { return _info.Name; }
      }

      public List<EsxCliElement> ChildElements { get; }

      public bool IsManagedObjectInstance
      {
         // A namespace counts as an instance only when it has at least one method of its own.
         get { return _info.Method.Length > 0; }
      }

      public List<MethodInfo> Methods
      {
         get
         {
            // New method infos are built on each read; the output element is named "result", and
            // each argument keeps its type, name and optional flag.
            return _info.Method.Select(method => (MethodInfo)new NamedArgumentMethodInfo(method.Name, new SimpleElementInfo(method.Output, "result"),
               method.Param.Select(param => new SimpleElementInfo(param.Type, param.Name, param.Optional)).ToArray())).ToList();
         }
      }

      public object Invoke(string methodName, EsxCliNamedArgumentCollection arguments)
      {
         // The service is given this namespace's dotted path, so the method name alone is enough
         // to identify the command.
         return _service.Invoke(_manager, _path, methodName, arguments);
      }

      public object help()
      {
         // The first line is "path: help", followed by the Methods and Namespaces sections, each
         // only if it has entries.
         var text = new StringBuilder(_path + ": " + _info.Help + Environment.NewLine);
         AppendList(text, "Methods:", _info.Method.Select(method => method.Name + ": " + method.Help));
         AppendList(text, "Namespaces:", _info.Namespace.Select(child => child.Name + ": " + child.Help));
         return text.ToString();
      }

      public object help(string methodName)
      {
         // The name must match exactly, including case; an unknown name throws rather than
         // returning empty help.
         var method = _info.Method.FirstOrDefault(m => m.Name == methodName)
            ?? throw new ArgumentException(string.Format("The namespace {0} has no method '{1}'.", _path, methodName), nameof(methodName));
         var text = new StringBuilder(_path + "." + method.Name + ": " + method.Help + Environment.NewLine);
         AppendList(text, "Arguments:", method.Param.Select(param =>
            string.Format("{0} ({1}{2}): {3}", param.Name, param.Type, param.Optional ? ", optional" : "", param.Help)));
         // The output type is printed as it is described, after the argument list.
         return text.Append("Returns: " + method.Output + Environment.NewLine).ToString();
      }

      public override string ToString()
      {
         return _path;
      }

      private static void AppendList(StringBuilder text, string title, IEnumerable<string> lines)
      {
         // When there are no entries, the title is left out too, so an empty section prints
         // nothing.
         if (lines.Any())
         {
            text.Append(title + Environment.NewLine);
            foreach (var line in lines)
            {
               text.Append("   " + line + Environment.NewLine);
            }
         }
      }
   }
}
