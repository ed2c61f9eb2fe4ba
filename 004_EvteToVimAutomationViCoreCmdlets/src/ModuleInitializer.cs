/*
 * Replaces the session's global TabExpansion2 with a script function when the module is imported.
 * The function packs either the script-text or the AST arguments into one array and asks
 * GetViewAutoCompleter's ShouldProcess whether it handles that input. If not, it falls back to the
 * standard CommandCompletion, then calls CompleteInput on the chosen type with the same array.
 */
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.DotNetInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Runs when the module is imported: the session's tab completion (TabExpansion2) asks
   /// GetViewAutoCompleter first, which completes the view types of Get-View -ViewType, and
   /// completes the rest as PowerShell does.
   /// </summary>
   public class ModuleInitializer : IModuleAssemblyInitializer
   {
      /// <summary>
      /// The {0} placeholder is filled by string Replace, not string.Format, because the script's
      /// own braces would break format parsing.
      /// </summary>
      private const string TabExpansion = @"
function global:TabExpansion2 {
   [CmdletBinding(DefaultParameterSetName = 'ScriptInputSet')]
   [OutputType([System.Management.Automation.CommandCompletion])]
   param(
      [Parameter(ParameterSetName = 'ScriptInputSet', Mandatory, Position = 0)] [string] $inputScript,
      [Parameter(ParameterSetName = 'ScriptInputSet', Position = 1)] [int] $cursorColumn = $inputScript.Length,
      [Parameter(ParameterSetName = 'AstInputSet', Mandatory, Position = 0)] [System.Management.Automation.Language.Ast] $ast,
      [Parameter(ParameterSetName = 'AstInputSet', Mandatory, Position = 1)] [System.Management.Automation.Language.Token[]] $tokens,
      [Parameter(ParameterSetName = 'AstInputSet', Mandatory, Position = 2)] [System.Management.Automation.Language.IScriptPosition] $positionOfCursor,
      [Parameter(ParameterSetName = 'ScriptInputSet', Position = 2)] [Parameter(ParameterSetName = 'AstInputSet', Position = 3)] [Hashtable] $options = $null)
   $arguments = if ($PSCmdlet.ParameterSetName -eq 'ScriptInputSet') { $inputScript, $cursorColumn, $options } else { $ast, $tokens, $positionOfCursor, $options }
   $completer = [{0}]
   if (-not $completer::ShouldProcess.Invoke($arguments)) { $completer = [System.Management.Automation.CommandCompletion] }
   $completer::CompleteInput.Invoke($arguments)
}";

      /// <summary>
      /// PowerShell calls this through IModuleAssemblyInitializer as the module's assembly is
      /// imported.
      /// </summary>
      public void OnImport()
      {
         // Invoking the block defines global:TabExpansion2, overriding any earlier definition for
         // the session.
         ScriptBlock.Create(TabExpansion.Replace("{0}", typeof(GetViewAutoCompleter).FullName)).Invoke();
      }
   }
}
