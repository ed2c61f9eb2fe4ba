/*
 * Base for the test classes: per test instance it makes a temporary settings folder holding a copy
 * of the inventory file and points environment variables at them. It also opens runspaces that
 * import the module and runs scripts while collecting their output and streams. xUnit creates a
 * class instance for each test, so the constructor and Dispose bracket every test. Every runspace
 * gets the same AnsweringHost, whose UI counts choice prompts and answers them by hot key.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Host;
using System.Management.Automation.Runspaces;
using System.Reflection;
using System.Security;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Each test gets its own settings folder (the User scope) and opens PowerShell sessions that
   /// import the built module; the stand-in servers come from its own copy of test-inventory.xml, so
   /// what one test changes on them stays its own.
   /// </summary>
   public abstract class TestSession : IDisposable
   {
      protected const string Connect = "Connect-VIServer 127.0.0.1 -User tester -Password 'Test#Pass1'";
      protected const string ConnectLocalhost = "Connect-VIServer localhost -User tester -Password 'Test#Pass1'";

      /// <summary>
      /// One host per test, shared by all that test's sessions, so Answer and Prompts span them.
      /// </summary>
      protected readonly AnsweringHost Host = new AnsweringHost();

      /// <summary>
      /// Field initialisers run before the constructor body, so the folder exists when the
      /// inventory is copied into it.
      /// </summary>
      private readonly string _settings = Directory.CreateTempSubdirectory("module-test").FullName;

      protected TestSession()
      {
         string inventory = Path.Combine(_settings, "test-inventory.xml");
         File.Copy(Path.Combine(AppContext.BaseDirectory, "test-inventory.xml"), inventory);
         // Set before any session opens, so sessions opened later in the test use this copy and
         // folder.
         Environment.SetEnvironmentVariable("EVTETO_VIM_INVENTORY", inventory);
         Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _settings);
      }

      public void Dispose()
      {
         // Recursive delete removes the inventory copy and any settings written during the test.
         Directory.Delete(_settings, true);
      }

      /// <summary>
      /// A new session with the module and $SetConfig, the name of the
      /// configuration cmdlet.
      /// </summary>
      protected Runspace NewSession()
      {
         var state = InitialSessionState.CreateDefault2();
         // The module is imported from the path of the assembly that holds the cmdlets.
         state.ImportPSModule(typeof(ConnectVIServer).Assembly.Location);
         // The name is built from the Cmdlet attribute as Verb-Noun and stored in $SetConfig, so
         // scripts call it with & without spelling it out.
         var config = typeof(SetVIToolkitConfiguration).GetCustomAttribute<CmdletAttribute>();
         state.Variables.Add(new SessionStateVariableEntry("SetConfig", config.VerbName + "-" + config.NounName, null));
         var runspace = RunspaceFactory.CreateRunspace(Host, state);
         runspace.Open();
         return runspace;
      }

      protected static Result Run(Runspace session, string script)
      {
         // A new PowerShell object each call on the same runspace, so variables and connections
         // persist between Run calls on one session.
         var shell = PowerShell.Create();
         shell.Runspace = session;
         shell.AddScript(script);
         // Output is returned in emission order, and records written to the error and warning
         // streams are kept in Streams for the assertions.
         return new Result { Output = shell.Invoke(), Streams = shell.Streams };
      }

      protected class Result
      {
         public Collection<PSObject> Output;
         public PSDataStreams Streams;

         /// <summary>
         /// A FullyQualifiedErrorId such as "Id,Some.Command" becomes "Id".
         /// </summary>
         public string[] ErrorIds => Streams.Error.Select(e => e.FullyQualifiedErrorId.Split(',')[0]).ToArray();

         public string[] Warnings => Streams.Warning.Select(w => w.Message).ToArray();
      }
   }

   /// <summary>
   /// A host whose user answers every choice prompt with the hot key Answer, as at the console.
   /// </summary>
   public class AnsweringHost : PSHost
   {
      private readonly AnsweringUI _ui = new AnsweringUI();

      /// <summary>
      /// Forwarded to the UI, which reads it at each prompt.
      /// </summary>
      public char Answer { get => _ui.Answer; set => _ui.Answer = value; }

      /// <summary>
      /// Grows with every choice prompt on any session of this host.
      /// </summary>
      public int Prompts => _ui.Prompts;

      public override string Name => "TestHost";
      public override Version Version => new Version(1, 0);
      public override Guid InstanceId { get; } = Guid.NewGuid();
      public override PSHostUserInterface UI => _ui;
      public override CultureInfo CurrentCulture => CultureInfo.InvariantCulture;
      public override CultureInfo CurrentUICulture => CultureInfo.InvariantCulture;
      public override void SetShouldExit(int exitCode) { }
      public override void EnterNestedPrompt() { }
      public override void ExitNestedPrompt() { }
      public override void NotifyBeginApplication() { }
      public override void NotifyEndApplication() { }

      private class AnsweringUI : PSHostUserInterface
      {
         public char Answer;
         public int Prompts;

         public override int PromptForChoice(string caption, string message, Collection<ChoiceDescription> choices, int defaultChoice)
         {
            Prompts++;
            // Finds the one choice whose label holds "&" plus Answer, ignoring case; with "&Yes"
            // and "&No" and Answer 'N' the result is 1. Single throws if no label or several
            // labels match.
            return choices.IndexOf(choices.Single(c => c.Label.Contains("&" + Answer, StringComparison.OrdinalIgnoreCase)));
         }

         public override PSHostRawUserInterface RawUI => null;
         /// <summary>
         /// Prompts other than choices throw, so an unexpected request for input fails the command
         /// instead of waiting.
         /// </summary>
         public override Dictionary<string, PSObject> Prompt(string caption, string message, Collection<FieldDescription> descriptions) => throw new NotSupportedException();
         public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName) => throw new NotSupportedException();
         public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName, PSCredentialTypes allowedCredentialTypes, PSCredentialUIOptions options) => throw new NotSupportedException();
         public override string ReadLine() => throw new NotSupportedException();
         public override SecureString ReadLineAsSecureString() => throw new NotSupportedException();
         /// <summary>
         /// Host output is discarded; tests read the returned streams instead.
         /// </summary>
         public override void Write(string value) { }
         public override void Write(ConsoleColor foregroundColor, ConsoleColor backgroundColor, string value) { }
         public override void WriteLine(string value) { }
         public override void WriteErrorLine(string value) { }
         public override void WriteDebugLine(string message) { }
         public override void WriteProgress(long sourceId, ProgressRecord record) { }
         public override void WriteVerboseLine(string message) { }
         public override void WriteWarningLine(string message) { }
      }
   }
}
