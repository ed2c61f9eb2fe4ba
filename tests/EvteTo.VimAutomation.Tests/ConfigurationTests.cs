/*
 * Checks where the $SetConfig command keeps each setting. Session scope stays inside the runspace
 * that set it, User scope carries into later sessions, and leaving out -Scope writes the
 * machine-wide settings.xml. Each test starts from NewSession and reads either the
 * ModuleConfiguration objects the command writes or the settings file itself. The machine file is
 * saved before its test and put back afterwards, so the run leaves it as it was.
 */
using System;
using System.IO;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   public class ConfigurationTests : TestSession
   {
      [Fact]
      public void SessionScopeStaysInItsSessionAndUserScopeIsKeptInAFile()
      {
         var first = NewSession();
         // Only the first call pipes through % { $_ }, so Output[0] is its Session object; the
         // User call that follows is checked later, from a new session.
         var set = Run(first, "& $SetConfig -InvalidCertificateAction Fail -Scope Session -Confirm:$false | % { $_ }; & $SetConfig -DefaultVIServerMode Single -Scope User -Confirm:$false");

         Assert.Equal(BadCertificateAction.Fail, ((ModuleConfiguration)set.Output[0].BaseObject).InvalidCertificateAction);
         // Giving -Scope Session,User writes one object per scope, Session first. In the new
         // session the Session value of InvalidCertificateAction is back to Unset. The User object
         // still holds Single from the first session, plus the 30 just set.
         var later = Run(NewSession(), "& $SetConfig -WebOperationTimeoutSeconds 30 -Scope Session,User -Confirm:$false | % { $_ }");
         var session = (ModuleConfiguration)later.Output[0].BaseObject;
         var user = (ModuleConfiguration)later.Output[1].BaseObject;
         Assert.Equal(BadCertificateAction.Unset, session.InvalidCertificateAction);
         Assert.Equal(DefaultVIServerMode.Single, user.DefaultVIServerMode);
         Assert.Equal(30, user.WebOperationTimeoutSeconds);
      }

      [Fact]
      public void AllUsersScopeIsKeptInTheMachineFile()
      {
         string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EvteTo", "VimAutomation", "settings.xml");
         // The existing machine file is kept in memory so that finally can restore it, or delete
         // the file if there was none before.
         string before = File.Exists(file) ? File.ReadAllText(file) : null;
         try
         {
            // Without -Scope, both calls write to the machine file. The second call gets its value
            // only from the pipeline, and the assertion finds it as the ProxyPolicy element.
            Run(NewSession(), "& $SetConfig -WebOperationTimeoutSeconds 45 -Confirm:$false; 'NoProxy' | & $SetConfig -Confirm:$false");

            Assert.Contains("<WebOperationTimeoutSeconds>45</WebOperationTimeoutSeconds>", File.ReadAllText(file));
            Assert.Contains("<ProxyPolicy>NoProxy</ProxyPolicy>", File.ReadAllText(file));
         }
         finally
         {
            if (before == null) File.Delete(file); else File.WriteAllText(file, before);
         }
      }

      [Fact]
      public void ACallWithNoSettingIsRefused()
      {
         var result = Run(NewSession(), "& $SetConfig -Confirm:$false");

         // With no setting given, the call is refused with this error id.
         Assert.Equal(new[] { "Core_SetVIToolkitConfiguration_ProcessRecord_InvalidArgument" }, result.ErrorIds);
      }

      [Fact]
      public void SingleModeKeepsOnlyTheFirstDefaultServer()
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         // The assertion expects localhost, the server connected by the second command, to be the
         // only default server left after switching to Single.
         var result = Run(session, "& $SetConfig -DefaultVIServerMode Single -Scope Session -Confirm:$false | Out-Null; $global:DefaultVIServers.Name");

         Assert.Equal(new object[] { "localhost" }, result.Output.Select(o => o.BaseObject));
      }
   }
}
