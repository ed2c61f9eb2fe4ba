/*
 * Supplies tab completion for the -ViewType argument of Get-View, offering the names of
 * ManagedEntity subclasses found by reflection and cached on first use. The string overloads parse
 * the raw input into an AST, tokens and a cursor position, then pass them to the token overloads.
 * ShouldProcess decides whether the cursor sits on the argument of -ViewType in a get-view
 * command. CompleteInput repeats that check, then matches the word at the cursor as a
 * case-insensitive prefix against the cached names. It builds the result through a
 * CommandCompletion constructor found by reflection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Management.Automation;
using System.Management.Automation.Language;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Linq;
using EvteTo.VimAutomation.Common.Util10Ps;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Logging.SoapInterceptor;
using EvteTo.Vim;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.DotNetInterop
{
   /// <summary>
   /// Provides auto completion for the ViewType parameter of the Get-View cmdlet.
   /// </summary>
   public class GetViewAutoCompleter
   {
      /// <summary>
      /// Names of the view types defined in EvteTo.Vim
      /// that derive from ManagedEntity.
      /// </summary>
      private static List<String> _allViewTypes;
      internal static List<String> AllViewTypes
      {
         get
         {
            if (_allViewTypes == null)
            {
               // IsSubclassOf leaves out ManagedEntity itself, and only simple type names without
               // namespace are kept.
               _allViewTypes = new List<string>(
                  typeof(EntityViewBase).Assembly.GetTypes()
                  .Where(type => type.IsSubclassOf(typeof(ManagedEntity)))
                  .Select(type => type.Name));
            }

            return _allViewTypes;
         }
      }

      public static bool ShouldProcess(string input,
                                    int cursorIndex,
                                    Hashtable options)
      {
         Tuple<Ast, Token[], IScriptPosition> inputTokens =
            CommandCompletion.MapStringInputToParsedInput(input, cursorIndex);

         return ShouldProcess(inputTokens.Item1, inputTokens.Item2, inputTokens.Item3, options);
      }

      public static CommandCompletion CompleteInput(string input,
                                    int cursorIndex,
                                    Hashtable options)
      {
         Tuple<Ast, Token[], IScriptPosition> inputTokens =
            CommandCompletion.MapStringInputToParsedInput(input, cursorIndex);

         return CompleteInput(inputTokens.Item1, inputTokens.Item2, inputTokens.Item3, options);
      }

      public static bool ShouldProcess(Ast ast,
                                Token[] tokens,
                                IScriptPosition positionOfCursor,
                                Hashtable options)
      {
         bool argumentMatch = false;

         if (tokens.Length >= 2)
         {
            // get the last Token before the cursor.
            int i = tokens.Length - 1;
            // Walks back to the last token that starts at or before the cursor.
            for (; i >= 0; i--)
            {
               if (tokens[i].Extent.StartOffset <= positionOfCursor.Offset)
               {
                  break;
               }
            }

            // Example: for "Get-View -ViewType " with the cursor at offset 19, i is the
            // end-of-input token at 19. It ends at the cursor, so previousIndex drops to 1
            // (-ViewType).
            if (i >= 1)
            {
               // Note that we check the previous token before deciding
               // whether to use the last token (i.e.  previous) as the
               // starting position for completions.
               int previousIndex = i;
               if (tokens[i].Extent.EndOffset >= positionOfCursor.Offset)
               {
                  previousIndex--;
               }

               // Index 0 is excluded, since a command token has to come before the parameter.
               if (previousIndex > 0 && previousIndex < tokens.Length)
               {
                  Token currentParameter = tokens[previousIndex];
                  if (IsViewTypeToken(currentParameter))
                  {
                     int previousCommandIndex = previousIndex - 1;
                     // Finds the nearest command-name token before -ViewType; with none, the
                     // result stays false.
                     for (; previousCommandIndex >= 0; previousCommandIndex--)
                     {
                        if (tokens[previousCommandIndex].TokenFlags == TokenFlags.CommandName)
                        {
                           break;
                        }
                     }
                     if (previousCommandIndex >= 0)
                     {
                        Token commandToken = tokens[previousCommandIndex];

                        argumentMatch = IsGetViewToken(commandToken);
                     }
                  }
               }
            }
         }

         return argumentMatch;
      }

      private static bool IsGetViewToken(Token token)
      {
         // Matches only the literal command name, ignoring case.
         return token.TokenFlags == TokenFlags.CommandName && token.Text.ToLower() == "get-view";
      }

      private static bool IsViewTypeToken(Token token)
      {
         // NOTE: Test TokenKind before Token.Text as per optimization note in Token.ToString()
         return token.Kind == TokenKind.Parameter && token.Text.ToLower() == "-viewtype";
      }

      
      public static CommandCompletion CompleteInput(Ast ast,
                                    Token[] tokens,
                                    IScriptPosition positionOfCursor,
                                    Hashtable options)
      {
         CommandCompletion commandCompletion;
         Collection<CompletionResult> listOfCompletionResults = new Collection<CompletionResult>();

         if (!ShouldProcess(ast, tokens, positionOfCursor, options))
         {
            // When the cursor is not on a -ViewType argument, the result is an empty completion at
            // offset 0.
            commandCompletion = CreateViewTypeCompletionResult(listOfCompletionResults, 0, 0, 0);
         }
         else
         {
            Token lastAstToken = null;
            string quotedStringWithWildcard = "*";

            int replacementIndex = positionOfCursor.Offset;
            int replacementLength = 0;

            // Finds the token the cursor is in or at. For "Get-View -ViewType Vir" with the cursor
            // at 21, this is "Vir", giving the pattern "Vir*", replacement index 19 and length 3.
            for (int i = tokens.Length - 1; i >= 0 && tokens[i].Extent.EndOffset >= positionOfCursor.Offset; i--)
            {
               if (tokens[i].Extent.StartOffset <= positionOfCursor.Offset)
               {
                  lastAstToken = tokens[i];
                  break;
               }
            }

            if (lastAstToken != null)
            {
               // The whole token text is used, even when the cursor is inside the token.
               quotedStringWithWildcard = lastAstToken.Text + "*";

               replacementIndex = lastAstToken.Extent.StartOffset;
               replacementLength = lastAstToken.Extent.Text.Length;
            }

            var matcher = new WildcardPattern(quotedStringWithWildcard, WildcardOptions.IgnoreCase);
            foreach (var item in AllViewTypes)
            {
               if (matcher.IsMatch(item))
               {
                  // The type name is used as the completion text, the list text and the tooltip.
                  listOfCompletionResults.Add(new CompletionResult(item, item, CompletionResultType.ParameterValue, item));
               }
            }

            commandCompletion = CreateViewTypeCompletionResult(listOfCompletionResults, 0, replacementIndex, replacementLength);
         }

         return commandCompletion;
      }


      private static CommandCompletion CreateViewTypeCompletionResult(Collection<CompletionResult> matches,
                                                      int currentMatchIndex,
                                                      int replacementIndex,
                                                      int replacementLength)
      {
         // Instance constructors are looked up by their four parameter types, whether public or
         // not.
         ConstructorInfo constructor = typeof(CommandCompletion).GetConstructor(
             BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public,
             null, new Type[] { typeof(Collection<CompletionResult>), typeof(int), typeof(int), typeof(int) }, null);
         return (CommandCompletion)constructor.Invoke(new object[] { matches, currentMatchIndex, replacementIndex, replacementLength });
      }
   }
}
